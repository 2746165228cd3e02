' Decides whether benefits on the hot-listed EBT card still have first-use months that need moving
' to the active card. CheckTransferAvailability gathers candidate first-use dates for the selected
' economic unit and drops those the active card already got from a TRAN issuance. It then matches
' the rest against food items on HotCardToConsider. It rebuilds _pendingTransferFDTU on every call
' and may also set _currentMonthNeverTransfer, and it returns whether any pending date was found.
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.FoodBenefitDataModule.Interface.BusinessEntities
Imports TALMEBEX.FoodBenefitDataModule.Interface
Imports TALMEBEX.LoginControllerDataModule.Interface
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.Commands
Imports TALMEBEX.FoodRuleDataModule.Interface
Imports TALMEBEX.SystemParameterDataModule.Interface
Imports TALMEBEX.EBTReissuanceService.Interface.Services

Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.EDIS.DataDefinitions
Imports TALMEBEX.Infrastructure.Interface.WICExtensions
Imports TALMEBEX.EBTReissuanceService.Interface.Events
Partial Public Class EBTReissuanceService
    Implements IEBTReissuanceService, IDisposable

    Friend Function CheckTransferAvailability() As Boolean

        ' Replaced on every call, so dates from earlier checks never carry over; when either card
        ' is missing it stays empty and the function returns False.
        _pendingTransferFDTU = New List(Of Date)

        ' First day of the current month; later checks compare first-use dates to it by equality,
        ' so only a date stored as this month's 1st matches.
        Dim startdateCurrent As Date = New Date(Date.Today.Year, Date.Today.Month, 1)

        If (EUCurrentHotCard IsNot Nothing AndAlso EUCurrentActiveCard IsNot Nothing) Then
            Dim FDTUsInCurrentCard As New List(Of Date)

            ' Latest first-use date among saved (not new) participant issuances of the selected
            ' economic unit. The query selects plain Date values, so an empty result yields
            ' Date.MinValue and the nullable still has a value.
            Dim LatestFirstDateTransfer As Date? = (From part In CurrentBenefitFamily.CurrentParticipants
                                                    Where part.CurrentParticipantIncFamily IsNot Nothing AndAlso part.CurrentParticipantIncFamily.IncF_ID = SelectedEconomicUnit
                                                    From issuance In part.cParticipantEBTIssuanceList
                                                    Where Not issuance.isNew
                                                    Order By issuance.FirstUseDtDate Descending
                                                    Select issuance.FirstUseDtDate.Value).FirstOrDefault()

            ' With a recorded transfer availability time, candidates come from the participants'
            ' saved issuances; otherwise they come from hot card food items that are unexpired and
            ' still have quantity.
            If _selectedIncomeFamily.TransferAvailDtTm IsNot Nothing Then
                FDTUsInCurrentCard = (From part In CurrentBenefitFamily.CurrentParticipants
                                      Where part.CurrentParticipantIncFamily IsNot Nothing AndAlso part.CurrentParticipantIncFamily.IncF_ID = SelectedEconomicUnit
                                      From issuance In part.cParticipantEBTIssuanceList
                                      Where Not issuance.isNew
                                      Order By issuance.FirstUseDtDate Descending
                                      Select issuance.FirstUseDtDate.Value Distinct).ToList()
            Else
                FDTUsInCurrentCard = (From issue In EUCurrentHotCard.cEBTIssuanceList From foodItems In issue.cEBTIssuedFoodList
                                      Where foodItems.LastUseDtDate > Date.Today.Date AndAlso foodItems.Quantity > 0
                                      Select foodItems.FirstUseDtDate Distinct).ToList()
            End If

            If FDTUsInCurrentCard IsNot Nothing AndAlso FDTUsInCurrentCard.Count > 0 Then

                ' Candidate months that the active card already received through a TRAN issuance,
                ' which need no further transfer.
                Dim ReissuedFDTU As IEnumerable(Of Date) = (From startDate In FDTUsInCurrentCard From issue In EUCurrentActiveCard.cEBTIssuanceList From foodItems In issue.cEBTIssuedFoodList
                                                            Where foodItems.FirstUseDtDate = startDate AndAlso issue.EBTIssueTypeCd.IsEqual("TRAN")
                                                            Select startDate Distinct).ToList()

                ' The flag set here can be overwritten further down once matching on
                ' HotCardToConsider is done.
                If ReissuedFDTU.Contains(startdateCurrent) Then
                    _currentMonthNeverTransfer = True
                End If

                ' The lists are distinct, so each removal drops one month; for example, three
                ' candidates with two found on TRAN issuances leave one month to check.
                For Each transferedReissuedFDTU As Date In ReissuedFDTU
                    If FDTUsInCurrentCard.Contains(transferedReissuedFDTU) Then
                        FDTUsInCurrentCard.Remove(transferedReissuedFDTU)
                    End If
                Next

                ' MinValue marks that no issuance was found, which skips the rest of the check.
                Dim transferDTTM As DateTimeOffset = DateTimeOffset.MinValue

                If HotCardToConsider IsNot Nothing Then
                    ' The From food clause keeps only issuances with at least one food item, and
                    ' the newest IssueDt among them is taken.
                    transferDTTM = (From x In HotCardToConsider.cEBTIssuanceList From food In x.cEBTIssuedFoodList
                                    Order By x.IssueDt Descending
                                    Select x.IssueDt).FirstOrDefault()
                End If

                If FDTUsInCurrentCard.Count > 0 AndAlso transferDTTM <> DateTimeOffset.MinValue Then
                    Dim transferedDates As IEnumerable(Of Date) = Nothing

                    ' Repeats the same ordering to read the type code of the newest issuance; a
                    ' REIS issuance takes the quantity-aware path below.
                    If (From issue In HotCardToConsider.cEBTIssuanceList From food In issue.cEBTIssuedFoodList
                        Order By issue.IssueDt Descending
                        Select issue).FirstOrDefault().EBTIssueTypeCd = "REIS" Then

                        transferedDates = (From startDate In FDTUsInCurrentCard From issue In HotCardToConsider.cEBTIssuanceList From foodItems In issue.cEBTIssuedFoodList
                                           Where foodItems.FirstUseDtDate = startDate AndAlso foodItems.Quantity > 0
                                           Select startDate Distinct).ToList()

                        ' When no matching item has quantity left, the match falls back to any
                        ' item with that first-use date.
                        If transferedDates Is Nothing OrElse transferedDates.Count() = 0 Then

                            transferedDates = (From startDate In FDTUsInCurrentCard From issue In HotCardToConsider.cEBTIssuanceList From foodItems In issue.cEBTIssuedFoodList
                                               Where foodItems.FirstUseDtDate = startDate
                                               Select startDate Distinct).ToList()

                        End If

                        ' The current month is pending when it is a candidate but was not matched
                        ' on HotCardToConsider; the Contains check keeps it from being added
                        ' twice.
                        If FDTUsInCurrentCard.Contains(startdateCurrent) AndAlso Not _pendingTransferFDTU.Contains(startdateCurrent) AndAlso Not transferedDates.Contains(startdateCurrent) Then
                            _pendingTransferFDTU.Add(startdateCurrent)
                        End If

                    Else

                        ' For other issue types, only items with quantity from issuances dated on
                        ' or before today count as matched.
                        transferedDates = (From startDate In FDTUsInCurrentCard From issue In HotCardToConsider.cEBTIssuanceList From foodItems In issue.cEBTIssuedFoodList
                                           Where foodItems.FirstUseDtDate = startDate AndAlso foodItems.Quantity > 0 AndAlso issue.IssueDt.Date <= Today.Date
                                           Select startDate Distinct).ToList()

                    End If

                    ' Overwrites the earlier flag: it becomes False only when the current month is
                    ' a candidate and at least one month matched.
                    If FDTUsInCurrentCard.Contains(startdateCurrent) AndAlso transferedDates.Count() > 0 Then
                        _currentMonthNeverTransfer = False
                    Else
                        _currentMonthNeverTransfer = True
                    End If

                    If transferedDates.Count() > 0 Then
                        For Each fdtu As Date In transferedDates
                            ' Active card months reissued with quantity left; the query does not
                            ' depend on fdtu, so each pass gives the same list.
                            Dim availDates As IEnumerable(Of Date) = (From issue In EUCurrentActiveCard.cEBTIssuanceList From foodItems In issue.cEBTIssuedFoodList
                                                                      Where foodItems.Quantity > 0 AndAlso issue.EBTIssueTypeCd = "REIS"
                                                                      Select foodItems.FirstUseDtDate Distinct).ToList()

                            ' A matched month is pending when it is not later than
                            ' LatestFirstDateTransfer and the active card holds no REIS quantity
                            ' for it.
                            If LatestFirstDateTransfer.HasValue AndAlso fdtu <= LatestFirstDateTransfer.Value AndAlso Not availDates.Contains(fdtu) Then
                                _pendingTransferFDTU.Add(fdtu)
                            End If
                        Next
                    End If

                End If
            End If
        End If

        ' True whenever any month was added, whether the current month from the REIS branch or a
        ' matched month from the loop.
        Return _pendingTransferFDTU IsNot Nothing AndAlso _pendingTransferFDTU.Count > 0

    End Function
End Class
