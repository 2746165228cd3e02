' Chooses which of a participant's prescriptions governs an EBT benefit window and decides,
' through ByRef outputs, whether that window needs a new-package reissue and which earlier
' issuance it would replace. The prescription is picked first. It is then compared with the
' participant's latest-created issuance for each first-use date. For current-month windows, the
' result also depends on delivery mode, transfer availability and hot-card state held in class
' fields. When no reissue has been decided and the prescription is verified, household members
' issued by the same FI are checked for returned checks, and the window start is recorded in
' _possibleReIssue. A final pass can withdraw the reissue for contract formula cases.
Imports TALMEBEX.EBTReissuanceService.Interface.Services
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.FoodBenefits.Interface.services
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports System.ComponentModel
Imports System.Linq

Partial Public Class EBTReissuanceService
    Implements IEBTReissuanceService, IDisposable

    ''' <summary>
    ''' Returns the chosen prescription or Nothing. newPkgReissue and originalIssuance are written
    ''' only on some paths, so the caller's incoming values stand otherwise. An incoming True for
    ''' newPkgReissue skips the household check below.
    ''' </summary>
    Private Function GetNewRx(ByVal parts As Infrastructure.Interface.BusinessEntities.ClientList(Of ClinicServicesDataModule.Interface.BusinessEntities.cParticipant), ByRef part As ClinicServicesDataModule.Interface.BusinessEntities.cParticipant, ByVal firstUseDt As DateTimeOffset, ByVal lastUseDt As DateTimeOffset, ByRef newPkgReissue As Boolean, ByRef originalIssuance As ClinicServicesDataModule.Interface.BusinessEntities.cParticipantEBTIssuance) As ClinicServicesDataModule.Interface.BusinessEntities.cParticipantRX
        Dim newRx As cParticipantRX = Nothing
        Const ASofDayOfMonth As Integer = 1
        ' First day of the current month. A window counts as current-month only when firstUseDt
        ' falls exactly on this day.
        Dim CurrentMonth As Date = New Date(Date.Today.Year, Date.Today.Month, ASofDayOfMonth)
        ' Keeps the non-duplicate prescription with the latest EffectiveBegDt among those that
        ' start on or before lastUseDt and are still in effect on lastUseDt (no end date, or an
        ' end not earlier). Example: A begins Jan 1 with no end and B begins Mar 15 and ends Apr
        ' 30. For lastUseDt Apr 30, B wins; for May 31, B is skipped and A wins.
        For Each partRx As cParticipantRX In part.cParticipantRXList
            If partRx.DuplicateIn Then
                Continue For
            End If
            If partRx.EffectiveBegDt.Date <= lastUseDt.Date Then
                If partRx.EffectiveEndDt.HasValue Then
                    If partRx.EffectiveEndDt.Value.Date < lastUseDt.Date Then
                        Continue For
                    End If
                End If
                If newRx Is Nothing Then
                    newRx = partRx
                Else
                    ' Strictly greater, so on equal begin dates the one met first in the list is
                    ' kept.
                    If partRx.EffectiveBegDt > newRx.EffectiveBegDt Then
                        newRx = partRx
                    End If
                End If
            End If
        Next

        'Possible reissue depends on if current Rx is newer than FirstUseDt Issuance
        If newRx IsNot Nothing Then
            Dim orderedlst As New ClientList(Of cParticipantEBTIssuance)
            orderedlst.AddRange(part.cParticipantEBTIssuanceList)
            ' Sorted newest first so that the first issuance seen for each date in the next loop
            ' is the latest created.
            orderedlst.SortList("CreateDt", ListSortDirection.Descending)

            ' Example: issuances created Mar 3 and Mar 10, both first usable Apr 1, leave Apr 1
            ' mapped to the Mar 10 ID.
            Dim issueHashtable As New Hashtable
            For Each issue As cParticipantEBTIssuance In orderedlst
                ' Only the latest created issuance is kept for each FirstUseDt date.
                ' Older issuances on the same date are skipped in the next loop. Every
                ' issuance must have FirstUseDt set, because .Value throws on Nothing.
                If Not issueHashtable.ContainsKey(issue.FirstUseDt.Value.Date) Then
                    issueHashtable(issue.FirstUseDt.Value.Date) = issue.ID
                End If
            Next

            ' Walks the unsorted list but considers only saved issuances that won for their date.
            ' The first one inside the window that was issued under a different prescription
            ' decides the outcome and ends the loop.
            For Each issue As cParticipantEBTIssuance In part.cParticipantEBTIssuanceList
                If issue.isNew OrElse Not issueHashtable.ContainsValue(issue.ID) Then
                    Continue For
                End If
                If issue.FirstUseDt.Value.Date >= firstUseDt.Date AndAlso issue.FirstUseDt.Value.Date <= lastUseDt.Date AndAlso
                   newRx.ID <> issue.PRx_ID Then

                    ' For any window not starting on the first of the current month, such an
                    ' issuance always means reissue.
                    If firstUseDt.Date = CurrentMonth Then
                        'P197-2064-1-Row 244-Alerts Corrections and Update Reissuance Policy-ReIssueCurrentMonth get turn on
                        'even there is only Cash issue and no other EBT issue in Current month could in EBT Modal
                        'last else if will fix this bug for CUR_VOULCHER_NO selected as ResubmitRedeem
                        If EBTDeliveryMode = "Smart Card" AndAlso CheckTransferAvailability() Then
                            If Not _pendingTransferFDTU.Contains(firstUseDt.Date) Then
                                newPkgReissue = False
                            Else
                                newPkgReissue = True
                            End If
                            originalIssuance = issue
                        Else
                            ' With a current hot card and _currentMonthNeverTransfer not set,
                            ' reissue only when the selected income family has no
                            ' TransferAvailDtTm. Without such a card, reissue.
                            If EUCurrentHotCard IsNot Nothing AndAlso (Not _currentMonthNeverTransfer) Then

                                If _selectedIncomeFamily.TransferAvailDtTm IsNot Nothing Then
                                    newPkgReissue = False
                                    originalIssuance = issue
                                Else
                                    newPkgReissue = True
                                    originalIssuance = issue

                                End If
                            Else
                                newPkgReissue = True
                                originalIssuance = issue

                            End If
                        End If

                    Else
                        newPkgReissue = True
                        originalIssuance = issue
                    End If
                    Exit For
                End If
            Next
        End If

        'Price Food Changes-Look for all Currently Certified Participants in 
        'the Household.  If any of them have unscheduled food benefits, than
        'generate Possible Reissuance for those Participants
        Dim participantCurrentCertification As Date? = Nothing
        ' Uses the certification covering the window start, falling back to the current one. Its
        ' end date gates the household check, and when both are Nothing the check is not limited.
        Dim currCertification As cCertification = part.CertificationAsOf(firstUseDt.Date)
        If currCertification Is Nothing Then
            currCertification = part.CurrentCertification
        End If
        If currCertification IsNot Nothing Then
            participantCurrentCertification = currCertification.CertificationEndDt.Date
        End If

        ' Reached with newPkgReissue False, so at this point True can only come from the household
        ' loop below.
        If newPkgReissue = False AndAlso newRx IsNot Nothing AndAlso newRx.VerifiedIn Then
            If participantCurrentCertification Is Nothing OrElse
               participantCurrentCertification.Value.Date > firstUseDt Then
                Dim profile As cPProfileReadOnly = _fbService.GetParticipantProfile(part, newRx, firstUseDt.Date, lastUseDt.Date)

                Dim alerts As New ClientList(Of Alert)
                ' The household check runs only when the food package verifies. The alerts
                ' gathered here stay in this local list.
                If newRx.VerifyFoodPackage(part, alerts, profile, firstUseDt.Date, lastUseDt.Date) Then

                    Dim thisIssuanceList = From issue In part.cParticipantEBTIssuanceList Where issue.FirstUseDt.Value.Date >= firstUseDt.Date AndAlso
                                                                                              issue.FirstUseDt.Value.Date <= lastUseDt.Date
                    ' Requires that the participant has no issuance at all in the window, new ones
                    ' included.
                    If thisIssuanceList IsNot Nothing AndAlso thisIssuanceList.Count = 0 Then

                        If parts IsNot Nothing Then


                            For Each p As cParticipant In parts
                                If p IsNot part Then 'If Not Same Participant
                                    ' Only other household members sharing the participant's FI
                                    ' issuance code are examined.
                                    If p.FIIssuanceCd = part.FIIssuanceCd Then ' if Participant was issued by the same FI

                                        ' Returned checks with no returning agency and no reason
                                        ' code whose first use falls inside the window.
                                        Dim checkIssuance = From item In p.cParticipantEBTIssuanceList Where item.CheckReturnedIn AndAlso
                                                            item.CheckReturnedAgencyID Is Nothing AndAlso
                                                            item.CheckReturnedReasonCd Is Nothing AndAlso
                                                            item.FirstUseDt.Value.Date >= firstUseDt.Date AndAlso
                                                            item.FirstUseDt.Value.Date <= lastUseDt.Date
                                        If checkIssuance IsNot Nothing AndAlso checkIssuance.Count > 0 Then


                                            'P197-2064-1-Row 244-Alerts Corrections and Update Reissuance Policy-get truned off enableReissuanceReason
                                            '1st rule check Current Month trun off and set enableReissuanceReason button to true
                                            If firstUseDt = CurrentMonth Then
                                                'if those Participants have unscheduled Food Benefit, than turn on the PR Button
                                                Dim participantRxList = p.cParticipantRXList
                                                ' Because checkIssuance is non-empty here, the cross
                                                ' join reduces to counting p's distinct
                                                ' prescriptions active on firstUseDt. Each
                                                ' qualifying member overwrites _enableReIssueReason
                                                ' with its own result.
                                                Dim unscheduledRxCount = (From issuance In checkIssuance, participantRx In participantRxList
                                                                        Where participantRx.EffectiveBegDt.Date <= firstUseDt.Date AndAlso
                                                                              (Not participantRx.EffectiveEndDt.HasValue OrElse participantRx.EffectiveEndDt.Value.Date >= firstUseDt.Date)
                                                                        Select participantRx Distinct).Count
                                                _enableReIssueReason = unscheduledRxCount > 0
                                            End If
                                            'PossibleReissue dictionary use to holder all participant 
                                            'that get ReIssueCurrentMonth check turn on
                                            If _possibleReIssue.ContainsKey(part.ID) Then
                                                Dim possibleReissueDates As List(Of Date) = _possibleReIssue.Item(part.ID)
                                                If Not possibleReissueDates.Contains(firstUseDt.Date) Then
                                                    possibleReissueDates.Add(firstUseDt.Date)
                                                    _possibleReIssue.Item(part.ID) = possibleReissueDates
                                                End If
                                            Else
                                                Dim possibleReissueDates As New List(Of Date)
                                                possibleReissueDates.Add(firstUseDt.Date)
                                                _possibleReIssue.Add(part.ID, possibleReissueDates)
                                            End If

                                            newPkgReissue = True
                                            ' Stops scanning members once the reason is enabled.
                                            ' Otherwise it continues, so a later member can still
                                            ' enable it while newPkgReissue stays True.
                                            If _enableReIssueReason = True Then
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                        End If
                    End If
                End If

                If newPkgReissue = True Then
                    ' Any saved issuance in the window marks sameNewRxFound. If that issuance uses
                    ' newRx, or starts after newRx ends, the reissue is withdrawn. With no end
                    ' date the nullable comparison yields Nothing, which the If treats as false.
                    Dim sameNewRxFound As Boolean = False
                    For Each issue As cParticipantEBTIssuance In part.cParticipantEBTIssuanceList
                        If Not issue.isNew Then
                            If issue.FirstUseDt.Value.Date >= firstUseDt.Date AndAlso issue.FirstUseDt.Value.Date <= lastUseDt.Date Then
                                sameNewRxFound = True
                                If newRx.ID = issue.PRx_ID OrElse (issue.FirstUseDt > newRx.EffectiveEndDt) Then
                                    newPkgReissue = False
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                    ' The contract formula rule is applied only when no saved issuance was found
                    ' in the window.
                    If sameNewRxFound = False Then
                        If newPkgReissue = True Then
                            Dim profiles = _foodRulesService.GetParticipantProfiles(True, False)

                            Dim search As New Hashtable
                            ' The member profile is looked up by newRx.PPro_ID among the profiles
                            ' from _foodRulesService.
                            search.Add("ID", newRx.PPro_ID)
                            Dim memberProfile = profiles.FindFirstInTheList(search)

                            Dim ageInMonths = part.CalculateAgeInMonths(part.BirthDtDate, firstUseDt.Date)

                            ' DetermineContractFormulaEBT runs before HasContractFormula is read.
                            ' Example: a participant aged 14 months on firstUseDt, with trimmed
                            ' profile type "I" and contract formula, gets no reissue; at 11 months
                            ' the reissue stays.
                            newRx.DetermineContractFormulaEBT()
                            'Baby 5a. Reissuance Rules - PI 38521: Don't reissue few months file if exist Clinic Contract Formula food benefit from MainframeConversion PI34344
                            If ageInMonths >= 12 AndAlso memberProfile.ParticipantTypeCd.Trim = "I" AndAlso newRx.HasContractFormula = True Then
                                newPkgReissue = False
                            End If
                        End If
                    End If

                End If
            End If
        End If

        ' The prescription is returned whether or not a reissue was decided; the decision travels
        ' only through the ByRef arguments.
        Return newRx
    End Function

End Class
