' These helpers belong to the reissuance service and share one lookup path. Each finds a food
' unit's container in ProductContainers by ContainerId, skipping containers with a negative
' SortOrder, and fetches that container's product from _foodRulesService. It then pairs the
' product's rule links (FDR_ID) with the profile's rules. GetFoodRuleDetails uses the matches to
' rewrite a FoodUnitsV4's container size, formula type, nutritional equivalent and food rule, then
' rescales its unit counts. GetFoodRulesForFood returns the matching product rules, and
' GetBundleMaxValue returns the largest profile constraint for a proration code.
Imports TALMEBEX.EBTReissuanceService.Interface.BusinessEntities
Imports TALMEBEX.EBTReissuanceService.Interface.Services
Imports TALMEBEX.FoodBenefits.Interface.Services
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface.Services
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.WICExtensions
Imports TALMEBEX.LoginController.Interface.Services
Imports TALMEBEX.ClinicServices.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.Services

Partial Public Class EBTReissuanceService : Implements IEBTReissuanceService, IDisposable

#Region "Private Methods"
    Private Sub GetFoodRuleDetails(ByVal fu As FoodUnitsV4, ByVal rules As ClientList(Of cFoodRuleForProfile))
        Dim prodContainers As IEnumerable(Of cProdContainerReadOnly)
        Dim ContainerSize As Decimal
        Dim NutritionalEq As Decimal
        Dim product As cProductReadOnly
        Dim EligibleUnitsRatio As Decimal
        Dim eligiblePercent As Decimal
        Dim IssuedUnitsRatio As Decimal
        ' The incoming size and equivalent are saved before the lookup overwrites them. The later
        ' ratios compare the new values against these saved ones.
        ContainerSize = fu.UnitsPerContainer
        NutritionalEq = fu.NutritionalEquivalent
        ' The container of fu is used unless its SortOrder is negative. Without it, fu is not
        ' changed at all.
        prodContainers = ProductContainers.Where(Function(t) t.ID = fu.ContainerId AndAlso t.SortOrder >= 0)

        Dim container As cProdContainerReadOnly = prodContainers.FirstOrDefault()
        If container IsNot Nothing Then
            product = _foodRulesService.GetProduct(container.Prod_ID)
            ' FormulaTypeCd is overwritten only when the product carries a non-empty code.
            ' Otherwise the unit keeps its current code.
            If product IsNot Nothing AndAlso Not String.IsNullOrEmpty(product.FormulaTypeCd) Then
                fu.FormulaTypeCd = product.FormulaTypeCd
            End If
            If container.PreparedSizeNr.HasValue Then
                fu.UnitsPerContainer = container.PreparedSizeNr.Value
            Else
                fu.UnitsPerContainer = container.UnitsPerContainerNr
            End If
            If product IsNot Nothing Then
                Dim prescribedFoodRuleProductList As New List(Of cFRProdReadOnly)
                ' A product rule is added once for each profile rule with the same ID. Duplicate
                ' profile rule IDs therefore add the same product rule more than once.
                For Each pfr As cFoodRuleForProfile In rules
                    For Each prodRule As cFRProdReadOnly In product.cFRProdReadOnlyList
                        If pfr.FoodRuleID = prodRule.FDR_ID Then
                            prescribedFoodRuleProductList.Add(prodRule)
                        End If
                    Next
                Next

                ' The result is the highest NutritionalEqNr among the product's rules that are on
                ' the profile. On a tie, the first in list order is kept.
                Dim selectedProdruleitem = prescribedFoodRuleProductList.OrderByDescending(Function(item) item.NutritionalEqNr).FirstOrDefault()
                If selectedProdruleitem IsNot Nothing Then
                    fu.NutritionalEquivalent = selectedProdruleitem.NutritionalEqNr

                    ' The selected item came from a match against rules, so a profile rule with
                    ' its FDR_ID is found. With duplicates, the first one is used.
                    Dim existingFR = (From eFoodRule In rules Where eFoodRule.FoodRuleID = selectedProdruleitem.FDR_ID).FirstOrDefault()
                    If existingFR IsNot Nothing Then
                        fu.foodRule = existingFR
                    End If
                End If
            End If
            ' If there isn't an eligible nutritional equivalent set it to the issued nutritional equivalent
            If NutritionalEq = 0 Then
                NutritionalEq = fu.NutritionalEquivalent
            End If

            ' If there isn't an eligible container size set it to the issued container size
            If ContainerSize = 0 Then
                ContainerSize = fu.UnitsPerContainer
            End If

            ' Both factors start at 1, so a zero size or equivalent leaves its factor neutral
            ' instead of dividing by zero.
            eligiblePercent = 1
            IssuedUnitsRatio = 1

            If NutritionalEq <> 0 Then
                ' For category 19, eligiblePercent stays 1, so only the change in container size
                ' rescales the units.
                If fu.CategoryNr <> 19 Then ' not an eDebit, so use nutritional eq
                    eligiblePercent = fu.NutritionalEquivalent / NutritionalEq

                End If
            End If
            If ContainerSize <> 0 Then
                IssuedUnitsRatio = fu.UnitsPerContainer / ContainerSize
            End If
            ' For example, saved equivalent 1 and size 12, new equivalent 0.5 and size 24, give
            ' 0.5 × 2 = 1, so nothing changes. With the new equivalent at 0.5 and the size
            ' unchanged, the ratio is 0.5, and 10 eligible units become 5.
            EligibleUnitsRatio = eligiblePercent * IssuedUnitsRatio
            ' All five unit counts are scaled by the same ratio, so their proportions to one
            ' another are kept.
            If EligibleUnitsRatio <> 1 Then
                With fu
                    .EligibleUnits *= EligibleUnitsRatio
                    .IssuedUnits *= EligibleUnitsRatio
                    .LeftOnCardUnits *= EligibleUnitsRatio
                    .NewlyAddedUnits *= EligibleUnitsRatio
                    .UsedUnits *= EligibleUnitsRatio
                End With
            End If
        End If

    End Sub

    ''' <summary>
    ''' fu.UnitsPerContainer is replaced from its container even when no product is found.
    ''' The result is empty when there is no container or product. A product rule appears once
    ''' per matching profile rule, so repeated rule IDs repeat entries.
    ''' </summary>
    Private Function GetFoodRulesForFood(ByVal fu As FoodUnits, ByVal rules As ClientList(Of cFoodRuleForProfile)) As ClientList(Of cFRProdReadOnly)
        Dim prodContainers As IEnumerable(Of cProdContainerReadOnly)

        prodContainers = ProductContainers.Where(Function(t) t.ID = fu.ContainerId AndAlso t.SortOrder >= 0)
        Dim container As cProdContainerReadOnly = prodContainers.FirstOrDefault()
        Dim foodRules As New ClientList(Of cFRProdReadOnly)
        If container IsNot Nothing Then
            Dim product As cProductReadOnly = _foodRulesService.GetProduct(container.Prod_ID)
            If container.PreparedSizeNr.HasValue Then
                fu.UnitsPerContainer = container.PreparedSizeNr.Value
            Else
                fu.UnitsPerContainer = container.UnitsPerContainerNr
            End If
            If product IsNot Nothing Then
                ' The query is a cross join filtered on the rule ID. Results come in profile rule
                ' order, then in the product's list order within each profile rule.
                Dim prescribedFoodRules As IEnumerable(Of cFRProdReadOnly) = (From item In rules
                                                                    From productRule In product.cFRProdReadOnlyList
                                                                     Where item.FoodRuleID = productRule.FDR_ID Select productRule)
                If Not IsNothing(prescribedFoodRules) Then
                    For Each prescribedFoodRule As cFRProdReadOnly In prescribedFoodRules
                        foodRules.Add(prescribedFoodRule)
                    Next
                End If

            End If
        End If
        Return foodRules

    End Function

    Private Function GetBundleMaxValue(ByVal fu As FoodUnitsV4, ByVal rules As ClientList(Of cFoodRuleForProfile), ByVal prorationValue As String) As Decimal
        Dim prodContainers As IEnumerable(Of cProdContainerReadOnly)
        ' Decimal.MinValue is returned when there is no container or product, when no rule
        ' matches, or when the proration code is not F, 2 or 1.
        Dim bundleMax As Decimal = Decimal.MinValue
        Dim product As cProductReadOnly
        prodContainers = ProductContainers.Where(Function(t) t.ID = fu.ContainerId AndAlso t.SortOrder >= 0)
        Dim container As cProdContainerReadOnly = prodContainers.FirstOrDefault()
        If container IsNot Nothing Then
            product = _foodRulesService.GetProduct(container.Prod_ID)
            Dim constraints As New List(Of Decimal)
            If product IsNot Nothing Then
                For Each foodrule As cFoodRuleForProfile In rules
                    For Each prc As cFRProdReadOnly In product.cFRProdReadOnlyList
                        If foodrule.FoodRuleID = prc.FDR_ID Then
                            ' Select Case True runs the first branch whose code matches
                            ' prorationValue. F picks MaxConstraintNr, 2 picks
                            ' Partial2ConstraintNr, and 1 picks Partial1ConstraintNr.
                            Select Case True
                                Case prorationValue.IsEqual("F")
                                    If Not constraints.Contains(foodrule.MaxConstraintNr) Then
                                        constraints.Add(foodrule.MaxConstraintNr)
                                    End If
                                Case prorationValue.IsEqual("2")
                                    If Not constraints.Contains(foodrule.Partial2ConstraintNr) Then
                                        constraints.Add(foodrule.Partial2ConstraintNr)
                                    End If
                                Case prorationValue.IsEqual("1")
                                    If Not constraints.Contains(foodrule.Partial1ConstraintNr) Then
                                        constraints.Add(foodrule.Partial1ConstraintNr)
                                    End If
                            End Select
                            ' Only the profile rule's own constraint is used, so further product
                            ' matches for the same rule would add nothing. The loop moves on to
                            ' the next profile rule.
                            Exit For
                        End If
                    Next
                Next
            End If
            ' For example, two linked profile rules with max constraints 3 and 5 and code F give
            ' 5. Skipping duplicates in the list has no effect on the maximum.
            For Each constraint As Decimal In constraints
                If constraint > bundleMax Then
                    bundleMax = constraint
                End If
            Next
        End If
        Return bundleMax
    End Function
#End Region

End Class
