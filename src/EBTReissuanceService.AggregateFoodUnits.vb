' Rebuilds the service's food-unit aggregation for the date FDTU, storing results in fields rather
' than returning them. It first picks the issuances whose effective range contains FDTU, either
' from _benesToWrite or from the current participants of the selected economic unit. Each food
' item is merged by ContainerID into _newFoodUnitsListV4, along with per-participant
' FoodUnitPartData, issued or newly added units, and maximum allowances taken from the profile's
' food rules. When a creation date is found for the matching issuances, full-proration ("F")
' issuances are also aggregated into _oldFoodUnitsListV4. Returned formula rows are then written
' onto those old entries. _bundledCategoryNrs must be filled before the loops run.
Imports System.Xml.Schema
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom
Imports TALMEBEX.EBTReissuanceService.Interface.BusinessEntities
Imports TALMEBEX.EBTReissuanceService.Interface.Services
Imports TALMEBEX.FoodBenefits.Interface.Services
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface.Services
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.WICExtensions


Partial Public Class EBTReissuanceService
Implements IEBTReissuanceService, IDisposable

#Region "Methods"
    ''' <summary>
    ''' FDTU is the date each effective range must contain, with both ends inclusive.
    ''' UseBenefitsToWrite only changes the source of the new-unit issuances; creation dates, full
    ''' issuances and returned formula always come from CurrentBenefitFamily.
    ''' </summary>
    Public Sub AggregateFoodUnitsV4(FDTU As DateTimeOffset, UseBenefitsToWrite As Boolean)
        ' Each call starts from empty lists, so results never carry over between calls; callers
        ' read these fields after the method returns.
        _newFoodUnitsListV4 = New ClientList(Of FoodUnitsV4)
        _oldFoodUnitsListV4 = New ClientList(Of FoodUnitsV4)
        _actualFoodUnitsList = New ClientList(Of ActualFoodUnits)
        _mostRecentIssueDate = DateTimeOffset.MinValue
        _foodRulesUsed = New ClientList(Of cFRProdReadOnly)
        ' These stay Nothing unless a creation date is found. Steps 4 and 5 test the returned list
        ' for Nothing before using it.
        Dim effectiveEBTIssuanceList As IEnumerable(Of cParticipantEBTIssuance) = Nothing
        Dim effectiveReturnedIssuanceList As IEnumerable(Of cParticipantEBTIssuance) = Nothing
        Dim effectiveReturnedFormulaList As IEnumerable(Of cReturnedFormula) = Nothing
        'Determine data source to use for updating food units & foodpart data 
        If UseBenefitsToWrite Then

            ' This branch is not limited to _selectedEconomicUnit. For example, an issuance
            ' running Jan 1 to Jan 31 is included for an FDTU of Jan 31, but excluded for Feb 1.
            effectiveEBTIssuanceList = (From Issuance In _benesToWrite Where (Issuance.EffectiveStartDate <= FDTU AndAlso Issuance.EffectiveEndDate >= FDTU) Select Issuance).ToList

        Else
            'Use either newer calculated benes or the current benes
            Dim participantIssuances = From part In CurrentBenefitFamily.CurrentParticipants
                       Where part.CurrentParticipantIncFamily IsNot Nothing AndAlso part.CurrentParticipantIncFamily.IncF_ID = _selectedEconomicUnit
                       From issuance In part.cParticipantEBTIssuanceList
                       Where issuance.EffectiveStartDate <= FDTU AndAlso issuance.EffectiveEndDate >= FDTU
                       Select part,
                              issuance

            ' ToList materialises the joined query once, so the loop below does not re-run it
            ' against the participant collections.
            effectiveEBTIssuanceList = (From Issuance In participantIssuances
                                        Select Issuance.issuance).ToList
        End If
        ' Uses the same participant and date filter as above, sorted so the newest CreateDt comes
        ' first. Calling .Value on a Nullable with no value throws, so every matching issuance is
        ' expected to carry a CreateDt.
        Dim creationDates = From part In CurrentBenefitFamily.CurrentParticipants
                    Where part.CurrentParticipantIncFamily IsNot Nothing AndAlso part.CurrentParticipantIncFamily.IncF_ID = _selectedEconomicUnit
                    From issuance In part.cParticipantEBTIssuanceList
                    Where issuance.EffectiveStartDate <= FDTU AndAlso issuance.EffectiveEndDate >= FDTU
                    Order By issuance.CreateDt Descending
                    Select issuance.CreateDt.Value

        ' On an empty sequence, FirstOrDefault returns the default DateTimeOffset, which equals
        ' MinValue, so the following date test fails and both returned lists stay Nothing.
        _mostRecentIssueDate = creationDates.FirstOrDefault
        'Determine data source to use for updating actual food units
        If _mostRecentIssueDate.Date > Date.MinValue Then

            ' Only ProrationCd "F" issuances feed the old-unit aggregation. Partial ("1" or "2")
            ' issuances never reach Steps 4 or 5.
            Dim participantFullIssuances = From part In CurrentBenefitFamily.CurrentParticipants
                        Where part.CurrentParticipantIncFamily IsNot Nothing AndAlso part.CurrentParticipantIncFamily.IncF_ID = _selectedEconomicUnit
                        From issuance In part.cParticipantEBTIssuanceList
                        Where issuance.EffectiveStartDate <= FDTU AndAlso issuance.EffectiveEndDate >= FDTU AndAlso issuance.ProrationCd = "F"
                        Select part,
                               issuance

            effectiveReturnedIssuanceList = (From issuance In participantFullIssuances
                                             Select issuance.issuance).ToList


            ' Returned formula rows are filtered by the same effective-date rule. Step 5 ties each
            ' row to its issuance through ParentEBTIssuanceID.
            Dim participantReturnedFormulas = From part In CurrentBenefitFamily.CurrentParticipants
                        Where part.CurrentParticipantIncFamily IsNot Nothing AndAlso part.CurrentParticipantIncFamily.IncF_ID = _selectedEconomicUnit
                        From returnFormula In part.cReturnedFormulaList
                        Where returnFormula.EffectiveStartDate <= FDTU AndAlso returnFormula.EffectiveEndDate >= FDTU
                        Select part,
                               returnFormula

            effectiveReturnedFormulaList = (From rFormula In participantReturnedFormulas
                                            Select rFormula.returnFormula).ToList

        End If


        ' Bundling is recomputed unless a recalculation is pending and categories already exist.
        ' In that case the existing dictionary is reused. This must run before the loops, because
        ' they read _bundledCategoryNrs.
        If Not _recalculatePending OrElse _bundledCategoryNrs.Count = 0 Then   'Current Benefit Rules are used to determine bundling for re-calculation scenario
            DetermineBundledCategories()
        End If


        ' For the new units, food items from every issuance and participant are merged so that
        ' each ContainerID appears at most once in _newFoodUnitsListV4.
        For Each EBT In effectiveEBTIssuanceList
            Dim derivedProfileId = EBT.DerivedProfileID
            Dim partId = EBT.Part_ID.Value
            For Each foodItem As FIFoodQty In EBT.FoodItems
                Dim foodRuleForProfile As ClientList(Of cFoodRuleForProfile)
                ' True means a fresh FoodUnitsV4 will be appended at the end of the iteration.
                ' False means an existing entry was found and is being updated in place.
                Dim fUnitsAddedAlreadyInFU As Boolean = True
                Dim foodUnits = New FoodUnitsV4
                foodUnits.relevantFoodRules = New ClientList(Of cFRProdReadOnly)
                Dim foodUnitParts = New FoodUnitPartData
                foodUnitParts.isFormula = False
                foodUnitParts.partId = partId
                If _newFoodUnitsListV4.Count > 0 Then
                    'if food package containing formula, see if same formula exists in newFoodUnitsList. If yes, aggregate units. if no, add food units to list
                    Dim containerID = foodItem.ContainerID
                    ' Merging is by container only. For example, two infants each issued 4 of the
                    ' same container produce one entry with IssuedQty 8 and two PartData rows.
                    Dim existingFoodUnits = (From item In _newFoodUnitsListV4
                                       Where item.ContainerId = containerID
                                       Select item).FirstOrDefault

                    If existingFoodUnits IsNot Nothing Then
                        fUnitsAddedAlreadyInFU = False
                        foodUnits = existingFoodUnits
                    Else
                        'Add new units
                    End If

                Else
                    'no data in fu list

                End If

                ' These fields are overwritten on every merge, so a merged entry keeps the
                ' category, container and ProrationCd of the last item that reached it.
                foodUnits.CategoryNr = foodItem.CategoryNr
                foodUnits.SubCategoryNr = foodItem.SubCategoryNr
                foodUnits.ContainerId = foodItem.ContainerID
                foodUnits.ProrationCd = EBT.ProrationCd

                foodUnits.IssuedQty += foodItem.ItemQuantityDecimal
                ' This copies the running container total, not this item's quantity alone. In the
                ' example above, the second participant's part row records 8.
                foodUnitParts.issuedQty = foodUnits.IssuedQty
                foodUnitParts.categoryNr = foodUnits.CategoryNr
                foodUnitParts.subcategoryNr = foodUnits.SubCategoryNr

                ' Rules are fetched per food item for the issuance's derived profile, so
                ' participants with different profiles can contribute to one container entry.
                foodRuleForProfile = _foodRulesService.GetFoodRulesForProfile(derivedProfileId)

                ' Must run before the unit arithmetic below, which reads UnitsPerContainer,
                ' NutritionalEquivalent and foodRule from foodUnits.
                GetFoodRuleDetails(foodUnits, foodRuleForProfile)

                foodUnitParts.NutritionalEq = foodUnits.NutritionalEquivalent

                ' When the category is not bundled, BundledValue keeps whatever a merged entry
                ' already held.
                If _bundledCategoryNrs.ContainsKey(foodItem.CategoryNr) Then
                    foodUnits.BundledValue = _bundledCategoryNrs.Item(foodItem.CategoryNr)
                End If

                ' Reissued items add to IssuedUnits, and all others add to NewlyAddedUnits. The
                ' part row stores only this item's units and zeroes the other field. Category 19
                ' skips the nutritional equivalent. For example, 3 containers × 12 units gives 36
                ' for category 19, but 3 × 12 × 1.5 gives 54 elsewhere.
                If EBT.ReissuedIn Then
                    If foodItem.CategoryNr = 19 Then
                        foodUnits.IssuedUnits += foodItem.ItemQuantityDecimal * foodUnits.UnitsPerContainer
                        foodUnitParts.unitsIssued = foodItem.ItemQuantityDecimal * foodUnits.UnitsPerContainer
                    Else
                        foodUnits.IssuedUnits += foodItem.ItemQuantityDecimal * foodUnits.UnitsPerContainer * foodUnits.NutritionalEquivalent
                        foodUnitParts.unitsIssued = foodItem.ItemQuantityDecimal * foodUnits.UnitsPerContainer * foodUnits.NutritionalEquivalent
                    End If
                    foodUnitParts.newUnits = 0
                Else
                    If foodItem.CategoryNr = 19 Then
                        foodUnits.NewlyAddedUnits += foodItem.ItemQuantityDecimal * foodUnits.UnitsPerContainer
                        foodUnitParts.newUnits = foodItem.ItemQuantityDecimal * foodUnits.UnitsPerContainer
                    Else
                        foodUnits.NewlyAddedUnits += foodItem.ItemQuantityDecimal * foodUnits.UnitsPerContainer * foodUnits.NutritionalEquivalent
                        foodUnitParts.newUnits = foodItem.ItemQuantityDecimal * foodUnits.UnitsPerContainer * foodUnits.NutritionalEquivalent
                    End If
                    foodUnitParts.unitsIssued = 0
                End If

                ' Maximums, rule lists and the in-block PartData add happen only when a food rule
                ' was found and the participant exists. Otherwise only the guarded add after this
                ' block records the part row.
                If foodUnits.foodRule IsNot Nothing Then
                    'Add max qty for food item rule 
                    Dim foodRuleMaxval = GetFoodMaxQty(foodItem.ContainerID, foodRuleForProfile)
                    Dim part = CurrentBenefitFamily.CurrentParticipants.Where(Function(pt) pt.Part_ID = partId).FirstOrDefault

                    If part IsNot Nothing Then

                        foodUnitParts.age = part.AgeInMonths
                        Dim pType = part.CurrentParticipantType

                        Dim CutOffDate As Date

                        'Set issue date range
                        AdjustUseDates(FoodIssuanceCycle.Trim().ToLower(), FDTU.Date, CutOffDate, True)

                        ' For partially breastfed infants receiving infant formula, the allowance
                        ' becomes the smaller of the rule maximum and the formula maximum from the
                        ' service.
                        If pType IsNot Nothing AndAlso pType.ParticipantTypeCD.Trim = "I" AndAlso part.GetBFLevel(FDTU.Date, CutOffDate.Date) = "PART" AndAlso IsFoodInfantFormula(foodUnits.ContainerId) Then

                            Dim maxUnitDefault = 0D

                            'Set default value
                            If IsEqual(EBT.ProrationCd, "F") Then
                                maxUnitDefault = foodRuleMaxval.Item("F") * foodUnits.UnitsPerContainer * foodUnits.NutritionalEquivalent
                            ElseIf IsEqual(EBT.ProrationCd, "2") Then
                                maxUnitDefault = foodRuleMaxval.Item("2") * foodUnits.UnitsPerContainer * foodUnits.NutritionalEquivalent
                            ElseIf IsEqual(EBT.ProrationCd, "1") Then
                                maxUnitDefault = foodRuleMaxval.Item("1") * foodUnits.UnitsPerContainer * foodUnits.NutritionalEquivalent
                            End If

                            ' unitsIssued is zero here for items that are not reissued, because
                            ' the branch above cleared it.
                            Dim foodRulesMaxConstraintNr = _foodRulesService.GetFormulaMaxForBFType(foodUnitParts.age, foodUnits.FormulaTypeCd, foodUnitParts.unitsIssued)

                            ' The service value is scaled by proration and rounded. For example,
                            ' 870 becomes 580 for code "2" and 290 for code "1". Math.Round
                            ' defaults to banker's rounding at .5, and the Short conversion throws
                            ' above 32767.
                            Select Case EBT.ProrationCd
                                Case "2"
                                    foodRulesMaxConstraintNr = CType(Math.Round(foodRulesMaxConstraintNr * 2 / 3), Short)
                                Case "1"
                                    foodRulesMaxConstraintNr = CType(Math.Round(foodRulesMaxConstraintNr / 3), Short)
                            End Select

                            ' On a tie, the rule-based default wins. maxForBundle starts at zero
                            ' because foodUnitParts is new for each item.
                            If foodRulesMaxConstraintNr < maxUnitDefault Then
                                foodUnits.MaxFRAllowance = foodRulesMaxConstraintNr
                                foodUnitParts.maxForBundle += foodRulesMaxConstraintNr
                                foodUnitParts.maxForFood = foodRulesMaxConstraintNr
                            Else
                                foodUnits.MaxFRAllowance = maxUnitDefault
                                foodUnitParts.maxForBundle += maxUnitDefault
                                foodUnitParts.maxForFood = maxUnitDefault
                            End If

                        Else

                            ' An unrecognised ProrationCd leaves MaxFRAllowance unchanged. On a
                            ' merged entry it therefore keeps the previous participant's value.
                            If IsEqual(EBT.ProrationCd, "F") Then
                                foodUnits.MaxFRAllowance = foodRuleMaxval.Item("F") * foodUnits.UnitsPerContainer * foodUnits.NutritionalEquivalent
                            ElseIf IsEqual(EBT.ProrationCd, "2") Then
                                foodUnits.MaxFRAllowance = foodRuleMaxval.Item("2") * foodUnits.UnitsPerContainer * foodUnits.NutritionalEquivalent
                            ElseIf IsEqual(EBT.ProrationCd, "1") Then
                                foodUnits.MaxFRAllowance = foodRuleMaxval.Item("1") * foodUnits.UnitsPerContainer * foodUnits.NutritionalEquivalent
                            End If

                            foodUnitParts.maxForFood = foodUnits.MaxFRAllowance
                            ' The bundle maximum comes from GetBundleMaxValue instead of this
                            ' food's own maximum, so maxForFood and maxForBundle can differ.
                            foodUnitParts.maxForBundle = GetBundleMaxValue(foodUnits, foodRuleForProfile, EBT.ProrationCd)

                        End If

                        ' Extra formula allowance applies only to profiles whose age range lies
                        ' within 6–12 months inclusive. Any other formula profile only gets
                        ' isFormula set.
                        If IsFoodInfantFormula(foodUnits.ContainerId) Then

                            Dim prof = _foodRulesService.GetParticipantProfile(derivedProfileId)

                            foodUnitParts.isFormula = True

                            If prof.MinAgeMoNr.HasValue AndAlso prof.MinAgeMoNr.Value >= 6 AndAlso prof.MaxAgeMoNr.HasValue AndAlso prof.MaxAgeMoNr.Value <= 12 Then

                                ' GetNewRx receives a clone, so the issuance being aggregated is
                                ' not changed by the prescription check. Only whether the
                                ' resulting package is all formula is used here.
                                Dim ebti = EBT.CloneMe
                                Dim rxUnitsAdded As Boolean

                                'Start adjusted changes
                                Dim isAllFormulaNewRx = GetNewRx(Nothing, part, FDTU, CutOffDate, rxUnitsAdded, ebti) _
                                .PkgIsAllFormula()
                                'End adjusted changes

                                If isAllFormulaNewRx AndAlso prof.SpecialDietIn Then

                                    ' The extra ounces are scaled like the rule maximums. For
                                    ' example, an extra of 30 adds 20 for code "2", 10 for code
                                    ' "1", and 30 for "F" or any other code. Any BFLevelCd other
                                    ' than PART or NONE adds nothing, but still sets the flags
                                    ' below.
                                    Select Case prof.BFLevelCd.Trim()
                                        Case "PART"
                                            Select Case EBT.ProrationCd
                                                Case "2"
                                                    foodUnits.MaxFRAllowance += InfantExtraOuncesFormulaPartBF * 2D / 3D
                                                    foodUnitParts.maxForBundle += InfantExtraOuncesFormulaPartBF * 2D / 3D

                                                Case "1"
                                                    foodUnits.MaxFRAllowance += InfantExtraOuncesFormulaPartBF / 3D
                                                    foodUnitParts.maxForBundle += InfantExtraOuncesFormulaPartBF / 3D
                                                Case Else
                                                    foodUnits.MaxFRAllowance += InfantExtraOuncesFormulaPartBF
                                                    foodUnitParts.maxForBundle += InfantExtraOuncesFormulaPartBF
                                            End Select
                                        Case "NONE"
                                            Select Case EBT.ProrationCd
                                                Case "2"
                                                    foodUnits.MaxFRAllowance += InfantExtraOuncesFormulaNoBF * 2D / 3D
                                                    foodUnitParts.maxForBundle += InfantExtraOuncesFormulaNoBF * 2D / 3D

                                                Case "1"
                                                    foodUnits.MaxFRAllowance += InfantExtraOuncesFormulaNoBF / 3D
                                                    foodUnitParts.maxForBundle += InfantExtraOuncesFormulaNoBF / 3D
                                                Case Else
                                                    foodUnits.MaxFRAllowance += InfantExtraOuncesFormulaNoBF
                                                    foodUnitParts.maxForBundle += InfantExtraOuncesFormulaNoBF
                                            End Select
                                    End Select

                                    ' These flags are set only on this path. On every other path
                                    ' they keep their defaults.
                                    foodUnitParts.formulaOnly = True
                                    foodUnitParts.specialDiet = True

                                Else

                                    foodUnitParts.formulaOnly = False
                                    foodUnitParts.specialDiet = False

                                End If

                            Else
                                'NO max increase exists (below 6 mos or over 12 mos)

                            End If

                        Else
                            'Not infant formula
                        End If


                        ' Re-synchronised because the extra ounces may have raised MaxFRAllowance
                        ' after maxForFood was first set.
                        foodUnitParts.maxForFood = foodUnits.MaxFRAllowance

                        ' A freshly created entry is not yet in the list, so this finds nothing
                        ' and its total is seeded. A merged entry adds only while its total is
                        ' still zero. For example, two infants with 870 each leave
                        ' TotalMaxFRAllowance at 870, not 1740.
                        Dim existingFoodUnits = (From item In _newFoodUnitsListV4
                                        Where item.ContainerId = foodUnits.ContainerId
                                        Select item).FirstOrDefault

                        If existingFoodUnits Is Nothing OrElse foodUnits.TotalMaxFRAllowance = 0 Then

                            foodUnits.TotalMaxFRAllowance += foodUnits.MaxFRAllowance

                        End If

                        foodUnits.PartData.Add(foodUnitParts)
                        ' Rules are deduplicated per container entry, so repeated participants or
                        ' items do not add the same rule twice.
                        Dim relevantRules = GetFoodRulesForFood(foodUnits, foodRuleForProfile)
                        For Each rule In relevantRules
                            If Not foodUnits.relevantFoodRules.Contains(rule) Then
                                foodUnits.relevantFoodRules.Add(rule)
                            End If
                        Next

                    End If

                End If

                If Not foodUnits.PartData.Contains(foodUnitParts) Then
                    foodUnits.PartData.Add(foodUnitParts)
                End If

                ' Only new entries are appended. PartId records the first issuance that created
                ' the container entry.
                If fUnitsAddedAlreadyInFU Then
                    foodUnits.PartId = EBT.Part_ID
                    _newFoodUnitsListV4.Add(foodUnits)
                End If
            Next
        Next

        ' Step 4 builds the old-unit aggregation from full-proration issuances. It runs only when
        ' a creation date was found.
        If Not IsNothing(effectiveReturnedIssuanceList) Then
            'Step 4: Process Food based on type/category & update Food Units
            For Each returnEBTIssuance In effectiveReturnedIssuanceList

                Dim returnDerivedProfileId = returnEBTIssuance.DerivedProfileID
                Dim returnProfile As cPProfileReadOnly
                returnProfile = _foodRulesService.GetParticipantProfile(returnDerivedProfileId)
                Dim returnPartId = returnEBTIssuance.Part_ID.Value
                Dim part = CurrentBenefitFamily.CurrentParticipants.Where(Function(p) p.Part_ID = returnPartId).FirstOrDefault

                'Adjust DQ flag if available
                Dim formulaOnly As Boolean = True
                ' formulaOnly stays True unless some item's category is neither formula nor
                ' medical food. An issuance with no items also leaves it True.
                For Each item In returnEBTIssuance.FoodItems
                    If Not IsCategoryFormulaOrMedicalFood(item.CategoryNr) Then
                        formulaOnly = False
                        Exit For
                    End If
                Next

                For Each foodItem As FIFoodQty In returnEBTIssuance.FoodItems
                    Dim foodRuleForProfile As ClientList(Of cFoodRuleForProfile)
                    Dim foodUnits = New FoodUnitsV4
                    Dim foodUnitsAddedAlready As Boolean = True
                    foodUnits.relevantFoodRules = New ClientList(Of cFRProdReadOnly)
                    Dim containerID = foodItem.ContainerID

                    ' Uses the same merge-by-container pattern as the new units, but against
                    ' _oldFoodUnitsListV4.
                    If _oldFoodUnitsListV4.Count > 0 Then

                        Dim FU = (From item In _oldFoodUnitsListV4
                                  Where item.ContainerId = containerID
                                  Select item).FirstOrDefault

                        If FU IsNot Nothing Then
                            foodUnits = FU
                            foodUnitsAddedAlready = False
                        End If

                        'No data to aggregate
                    End If

                    'Add Food Unit details
                    foodUnits.CategoryNr = foodItem.CategoryNr
                    foodUnits.SubCategoryNr = foodItem.SubCategoryNr
                    foodUnits.ContainerId = foodItem.ContainerID
                    foodUnits.ProrationCd = returnEBTIssuance.ProrationCd
                    foodUnits.IssuedQty += foodItem.ItemQuantityDecimal

                    Dim foodUnitPartData = New FoodUnitPartData
                    foodUnitPartData.partId = returnPartId
                    foodUnitPartData.isFormula = False
                    ' specialDiet comes straight from the profile here, with no age or all-formula
                    ' check like the new-unit path applies.
                    foodUnitPartData.specialDiet = returnProfile.SpecialDietIn
                    foodUnitPartData.formulaOnly = formulaOnly

                    foodRuleForProfile = _foodRulesService.GetFoodRulesForProfile(returnDerivedProfileId)
                    GetFoodRuleDetails(foodUnits, foodRuleForProfile)

                    'Populate Food Unit Asms
                    foodUnitPartData.NutritionalEq = foodUnits.NutritionalEquivalent
                    ' There is no reissued/new split on this path; every returned-issuance item
                    ' counts as issued units.
                    If foodUnits.CategoryNr = 19 Then
                        foodUnits.IssuedUnits += foodItem.ItemQuantityDecimal * foodUnits.UnitsPerContainer
                    Else
                        foodUnits.IssuedUnits += foodItem.ItemQuantityDecimal * foodUnits.UnitsPerContainer * foodUnits.NutritionalEquivalent
                    End If

                    If _bundledCategoryNrs.ContainsKey(foodItem.CategoryNr) Then
                        foodUnits.BundledValue = _bundledCategoryNrs.Item(foodItem.CategoryNr)
                    End If
                    'Populate Food Unit Part Asms
                    If foodUnits.CategoryNr = 19 Then
                        foodUnitPartData.unitsIssued = foodItem.ItemQuantityDecimal * foodUnits.UnitsPerContainer
                    Else
                        foodUnitPartData.unitsIssued = foodItem.ItemQuantityDecimal * foodUnits.UnitsPerContainer * foodUnits.NutritionalEquivalent
                    End If


                    ' The allowance comes directly from the rule's constraint fields for the
                    ' proration code, with no units-per-container factor. Any other code leaves
                    ' the previous value.
                    If foodUnits.foodRule IsNot Nothing Then

                        'Add max qty for food item rule 
                        If returnEBTIssuance.ProrationCd.IsEqual("F") Then
                            foodUnits.MaxFRAllowance = foodUnits.foodRule.MaxConstraintNr
                        ElseIf returnEBTIssuance.ProrationCd.IsEqual("2") Then
                            foodUnits.MaxFRAllowance = foodUnits.foodRule.Partial2ConstraintNr
                        ElseIf returnEBTIssuance.ProrationCd.IsEqual("1") Then
                            foodUnits.MaxFRAllowance = foodUnits.foodRule.Partial1ConstraintNr
                        End If

                        foodUnitPartData.maxForFood = foodUnits.MaxFRAllowance

                        ' Only formula foods get the infant cap. It lowers the part row's
                        ' maxForFood, but not foodUnits.MaxFRAllowance.
                        If Not String.IsNullOrWhiteSpace(foodUnits.FormulaTypeCd) Then
                            If part Is Nothing Then

                                'This block of code is not used. Part object is always available
                            Else

                                Dim pType As cParticipantType = part.CurrentParticipantType

                                If pType IsNot Nothing AndAlso pType.ParticipantTypeCD.Trim = "I" Then

                                    foodUnitPartData.age = part.AgeInMonths

                                    ' Passes the container's running IssuedUnits, rounded to
                                    ' Short, so values above 32767 throw.
                                    Dim maxFormulaQty As Short = _foodRulesService.GetFormulaMaxForBFType(foodUnitPartData.age, foodUnits.FormulaTypeCd, CType(foodUnits.IssuedUnits, Short))
                                    If maxFormulaQty < foodUnitPartData.maxForFood Then
                                        foodUnitPartData.maxForFood = maxFormulaQty
                                    End If

                                End If

                            End If

                            foodUnitPartData.isFormula = True
                        End If

                        ' As in the new-unit path, the total is seeded once per container.
                        ' NumberOfParts increases only when the total is seeded, and the Catch
                        ' path repeats the same update if the lookup throws.
                        Try
                            ' TotalMaxFRAllowance should only be set once for formula
                            Dim FU = (From item In _oldFoodUnitsListV4
                                      Where item.ContainerId = containerID
                                      Select item).FirstOrDefault

                            If FU Is Nothing OrElse foodUnits.TotalMaxFRAllowance = 0 Then

                                foodUnits.TotalMaxFRAllowance += foodUnits.MaxFRAllowance
                                foodUnits.NumberOfParts += 1

                            End If

                        Catch ex As Exception
                            foodUnits.TotalMaxFRAllowance += foodUnits.MaxFRAllowance
                            foodUnits.NumberOfParts += 1
                        End Try

                        foodUnits.PartData.Add(foodUnitPartData)

                        'Add relevant food rules
                        Dim relevantRules = GetFoodRulesForFood(foodUnits, foodRuleForProfile)
                        For Each rule In relevantRules
                            If Not foodUnits.relevantFoodRules.Contains(rule) Then foodUnits.relevantFoodRules.Add(rule)
                        Next

                    End If

                    ' New containers are appended with the participant of the first returned
                    ' issuance that created them.
                    If foodUnitsAddedAlready Then
                        foodUnits.PartId = returnPartId
                        _oldFoodUnitsListV4.Add(foodUnits)
                    End If

                Next

            Next
        End If

        ' Step 5 attaches returned formula quantities to the old-unit entries, matching returned
        ' rows to their issuance through ParentEBTIssuanceID.
        If Not IsNothing(effectiveReturnedIssuanceList) Then
            'Step 5: Update Returned Units 
            For Each returnEBTIssuance In effectiveReturnedIssuanceList

                Dim returnReturnedFood As IEnumerable(Of cReturnedFormula) = Nothing
                Dim returnPartId = returnEBTIssuance.Part_ID.Value

                If effectiveReturnedFormulaList IsNot Nothing AndAlso effectiveReturnedFormulaList.Count > 0 Then
                    ' This query is deferred. Count and each Sum below enumerate it again over the
                    ' materialised returned-formula list.
                    returnReturnedFood = (From item In effectiveReturnedFormulaList
                                          Where item.ParentEBTIssuanceID = returnEBTIssuance.ebtIssuanceId
                                          Select item)
                End If


                If returnReturnedFood IsNot Nothing AndAlso returnReturnedFood.Count > 0 Then
                    ' Cleared and refilled for each issuance that has returns, so after the loop
                    ' it holds only the last such issuance's rows.
                    _returnedFood.Clear()
                    For Each item In returnReturnedFood
                        _returnedFood.Add(item)
                    Next

                    For Each containerNum In returnEBTIssuance.FoodItems
                        Dim returnContainerID = containerNum.ContainerID
                        'Find unit prior to new foods added for Returned food
                        Dim oldFoodUnits4 As FoodUnitsV4 = (From item As FoodUnits In _oldFoodUnitsListV4
                                                            Where item.ContainerId = returnContainerID
                                                            Select item).FirstOrDefault

                        ' Containers that Step 4 never aggregated are skipped, along with their
                        ' returned quantities.
                        If oldFoodUnits4 IsNot Nothing Then

                            For Each foodUnitPartData In oldFoodUnits4.PartData
                                If foodUnitPartData.partId = returnPartId Then
                                    ' The assignment replaces any earlier value. The sum filters
                                    ' by participant only, not by container, so every matching
                                    ' container row gets the participant's total. For example,
                                    ' rows of 10 and 6 give 16.
                                    foodUnitPartData.unitsReturned = (From item In returnReturnedFood
                                                                      Where item.RPartId = foodUnitPartData.partId
                                                                      Select item).Sum(Function(item) item.ReturnedFormulaQty)
                                End If
                            Next

                            ' CShort rounds the decimal sum, and += accumulates across every food
                            ' item and issuance that reaches this entry.
                            oldFoodUnits4.ReturnedUnits += CShort((From item In returnReturnedFood
                                                                   Where item.RPartId = returnEBTIssuance.Part_ID
                                                                   Select item).Sum(Function(item) item.ReturnedFormulaQty))
                        End If
                    Next


                End If
            Next
        End If

    End Sub


#End Region
End Class
