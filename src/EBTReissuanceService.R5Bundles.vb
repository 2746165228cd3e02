' Recomputes a bundle's or subcategory's food quantities after a participant changes following
' issuance, and writes the results to the benefit data and to the list of card rows. The old and
' new food unit lists held by the class are filtered to the requested bundle or category number.
' Every participant found in them gets a ParticipantForReissue holding "old" formulas from the
' prior issuance and "new" formulas from the redefinition. Past usage is then split across
' participants, and new eligibility is worked out per participant. That eligibility is trimmed to
' the per-participant cap and, for bundles, to the bundle total. Last, each new item becomes a
' rounded card quantity, and any item that comes out at zero or below is reported back as an error
' item code.
Imports TALMEBEX.EBTReissuanceService.Interface.BusinessEntities
Imports TALMEBEX.EBTReissuanceService.Interface.Services
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports EDISDataDefinitions
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom

Partial Public Class EBTReissuanceService
    Implements IEBTReissuanceService, IDisposable

    ''' <summary>
    ''' Update Old bundle and each category when the participant is created after issuance
    ''' </summary>
    ''' <param name="NewBene">Redefined Bene with new participant details</param>
    ''' <param name="deletedItems">Units deleted list</param>
    ''' <param name="newCardWork">FI updates card info</param>
    ''' <returns>Error strings, if any, to be shown on the Balancing grid</returns>
    ''' <remarks></remarks> 
    Private Function UpdateR5Bundles(ByRef NewBene As BenefitsData, ByVal fdtu As Date, ByVal ldtu As Date, ByVal bundleOrCategoryVal As Integer, ByVal IsBundle As Boolean, ByVal deletedItems As ClientList(Of FoodUnitsV4), ByRef newCardWork As ClientList(Of FIFoodQty)) As List(Of String)
        Dim details As IEnumerable(Of FoodUnitsV4) 'all food units within a bundle of a new participant
        Dim newlyAdded As IEnumerable(Of FoodUnitsV4) '"Real" Newly added items
        ' Keyed by container ID. Dictionary.Add throws if two old units in the selection share a
        ' container ID and both have issued equal to used.
        Dim fullyUsedContainers As New Dictionary(Of Guid, Decimal) 'Guid is the Container ID, Decimal is Issued units in the container, These Issued units are used for the getting fewer units when participant initially issued the Category
        'Initialize the List just incase it hasn't been done yet
        If _oldFoodUnitsListV4 Is Nothing Then
            _oldFoodUnitsListV4 = New ClientList(Of FoodUnitsV4)()
        End If
        If _newFoodUnitsListV4 Is Nothing Then
            _newFoodUnitsListV4 = New ClientList(Of FoodUnitsV4)()
        End If

        'Get new food units data
        If IsBundle = True Then 'For bundles
            ' details and newlyAdded are deferred LINQ queries, so each For Each or Count runs the
            ' filter again. FoodUnitsV4 is a reference type (it is tested with Is Nothing), so
            ' edits made through these queries, such as EligibleUnits or MaxFRAllowance, land in
            ' the underlying lists.
            details = (From f In _oldFoodUnitsListV4 Where f.BundleNr = bundleOrCategoryVal Select f)
            newlyAdded = (From f In _newFoodUnitsListV4 Where f.BundleNr = bundleOrCategoryVal Select f)
        Else  'For Subcategories
            details = (From f In _oldFoodUnitsListV4 Where f.CategoryNr = bundleOrCategoryVal Select f)
            newlyAdded = (From f In _newFoodUnitsListV4 Where f.CategoryNr = bundleOrCategoryVal Select f)
        End If
        Dim errorList As New List(Of String)

        Dim bundleAllocated As Decimal = 0 ' Calculates total allocated for a category or bundle
        ' When no new item matches the bundle or category, nothing below runs and an empty error
        ' list is returned.
        If Not newlyAdded Is Nothing AndAlso newlyAdded.Count > 0 Then
            Dim participantsForReissue = New List(Of ParticipantForReissue)

            Dim p As ParticipantForReissue
            p = Nothing
            If Not details Is Nothing Then
                For Each pt In details
                    For Each pf In pt.PartData
                        ' Find-or-create by participant ID, so a participant appearing in several
                        ' food units shares one ParticipantForReissue and collects one formula per
                        ' PartData entry.
                        p = (From prt In participantsForReissue
                            Where prt.ID = pf.partId
                            Select prt).FirstOrDefault

                        If p Is Nothing Then
                            p = New ParticipantForReissue
                            p.ID = pf.partId
                            participantsForReissue.Add(p)

                        End If
                        'Add old food units to the p object
                        Dim formula As New ParticipantFormula
                        formula.CategoryNr = pt.CategoryNr
                        formula.SubCategoryNr = pt.SubCategoryNr
                        formula.ContainerID = pt.ContainerId
                        formula.ReturnedUnits = 0
                        formula.IssuedUnits = pf.unitsIssued
                        formula.TotalPurchasedUnits = pt.UsedUnits
                        formula.MaxAllowableUnits = pf.maxForFood
                        formula.NutritionalEq = pf.NutritionalEq
                        formula.pctOfIssuance = 1
                        formula.UnitsUsed = 0
                        p.partFormsOld.Add(formula)
                    Next
                Next
            End If
            'Add new units to the p object i.e. participantsForReissue list
            'If there are units deleted update the participantsForReissue list
            For Each pt In newlyAdded
                Dim match As Boolean = False
                ' A new item whose ContainerId matches any deleted item adds no new formulas, so a
                ' participant holding only such items ends up with no entries in partFormsNew.
                For Each delItem In deletedItems
                    If delItem.ContainerId = pt.ContainerId Then
                        match = True
                        Exit For
                    End If
                Next
                If match = False Then
                    For Each pf In pt.PartData
                        p = (From prt In participantsForReissue
                            Where prt.ID = pf.partId
                            Select prt).FirstOrDefault

                        If p Is Nothing Then
                            p = New ParticipantForReissue
                            p.ID = pf.partId
                            participantsForReissue.Add(p)

                        End If
                        'Add new food units to the p object
                        Dim formula As New ParticipantFormula
                        formula.CategoryNr = pt.CategoryNr
                        formula.SubCategoryNr = pt.SubCategoryNr
                        formula.ContainerID = pt.ContainerId
                        formula.ReturnedUnits = 0
                        formula.IssuedUnits = pf.unitsIssued
                        formula.TotalPurchasedUnits = pt.UsedUnits
                        formula.MaxAllowableUnits = pf.maxForFood
                        formula.NutritionalEq = pf.NutritionalEq

                        formula.pctOfIssuance = 1
                        formula.UnitsUsed = 0
                        ' Only new formulas carry maxForBundle and NewUnits; maxForBundle is read
                        ' from the first new formula as the participant's cap.
                        formula.maxForBundle = pf.maxForBundle
                        formula.NewUnits = pf.newUnits

                        p.partFormsNew.Add(formula)
                    Next
                End If
            Next

            ' Adds one cap per participant that has new formulas; for example, caps of 10 and 6
            ' give bundleAllocated 16. The value is used only by the bundle delta correction.
            For Each ptf In participantsForReissue
                If Not ptf.partFormsNew Is Nothing AndAlso ptf.partFormsNew.Count > 0 Then
                    bundleAllocated = bundleAllocated + ptf.partFormsNew(0).maxForBundle
                End If
            Next

            'this is done so that we can reset IssuedUnits for all participants
            For Each foodUnit In details
                Dim total As Decimal = foodUnit.UsedUnits
                Dim totalIssuedUnits As Decimal = foodUnit.IssuedUnits

                'The issued units are all used
                If totalIssuedUnits = total Then
                    fullyUsedContainers.Add(foodUnit.ContainerId, totalIssuedUnits) 'holds the total issued units
                End If
                ' When several participants share a food unit, its used units are split in
                ' proportion to each participant's share of the issued units.
                If foodUnit.PartData.Count > 1 Then
                    'Multiple participants with same food item in the food unit of bundle
                    'so get their issued units and do computation
                    Dim FruQty As Decimal
                    Dim fruFence As Boolean = True
                    Dim largestIssuedPartId As Guid
                    Dim kv As New Dictionary(Of Guid, Double)

                    For Each ptf In participantsForReissue
                        If Not (ptf.partFormsOld Is Nothing) AndAlso ptf.partFormsOld.Count > 0 Then
                            For Each formula In ptf.partFormsOld
                                If formula.ContainerID = foodUnit.ContainerId Then
                                    If foodUnit.UsedUnits > 0 Then
                                        ' Worked example: participants issued 6 and 2 of 8, with 4
                                        ' used, NE 1 and UPC 1, get shares 0.75 and 0.25. The
                                        ' first share is 3 containers before IssuanceRounding, and
                                        ' multiplying back by NE and UPC turns the rounded
                                        ' containers into units.
                                        formula.pctOfIssuance = formula.IssuedUnits / totalIssuedUnits
                                        ' Cross join of the matching container with all products,
                                        ' filtered to the product whose ID equals the container's
                                        ' Prod_ID. FirstOrDefault yields Nothing for the code when
                                        ' no product matches.
                                        Dim pcList = From prodContainer In ProductContainers
                                                     Where prodContainer.ID = formula.ContainerID
                                                     From product In AllProducts
                                                     Select prodContainer, product
                                        Dim decimalBasedOn As String = (From f In pcList Where f.product.ID = f.prodContainer.Prod_ID Select f.product.DecimalBasedIssuanceCd).FirstOrDefault
                                        FruQty = IssuanceRounding(((formula.pctOfIssuance * total / foodUnit.NutritionalEquivalent) / foodUnit.UnitsPerContainer), decimalBasedOn)
                                        formula.UnitsUsed = FruQty * foodUnit.NutritionalEquivalent * foodUnit.UnitsPerContainer
                                        If formula.UnitsUsed > 0 Then
                                            fruFence = False
                                        End If
                                        'Keep the participant with the most issued units
                                        If kv.Count = 0 Then
                                            kv.Add(ptf.ID, formula.IssuedUnits)

                                        Else
                                            Dim skv As KeyValuePair(Of Guid, Double) = kv.First
                                            Dim Key = skv.Key
                                            If kv.Item(Key) < formula.IssuedUnits Then
                                                kv.Clear()
                                                kv.Add(ptf.ID, formula.IssuedUnits)
                                            End If
                                        End If

                                    Else
                                        formula.pctOfIssuance = 1
                                        formula.UnitsUsed = 0
                                    End If
                                End If
                            Next
                        End If
                    Next

                    ' fruFence stays True when every rounded share came out at zero; the whole
                    ' used amount is then charged to the largest issuer, so recorded usage is not
                    ' lost to rounding.
                    If fruFence = True AndAlso foodUnit.UsedUnits > 0 Then
                        'Assign the used units to the participant with the most issued units
                        For Each ptf In participantsForReissue
                            largestIssuedPartId = kv.First.Key
                            If ptf.ID = largestIssuedPartId Then
                                For Each smallResultFormula In ptf.partFormsOld
                                    If smallResultFormula.ContainerID = foodUnit.ContainerId Then
                                        smallResultFormula.UnitsUsed = foodUnit.UsedUnits
                                        Exit For
                                    End If
                                Next
                            End If
                        Next
                    End If
                Else
                    'single participant in the food unit of bundle
                    For Each ptf In participantsForReissue
                        If Not (ptf.partFormsOld Is Nothing) AndAlso ptf.partFormsOld.Count > 0 Then
                            For Each formula In ptf.partFormsOld
                                If formula.ContainerID = foodUnit.ContainerId Then
                                    formula.pctOfIssuance = 1
                                    formula.UnitsUsed = foodUnit.UsedUnits 'updates "UnitsUsed",  this is later used to deduct when computing for additional issuance
                                End If
                            Next
                        End If
                    Next
                End If
            Next

            'Reset eligible units; fully used containers get no further allowance
            For Each newItem In newlyAdded
                ' EligibleUnits is zeroed here because the allocation pass below only adds to it
                ' with +=.
                newItem.EligibleUnits = 0
                ' The allowance is removed only when the container was fully used before and the
                ' new item issues the same amount that was recorded for it.
                If fullyUsedContainers.ContainsKey(newItem.ContainerId) AndAlso newItem.IssuedUnits = fullyUsedContainers(newItem.ContainerId) Then
                    newItem.MaxFRAllowance = 0
                    For Each ptf In participantsForReissue
                        If Not ptf.partFormsNew Is Nothing Then
                            For Each partF In ptf.partFormsNew
                                If partF.ContainerID = newItem.ContainerId Then
                                    partF.MaxAllowableUnits = 0
                                End If
                            Next
                        End If
                    Next
                End If
            Next

            'Assign issued units to the participants for each food item in a container
            For Each ptf In participantsForReissue
                If Not ptf.partFormsNew Is Nothing Then
                    ' foundInOld becomes True as soon as any new formula shares a container with
                    ' any old formula of this participant.
                    Dim foundInOld As Boolean = False
                    For Each newForm In ptf.partFormsNew
                        For Each oldForm In ptf.partFormsOld
                            If oldForm.ContainerID = newForm.ContainerID Then
                                foundInOld = True
                                Exit For
                            End If
                        Next
                        If foundInOld Then
                            Exit For
                        End If
                    Next

                    ' Three branches follow: exactly one old and one new formula on a shared
                    ' container; no old formula list at all; otherwise the general case. In each
                    ' branch, only new formulas with NewUnits of zero or less add eligibility.
                    If Not ptf.partFormsOld Is Nothing AndAlso ptf.partFormsOld.Count = 1 AndAlso ptf.partFormsNew.Count = 1 AndAlso foundInOld Then
                        For Each partF In ptf.partFormsNew
                            If partF.NewUnits <= 0 Then
                                For Each oldF In ptf.partFormsOld
                                    If partF.ContainerID = oldF.ContainerID Then
                                        Dim oldUnit = (From fUnit In details
                                                       Where fUnit.ContainerId = oldF.ContainerID
                                                       Select fUnit).FirstOrDefault
                                        Dim newUnit = (From fUnit In newlyAdded
                                                       Where fUnit.ContainerId = partF.ContainerID
                                                       Select fUnit).FirstOrDefault
                                        If Not oldUnit Is Nothing AndAlso Not newUnit Is Nothing Then
                                            ' The allowance is the smaller of issued and maximum;
                                            ' for example, issued 5 with maximum 4 gives 4.
                                            newUnit.MaxFRAllowance = CDec(IIf(partF.IssuedUnits > partF.MaxAllowableUnits, partF.MaxAllowableUnits, partF.IssuedUnits))
                                            ' Bundles, or categories with several new items, have
                                            ' their formula truncated against prior usage by
                                            ' ComputeTruncatedFormulaUnits. A lone category item
                                            ' gets the plain remainder, for example allowance 4
                                            ' minus 1.5 used gives 2.5.
                                            If IsBundle = True OrElse newlyAdded.Count > 1 Then 'need to truncate the formula based on the Max Allowance. later compute the eligiblity
                                                partF.IssuedUnits = ComputeTruncatedFormulaUnits(newUnit.ContainerId, newUnit.NutritionalEquivalent, newUnit.UnitsPerContainer, newUnit.MaxFRAllowance, oldF.UnitsUsed, oldF.ReturnedUnits, oldF.pctOfIssuance, newUnit.CategoryNr)
                                                newUnit.EligibleUnits += partF.IssuedUnits
                                            Else
                                                newUnit.EligibleUnits += newUnit.MaxFRAllowance - oldF.UnitsUsed
                                                partF.IssuedUnits = newUnit.MaxFRAllowance - oldF.UnitsUsed
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    ElseIf ptf.partFormsOld Is Nothing Then
                        For Each partF In ptf.partFormsNew
                            Dim newUnit As FoodUnitsV4
                            If partF.NewUnits <= 0 Then
                                newUnit = (From fUnit In newlyAdded
                                           Where fUnit.ContainerId = partF.ContainerID
                                           Select fUnit).FirstOrDefault

                                If Not newUnit Is Nothing Then
                                    ' With no past formulas, the new item's full IssuedUnits
                                    ' becomes eligible.
                                    newUnit.EligibleUnits += newUnit.IssuedUnits
                                End If
                            End If
                        Next
                    ElseIf Not ptf.partFormsNew Is Nothing Then
                        ' totalPurchased sums ReturnedUnits, which every formula built in this
                        ' method starts at 0. totalPastIssues is reassigned per container below
                        ' before it is read.
                        Dim totalPastIssues As Decimal = ptf.partFormsOld.Sum(Function(item) item.UnitsUsed)
                        Dim totalPurchased As Decimal = ptf.partFormsOld.Sum(Function(item) item.ReturnedUnits)
                        Dim totalIssuedUnits As Decimal = ptf.partFormsNew.Sum(Function(item) item.IssuedUnits)
                        For Each partF In ptf.partFormsNew
                            Dim newUnit As FoodUnitsV4
                            Dim oldUnit As FoodUnitsV4
                            Dim pctPurchased As Decimal

                            If partF.NewUnits <= 0 Then
                                newUnit = (From fUnit In newlyAdded
                                           Where fUnit.ContainerId = partF.ContainerID
                                           Select fUnit).FirstOrDefault
                                oldUnit = (From fUnit In details
                                           Where fUnit.ContainerId = partF.ContainerID
                                           Select fUnit).FirstOrDefault
                                If Not newUnit Is Nothing Then
                                    ' Share of this item in the participant's new issuance: the
                                    ' food unit's IssuedUnits over the sum of the participant's
                                    ' new formula IssuedUnits, for example 6 of 8 gives 0.75.
                                    pctPurchased = (newUnit.IssuedUnits / totalIssuedUnits)
                                    Dim divider As Integer
                                    ' When the old unit exists, the last old formula for this
                                    ' container sets the past usage, and 0 when this participant
                                    ' has none.
                                    If Not oldUnit Is Nothing Then
                                        totalPastIssues = 0
                                        For Each formul In ptf.partFormsOld
                                            If newUnit.ContainerId = formul.ContainerID Then
                                                totalPastIssues = formul.UnitsUsed
                                            End If
                                        Next
                                    Else
                                        ' Without an old unit, usage is averaged over any matching
                                        ' old formulas. Setting divider to 1 avoids dividing by
                                        ' zero when none match, which leaves past usage at 0.
                                        totalPastIssues = ptf.partFormsOld.Where(Function(f) f.ContainerID = newUnit.ContainerId).Sum(Function(f) f.UnitsUsed)
                                        divider = (From f In ptf.partFormsOld Where f.ContainerID = newUnit.ContainerId).Count
                                        If divider = 0 Then
                                            divider = 1
                                        End If
                                        totalPastIssues = totalPastIssues / divider
                                    End If

                                    ' A negative net past usage grants the proportional share of
                                    ' the maximum, for example a maximum of 10 times 0.75 gives
                                    ' 7.5.
                                    If totalPastIssues - totalPurchased < 0 Then
                                        newUnit.EligibleUnits += partF.MaxAllowableUnits * pctPurchased
                                    ElseIf (IsBundle = True OrElse newlyAdded.Count > 1) Then
                                        ' With no past use and issued below the maximum, the
                                        ' issued units stand as eligible. Otherwise the formula is
                                        ' truncated with a share of 1, because the usage passed in
                                        ' is already this participant's.
                                        If totalPastIssues = 0 AndAlso partF.IssuedUnits < partF.MaxAllowableUnits Then
                                            newUnit.EligibleUnits += partF.IssuedUnits
                                        Else
                                            partF.IssuedUnits = ComputeTruncatedFormulaUnits(newUnit.ContainerId, partF.NutritionalEq, newUnit.UnitsPerContainer, partF.MaxAllowableUnits, totalPastIssues, totalPurchased, 1, newUnit.CategoryNr)
                                            newUnit.EligibleUnits += partF.IssuedUnits
                                        End If
                                    Else
                                        ' A lone category item gets the allowance left after past
                                        ' usage, and IssuedUnits is set to the same amount.
                                        newUnit.EligibleUnits += newUnit.MaxFRAllowance - totalPastIssues
                                        partF.IssuedUnits = newUnit.MaxFRAllowance - totalPastIssues
                                    End If
                                End If
                            End If
                        Next
                    End If

                    ' The per-participant cap comes from the first new formula's maxForBundle, and
                    ' stays 0 when there are none.
                    Dim totMaxAllowed = 0D
                    If Not ptf.partFormsNew Is Nothing AndAlso ptf.partFormsNew.Count > 0 Then
                        totMaxAllowed = ptf.partFormsNew(0).maxForBundle
                    End If
                    Dim totalIssued As Decimal = ptf.partFormsNew.Sum(Function(x) x.IssuedUnits)
                    Dim totalPast As Decimal = ptf.partFormsOld.Sum(Function(x) x.UnitsUsed)
                    'If total issued plus used is greater than the bundle allocation for the participant,
                    'take units away from the formula with the largest issuance
                    If totalIssued + totalPast > totMaxAllowed Then

                        '**** ---> Algorithm #2 <----*******
                        Dim largestIssuedUnits As Decimal = Decimal.MinValue
                        Dim largestPartForm As ParticipantFormula = Nothing
                        Dim decimalBasedOn As String = String.Empty
                        Dim fu As FoodUnitsV4 = Nothing
                        For Each partForm In ptf.partFormsNew
                            If partForm.IssuedUnits > largestIssuedUnits Then
                                largestIssuedUnits = partForm.IssuedUnits
                                largestPartForm = partForm
                            End If

                        Next
                        'Get the food unit for Delta correction usage accounting Qty later

                        If Not largestPartForm Is Nothing Then
                            For Each foodUnit In newlyAdded
                                If foodUnit.ContainerId = largestPartForm.ContainerID Then
                                    fu = foodUnit
                                    Exit For
                                End If
                            Next
                            Dim pcList = From prodContainer In ProductContainers
                                         Where prodContainer.ID = largestPartForm.ContainerID
                                         From product In AllProducts
                                         Select prodContainer, product
                            decimalBasedOn = (From f In pcList Where f.product.ID = f.prodContainer.Prod_ID Select f.product.DecimalBasedIssuanceCd).FirstOrDefault

                            Dim theDeltaSmallest As Decimal = GetSmallestQuantity(decimalBasedOn)

                            ' Each pass removes one smallest issuable step converted to units. For
                            ' example, a step of 0.5 with NE 1 and UPC 2 removes 1 unit, so issued
                            ' 9, past 3 and cap 10 take two passes. totalPast never changes, and
                            ' the loop also stops once the largest formula reaches zero, so the
                            ' total can end above the cap. A final step can take IssuedUnits below
                            ' zero.
                            While (totalIssued + totalPast > totMaxAllowed) AndAlso largestPartForm.IssuedUnits > 0

                                Dim DeltaUnits As Decimal 'Amount of Units needing to be removed

                                DeltaUnits = theDeltaSmallest * fu.NutritionalEquivalent * fu.UnitsPerContainer
                                largestPartForm.IssuedUnits = largestPartForm.IssuedUnits - DeltaUnits
                                fu.EligibleUnits = fu.EligibleUnits - DeltaUnits
                                totalIssued = ptf.partFormsNew.Sum(Function(x) x.IssuedUnits)
                            End While
                        End If
                    End If
                End If
            Next

            If IsBundle Then
                '**** --> DELTA CORRECTION <-- ****
                ' New items do not include currently deleted items (if applicable), so remove those from list
                Dim details2 As New ClientList(Of FoodUnitsV4)
                For Each FoodUnit In newlyAdded
                    If Not deletedItems.Contains(FoodUnit) Then
                        details2.Add(FoodUnit)
                    End If
                Next

                ' After removing deleted item, determine the total number of eligible (issued) units
                Dim tmTotalEligibleUnits As Double = Convert.ToDouble(details2.Sum(Function(x) x.EligibleUnits))
                ' determine total number of used units
                Dim tmTotalUsedUnits As Double = Convert.ToDouble(details.Sum(Function(x) x.UsedUnits))
                ' total allocated to the participant(s)
                Dim tmTotalAvailableUnits As Double = Convert.ToDouble(bundleAllocated)
                ' Rounding to five decimals keeps Decimal-to-Double conversion noise from tripping
                ' the comparison; for example, 9.9999999999 becomes 10.
                tmTotalEligibleUnits = Math.Round(tmTotalEligibleUnits * 100000, 0) / 100000
                tmTotalAvailableUnits = Math.Round(tmTotalAvailableUnits * 100000, 0) / 100000
                If tmTotalEligibleUnits + tmTotalUsedUnits > tmTotalAvailableUnits Then
                    ' Take the excess from the food unit with the most eligible units
                    Dim mostEligibleUnits As Decimal = Decimal.MinValue
                    Dim mostEligibleUnit As FoodUnitsV4 = Nothing
                    Dim decimalBasedOn As String = String.Empty
                    ' Only a new item that has an old counterpart with the same container can be
                    ' trimmed. Among those, the first with the most EligibleUnits is chosen.
                    For Each candidate In details2
                        Dim match = (From fUnit In details
                                     Where fUnit.ContainerId = candidate.ContainerId
                                     Select fUnit).FirstOrDefault
                        If candidate.EligibleUnits > mostEligibleUnits AndAlso Not match Is Nothing Then
                            mostEligibleUnits = candidate.EligibleUnits
                            mostEligibleUnit = candidate
                        End If
                    Next
                    If Not mostEligibleUnit Is Nothing Then
                        Dim pcList = From prodContainer In ProductContainers
                                     Where prodContainer.ID = mostEligibleUnit.ContainerId
                                     From product In AllProducts
                                     Select prodContainer, product
                        decimalBasedOn = (From f In pcList Where f.product.ID = f.prodContainer.Prod_ID Select f.product.DecimalBasedIssuanceCd).FirstOrDefault
                        Dim theDeltaSmallest As Decimal = GetSmallestQuantity(decimalBasedOn)
                        ' Each pass subtracts one smallest step in units. The eligible total is
                        ' re-summed over all of newlyAdded, not details2, and is not rounded again
                        ' inside the loop.
                        While tmTotalEligibleUnits + tmTotalUsedUnits > tmTotalAvailableUnits AndAlso mostEligibleUnit.EligibleUnits > 0
                            mostEligibleUnit.EligibleUnits -= theDeltaSmallest * mostEligibleUnit.NutritionalEquivalent * mostEligibleUnit.UnitsPerContainer
                            tmTotalEligibleUnits = Convert.ToDouble(newlyAdded.Sum(Function(x) x.EligibleUnits))
                        End While
                    End If
                End If
                '***^^^ --> END OF DELTA CORRECTION <-- ^^^***
            End If

            'Build the card quantities
            For Each newItem In newlyAdded
                Dim oldUnit As FoodUnitsV4
                oldUnit = (From fUnit In details
                           Where fUnit.ContainerId = newItem.ContainerId
                           Select fUnit).FirstOrDefault
                ' Card quantities are built from the item's IssuedUnits and NewlyAddedUnits minus
                ' old usage; the EligibleUnits values set above are not read in this loop.
                Dim FoodUnit = newItem
                ' The item code is the category padded to 2 digits followed by the subcategory
                ' padded to 3, for example category 2 and subcategory 15 give "02015". FindIndex
                ' returns -1 when NewBene has no such code.
                Dim itemCode As String = FoodUnit.CategoryNr.ToString().PadLeft(2, "0"c) & FoodUnit.SubCategoryNr.ToString().PadLeft(3, "0"c)
                Dim indexOfItem As Int16 = NewBene.ItemCode.FindIndex(Function(item) item = itemCode)
                Dim formulaFoodUnits As Decimal
                Dim FruQty As Decimal

                ' Category 19 quantities are converted to containers by UnitsPerContainer alone,
                ' without NutritionalEquivalent.
                If newItem.CategoryNr = 19 Then
                    formulaFoodUnits = (FoodUnit.IssuedUnits / FoodUnit.UnitsPerContainer)

                    formulaFoodUnits = formulaFoodUnits + (FoodUnit.NewlyAddedUnits / FoodUnit.UnitsPerContainer)

                    If Not oldUnit Is Nothing Then
                        If oldUnit.UsedUnits > 0 Then
                            formulaFoodUnits = formulaFoodUnits - (oldUnit.UsedUnits / oldUnit.UnitsPerContainer)
                        End If
                    End If
                Else
                    ' Worked example: issued 8, newly added 4, UPC 2, NE 1 and old used 6 give 4 +
                    ' 2 - 3 = 3 containers.
                    formulaFoodUnits = (FoodUnit.IssuedUnits / (FoodUnit.UnitsPerContainer * FoodUnit.NutritionalEquivalent))

                    formulaFoodUnits = formulaFoodUnits + (FoodUnit.NewlyAddedUnits / (FoodUnit.UnitsPerContainer * FoodUnit.NutritionalEquivalent))

                    If Not oldUnit Is Nothing Then
                        If oldUnit.UsedUnits > 0 Then
                            formulaFoodUnits = formulaFoodUnits - (oldUnit.UsedUnits / (oldUnit.UnitsPerContainer * oldUnit.NutritionalEquivalent))
                        End If
                    End If
                End If

                Dim pcList = From prodContainer In ProductContainers
                             Where prodContainer.ID = newItem.ContainerId
                             From product In AllProducts
                             Select prodContainer, product
                Dim decimalBasedIssuance As String = (From f In pcList Where f.product.ID = f.prodContainer.Prod_ID Select f.product.DecimalBasedIssuanceCd).FirstOrDefault
                ' "HUND" truncates to hundredths, for example 2.678 becomes 2.67; other codes go
                ' through IssuanceRounding. BuildFoodFIQty receives formulaFoodUnits, which is
                ' truncated for "HUND" and unrounded otherwise.
                If decimalBasedIssuance = "HUND" Then
                    formulaFoodUnits = System.Math.Truncate(formulaFoodUnits * 100) / 100

                    FruQty = formulaFoodUnits
                Else
                    FruQty = IssuanceRounding(formulaFoodUnits, decimalBasedIssuance)
                End If


                Dim newFoodQty = BuildFoodFIQty(FoodUnit.CategoryNr, FoodUnit.SubCategoryNr, formulaFoodUnits)

                ' A zero or negative quantity reports the item code and adds no card row, so
                ' AvailableUnits for that item is left as it was.
                If FruQty <= 0 Then 'set issuance to 0 and if there are used there is a return
                    errorList.Add(itemCode)
                Else
                    newFoodQty.ItemQuantityDecimal = FruQty                  'set units signed as a decimal for Smart Card

                    ' A card row is added only when the item code exists in NewBene.ItemCode;
                    ' otherwise a positive quantity is skipped without an error. Smart Card stores
                    ' hundredths as an integer string, for example 2.67 becomes "267"; other modes
                    ' store "2.67".
                    If indexOfItem >= 0 Then                         'Populate available units
                        If EBTDeliveryMode = "Smart Card" Then
                            NewBene.AvailableUnits(indexOfItem) = CStr(Convert.ToInt32(FruQty * 100))
                        Else
                            NewBene.AvailableUnits(indexOfItem) = FruQty.ToString("F2")
                        End If
                        newCardWork.Add(newFoodQty)
                    End If
                End If
            Next
        End If
        ' The list holds the item codes whose quantity came out at zero or below, and is empty
        ' when there are none.
        Return errorList
    End Function
End Class
