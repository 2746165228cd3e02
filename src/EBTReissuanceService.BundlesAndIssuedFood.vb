Imports Microsoft.Practices.ObjectBuilder
Imports Microsoft.Practices.CompositeUI

Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Imports TALMEBEX.EBTReissuanceService.Interface.Services
Imports TALMEBEX.EBTReissuanceService.Interface.BusinessEntities

Imports TALMEBEX.FoodBenefits.Interface
Imports TALMEBEX.FoodBenefits.Interface.BusinessEntities

Imports TALMEBEX.FoodRuleController.Interface
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface.Services

Imports TALMEBEX.LoginController.Interface
Imports TALMEBEX.LoginController.Interface.Constants

Imports TALMEBEX.SystemParameterController.Interface
Imports TALMEBEX.SystemParameterController.Interface.Constants

Imports TALMEBEX.EBTReissuanceService.Interface.ExceptionClasses
Imports TALMEBEX.EBTReissuanceService.Interface.Constants

Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Constants


''' <summary>
''' Description:   Helper class defines services for reissuing EBT benefits
''' Requirements:  CR 842, FSR 3.5 - Reissue Food Packages at Clinic Visits
''' </summary>
Partial Public Class EBTReissuanceService
    Implements IEBTReissuanceService, IDisposable

#Region " Member Variables "

#Region " Inherited Member Variables "


#End Region
#Region " Non-Inherited Member Variables "


#End Region

#End Region

#Region " Services "

    ''' <summary>
    ''' This method determines bundled categories.  Categories are bundled if FoodRules for any participants on the current EBT card
    ''' have food from two or more different subcategories  in the same category.  For example: if there are two FoodRules, one that contains
    ''' a food from SC2 of ctg 100, and one that contains a food from SC3 of ctg 100, then ctg 100 is bundled.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Sub DetermineBundledCategories()

        ' Bundle numbers start at 100 on each call, so the first new bundle is 100 and the
        ' next is 101.
        _startBundledCtgNr = 100

        Dim foodRules As ClientList(Of cFoodRuleForProfile) = New ClientList(Of cFoodRuleForProfile)

        ' create hashtable for checking for foodrules already in list
        Dim htFoodRules As Hashtable = New Hashtable

        ' get food rules for all participants on card
        Dim participantProfiles As ClientList(Of cPProfileReadOnly) = _foodRulesService.GetParticipantProfiles(True, False)

        For Each profile As cPProfileReadOnly In participantProfiles

            ' get active food rules for each profile
            Dim foodRulesForProfile As ClientList(Of cFoodRuleForProfile) = _foodRulesService.GetFoodRulesForProfile(profile.ID)

            ' add food rules to list
            If Not foodRulesForProfile Is Nothing Then
                For Each cFoodRuleForProfile As cFoodRuleForProfile In foodRulesForProfile

                    ' A food rule shared by several participants on the card is kept once,
                    ' keyed by FoodRuleID, so it is not checked twice.
                    If Not htFoodRules.ContainsKey(cFoodRuleForProfile.FoodRuleID) Then

                        htFoodRules.Add(cFoodRuleForProfile.FoodRuleID, cFoodRuleForProfile.FoodRuleID)
                        foodRules.Add(cFoodRuleForProfile)

                    End If

                Next
            End If
        Next

        ' This caches container ID to the value taken from GetCtgAndSubCtgForContainer, so
        ' each container is looked up only once per call.
        Dim categoryNrs As Hashtable = New Hashtable

        ' find out if any of foodrules contain different subcategories in the same category
        For Each foodRule As cFoodRuleForProfile In foodRules

            ' The set holds each number once, in ascending order, so the loop below checks the
            ' lowest number first.
            Dim subCategoryNrs As SortedSet(Of Short) = New SortedSet(Of Short)

            For Each cFoodInFoodRule As cFoodInFoodRule In foodRule.cFoodInFoodRuleList

                Dim subCategoryNr As Short

                ' get category and subcategory for food
                If categoryNrs.ContainsKey(cFoodInFoodRule.ContainerID) Then

                    subCategoryNr = CType(categoryNrs(cFoodInFoodRule.ContainerID), Short)
                Else
                    Dim CtgNSubCtg(1) As Short

                    CtgNSubCtg = GetCtgAndSubCtgForContainer(cFoodInFoodRule.ContainerID)

                    ' Element 0 of the returned pair is the value cached and compared for
                    ' bundling.
                    subCategoryNr = CtgNSubCtg(0)
                    categoryNrs.Add(cFoodInFoodRule.ContainerID, subCategoryNr)

                End If

                ' add sub category to list
                If Not subCategoryNrs.Contains(subCategoryNr) Then
                    subCategoryNrs.Add(subCategoryNr)
                End If

            Next

            ' A rule whose foods all fall under one number needs no bundle.
            If subCategoryNrs.Count > 1 Then

                ' the category needs to be bundled
                Dim bundledCtgAlreadyAssigned As Boolean = False
                Dim bundleNr As Short = 0
                Dim ctgBundleNr As Short

                For Each subCategoryNr As Short In subCategoryNrs
                    ' If any of these numbers already belongs to a bundle, the whole rule
                    ' joins the first such bundle in ascending order instead of opening a new
                    ' one.
                    If _bundledCategoryNrs.ContainsKey(subCategoryNr) Then

                        bundledCtgAlreadyAssigned = True
                        bundleNr = _bundledCategoryNrs(subCategoryNr)
                        Exit For

                    End If
                Next

                ctgBundleNr = 0

                If bundledCtgAlreadyAssigned Then
                    ctgBundleNr = bundleNr
                Else

                    ctgBundleNr = _startBundledCtgNr
                    _startBundledCtgNr += 1

                End If

                ' assign subcategories to this bundle
                For Each subCategoryNr As Short In subCategoryNrs
                    ' Numbers already in a bundle keep their first bundle number; only
                    ' unassigned ones take ctgBundleNr.
                    If Not _bundledCategoryNrs.ContainsKey(subCategoryNr) Then
                        _bundledCategoryNrs.Add(subCategoryNr, ctgBundleNr)
                    End If
                Next

            End If

        Next

    End Sub

    ''' <summary>
    ''' This method gets the food issuance transaction for  each food item issued on the last EBT issuance.
    ''' </summary>
    ''' <param name="FDTU"> All foods issued on the first date then issued.</param>
    ''' <remarks>
    ''' </remarks>
    Private Sub GetEBTIssuanceFU(ByVal FDTU As Date)

        ' get previous EBT Issuance food units 
        If _actualFoodUnitsList Is Nothing Then _actualFoodUnitsList = New Infrastructure.Interface.BusinessEntities.ClientList(Of ActualFoodUnits)
        Dim fdPriorissuanceList As IEnumerable(Of cEBTIssuedFood) = Nothing

        ' Only foods from issuances dated exactly _mostRecentIssueDate are taken.
        fdPriorissuanceList = (From issuance In EUCurrentActiveCard.cEBTIssuanceList _
                               From foodItem In issuance.cEBTIssuedFoodList _
                               Where issuance.IssueDt = _mostRecentIssueDate _
                               Order By issuance.IssueDt Descending _
                               Select foodItem).ToList

        ' check for adjustments to food

        Dim adjFdList As IEnumerable(Of cEBTAdjustmentFood) = Nothing

        ' Only adjustments dated strictly after the latest issue date count; an adjustment on
        ' that same date is left out.
        adjFdList = (From adjTransaction In EUCurrentActiveCard.cEBTAdjustmentTransactionList _
                     Where adjTransaction.TransactionDt > _mostRecentIssueDate _
                     From adjFood In adjTransaction.cEBTAdjustmentFoodList _
                     Select adjFood).ToList

        'if last issuance had actual food units , make sure all units were returned for this food, even if they were adjusted
        If Not fdPriorissuanceList Is Nothing Then
            For Each foodItem As cEBTIssuedFood In fdPriorissuanceList
                Dim actualFoodUnit As ActualFoodUnits = New ActualFoodUnits
                ' Nullable.Value throws if PCon_ID has no value.
                actualFoodUnit.ContainerId = foodItem.PCon_ID.Value
                actualFoodUnit.Quantity = foodItem.Quantity

                If Not adjFdList Is Nothing And adjFdList.Count > 0 Then

                    ' Adjustments of this container with no quantity add nothing; for example,
                    ' an issued quantity of 3 with later adjustments of -1 and +2 becomes 4.
                    For Each fd In From adjFd In adjFdList Where adjFd.Quantity.HasValue AndAlso adjFd.PCon_ID.Equals(foodItem.PCon_ID)
                        If fd.Quantity.HasValue Then
                            actualFoodUnit.Quantity += fd.Quantity.Value
                        End If
                    Next

                End If

                ' Each issued item adds its own entry, with no merging by container, and the
                ' list is only created when Nothing, so entries from earlier calls remain.
                _actualFoodUnitsList.Add(actualFoodUnit)

            Next
        End If


    End Sub


#End Region

End Class
