''' <summary>
''' The rules that AggregateFoodUnitsV4 rests on, each through the job.
''' </summary>
Public Class AggregateFoodUnitsRulesTests

    <Fact>
    Public Sub ParticipantsSharingAContainerGiveOneFoodUnit()
        Dim h As New TestHousehold
        Dim unit = h.EconomicUnit()
        Dim milk = h.Container(1, 1)
        Dim woman = h.Profile("W", h.Rule(4, 3, 1, 1, milk))
        h.Issuance(h.Participant(unit, "W", 300), woman, "F", TestHousehold.PastMonth, h.Food(milk, 3))
        h.Issuance(h.Participant(unit, "W", 300), woman, "F", TestHousehold.PastMonth, h.Food(milk, 2))

        h.Aggregate(TestHousehold.PastMonth)

        Dim fu = Assert.Single(h.Field(Of ClientList(Of FoodUnitsV4))("_newFoodUnitsListV4"))
        Assert.Equal({5D, 5D, 4D}, {fu.IssuedQty, fu.NewlyAddedUnits, fu.TotalMaxFRAllowance})
        Assert.Equal(2, fu.PartData.Count)
    End Sub

    ''' <summary>
    ''' The first participant's 3 units are rescaled when the second one's rule brings a new
    ''' nutritional equivalent: 3 * 2 / 1 + 2 * 2 = 10. Category 19 leaves it out (3 + 2). An equal
    ''' equivalent (ratio 1) is the shared-container case above.
    ''' </summary>
    <Theory>
    <InlineData(1, 2, 10)>
    <InlineData(19, 2, 5)>
    Public Sub ANewNutritionalEquivalentRescalesTheUnits(ByVal categoryNr As Byte, ByVal secondEquivalent As Decimal, ByVal expected As Decimal)
        Dim h As New TestHousehold
        Dim unit = h.EconomicUnit()
        Dim milk = h.Container(categoryNr, 1)
        Dim firstRule = h.Rule(8, 6, 2, 1, milk)
        Dim secondRule = h.Rule(8, 6, 2, secondEquivalent, milk)
        h.Issuance(h.Participant(unit, "W", 300), h.Profile("W", firstRule), "F", TestHousehold.PastMonth, h.Food(milk, 3))
        h.Issuance(h.Participant(unit, "C", 30), h.Profile("C", secondRule), "F", TestHousehold.PastMonth, h.Food(milk, 2))

        h.Aggregate(TestHousehold.PastMonth)

        Assert.Equal(expected, h.NewUnits(milk).NewlyAddedUnits)
    End Sub

    <Theory>
    <InlineData(True, 3, 0)>
    <InlineData(False, 0, 3)>
    Public Sub AReissuedIssuanceCountsIssuedUnits(ByVal reissued As Boolean, ByVal issued As Decimal, ByVal newlyAdded As Decimal)
        Dim h As New TestHousehold
        Dim unit = h.EconomicUnit()
        Dim milk = h.Container(1, 1)
        h.Issuance(h.Participant(unit, "W", 300), h.Profile("W", h.Rule(4, 3, 1, 1, milk)), "F", TestHousehold.PastMonth, h.Food(milk, 3)).ReissuedIn = reissued

        h.Aggregate(TestHousehold.PastMonth)

        Assert.Equal({issued, newlyAdded}, {h.NewUnits(milk).IssuedUnits, h.NewUnits(milk).NewlyAddedUnits})
    End Sub

    ''' <summary>
    ''' 2 units a container at equivalent 2: a constraint of 3 is 3 / 2 / 2 = 0.75 containers,
    ''' which is 3 units again.
    ''' </summary>
    <Theory>
    <InlineData("F", 4)>
    <InlineData("2", 3)>
    <InlineData("1", 1)>
    Public Sub TheMaximumAllowanceFollowsTheProrationCode(ByVal prorationCd As String, ByVal expected As Decimal)
        Dim h As New TestHousehold
        Dim unit = h.EconomicUnit()
        Dim milk = h.Container(1, 2)
        h.Issuance(h.Participant(unit, "W", 300), h.Profile("W", h.Rule(4, 3, 1, 2, milk)), prorationCd, TestHousehold.PastMonth, h.Food(milk, 1))

        h.Aggregate(TestHousehold.PastMonth)

        Dim fu = h.NewUnits(milk)
        Assert.Equal({expected, expected}, {fu.MaxFRAllowance, fu.PartData(0).maxForBundle})
    End Sub

    ''' <summary>
    ''' The rule gives 780, 520 and 260 units; the formula type 624, which is 416 and 208 once
    ''' prorated. The lower one wins.
    ''' </summary>
    <Theory>
    <InlineData("F", 624, 624)>
    <InlineData("2", 624, 416)>
    <InlineData("1", 624, 208)>
    <InlineData("F", 900, 780)>
    Public Sub APartiallyBreastfedInfantTakesTheLowerFormulaMaximum(ByVal prorationCd As String, ByVal formulaMax As Short, ByVal expected As Decimal)
        Dim h As New TestHousehold
        Dim formula As cProdContainerReadOnly = Nothing
        Dim infant = AnInfant(h, formula, formulaMax, "PART", "PART", False)
        h.Issuance(infant, FoodProfile(h, infant), prorationCd, TestHousehold.PastMonth, h.Food(formula, 4))

        h.Aggregate(TestHousehold.PastMonth)

        Assert.Equal(expected, h.NewUnits(formula).MaxFRAllowance)
    End Sub

    ''' <summary>
    ''' A product that is no infant food, listed first in the formula's category, does not hide
    ''' the formula: the container's own product is checked.
    ''' </summary>
    <Fact>
    Public Sub TheFormulaCheckReadsTheContainersOwnProduct()
        Dim h As New TestHousehold
        Dim formula As cProdContainerReadOnly = Nothing
        Dim infant = AnInfant(h, formula, 624, "PART", "PART", False)
        h.FoodRules.Products.Insert(0, New cProductReadOnly With {.ID = Guid.NewGuid(), .FC_ID = formula.FoodCategoryID})
        h.Issuance(infant, FoodProfile(h, infant), "F", TestHousehold.PastMonth, h.Food(formula, 4))

        h.Aggregate(TestHousehold.PastMonth)

        Assert.Equal(624D, h.NewUnits(formula).MaxFRAllowance)
    End Sub

    ''' <summary>
    ''' Extra ounces of 90 (partially breastfed) and 120 (not breastfed) on top of the rule's 780,
    ''' 520 or 260 units, prorated by 2/3 and 1/3.
    ''' </summary>
    <Theory>
    <InlineData("PART", "F", 870)>
    <InlineData("PART", "2", 580)>
    <InlineData("PART", "1", 290)>
    <InlineData("NONE", "F", 900)>
    <InlineData("NONE", "2", 600)>
    <InlineData("NONE", "1", 300)>
    Public Sub ASpecialDietInfantGetsExtraFormulaOunces(ByVal bfLevelCd As String, ByVal prorationCd As String, ByVal expected As Decimal)
        Dim h As New TestHousehold
        Dim formula As cProdContainerReadOnly = Nothing
        Dim infant = AnInfant(h, formula, 999, bfLevelCd, bfLevelCd, True)
        h.Issuance(infant, FoodProfile(h, infant), prorationCd, TestHousehold.PastMonth, h.Food(formula, 4))

        h.Aggregate(TestHousehold.PastMonth)

        Dim part = h.NewUnits(formula).PartData(0)
        Assert.Equal({expected, expected}, {h.NewUnits(formula).MaxFRAllowance, part.maxForFood})
        Assert.True(part.specialDiet AndAlso part.formulaOnly AndAlso part.isFormula)
    End Sub

    ''' <summary>
    ''' Of two issuances for the current month, the latest created decides: the older one, listed
    ''' first, was made under the prescription in effect, the newer one under another. With Smart
    ''' Card delivery, GetNewRx then asks CheckTransferAvailability: the hot card still holds this
    ''' month's formula and the active card, loaded by card number, has no transfer of it, so the
    ''' month is pending.
    ''' </summary>
    <Fact>
    Public Sub TheLatestCreatedIssuanceOfAMonthDecidesTheReissue()
        Dim h As New TestHousehold
        Dim formula As cProdContainerReadOnly = Nothing
        Dim infant = AnInfant(h, formula, 999, "PART", "PART", True)
        Dim older = h.Issuance(infant, FoodProfile(h, infant), "F", TestHousehold.CurrentMonth, h.Food(formula, 4))
        older.PRx_ID = infant.cParticipantRXList(0).ID
        older.CreateDt = older.CreateDt.Value.AddDays(-1)
        h.Issuance(infant, FoodProfile(h, infant), "F", TestHousehold.CurrentMonth, h.Food(formula, 4))
        Dim unit = h.DataModule.BenefitFamily.cIncomeFamilyList(0)
        unit.CardNr = 42
        unit.cEBTCardList.Add(Card(formula, "HOTC", TestHousehold.CurrentMonth.AddMonths(1)))
        h.DataModule.BenefitFamily.cEBTCardList.Add(Card(formula, "ACTV", TestHousehold.CurrentMonth.AddMonths(-1)))

        h.Aggregate(TestHousehold.CurrentMonth)

        Assert.Equal({TestHousehold.CurrentMonth}, h.Field(Of List(Of Date))("_pendingTransferFDTU"))
        Assert.Equal(870D, h.NewUnits(formula).MaxFRAllowance)
    End Sub

    <Fact>
    Public Sub TheReturnPassTakesFullIssuancesAndTheirReturnedFormula()
        Dim h As New TestHousehold
        Dim formula As cProdContainerReadOnly = Nothing
        Dim infant = AnInfant(h, formula, 624, "PART", "PART", False)
        Dim profile = FoodProfile(h, infant)
        Dim issuance = h.Issuance(infant, profile, "F", TestHousehold.PastMonth, h.Food(formula, 4))
        Dim milk = h.Container(1, 1)
        h.Issuance(h.Participant(h.DataModule.BenefitFamily.cIncomeFamilyList(0), "W", 300), h.Profile("W", h.Rule(4, 3, 1, 1, milk)), "2", TestHousehold.PastMonth, h.Food(milk, 3))
        infant.cReturnedFormulaList.Add(New cReturnedFormula With {.ParentEBTIssuanceID = issuance.ebtIssuanceId, .RPartId = infant.ID, .ReturnedFormulaQty = 13,
                                                                   .EffectiveStartDate = issuance.EffectiveStartDate, .EffectiveEndDate = issuance.EffectiveEndDate})
        infant.cReturnedFormulaList.Add(New cReturnedFormula With {.ParentEBTIssuanceID = Guid.NewGuid(), .RPartId = infant.ID, .ReturnedFormulaQty = 99,
                                                                   .EffectiveStartDate = issuance.EffectiveStartDate, .EffectiveEndDate = issuance.EffectiveEndDate})

        h.Aggregate(TestHousehold.PastMonth)

        Assert.Null(h.OldUnits(milk))
        Dim fu = h.OldUnits(formula)
        Assert.Equal({52D, 780D, 13D}, {fu.IssuedUnits, fu.MaxFRAllowance, CDec(fu.ReturnedUnits)})
        Assert.Equal({624D, 13D}, {fu.PartData(0).maxForFood, fu.PartData(0).unitsReturned})
    End Sub

    <Fact>
    Public Sub ARuleSpanningTwoCategoriesBundlesThem()
        Dim h As New TestHousehold
        Dim unit = h.EconomicUnit()
        Dim milk = h.Container(1, 1)
        Dim cheese = h.Container(2, 1)
        Dim juice = h.Container(3, 1)
        Dim woman = h.Profile("W", h.Rule(4, 3, 1, 1, milk, cheese), h.Rule(2, 1, 1, 1, juice))
        h.Issuance(h.Participant(unit, "W", 300), woman, "F", TestHousehold.PastMonth, h.Food(milk, 1), h.Food(cheese, 1), h.Food(juice, 1))

        h.Aggregate(TestHousehold.PastMonth)

        Assert.Equal({100S, 100S, 0S}, {h.NewUnits(milk).BundleNr, h.NewUnits(cheese).BundleNr, h.NewUnits(juice).BundleNr})
    End Sub

    ''' <summary>
    ''' A period from the 15th: the calendar cycle ends it on the month's last day, under the
    ''' partially breastfed prescription (formula type cap 624); the rolling cycle ends it on the
    ''' 14th of the next month, where a not breastfed prescription has begun (rule maximum 780).
    ''' </summary>
    <Theory>
    <InlineData("calendar", 624)>
    <InlineData("rolling", 780)>
    Public Sub TheFoodIssuanceCycleSetsThePeriodsEnd(ByVal cycle As String, ByVal expected As Decimal)
        Dim h As New TestHousehold(cycle)
        Dim formula As cProdContainerReadOnly = Nothing
        Dim monthEnd = TestHousehold.PastMonth.AddMonths(1).AddDays(-1)
        Dim infant = AnInfant(h, formula, 624, "PART", "PART", False, monthEnd)
        Dim profile = FoodProfile(h, infant)
        h.Prescription(infant, profile, "NONE", monthEnd.AddDays(1))
        Dim fdtu = TestHousehold.PastMonth.AddDays(14)
        h.Issuance(infant, profile, "F", fdtu, h.Food(formula, 4))

        h.Aggregate(fdtu)

        Assert.Equal(expected, h.NewUnits(formula).MaxFRAllowance)
    End Sub

    ''' <summary>
    ''' An infant of 8 months in the first economic unit, on STD formula (13 units a can, capped at
    ''' formulaMax) under a rule of 780, 520 and 260 units, with a prescription from three months ago.
    ''' A special-diet profile covers 6 to 12 months, with extra ounces of 90 and 120.
    ''' </summary>
    Private Shared Function AnInfant(ByVal h As TestHousehold, ByRef formula As cProdContainerReadOnly, ByVal formulaMax As Short, ByVal profileBFLevelCd As String,
                                     ByVal rxBFLevelCd As String, ByVal specialDiet As Boolean, Optional ByVal rxEndDt As Date? = Nothing) As cParticipant
        formula = h.Container(21, 13, "STD")
        h.FoodRules.FormulaMaximums.Add(New cFormulaMaxReadOnly With {.FormulaTypeCd = "STD", .MinAgeMoNr = 0, .MaxAgeMoNr = 12, .MaxUnitsNr = formulaMax})
        h.Parameter("Food.InfantExtraOuncesFormulaPartBF", decimalValue:=90)
        h.Parameter("Food.InfantExtraOuncesFormulaNoBF", decimalValue:=120)
        Dim profile = h.Profile("I", h.Rule(780, 520, 260, 1, formula))
        profile.BFLevelCd = profileBFLevelCd
        profile.SpecialDietIn = specialDiet
        If specialDiet Then
            profile.MinAgeMoNr = 6
            profile.MaxAgeMoNr = 12
        End If
        Dim infant = h.Participant(h.EconomicUnit(), "I", 8)
        h.Prescription(infant, profile, rxBFLevelCd, TestHousehold.PastMonth.AddMonths(-1), rxEndDt)
        Return infant
    End Function

    Private Shared Function FoodProfile(ByVal h As TestHousehold, ByVal infant As cParticipant) As cPProfileReadOnly
        Return h.FoodRules.GetParticipantProfile(infant.cParticipantRXList(0).PPro_ID)
    End Function

    ''' <summary>
    ''' A card whose newest transaction is of that type, issued this month's formula a few days
    ''' ago, usable until lastUse.
    ''' </summary>
    Private Shared Function Card(ByVal formula As cProdContainerReadOnly, ByVal transactionTypeCd As String, ByVal lastUse As Date) As cEBTCard
        Dim result As New cEBTCard With {.ID = Guid.NewGuid(), .CardNr = 42}
        result.cEBTTransactionList.Add(New cEBTTransaction With {.EBTC_ID = result.ID, .EBTTransactionTypeCd = transactionTypeCd, .TransactionDt = Today})
        Dim issuance As New cEBTIssuance With {.IssueDt = TestHousehold.CurrentMonth.AddDays(-5), .EBTIssueTypeCd = "ISSU"}
        issuance.cEBTIssuedFoodList.Add(New cEBTIssuedFood With {.PCon_ID = formula.ID, .Quantity = 4, .FirstUseDt = TestHousehold.CurrentMonth, .LastUseDt = lastUse})
        result.cEBTIssuanceList.Add(issuance)
        Return result
    End Function

End Class
