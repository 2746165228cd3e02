' Helpers for EBT reissuance that round food quantities to an issuance step, find the latest
' issuance or adjustment type on the active card, count qualifying transactions in a date range,
' and attach adjusted food rows to a pending adjustment. They read shared state
' (EUCurrentActiveCard, SelectedIncomeFamily, _bundledCategoryNrs) and fill
' _adjustmentTransaction. GetSmallestQuantity and IssuanceRounding use the same four codes for the
' step size.
#Region " Imports "

Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.EBTReissuanceService.Interface
Imports TALMEBEX.EBTReissuanceService.Interface.Services

#End Region

Partial Public Class EBTReissuanceService
	Implements IEBTReissuanceService, IDisposable

#Region " Public Methods "

	''' <summary>
	''' Any other code, including Nothing, matches no case and returns the Decimal default of 0.
	''' </summary>
	Public Function GetSmallestQuantity(ByVal issuanceCode As String) As Decimal
		Dim smallestQty As Decimal

		Select Case issuanceCode
			Case "WHOL"
				smallestQty = 1D
			Case "HALF"
				smallestQty = 0.5D
			Case "QRTR"
				smallestQty = 0.25D
			Case "TENS"
				smallestQty = 0.1D
		End Select

		Return smallestQty
	End Function

#End Region

#Region " Private Methods "

	Private Function IssuanceRounding(ByVal qty As Double, ByVal factor As String) As Double
		If qty > 0 Then
			' Splits qty into whole and fractional parts, so 2.7 gives 2 and 0.7, and HALF
			' turns that into 2.5. Fractions always round down. The fraction is taken in
			' Decimal, so 2.3 keeps 0.3 and not 0.29999. CInt throws OverflowException once
			' qty exceeds about 21.4 million.
			Dim beforeDecimal As Integer = CInt(Math.Floor(qty) * 100)
			qty *= 100
			Dim afterDecimal = CDec(qty) - beforeDecimal

			afterDecimal /= 100
			beforeDecimal /= 100

			' A missing factor acts like WHOL: the scaled qty is divided back and truncated to
			' whole units.
			If String.IsNullOrEmpty(factor) Then
				qty = Math.Truncate(qty / 100)
			Else
				Select Case factor
					Case "WHOL"
						qty = Math.Truncate(qty / 100)
					Case "HALF"
						' For example, 3.6 gives 3 and 0.6, which becomes 3.5.
						If afterDecimal < 0.5 Then
							afterDecimal = 0
						Else
							afterDecimal = 0.5
						End If
						qty = beforeDecimal + afterDecimal
					Case "QRTR"
						If afterDecimal < 0.25 Then
							afterDecimal = 0
						ElseIf afterDecimal < 0.5 Then
							afterDecimal = 0.25
						ElseIf afterDecimal < 0.75 Then
							afterDecimal = 0.50
						Else
							afterDecimal = 0.75
						End If
						qty = beforeDecimal + afterDecimal
					Case "TENS"
						' For example, 1.37 gives 0.37, which truncates to 3 tenths, so the result
						' is 1.3.
						afterDecimal = Math.Truncate(10 * afterDecimal)

						qty = beforeDecimal + (afterDecimal / 10)
					Case Else
						' Unknown codes keep three decimals: 2.3456 gives 0.3456, which truncates
						' to 345 thousandths, so the result is 2.345.
						afterDecimal = Math.Truncate(1000 * afterDecimal)

						qty = beforeDecimal + (afterDecimal / 1000)
				End Select
			End If
		Else
			' Zero and negative quantities both come out as 0.
			qty = 0
		End If

		Return qty
	End Function

	''' <summary>
	''' Returns an empty string when neither an issuance nor an adjustment qualifies.
	''' </summary>
	Private Function GetLastIssuanceType(ByVal fdtu As Date) As String
		Dim lastIssuance As String = String.Empty

		'get all issuances and adjustments of the current active card
		Dim issuance As New List(Of cEBTIssuance)
		Dim adjustmentTran As New List(Of cEBTAdjustmentTransaction)
		issuance.AddRange(EUCurrentActiveCard.cEBTIssuanceList)
		adjustmentTran.AddRange(EUCurrentActiveCard.cEBTAdjustmentTransactionList)

		'Grap last issued issuance type
		Dim lastIssuedMonth As cEBTIssuance = (From i In issuance
											   From f In i.cEBTIssuedFoodList
											   Where i.IssueDt > fdtu
											   Order By i.IssueDt Descending
											   Select (i)).FirstOrDefault

		'Grap last adjustment type
		Dim lastAdjustmentTran As cEBTAdjustmentTransaction = (From a In adjustmentTran
															   From f In a.cEBTAdjustmentFoodList
															   Where a.TransactionDt Is Nothing OrElse a.TransactionDt.Value.Date > fdtu
															   Order By a.TransactionDt.GetValueOrDefault().Date Descending
															   Select (a)).FirstOrDefault

		If lastIssuedMonth IsNot Nothing AndAlso lastAdjustmentTran IsNot Nothing Then
			' A tie goes to the adjustment. If the adjustment has no date, the comparison gives
			' Nothing, which counts as False, so the adjustment wins.
			If lastIssuedMonth.IssueDt > lastAdjustmentTran.TransactionDt Then
				lastIssuance = lastIssuedMonth.EBTIssueTypeCd
			Else
				lastIssuance = lastAdjustmentTran.TransTypeCd
			End If
		ElseIf lastIssuedMonth IsNot Nothing AndAlso lastAdjustmentTran Is Nothing Then
			lastIssuance = lastIssuedMonth.EBTIssueTypeCd
		ElseIf lastIssuedMonth Is Nothing AndAlso lastAdjustmentTran IsNot Nothing Then
			lastIssuance = lastAdjustmentTran.TransTypeCd
		End If

		Return lastIssuance
	End Function

	Private Function DegreeOfSeparation(ByVal fdtu As Date, ByVal ldtu As Date, ByVal bundle As Short) As Integer
		' The count starts at 1, so it is 1 when nothing in the range qualifies.
		Dim month As Integer = 1
		Dim eBTCard As New List(Of cEBTCard)
		eBTCard.AddRange(SelectedIncomeFamily.cEBTCardList)

		For Each card As cEBTCard In eBTCard
			For Each p As cARFD4 In card.cARFD4List
				If (p.LocalTxnDtTimeDate >= fdtu AndAlso p.LocalTxnDtTimeDate <= ldtu) AndAlso (p.cARFE2List IsNot Nothing AndAlso p.cARFE2List.Count > 0) Then
					For Each a As cARFE2 In p.cARFE2List
						' A bundled category adds one and ends the scan of that record only when
						' bundle is -1. Otherwise it is skipped. Each non-bundled row adds one.
						If _bundledCategoryNrs.ContainsKey(CShort(a.CategoryNr)) Then
							If Not (_bundledCategoryNrs.ContainsKey(CShort(a.CategoryNr)) AndAlso bundle = -1) Then Continue For
							month += 1
							Exit For
						Else
							month += 1
						End If
					Next
				End If
			Next
		Next

		Return month

	End Function

	Private Sub BuildAdjustedFoodList(ByRef adjFood As cEBTAdjustmentFood)

		With _adjustmentTransaction
			' The header is set only when the first food row is added, so later rows share its ID.
			If .cEBTAdjustmentFoodList.Count <= 0 Then
				.ID = Guid.NewGuid()
				.EBTC_ID = EUCurrentActiveCard.ID
				.TransactionDt = _thisAdjustmentDate
				.TransTypeCd = "CRDB"
				.InsertStfpID = CurrentStfpID
			End If

			adjFood.ID = Guid.NewGuid()
			adjFood.EBTA_ID = .ID
			adjFood.InsertStfpID = CurrentStfpID

			.cEBTAdjustmentFoodList.Add(adjFood)
		End With
	End Sub

#End Region

End Class
