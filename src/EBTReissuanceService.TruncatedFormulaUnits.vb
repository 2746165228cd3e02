' Works out how much of a product's remaining allowance can be issued in whole or rounded
' container counts. It finds the product's issuance code through its container, then converts the
' net allowance into a count of containers and back into allowance units.
Imports TALMEBEX.FoodRuleController.Interface
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.FoodBenefits.Interface
Imports TALMEBEX.EBTReissuanceService.Interface
Imports TALMEBEX.TALMEBEX_Infrastructure.Interface
Imports EDISDataDefinitions
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.BenefitSystemParameterController.Interface
Imports TALMEBEX.BenefitSystemParameterController.Interface.SystemParameters
Imports TALMEBEX.LoginController.Interface.BusinessEntities
Imports TALMEBEX.LoginController.Interface
Imports TALMEBEX.LoginController.Interface.Constants
Imports TALMEBEX.EBTReissuanceService.Interface.BusinessEntities
Partial Public Class EBTReissuanceService
    Implements Global.TALMEBEX.EBTReissuanceService.Interface.Services.IEBTReissuanceService, IDisposable

    ''' <summary>
    ''' computes truncated formula value
    ''' </summary>
    Private Function ComputeTruncatedFormulaUnits(
     ByVal containerID As Guid,
     ByVal nutritionalEquivalent As Decimal,
     ByVal unitsPerContainer As Decimal,
     ByVal maxFRAllowance As Decimal,
     ByVal used As Decimal,
     ByVal returned As Decimal,
     Optional ByVal proportion As Decimal = 1,
     Optional ByVal categoryNr As Short = 0 _
    ) As Decimal
        Dim caseCount As Decimal = 0
        Dim ingredientCount As Decimal = 0
        ' Joins the container to its product. FirstOrDefault gives Nothing when no match exists,
        ' which sends the calculation down the truncation branch below.
        Dim decimalIssuanceCd = (From prodContainer In Me.ProductContainers
                              Where prodContainer.ID = containerID
                              From product In Me.AllProducts
                              Where product.ID = prodContainer.Prod_ID
                              Select product.DecimalBasedIssuanceCd).FirstOrDefault
        ' Returned amounts add back to the allowance and used amounts subtract. For example, 100 +
        ' 10 - 30 = 80.
        Dim netAllowance = maxFRAllowance + returned - used
        If (Not String.IsNullOrWhiteSpace(decimalIssuanceCd)) Then

            'If this is an ingeredient item, compute the truncated item quantity and truncate
            'Ticket 5795 - Issuance formula should be rounded instead of truncated when it is being dispensed as ready to serve.
            If categoryNr = 19 Then
                ingredientCount = CDec(Me.IssuanceRounding(netAllowance / unitsPerContainer, decimalIssuanceCd))
            Else
                ' Divides by nutritionalEquivalent and then by unitsPerContainer, so both must be
                ' nonzero or the Decimal division throws.
                ingredientCount = CDec(Me.IssuanceRounding(netAllowance / nutritionalEquivalent / unitsPerContainer, decimalIssuanceCd))

            End If

        Else
            If categoryNr = 19 Then
                ingredientCount = Math.Truncate(netAllowance / unitsPerContainer)
            Else
                ' For example, 80 / 2 / 12 = 3.33, which truncates to 3 containers.
                ingredientCount = Math.Truncate(netAllowance / nutritionalEquivalent / unitsPerContainer)
            End If
        End If

        ' Category 19 leaves out nutritionalEquivalent here, matching how its count was derived
        ' above.
        If categoryNr = 19 Then
            caseCount = ingredientCount * unitsPerContainer
        Else
            ' Converts the count back to allowance units. For example, 3 * 2 * 12 = 72, which does
            ' not exceed the net allowance of 80.
            caseCount = ingredientCount * nutritionalEquivalent * unitsPerContainer
        End If
        Return caseCount
    End Function

End Class
