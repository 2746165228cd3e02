' Gathers the EBT issuances on the selected income family's cards that were issued after a given
' date, newest first.
Imports TALMEBEX.Infrastructure.Interface.WICExtensions
Imports System.Linq
Imports TALMEBEX.FoodRuleController.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.EBTReissuanceService.Interface.BusinessEntities
Imports TALMEBEX.EBTReissuanceService.Interface.Services
Imports TALMEBEX.EBTReissuanceService.Interface


Partial Public Class EBTReissuanceService
    Implements IEBTReissuanceService
    Implements IDisposable


    Private Function GetIssueTransactionList(ByVal fdtu As Date) As IEnumerable(Of cEBTIssuance)

        Dim issueList As New List(Of cEBTIssuance)
        For Each card As cEBTCard In SelectedIncomeFamily.cEBTCardList
            issueList.AddRange(card.cEBTIssuanceList)
        Next

        ' The inner From repeats each issuance once per issued food and drops issuances with no
        ' foods; an issue date equal to fdtu is excluded.
        Dim issuances = From t In issueList
                        From f In t.cEBTIssuedFoodList
                        Where t.IssueDt > fdtu
                        Order By t.IssueDt Descending
                        Select t


        ' The query is deferred and is evaluated only when enumerated.
        Return issuances
    End Function
End Class
