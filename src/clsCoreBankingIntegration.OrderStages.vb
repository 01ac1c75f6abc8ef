' Connects order events to core banking by choosing, from the order stage, whether to block,
' release or debit client funds, or to settle a credit facility from redemption proceeds.
' ProcessOrderInCoreBankingPI reads the order row once, for its transaction type, account,
' exchange flag and, for "DB", its child and parent link, then hands off to the stage's routine.
' Status and error text go back through ByRef parameters, and each later step in a chain runs only
' while that status stays Success, or in some branches not Failure. Both methods read the shared
' fields below, which they never assign themselves. ProcessRedemptionProceedsSettlement walks the
' settlement detail rows, posting debits, collateral entries and loan repayments for each row,
' then a balance transfer and one batched repayment.
Imports MWIPWD
Imports IntegraIntegrationLib
Imports System.Data.SqlClient

Partial Public Class clsCoreBankingIntegration
#Region "Credit Facility Settlement"
    ''' <summary>
    ''' Logs each decision point under a number from 1 to 13. DataOutput is used only by the
    ''' refund fund-transfer stage. If a stage falls into no branch that sets
    ''' parintIntegrationStatus, the value the caller passed in comes back unchanged.
    ''' </summary>
    Private Sub ProcessOrderInCoreBankingPI(ByVal parstrAssetClass As String, ByVal parlngOrderNo As Long, ByVal parintOrderStage As CoreBankingIntegrationLib.clsCoreBankingIntegration.enuOrderStage, ByVal parlngCreditFacilitySettHeaderID As Long, ByVal parlngCreditFacilitySettDetailID As Long, ByVal parstrUserName As String, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String, ByVal DataOutput As Dictionary(Of String, String))
        'Code added to process order for Portfolio Investment
        Dim dtbOrderDetails As DataTable = Nothing
        ' Child flag and parent order number are filled only for asset class "DB". For other
        ' classes they stay False and 0 and are passed to PreOrderConfirmation as such.
        Dim bolIsChildOrder As Boolean = False
        ' Stays empty for settlement and refund stages, which skip the order lookup.
        Dim strTransactionType As String = String.Empty
        Dim bolIsExchangeBasedOrder As Boolean = False
        Dim lngParentOrderNo As Long = 0
        Dim lngAccountCode As Long = 0
        ' Logs the incoming values, including the status and message the caller passed in,
        ' before anything can change them.
        LogRequest("ProcessOrderInCoreBanking", 1, enuLogType.InputParameterValue, New String() {"parstrAssetClass", "parlngOrderNo", "parintOrderStage", _
                "parlngCreditFacilitySettHeaderID", "parlngCreditFacilitySettDetailID", "parstrUserName", "parintIntegrationStatus", _
                "parstrErrorMessage"}, parstrAssetClass, parlngOrderNo, parintOrderStage, parlngCreditFacilitySettHeaderID, parlngCreditFacilitySettDetailID, parstrUserName, _
                parintIntegrationStatus, parstrErrorMessage)
        If intIntegrationType = 0 Then
            'if integration with core banking is not required ..then set integtration status as success & return back
            parintIntegrationStatus = enuIntegrationStatus.Success
            Exit Sub
        End If

        Try
            ' Only these nine stages need the order row. RedemptionProceedsSettlement and the
            ' refund stages skip it, so the transaction type is empty and the account code is
            ' 0 for them.
            If parintOrderStage = enuOrderStage.PlaceOrder Or _
                parintOrderStage = enuOrderStage.OMTAuthorization Or _
                parintOrderStage = enuOrderStage.LeverageAuthorization Or _
                parintOrderStage = enuOrderStage.OrderAuthorization Or _
                parintOrderStage = enuOrderStage.OrderPick Or _
                parintOrderStage = enuOrderStage.OrderApply Or _
                parintOrderStage = enuOrderStage.OrderConfirmation Or _
                parintOrderStage = enuOrderStage.OrderCancel Or _
                parintOrderStage = enuOrderStage.OrderReject Then

                'Check if the order is child order or not
                dtbOrderDetails = GetOrderDetails(parstrAssetClass, parlngOrderNo)
                ' A missing order fails the call before any funds move, and this case is
                ' logged as point 2.
                If dtbOrderDetails.Rows.Count <= 0 Then
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "Order details not found"
                    LogRequest("ProcessOrderInCoreBanking", 2, enuLogType.Others, New String() {"parintIntegrationStatus", "parstrErrorMessage"}, parintIntegrationStatus, parstrErrorMessage)
                    Exit Sub
                End If
                With dtbOrderDetails.Rows(0)
                    ' Columns are converted implicitly, so a DBNull here raises an exception,
                    ' which the Catch below turns into Failure.
                    strTransactionType = .Item("TransactionType")
                    lngAccountCode = .Item("AccountCode")
                    ' Only "DB" rows are read for the child flag and parent number; other
                    ' classes keep the defaults.
                    If parstrAssetClass = "DB" Then
                        bolIsChildOrder = .Item("IsChildOrder")
                        lngParentOrderNo = .Item("ParentOrderNo")
                    End If
                End With
                ' A "DB" child order must name its parent. A zero parent number fails the call
                ' before any funds are touched.
                If parstrAssetClass = "DB" And bolIsChildOrder = True And lngParentOrderNo = 0 Then
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "Parent Order No is zero for child order"
                    Exit Sub
                End If
                ' Read for every asset class. For "MF" it decides whether the funds are
                ' handled at the apply stage (not exchange-based) or at the confirmation stage
                ' (exchange-based).
                bolIsExchangeBasedOrder = dtbOrderDetails.Rows(0).Item("IsExchangeBasedOrder")
            End If

            ' Pre-trade stages block funds for purchases only. For example, a "Purchase" order
            ' at PlaceOrder goes to FundBlock, and a "Redemption" order at the same stage
            ' reports Ignored.
            If parintOrderStage = enuOrderStage.PlaceOrder Or _
                parintOrderStage = enuOrderStage.OMTAuthorization Or _
                parintOrderStage = enuOrderStage.LeverageAuthorization Or _
            parintOrderStage = enuOrderStage.OrderAuthorization Then
                LogRequest("ProcessOrderInCoreBanking", 3, enuLogType.Others, New String() {"parstrAssetClass", "parlngOrderNo", "parstrUserName", _
                    "parintIntegrationStatus", "parstrErrorMessage"}, parstrAssetClass, parlngOrderNo, parstrUserName, parintIntegrationStatus, parstrErrorMessage)
                ' ToUpper lets "Purchase" or "purchase" from the order row match.
                If strTransactionType.ToUpper = "PURCHASE" Then
                    LogRequest("ProcessOrderInCoreBanking", 3, enuLogType.Others, New String() {"parstrAssetClass", "parlngOrderNo", "parstrUserName", _
                                    "parintIntegrationStatus", "parstrErrorMessage"}, parstrAssetClass, parlngOrderNo, parstrUserName, parintIntegrationStatus, parstrErrorMessage)
                    FundBlock(parstrAssetClass, parlngOrderNo, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                Else
                    ' Non-purchase orders get Ignored rather than Success at these stages.
                    parintIntegrationStatus = enuIntegrationStatus.Ignored
                End If

            ElseIf parintOrderStage = enuOrderStage.OrderCancel Or parintOrderStage = enuOrderStage.OrderReject Then
                ' Cancel and reject release funds whatever the transaction type. ReleaseFund
                ' gets the stage so it can tell the two apart.
                LogRequest("ProcessOrderInCoreBanking", 4, enuLogType.Others, New String() {"parstrAssetClass", "parlngOrderNo", "parstrUserName", _
                    "parintIntegrationStatus", "parstrErrorMessage"}, parstrAssetClass, parlngOrderNo, parstrUserName, parintIntegrationStatus, parstrErrorMessage)

                ReleaseFund(parstrAssetClass, parlngOrderNo, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
            ElseIf parintOrderStage = enuOrderStage.OrderApply Then
                ' The apply stage acts only on purchases of non-exchange "MF" or of "MA". For
                ' "DB", exchange-based "MF" and non-purchases, the status stays as the caller
                ' passed it.
                LogRequest("ProcessOrderInCoreBanking", 5, enuLogType.Others, New String() {"strTransactionType", "parstrAssetClass", "blIsExchangeBasedOrder"}, strTransactionType, parstrAssetClass, bolIsExchangeBasedOrder)
                If strTransactionType.ToUpper = "PURCHASE" Then
                    If (parstrAssetClass = "MF" And bolIsExchangeBasedOrder = False) Or parstrAssetClass = "MA" Then
                        LogRequest("ProcessOrderInCoreBanking", 6, enuLogType.Others, New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", _
                                   "blIsExchangeBasedOrder", "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, parstrAssetClass, parlngOrderNo, strTransactionType, bolIsChildOrder, bolIsExchangeBasedOrder, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                        ' Passes False as the flag that both confirmation branches pass as
                        ' True.
                        PreOrderConfirmation(parstrAssetClass, parlngOrderNo, strTransactionType, bolIsChildOrder, lngParentOrderNo, bolIsExchangeBasedOrder, parstrUserName, parintOrderStage, False, parintIntegrationStatus, parstrErrorMessage)
                        LogRequest("ProcessOrderInCoreBanking", 7, enuLogType.Others, New String() {"parstrAssetClass", "enuFundTransferLocation.OrderConfirmation", _
                            "parlngOrderNo", "parlngCreditFacilitySettHeaderID", "parlngCreditFacilitySettDetailID", "parstrUserName", "parintIntegrationStatus", _
                            "parstrErrorMessage"}, parstrAssetClass, enuFundTransferLocation.OrderConfirmation, parlngOrderNo, parlngCreditFacilitySettHeaderID, parlngCreditFacilitySettDetailID, parstrUserName, _
                            parintIntegrationStatus, parstrErrorMessage)
                        ' The apply stage debits only on an exact Success. The confirmation
                        ' branches below also go on after Ignored or any other status that is
                        ' not Failure.
                        If parintIntegrationStatus = enuIntegrationStatus.Success Then
                            ' The debit is posted at the OrderConfirmation location even at
                            ' the apply stage. The real stage is passed separately.
                            AutoAuthorizedDebitEntry(parstrAssetClass, enuFundTransferLocation.OrderConfirmation, parlngOrderNo, parlngCreditFacilitySettHeaderID, parlngCreditFacilitySettDetailID, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                        End If
                    End If
                End If

            ElseIf parintOrderStage = enuOrderStage.OrderConfirmation Then
                'Balance Transfer
                If strTransactionType.ToUpper = "PURCHASE" Then
                    ' The two purchase branches make the same calls and differ only in their
                    ' log points (8 and 9 against 10 and 11). A purchase in any other asset
                    ' class does nothing here.
                    If parstrAssetClass = "DB" Or (parstrAssetClass = "MF" And bolIsExchangeBasedOrder = True) Then

                        LogRequest("ProcessOrderInCoreBankingPI", 8, enuLogType.Others, New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", _
                                   "blIsExchangeBasedOrder", "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, parstrAssetClass, parlngOrderNo, strTransactionType, bolIsChildOrder, bolIsExchangeBasedOrder, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                        PreOrderConfirmation(parstrAssetClass, parlngOrderNo, strTransactionType, bolIsChildOrder, lngParentOrderNo, bolIsExchangeBasedOrder, parstrUserName, parintOrderStage, True, parintIntegrationStatus, parstrErrorMessage)
                        ' Any result other than Failure lets the debit follow.
                        If parintIntegrationStatus <> enuIntegrationStatus.Failure Then
                            LogRequest("ProcessOrderInCoreBankingPI", 9, enuLogType.Others, New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", _
                                  "blIsExchangeBasedOrder", "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, parstrAssetClass, parlngOrderNo, strTransactionType, bolIsChildOrder, bolIsExchangeBasedOrder, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                            AutoAuthorizedDebitEntry(parstrAssetClass, enuFundTransferLocation.OrderConfirmation, parlngOrderNo, parlngCreditFacilitySettHeaderID, parlngCreditFacilitySettDetailID, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                        End If
                    ElseIf parstrAssetClass = "MA" Or (parstrAssetClass = "MF" And bolIsExchangeBasedOrder = False) Then
                        LogRequest("ProcessOrderInCoreBankingPI", 10, enuLogType.Others, New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", _
                                   "blIsExchangeBasedOrder", "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, parstrAssetClass, parlngOrderNo, strTransactionType, bolIsChildOrder, bolIsExchangeBasedOrder, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                        PreOrderConfirmation(parstrAssetClass, parlngOrderNo, strTransactionType, bolIsChildOrder, lngParentOrderNo, bolIsExchangeBasedOrder, parstrUserName, parintOrderStage, True, parintIntegrationStatus, parstrErrorMessage)
                        If parintIntegrationStatus <> enuIntegrationStatus.Failure Then
                            LogRequest("ProcessOrderInCoreBankingPI", 11, enuLogType.Others, New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", _
                                   "blIsExchangeBasedOrder", "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, parstrAssetClass, parlngOrderNo, strTransactionType, bolIsChildOrder, bolIsExchangeBasedOrder, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                            AutoAuthorizedDebitEntry(parstrAssetClass, enuFundTransferLocation.OrderConfirmation, parlngOrderNo, parlngCreditFacilitySettHeaderID, parlngCreditFacilitySettDetailID, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                        End If
                    End If
                Else
                    ' For "DB" and "MF" redemptions the proceeds entry is posted first. The
                    ' balance transfer follows only when that entry succeeded and
                    ' IsClientWithNoCreditFacility returns True for the account. "MA"
                    ' redemptions post nothing here.
                    If strTransactionType.ToUpper = "REDEMPTION" Then
                        If parstrAssetClass = "DB" Or parstrAssetClass = "MF" Then
                            AutoAuthorizedDebitEntry(parstrAssetClass, enuFundTransferLocation.OrderConfirmation, parlngOrderNo, parlngCreditFacilitySettHeaderID, parlngCreditFacilitySettDetailID, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                            If parintIntegrationStatus = enuIntegrationStatus.Success Then
                                If IsClientWithNoCreditFacility(lngAccountCode, parstrAssetClass, parlngOrderNo) = True Then
                                    AutoAuthorizedDebitEntryForBalanceTransfer(parstrAssetClass, parlngOrderNo, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                                End If
                            End If
                        End If
                    End If
                End If
                ' The valuation update needs Success from the chain above. Where no branch
                ' ran, such as an "MA" redemption, it depends on the status the caller passed
                ' in.
                If parintIntegrationStatus = enuIntegrationStatus.Success Then
                    SecurityHoldingsValuationUpdateOnline(parstrAssetClass, parlngOrderNo, parintOrderStage, strTransactionType, datLastEODDatePlusOneDay, parstrUserName, parintIntegrationStatus, parstrErrorMessage)
                End If

            ElseIf parintOrderStage = enuOrderStage.RedemptionProceedsSettlement Then
                ' Settlement skips the order lookup and is driven by the header and detail
                ' IDs.
                ProcessRedemptionProceedsSettlement(parstrAssetClass, parlngOrderNo, parintOrderStage, parlngCreditFacilitySettHeaderID, parlngCreditFacilitySettDetailID, parstrUserName, parintIntegrationStatus, parstrErrorMessage)

            ElseIf parintOrderStage = enuOrderStage.RefundModuleFundTransfer Then
                ' The refund stages use only the order number, and DataOutput is passed
                ' straight through to ProcessFundTransfer.
                ProcessFundTransfer(parlngOrderNo, parstrUserName, parintIntegrationStatus, parstrErrorMessage, DataOutput)

            ElseIf parintOrderStage = enuOrderStage.RefundModuleChargeMessageGeneration Then
                ProcessMessageGeneration(parlngOrderNo, parstrUserName, parintIntegrationStatus, parstrErrorMessage)

            End If
            ' Final log point 12 records the outcome for every stage that did not exit early.
            LogRequest("ProcessOrderInCoreBankingPI", 12, enuLogType.Others, New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", _
                                   "blIsExchangeBasedOrder", "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, parstrAssetClass, parlngOrderNo, strTransactionType, bolIsChildOrder, bolIsExchangeBasedOrder, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)

        Catch ex As Exception
            ' Any exception from the order lookup or a called routine ends as Failure, with
            ' the VB Err description added to a fixed prefix.
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Error In Core Banking - " & Err.Description
            LogRequest("ProcessOrderInCoreBankingPI", 13, enuLogType.Others, New String() {"parstrAssetClass", "parlngOrderNo", "parstrUserName", "parintIntegrationStatus", "parstrErrorMessage"}, parstrAssetClass, parlngOrderNo, parstrUserName, parintIntegrationStatus, parstrErrorMessage)
        End Try

    End Sub

    ''' <summary>
    ''' Does nothing, and leaves the status as passed in, when the header ID is 0 or less. A
    ''' detail ID of 0 settles every detail of the header. The method has no Try of its own, so
    ''' exceptions reach the caller's Catch.
    ''' </summary>
    Private Sub ProcessRedemptionProceedsSettlement(ByVal parstrAssetClass As String, ByVal parlngOrderNo As Long, ByVal parintOrderStage As CoreBankingIntegrationLib.clsCoreBankingIntegration.enuOrderStage, ByVal parlngCreditFacilitySettHeaderID As Long, ByVal parlngCreditFacilitySettDetailID As Long, ByVal parstrUserName As String, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String)
        Dim strMWILoanNo As String = String.Empty
        Dim strCoreBankingLoanNo As String = String.Empty
        Dim bolCashCollateral As Boolean = False
        Dim decLoanRepayAmt As Decimal = 0
        Dim decLoanSettlementAmt As Decimal = 0
        Dim decLoanAmtTobePassed As Decimal = 0
        Dim dtb As DataTable = Nothing
        Dim decTransferAmt As Decimal = 0
        Dim strVantageIntgParameter As String = String.Empty
        Dim strSettelementType As String = String.Empty
        Dim dtReceiptDate As DateTime = Nothing
        Dim intCurrencyCd As Integer = 0
        ' Default of 2 decimals; each detail row replaces it with its repayment currency's
        ' decimal count.
        Dim intDecimalCount As Integer = 2
        Dim strProceedType As String = String.Empty
        ' False only for Maturity proceeds received on the loan's maturity date, which skip
        ' the per-loan core banking repayment call.
        Dim blnLoanRepaymentRequired As Boolean = True
        Dim lngCount As Integer = 0
        Dim datMaturityDate As Date = Nothing
        Dim dtbSettDetailIDs As DataTable = Nothing
        Dim strLoantype As String = String.Empty
        Dim lngSettDetailID As Long = 0
        ' Collects one message per Leverage loan, keyed "key" plus the core banking loan
        ' number. Hashtable.Add throws on a duplicate key, so two details that share a loan
        ' number raise an exception.
        Dim hshLoanRepayments As New Hashtable
        Dim strErrMsg As String = ""
        ' Checked after each per-loan repayment call to decide whether to keep that loan's
        ' message, and again after the loop to decide whether to make one batched repayment
        ' call.
        Dim isCreateSingleBatch As Boolean = True

        If parlngCreditFacilitySettHeaderID > 0 Then
            dtb = GetCreditFacilitySettlementHeaderDtl(parlngCreditFacilitySettHeaderID)
            ' With no header row, the transfer amount stays 0, so no balance transfer is made,
            ' and the receipt date keeps its default for the maturity comparison.
            If dtb.Rows.Count > 0 Then
                With dtb.Rows(0)
                    decTransferAmt = .Item("TransferAmt")
                    strProceedType = .Item("ProceedType")
                    dtReceiptDate = .Item("ReceiptDate")
                End With
            End If

            ' A detail ID of 0 selects all details under the header. Otherwise only that
            ' detail is taken.
            If parlngCreditFacilitySettDetailID = 0 Then

                strSQLQuery = "Select [DetailID] From Dtl_CreditFacilitySett Where [HeaderID] = " & parlngCreditFacilitySettHeaderID
            Else
                strSQLQuery = "Select [DetailID] From Dtl_CreditFacilitySett Where [DetailID] = " & parlngCreditFacilitySettDetailID
            End If
            ' An empty result skips the loop, leaving the status as passed in for the final
            ' block.
            dtbSettDetailIDs = objDataAccess.GetTableBySQLQuery(strSQLQuery)

            ' Rows are processed in query order. A failure exits at once, so entries already
            ' posted for earlier rows stay posted.
            For lngCount = 0 To dtbSettDetailIDs.Rows.Count - 1
                lngSettDetailID = dtbSettDetailIDs.Rows(lngCount).Item("DetailID")
                ' Each detail is loaded by its own ID, so later calls in this row use
                ' lngSettDetailID, not the detail ID that was passed in.
                dtb = GetCreditFacilitySettlementDetailDtl(parlngCreditFacilitySettHeaderID, lngSettDetailID)
                If dtb.Rows.Count > 0 Then
                    With dtb.Rows(0)
                        strMWILoanNo = .Item("MWILoanNo")
                        strCoreBankingLoanNo = .Item("CoreBankingLoanNo")
                        bolCashCollateral = .Item("CashCollateral")
                        decLoanRepayAmt = .Item("LoanRepayAmt")
                        decLoanSettlementAmt = .Item("TotalSettAmt")
                        strSettelementType = .Item("SettlementType")
                        intCurrencyCd = .Item("RepayCurrencyCode")
                        datMaturityDate = .Item("LoanMaturitydate")
                        strLoantype = .Item("LoanType")

                        ' Cash collateral loans pass the repayment amount, and others pass the
                        ' total settlement amount. For example, with a repayment of 1000 and a
                        ' total of 1200, 1000 is passed if the flag is set and 1200 if not.
                        If bolCashCollateral = True Then
                            decLoanAmtTobePassed = decLoanRepayAmt
                        Else
                            decLoanAmtTobePassed = decLoanSettlementAmt
                        End If

                        intDecimalCount = GetCurrencyDecimal(intCurrencyCd)
                        ' Rounds half away from zero to the currency's decimals. For example,
                        ' 1234.565 becomes 1234.57 with 2 decimals, and 2.5 becomes 3 with 0
                        ' decimals.
                        decLoanAmtTobePassed = Math.Round(decLoanAmtTobePassed, intDecimalCount, MidpointRounding.AwayFromZero)
                    End With
                    ' A zero or negative amount skips every posting for this detail, and the
                    ' loop goes on with the next one.
                    If decLoanAmtTobePassed > 0 Then
                        ' The case-insensitive "Maturity" check, together with an exact
                        ' DateTime match of maturity date and receipt date, is the only way
                        ' the core banking repayment is skipped.
                        If UCase(strProceedType) = UCase("Maturity") Then
                            If datMaturityDate = dtReceiptDate Then
                                blnLoanRepaymentRequired = False
                            Else
                                blnLoanRepaymentRequired = True
                            End If
                        Else
                            blnLoanRepaymentRequired = True
                        End If

                        ' The first posting for each detail is the debit at the LoanRepayment
                        ' location. The cash collateral entry and everything after it need
                        ' that debit to succeed.
                        AutoAuthorizedDebitEntry(parstrAssetClass, enuFundTransferLocation.LoanRepayment, parlngOrderNo, parlngCreditFacilitySettHeaderID, lngSettDetailID, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                        If parintIntegrationStatus = enuIntegrationStatus.Success Then
                            If bolCashCollateral = True Then
                                AutoAuthorizedDebitEntryForCashCollateral(parstrAssetClass, parlngCreditFacilitySettHeaderID, lngSettDetailID, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                            End If
                        End If

                        If parintIntegrationStatus = enuIntegrationStatus.Success Then
                            ' Only "Leverage" loans get a core banking repayment. Other loan
                            ' types go straight to the loan-system parameter step.
                            If UCase(strLoantype) = UCase("Leverage") Then
                                If blnLoanRepaymentRequired = True Then
                                    LoanRepaymentInCoreBanking(parstrAssetClass, parlngOrderNo, parintOrderStage, strCoreBankingLoanNo, decLoanAmtTobePassed, strSettelementType, parstrUserName, parintIntegrationStatus, parstrErrorMessage, isCreateSingleBatch, strErrMsg)
                                    ' The loan's message is kept for the batched call only
                                    ' when single-batch mode is still set.
                                    If isCreateSingleBatch = True Then
                                        hshLoanRepayments.Add("key" & strCoreBankingLoanNo, strErrMsg)
                                    End If
                                End If
                            End If
                        End If

                        If parintIntegrationStatus = enuIntegrationStatus.Success Then
                            ' When no parameter row is returned, the loan-system repayment is
                            ' skipped for this detail without failing.
                            dtb = FetchParameterForIntegrationWithVantage(parstrAssetClass, lngSettDetailID, parstrUserName, parlngOrderNo, False)
                            If dtb.Rows.Count > 0 Then
                                strVantageIntgParameter = dtb.Rows(0).Item("Parameter")
                                ' The parameter is logged before it is checked, so an empty
                                ' value is recorded as well.
                                MaintainCoreBankingOrderIntgLogDtl(parstrAssetClass, parlngOrderNo, parintOrderStage, enuIntegrationInterface.VantageIntegrationParameter, True, VantageIntegrationInterface.VantageIntegrationParameter, 0, "", False, 0, "", strVantageIntgParameter)

                                ' An empty parameter fails the whole settlement, leaving
                                ' earlier postings in place.
                                If String.IsNullOrEmpty(strVantageIntgParameter) Then
                                    parintIntegrationStatus = enuIntegrationStatus.Failure
                                    parstrErrorMessage = "Incorrect parameter for Loan Repayment In Vantage"
                                    Exit Sub
                                End If

                                ' Always sends the RedemptionProceedsSettlement stage,
                                ' whatever stage reached this method.
                                LoanRepaymentInVantage(parstrAssetClass, parlngOrderNo, enuOrderStage.RedemptionProceedsSettlement, strVantageIntgParameter, parintIntegrationStatus, parstrErrorMessage)
                                If parintIntegrationStatus = enuIntegrationStatus.Failure Then
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If

                Else
                    ' One missing detail aborts the settlement, even after earlier details
                    ' were posted.
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "Credit facility details not found"
                    Exit Sub
                End If
            Next

            'Transfer of Non-Cash Collateral amount for order Auto Funding
            If parintIntegrationStatus = enuIntegrationStatus.Success Then
                ' The header-level transfer runs once after all details, using the detail ID
                ' that was passed in, which may be 0.
                If decTransferAmt > 0 Then
                    AutoAuthorizedDebitEntry(parstrAssetClass, enuFundTransferLocation.BalanceTransfer, parlngOrderNo, parlngCreditFacilitySettHeaderID, parlngCreditFacilitySettDetailID, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                    If parintIntegrationStatus = enuIntegrationStatus.Failure Then
                        Exit Sub
                    End If
                End If

                ' The per-loan messages collected in the loop go to core banking in one
                ' batched repayment call, even when none were collected.
                If isCreateSingleBatch = True Then LoanRepaymentInCoreBanking(parstrAssetClass, parlngOrderNo, parintOrderStage, parstrUserName, parintIntegrationStatus, parstrErrorMessage, hshLoanRepayments)
            End If

        End If

    End Sub

#End Region
End Class
