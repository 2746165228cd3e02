''' <summary>
''' Checks that each listed decimal issuance code maps to its smallest issuable quantity, and that
''' an unknown code gives zero.
''' </summary>
Public Class GetSmallestQuantityTests

    <Theory>
    <InlineData("WHOL", 1)>
    <InlineData("HALF", 0.5)>
    <InlineData("QRTR", 0.25)>
    <InlineData("TENS", 0.1)>
    <InlineData("XXXX", 0)>
    Public Sub GivesTheSmallestIssuableQuantityOfTheCode(ByVal code As String, ByVal expected As Double)
        Assert.Equal(CDec(expected), New EBTReissuanceService().GetSmallestQuantity(code))
    End Sub

End Class
