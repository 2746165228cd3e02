''' <summary>
''' Builds a household in the stand-in services and wires EBTReissuanceService to them as the
''' CAB host (and the example) does.
''' </summary>
Friend Class TestHousehold
    ''' <summary>
    ''' Both dates are fixed once per test run: CurrentMonth is the first of today's month and
    ''' PastMonth the first of the month two before it, so a month-long period from PastMonth lies
    ''' wholly in the past.
    ''' </summary>
    Public Shared ReadOnly CurrentMonth As New Date(Today.Year, Today.Month, 1)
    Public Shared ReadOnly PastMonth As Date = CurrentMonth.AddMonths(-2)

    ''' <summary>
    ''' Each household has its own in-memory services, so tests share no state through them.
    ''' </summary>
    Public ReadOnly FoodRules As New FoodRuleService
    Public ReadOnly Parameters As New SystemParameterService
    Public ReadOnly Login As New LoginService With {.StfpID = Guid.NewGuid()}
    ''' <summary>
    ''' BenefitFamily is created here because EconomicUnit and Participant add straight into its
    ''' lists.
    ''' </summary>
    Public ReadOnly DataModule As New ClinicServicesDataModuleService With {.BenefitFamily = New cBenefitFamily}
    Public ReadOnly Service As New EBTReissuanceService

    Public Sub New(Optional ByVal cycle As String = "calendar")
        ' The food issuance cycle parameter is added before anything else;
        ' TheFoodIssuanceCycleSetsThePeriodsEnd passes rolling, and every other test keeps
        ' calendar.
        Parameter("FI.FoodIssuanceCycle", cycle)
        Service.FoodRuleService = FoodRules
        Service.SystemParmService = Parameters
        ' The food benefit service reads profiles through the same FoodRules, so profiles built by
        ' Profile are seen by both services.
        Service.FoodBenefitsService = New FoodBenefitService(FoodRules)
        Service.LoginService = Login
    End Sub

    Public Sub Parameter(ByVal name As String, Optional ByVal value As String = Nothing, Optional ByVal decimalValue As Decimal? = Nothing)
        Parameters.Parameters.Add(New cSystemParameter With {.Name = name, .CharacterValue = value, .DecimalValue = decimalValue})
    End Sub

    ''' <summary>
    ''' Units keep the order of these calls, and the first one is what Initialize selects when no
    ''' current income family is set.
    ''' </summary>
    Public Function EconomicUnit() As cIncomeFamily
        Dim unit As New cIncomeFamily With {.ID = Guid.NewGuid()}
        DataModule.BenefitFamily.cIncomeFamilyList.Add(unit)
        Return unit
    End Function

    ''' <summary>
    ''' A container of a product of its own in the category with that number; a formula type makes
    ''' both an infant formula.
    ''' </summary>
    Public Function Container(ByVal categoryNr As Byte, ByVal unitsPerContainer As Decimal, Optional ByVal formulaTypeCd As String = Nothing) As cProdContainerReadOnly
        ' Categories are shared by number: a second container with the same number reuses the
        ' category, whose FormulaIn was set by the first container made in it.
        Dim category = FoodRules.FoodCategories.Find(Function(c) c.CategoryNr = categoryNr)
        If category Is Nothing Then
            category = New cFoodCategoryReadOnly With {.ID = Guid.NewGuid(), .CategoryNr = categoryNr, .FormulaIn = formulaTypeCd IsNot Nothing}
            FoodRules.FoodCategories.Add(category)
        End If
        ' Every container gets its own product, issued whole and in subcategory 1, which matches
        ' the subcategory that Food gives each item.
        Dim product As New cProductReadOnly With {.ID = Guid.NewGuid(), .FC_ID = category.ID, .SubCategoryNr = 1, .DecimalBasedIssuanceCd = "WHOL",
                                                  .FormulaTypeCd = formulaTypeCd, .InfantFoodIn = formulaTypeCd IsNot Nothing}
        FoodRules.Products.Add(product)
        Dim result As New cProdContainerReadOnly With {.ID = Guid.NewGuid(), .Prod_ID = product.ID, .FoodCategoryID = category.ID, .UnitsPerContainerNr = unitsPerContainer}
        FoodRules.Containers.Add(result)
        Return result
    End Function

    ''' <summary>
    ''' A food rule over the containers, each at that nutritional equivalent.
    ''' </summary>
    Public Function Rule(ByVal max As Decimal, ByVal partial2 As Decimal, ByVal partial1 As Decimal, ByVal nutritionalEq As Decimal, ByVal ParamArray containers() As cProdContainerReadOnly) As cFoodRuleForProfile
        ' The nutritional equivalent is stored on each container's product under this rule's ID,
        ' so one product can carry different equivalents in different rules; each container must
        ' have been made by Container so that its product is in FoodRules.
        Dim result As New cFoodRuleForProfile With {.FoodRuleID = Guid.NewGuid(), .MaxConstraintNr = max, .Partial2ConstraintNr = partial2, .Partial1ConstraintNr = partial1}
        For Each c In containers
            result.cFoodInFoodRuleList.Add(New cFoodInFoodRule With {.ContainerID = c.ID})
            FoodRules.GetProduct(c.Prod_ID).cFRProdReadOnlyList.Add(New cFRProdReadOnly With {.FDR_ID = result.FoodRuleID, .NutritionalEqNr = nutritionalEq})
        Next
        Return result
    End Function

    Public Function Profile(ByVal typeCd As String, ByVal ParamArray rules() As cFoodRuleForProfile) As cPProfileReadOnly
        Dim result As New cPProfileReadOnly With {.ID = Guid.NewGuid(), .ParticipantTypeCd = typeCd, .BFLevelCd = "NONE"}
        FoodRules.ParticipantProfiles.Add(result)
        ' The profile's rule list is created fresh and keeps the rules in the order given.
        FoodRules.FoodRulesByProfile(result.ID) = New ClientList(Of cFoodRuleForProfile)
        FoodRules.FoodRulesByProfile(result.ID).AddRange(rules)
        Return result
    End Function

    ''' <summary>
    ''' A participant of the unit of that age, certified today.
    ''' </summary>
    Public Function Participant(ByVal unit As cIncomeFamily, ByVal typeCd As String, ByVal ageInMonths As Integer) As cParticipant
        ' BirthDt counts the age back from today; for example, 8 gives a birth date eight months
        ' ago.
        Dim result As New cParticipant With {.ID = Guid.NewGuid(), .BirthDt = Today.AddMonths(-ageInMonths),
                                             .CurrentParticipantType = New cParticipantType With {.ParticipantTypeCD = typeCd},
                                             .CurrentParticipantIncFamily = New cParticipantIncFamily With {.IncF_ID = unit.ID}}
        ' Certification runs from a year ago to a year ahead, which covers both PastMonth and
        ' CurrentMonth.
        result.cCertificationList.Add(New cCertification With {.CertificationStartDt = Today.AddYears(-1), .CertificationEndDt = Today.AddYears(1)})
        DataModule.BenefitFamily.cParticipantList.Add(result)
        Return result
    End Function

    ''' <summary>
    ''' An all-formula prescription of the participant for the profile.
    ''' </summary>
    Public Function Prescription(ByVal part As cParticipant, ByVal profile As cPProfileReadOnly, ByVal bfLevelCd As String, ByVal beginDt As Date, Optional ByVal endDt As Date? = Nothing) As cParticipantRX
        ' Without endDt the prescription has no end date; its single food entry is formula.
        Dim result As New cParticipantRX With {.ID = Guid.NewGuid(), .PPro_ID = profile.ID, .BFLevelCd = bfLevelCd, .EffectiveBegDt = beginDt, .EffectiveEndDt = endDt}
        result.cParticipantRXFoodList.Add(New cParticipantRXFood With {.FormulaIn = True})
        part.cParticipantRXList.Add(result)
        Return result
    End Function

    Public Function Food(ByVal c As cProdContainerReadOnly, ByVal quantity As Decimal) As FIFoodQty
        ' CategoryNr is read from the container's category, so the container must have been made
        ' by Container, or Find gives Nothing.
        Return New FIFoodQty With {.ContainerID = c.ID, .SubCategoryNr = 1, .ItemQuantityDecimal = quantity,
                                   .CategoryNr = FoodRules.FoodCategories.Find(Function(cat) cat.ID = c.FoodCategoryID).CategoryNr}
    End Function

    ''' <summary>
    ''' An issuance of the participant for the month from firstUse, under a prescription of its own.
    ''' </summary>
    Public Function Issuance(ByVal part As cParticipant, ByVal profile As cPProfileReadOnly, ByVal prorationCd As String, ByVal firstUse As Date, ByVal ParamArray foods() As FIFoodQty) As cParticipantEBTIssuance
        ' PRx_ID is a fresh ID that matches no prescription of the participant, and CreateDt lies
        ' ten days before firstUse; tests overwrite either one when they need to. LastUseDt is the
        ' day before the same day of the next month, so a firstUse on the 15th ends on the 14th.
        Dim result As New cParticipantEBTIssuance With {.ID = Guid.NewGuid(), .Part_ID = part.ID, .PRx_ID = Guid.NewGuid(), .DerivedProfileID = profile.ID,
                                                         .ebtIssuanceId = Guid.NewGuid(), .ProrationCd = prorationCd, .FirstUseDt = firstUse,
                                                         .LastUseDt = firstUse.AddMonths(1).AddDays(-1), .CreateDt = firstUse.AddDays(-10)}
        result.FoodItems.AddRange(foods)
        part.cParticipantEBTIssuanceList.Add(result)
        Return result
    End Function

    ''' <summary>
    ''' Initialize with the data module, then AggregateFoodUnitsV4 for the period from fdtu.
    ''' </summary>
    Public Sub Aggregate(ByVal fdtu As Date)
        ' Initialize runs right before the aggregation, so it sees everything the test built,
        ' including a current income family set after construction.
        Service.Initialize(DataModule)
        Service.AggregateFoodUnitsV4(fdtu, False)
    End Sub

    ''' <summary>
    ''' A private field of the service, read by reflection.
    ''' </summary>
    Public Function Field(Of T)(ByVal name As String) As T
        ' The name must match a private instance field exactly; otherwise GetField returns Nothing
        ' and GetValue fails.
        Return CType(GetType(EBTReissuanceService).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Service), T)
    End Function

    Public Function NewUnits(ByVal c As cProdContainerReadOnly) As FoodUnitsV4
        ' Find returns Nothing when no food unit holds the container, which tests check to show
        ' that a food was left out.
        Return Field(Of ClientList(Of FoodUnitsV4))("_newFoodUnitsListV4").Find(Function(fu) fu.ContainerId = c.ID)
    End Function

    Public Function OldUnits(ByVal c As cProdContainerReadOnly) As FoodUnitsV4
        Return Field(Of ClientList(Of FoodUnitsV4))("_oldFoodUnitsListV4").Find(Function(fu) fu.ContainerId = c.ID)
    End Function
End Class
