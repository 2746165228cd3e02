' Recomputes formula and medical-food quantities for an EBT benefit reissuance by comparing the
' per-participant food units of the previous issuance (_oldFoodUnitsListV4) with those of the new
' one (_newFoodUnitsListV4). UpdateR5Formulas groups old and new formula records by participant
' ID. When a participant aged 6 or more comes off a formula-only special diet and has already used
' more than the bundle maximum, it withdraws all of that participant's new formula. It then
' recalculates each remaining container's eligible units, converts them to whole containers, and
' writes these into NewBene and newCardWork. It changes the field list, the FoodUnitsV4 records,
' NewBene and newCardWork in place, and returns the item codes whose FI quantities must be
' dropped.
#Region "Directives and References"

Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.EBTReissuanceService.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.CustomEvents
#End Region

Partial Public Class EBTReissuanceService
    Implements TALMEBEX.EBTReissuanceService.Interface.Services.IEBTReissuanceService, IDisposable

#Region "R5 Formulas..."
    ''' <summary>
    ''' Checks if the food is formula and the person need more than his benefit
    ''' </summary>
    ''' <param name="NewBene">The new benefit</param>
    ''' <param name="fdtu">From Date</param>
    ''' <param name="ldtu">To date</param>
    ''' <param name="newCardWork">the current list of foods on the card</param>
    ''' <param name="deletedItems">Items that will be removed from the card</param>
    ''' <returns>Item codes of the formulas to remove</returns>
    Private Function UpdateR5Formulas(ByRef NewBene As EDISDataDefinitions.BenefitsData, _
                                      ByVal fdtu As Date, _
                                      ByVal ldtu As Date, _
                                      ByRef newCardWork As ClientList(Of ClinicServicesDataModule.Interface.BusinessEntities.Custom.FIFoodQty), _
                                      ByVal deletedItems As List(Of FoodUnitsV4)) As List(Of String)

        ' Both field lists are replaced by empty lists when Nothing, so the formula filter below
        ' always gets a list and the method simply returns an empty result when there is no data.
        If Me._oldFoodUnitsListV4 Is Nothing Then Me._oldFoodUnitsListV4 = New TALMEBEX.Infrastructure.Interface.BusinessEntities.ClientList(Of FoodUnitsV4)
        If Me._newFoodUnitsListV4 Is Nothing Then Me._newFoodUnitsListV4 = New TALMEBEX.Infrastructure.Interface.BusinessEntities.ClientList(Of FoodUnitsV4)
        ' Only formula or medical-food containers are kept; the rest of the method works on these
        ' filtered sets, not on the whole food lists.
        Dim oldFormulaUnits = GetFormulaOrMedicalFoods(Me._oldFoodUnitsListV4)
        Dim newFormulaUnits = GetFormulaOrMedicalFoods(Me._newFoodUnitsListV4)

        Dim ftemp As Decimal
        Dim UnitsIssuedFormulaUsed As Decimal
        Dim UnitsIssuedAllFoodUsed As Decimal
        Dim deletedFormulas As New List(Of String)
        Dim u As Decimal
        Dim itemQty As Decimal
        ' These two sums cover every old formula container. The used total is later spread over
        ' participants in proportion to their share of the issued total.
        UnitsIssuedFormulaUsed = oldFormulaUnits.Sum(Function(Item) Item.UsedUnits)
        UnitsIssuedAllFoodUsed = oldFormulaUnits.Sum(Function(Item) Item.IssuedUnits)

        ' With no new formula units nothing is recalculated, and the returned list is empty.
        If newFormulaUnits.Count > 0 Then

            ' Each participant gets one entry holding their old records (partFormsOld) and new
            ' records (partFormsNew), one record per container they appear in.
            Dim participantsForReissue As List(Of ParticipantForReissue) = New List(Of ParticipantForReissue)
            Dim reissuePart As ParticipantForReissue = Nothing

            'Get all old formulas records
            For Each oldFormulas In oldFormulaUnits
                For Each part In oldFormulas.PartData

                    ' Linear lookup by participant ID, so a participant appearing in several
                    ' containers is merged into one entry rather than duplicated.
                    reissuePart = (From p In participantsForReissue _
                                      Where p.ID = part.partId _
                                      Select p).FirstOrDefault

                    'If it is not found in a list, then add it
                    If reissuePart Is Nothing Then
                        reissuePart = New ParticipantForReissue
                        reissuePart.ID = part.partId
                        participantsForReissue.Add(reissuePart)
                    End If

                    ' The snapshot starts at pctOfIssuance 1 and UnitsUsed 0. Both are overwritten
                    ' later, once it is known whether the container is shared. TotalPurchasedUnits
                    ' is the container-wide figure, not the participant's share.
                    Dim All = New TALMEBEX.EBTReissuanceService.Interface.BusinessEntities.ParticipantFormula()
                    All.ContainerID = oldFormulas.ContainerId
                    All.CategoryNr = oldFormulas.CategoryNr
                    All.SubCategoryNr = oldFormulas.SubCategoryNr
                    All.ReturnedUnits = part.unitsReturned
                    All.IssuedUnits = part.unitsIssued
                    All.TotalPurchasedUnits = oldFormulas.UsedUnits
                    All.MaxAllowableUnits = part.maxForFood
                    All.NutritionalEq = part.NutritionalEq
                    All.pctOfIssuance = 1
                    All.specialDiet = part.specialDiet
                    All.formulaOnly = part.formulaOnly
                    All.UnitsUsed = 0
                    All.isFormula = part.isFormula
                    All.age = part.age
                    reissuePart.partFormsOld.Add(All)

                Next
            Next

            'Get all new formulas records
            For Each formulas In newFormulaUnits
                For Each part In formulas.PartData

                    reissuePart = (From p In participantsForReissue _
                                      Where p.ID = part.partId _
                                      Select p).FirstOrDefault

                    'If it is not found in a list, then add it
                    If reissuePart Is Nothing Then
                        reissuePart = New ParticipantForReissue
                        reissuePart.ID = part.partId
                        participantsForReissue.Add(reissuePart)
                    End If

                    ' New records also carry NewUnits, which later excludes a record from
                    ' eligibility when positive, and maxForBundle, the cap used for both the
                    ' overuse check and the eligibility limit.
                    Dim All = New TALMEBEX.EBTReissuanceService.Interface.BusinessEntities.ParticipantFormula()
                    All.ContainerID = formulas.ContainerId
                    All.CategoryNr = formulas.CategoryNr
                    All.SubCategoryNr = formulas.SubCategoryNr
                    All.ReturnedUnits = part.unitsReturned
                    All.IssuedUnits = part.unitsIssued
                    All.TotalPurchasedUnits = formulas.UsedUnits
                    All.MaxAllowableUnits = part.maxForFood
                    All.NutritionalEq = part.NutritionalEq
                    All.pctOfIssuance = 1
                    All.NewUnits = part.newUnits
                    All.maxForBundle = part.maxForBundle
                    All.isFormula = part.isFormula
                    All.UnitsUsed = 0
                    All.age = part.age

                    ' BFLevel comes from the economic-unit participant with the same ID for the
                    ' fdtu to ldtu period. If none matches it keeps its default, and if several
                    ' match the last one wins.
                    For Each familyPart In Me._service.BenefitFamily.CurrentParticipantsWithinEconmicUnit
                        If familyPart Is Nothing = False AndAlso familyPart.ID = reissuePart.ID Then
                            All.BFLevel = familyPart.GetBFLevel(fdtu, ldtu)
                        End If
                    Next

                    All.specialDiet = part.specialDiet
                    All.formulaOnly = part.formulaOnly
                    reissuePart.partFormsNew.Add(All)

                Next
            Next

            ' Collects containers whose issued units fall to zero or below during withdrawal, so
            ' they can be removed once the loop is finished.
            Dim deletedContainerIds As New List(Of Guid)
            'Validate All NewFoods for each formulas to add next
            For Each Part In participantsForReissue
                ' Only the first new and first old record are checked: the participant must be
                ' aged at least 6 and not formula-only now, and must have been on a special diet
                ' that was formula-only before.
                If Part.partFormsNew Is Nothing = False AndAlso Part.partFormsNew.Count > 0 AndAlso Part.partFormsNew(0).age >= 6 AndAlso Not Part.partFormsNew(0).formulaOnly Then
                    If Part.partFormsOld Is Nothing = False AndAlso Part.partFormsOld.Count > 0 AndAlso Part.partFormsOld(0).specialDiet AndAlso Part.partFormsOld(0).formulaOnly Then

                        For Each EachOldFood In oldFormulaUnits

                            ' A container listing more than one participant is shared. Each
                            ' participant's used units are then their issued share of the used
                            ' total. Example: 40 issued of 100 gives pct 0.4, and 0.4 × 50 used =
                            ' 20.
                            If EachOldFood.PartData.Count > 1 Then
                                For Each Part2 In participantsForReissue
                                    If Part2.partFormsOld Is Nothing = False AndAlso Part2.partFormsOld.Count > 0 Then
                                        For Each formuls In Part.partFormsOld
                                            If formuls.ContainerID = EachOldFood.ContainerId Then
                                                ' This depends on the old issued total being
                                                ' nonzero, because Decimal division by zero throws.
                                                ' The assignment repeats once per participant with
                                                ' old data but gives the same value every time.
                                                formuls.pctOfIssuance = formuls.IssuedUnits / UnitsIssuedAllFoodUsed
                                                formuls.UnitsUsed = formuls.pctOfIssuance * UnitsIssuedFormulaUsed
                                            End If
                                        Next
                                    End If
                                Next

                            Else

                                ' For a container with a single participant, that participant is
                                ' charged with all of the container's used units.
                                For Each Part2 In participantsForReissue
                                    If Part2.partFormsOld Is Nothing = False AndAlso Part.partFormsOld.Count > 0 Then
                                        For Each formuls In Part.partFormsOld
                                            If formuls.ContainerID = EachOldFood.ContainerId Then
                                                formuls.pctOfIssuance = 1
                                                formuls.UnitsUsed = EachOldFood.UsedUnits
                                            End If
                                        Next
                                    End If
                                Next
                            End If

                        Next

                        ' Net usage is used units minus returned units over all the participant's
                        ' old containers. Example: 20 + 30 used and 5 returned gives 45, which
                        ' exceeds a maxForBundle of 40 and triggers withdrawal.
                        Dim netUsedUnits As Decimal = Part.partFormsOld.Sum(Function(x) x.UnitsUsed - x.ReturnedUnits)
                        ftemp = Part.partFormsNew(0).maxForBundle()
                        'Validate if data is greater that is saved in DB
                        If netUsedUnits > ftemp Then

                            'Remove ALL formulas from New Unit and FI Qty
                            For Each newRec In newFormulaUnits

                                ' Only the rows for this participant are withdrawn. Other
                                ' participants sharing the same container keep their quantities.
                                For Each pt In newRec.PartData
                                    If pt.partId = Part.ID Then
                                        ' The item code is the category padded to 2 digits
                                        ' followed by the subcategory padded to 3. Example:
                                        ' category 2 and subcategory 15 give "02015".
                                        Dim itemCode = newRec.CategoryNr.ToString.PadLeft(2, "0") & newRec.SubCategoryNr.ToString.PadLeft(3, "0")
                                        ' FindIndex returns -1 when the code is not on the
                                        ' benefit, and the updates to AvailableUnits below are
                                        ' then skipped.
                                        Dim foodIdx As Int16 = NewBene.ItemCode.FindIndex(Function(code) code = itemCode)

                                        newRec.IssuedQty -= pt.issuedQty
                                        newRec.IssuedUnits -= pt.unitsIssued

                                        If newRec.IssuedUnits <= 0 Then
                                            ' Add id to the list.
                                            deletedContainerIds.Add(newRec.ContainerId)
                                        End If

                                        'Remove unit so that this food can not be added.
                                        If foodIdx >= 0 Then
                                            ' Smart card mode stores whole hundredths as an
                                            ' integer string, so "500" minus an issuedQty of 2
                                            ' becomes "300". The other mode stores a decimal with
                                            ' two places, so "5.00" becomes "3.00".
                                            If EBTDeliveryMode = "Smart Card" Then
                                                NewBene.AvailableUnits(foodIdx) = CStr(CInt(NewBene.AvailableUnits(foodIdx)) - Convert.ToInt32(pt.issuedQty * 100))
                                            Else
                                                NewBene.AvailableUnits(foodIdx) = (CDec(NewBene.AvailableUnits(foodIdx)) - pt.issuedQty).ToString("F2")

                                            End If

                                            ' When nothing remains available, the item code is
                                            ' returned so the caller also drops its FI quantity
                                            ' entry.
                                            If Convert.ToDecimal(NewBene.AvailableUnits(foodIdx)) <= 0 Then
                                                ' Add to the remove list so FI Qty is also removed from the list.
                                                deletedFormulas.Add(itemCode)
                                            End If

                                        End If

                                        ' Finds the first new container with the same ContainerId
                                        ' and lowers its issued quantity, issued units and
                                        ' returned units by this participant's amounts.
                                        Dim newOnes = (From formulaUnit In newFormulaUnits
                                             Select formulaUnit Where formulaUnit.ContainerId = newRec.ContainerId).FirstOrDefault

                                        If Not newOnes Is Nothing Then
                                            newOnes.IssuedQty -= pt.issuedQty
                                            newOnes.IssuedUnits -= pt.unitsIssued
                                            newOnes.ReturnedUnits -= Convert.ToInt16(pt.unitsReturned)
                                        End If
                                    End If
                                Next

                            Next

                            ' Emptying the new records makes the eligibility pass below skip this
                            ' participant, because it requires at least one new record.
                            Part.partFormsNew.Clear()

                            ' The name is left empty if the participant is not found. MsgBox
                            ' blocks until the user closes it.
                            Dim participant = Me.CurrentBenefitFamily.CurrentParticipants.Find(Function(p) p.ID = Part.ID)
                            Dim participantName = String.Empty
                            If participant Is Nothing = False Then participantName = participant.FullNameFirstNameFirst()
                            MsgBox(participantName & " may not receive extra benefits, because they have already used their maximum formula amount.")

                        End If
                    End If
                End If

            Next

            'delete all items marked as deleted.
            If deletedContainerIds.Count > 0 Then

                ' Removing the ids from both the field list and the filtered list means neither
                ' the eligibility pass nor the final conversion handles them again.
                For Each id In deletedContainerIds
                    ' Remove it from the new lists so does not loop again.
                    _newFoodUnitsListV4.RemoveAll(Function(i) i.ContainerId = id)
                    newFormulaUnits.RemoveAll(Function(i) i.ContainerId = id)
                Next

            End If

            'Calculate EligibleUnits for formula items on Newly Added Food and re-calculate with "oldPT.pctOfIssuance".
            If newFormulaUnits.Count > 0 Then

                ' Repeats the shared/unshared usage split, this time for every participant with
                ' old records, so later formulas get UnitsUsed for all of them.
                For Each formulas In oldFormulaUnits

                    If formulas.PartData.Count > 1 Then
                        For Each part In participantsForReissue
                            If part.partFormsOld Is Nothing = False AndAlso part.partFormsOld.Count > 0 Then
                                For Each formuls In part.partFormsOld
                                    If formuls.ContainerID = formulas.ContainerId Then
                                        formuls.pctOfIssuance = formuls.IssuedUnits / UnitsIssuedAllFoodUsed
                                        formuls.UnitsUsed = formuls.pctOfIssuance * UnitsIssuedFormulaUsed
                                    End If
                                Next
                            End If
                        Next

                    Else

                        For Each part In participantsForReissue
                            If part.partFormsOld Is Nothing = False AndAlso part.partFormsOld.Count > 0 Then
                                For Each formuls In part.partFormsOld
                                    If formuls.ContainerID = formulas.ContainerId Then
                                        formuls.pctOfIssuance = 1
                                        formuls.UnitsUsed = formulas.UsedUnits
                                    End If
                                Next
                            End If
                        Next
                    End If

                Next

                '**** Eligible Units for formula foods
                For Each formulas In newFormulaUnits
                    ' Eligible units are accumulated with += below, so every new container starts
                    ' from zero.
                    formulas.EligibleUnits = 0
                Next

                ' One flag covers the whole family. It becomes true if any old container appears
                ' in the old records of two different participants.
                Dim IsContainFormula As Boolean = False
                For Each Part In participantsForReissue

                    For Each oldFormula In Part.partFormsOld
                        For Each NewFoodPart In participantsForReissue
                            If NewFoodPart.ID <> Part.ID Then
                                ' Check if the part has old formula. If so, there are no extra units to give him.
                                For Each newFormula In NewFoodPart.partFormsOld
                                    If newFormula.ContainerID = oldFormula.ContainerID Then
                                        IsContainFormula = True
                                    End If
                                Next
                            End If
                        Next
                    Next
                Next

                For Each Part In participantsForReissue
                    If Part.partFormsNew Is Nothing = False And Part.partFormsNew.Count > 0 Then

                        If Part.partFormsOld Is Nothing = False AndAlso Part.partFormsOld.Count > 0 Then

                            ' Each new record's pctOfIssuance is its share of the participant's
                            ' new issued units. Example: 30 and 10 give 0.75 and 0.25.
                            Dim NewFormulaIssued As Decimal = Part.partFormsNew.Sum(Function(x) x.IssuedUnits)
                            Dim OldFormulaReturned As Decimal = Part.partFormsOld.Sum(Function(x) x.ReturnedUnits)
                            For Each vl In Part.partFormsNew
                                vl.pctOfIssuance = vl.IssuedUnits / NewFormulaIssued
                            Next
                            ' When no container is shared, the used total becomes this
                            ' participant's own used units. Because the variable is declared
                            ' outside the loop, the value carries over to participants handled
                            ' later.
                            If IsContainFormula = False Then
                                UnitsIssuedFormulaUsed = Part.partFormsOld.Sum(Function(x) x.UnitsUsed)
                            End If
                            u = NewFormulaIssued
                            ' Except after an "ISSU" issuance, the new total is capped at the
                            ' first record's maxForBundle. Example: 50 issued with a max of 40
                            ' gives u = 40.
                            Dim lastIssuanceType = GetLastIssuanceType(fdtu)
                            itemQty = Part.partFormsNew(0).maxForBundle

                            If lastIssuanceType <> "ISSU" Then
                                'if it is issuance, old file below will do all work.
                                u = IIf(u > itemQty, itemQty, u)
                            End If

                            ' With nothing used and nothing returned, each eligible record
                            ' receives its plain share of u. Example: 0.75 × 40 = 30.
                            If UnitsIssuedFormulaUsed = 0 And OldFormulaReturned = 0 Then

                                For Each frm_ In Part.partFormsNew

                                    If frm_.NewUnits <= 0 Then

                                        Dim formulaRec = (From fUnit In _
                                            newFormulaUnits _
                                    Select fUnit Where fUnit.ContainerId = frm_.ContainerID).FirstOrDefault

                                        ftemp = frm_.pctOfIssuance * u

                                        formulaRec.EligibleUnits += ftemp
                                    End If
                                Next

                            Else
                                For Each frm_ In Part.partFormsNew

                                    If frm_.NewUnits <= 0 Then
                                        Dim formulaRec = (From fUnit In _
                                                                 newFormulaUnits _
                                                         Select fUnit Where fUnit.ContainerId = frm_.ContainerID).FirstOrDefault

                                        ftemp = frm_.pctOfIssuance * u
                                        ' Eligible units are the share of u, minus the used units
                                        ' weighted by the first old record's pct, plus the
                                        ' returned units weighted by this record's pct. Example:
                                        ' 0.75 × 40 − 20 × 1 + 4 × 0.75 = 13.
                                        formulaRec.EligibleUnits += (ftemp - (UnitsIssuedFormulaUsed * Part.partFormsOld(0).pctOfIssuance) + _
                                                                                (OldFormulaReturned * frm_.pctOfIssuance))
                                    End If
                                Next
                            End If
                        ElseIf Part.partFormsOld Is Nothing OrElse Part.partFormsOld.Count = 0 Then

                            For Each frm_ In Part.partFormsNew

                                If frm_.NewUnits <= 0 Then
                                    Dim formulaRec = (From fUnit In _
                                                             newFormulaUnits _
                                                     Select fUnit Where fUnit.ContainerId = frm_.ContainerID).FirstOrDefault

                                    ' A participant with no old formula has nothing to offset, so
                                    ' the container's full issued units are added.
                                    If formulaRec Is Nothing = False Then formulaRec.EligibleUnits += formulaRec.IssuedUnits

                                End If

                            Next
                        End If
                    End If

                Next
            End If

            For Each FoodUnits As FoodUnitsV4 In newFormulaUnits
                ' Each container's eligible units go through ComputeTruncatedFormulaUnits with the
                ' fixed extra arguments shown, and its result replaces EligibleUnits before
                ' conversion to containers.
                FoodUnits.EligibleUnits = ComputeTruncatedFormulaUnits(FoodUnits.ContainerId, _
                                                                         FoodUnits.NutritionalEquivalent, _
                                                                         FoodUnits.UnitsPerContainer, _
                                                                         FoodUnits.EligibleUnits, 0, 0, 1, 0)
                Dim foodNew = FoodUnits

                Dim itemcode = "" & foodNew.CategoryNr.ToString.PadLeft(2, "0") & foodNew.SubCategoryNr.ToString.PadLeft(3, "0")

                'get id of new foods
                Dim foodIdx As Int16 = NewBene.ItemCode.FindIndex(Function(code) code = itemcode)

                ' Units are turned into containers by dividing by UnitsPerContainer ×
                ' NutritionalEquivalent, and newly added units are converted the same way.
                ' Example: 26 eligible and 13 newly added at 13 × 1 give 2 + 1 = 3. Neither factor
                ' may be zero.
                ftemp = foodNew.EligibleUnits / (foodNew.UnitsPerContainer * foodNew.NutritionalEquivalent)
                ftemp = ftemp + foodNew.NewlyAddedUnits / (foodNew.UnitsPerContainer * foodNew.NutritionalEquivalent)

                ' Partial containers are dropped, so 2.6 becomes 2.
                Dim truncatedQty As Decimal = Math.Truncate(ftemp)

                ' The FI quantity is built from the untruncated value and is only overwritten with
                ' the truncated one when the item is kept.
                Dim FiQty As ClinicServicesDataModule.Interface.BusinessEntities.Custom.FIFoodQty = Me.BuildFoodFIQty(foodNew.CategoryNr, foodNew.SubCategoryNr, ftemp)

                ' Zero whole containers means the item code is returned for removal and no FI
                ' quantity is added.
                If truncatedQty <= 0 Then

                    ' Flag this item for deletion. Mark it for deletion. It will not be added to FI Qty list.
                    itemcode = "" & foodNew.CategoryNr.ToString.PadLeft(2, "0") & foodNew.SubCategoryNr.ToString.PadLeft(3, "0")
                    deletedFormulas.Add(itemcode)

                Else

                    ' Set the new value for item.
                    FiQty.ItemQuantityDecimal = truncatedQty

                    ' FiQty is added to newCardWork only when the item code exists on NewBene. The
                    ' smart card value is in hundredths (2 → 200); the other mode uses two
                    ' decimals ("2.00").
                    If foodIdx >= 0 Then
                        If EBTDeliveryMode = "Smart Card" Then
                            NewBene.AvailableUnits(foodIdx) = Convert.ToInt32(truncatedQty * 100)
                            newCardWork.Add(FiQty)
                        Else
                            'extend this by two decimal for response 8 new benefit issuance.
                            NewBene.AvailableUnits(foodIdx) = truncatedQty.ToString("F2")
                            newCardWork.Add(FiQty)
                        End If
                    End If
                End If

            Next
        End If

        ' Codes come from both the withdrawal pass and the truncation pass, so the same code can
        ' appear more than once.
        Return deletedFormulas
    End Function

#End Region

End Class
