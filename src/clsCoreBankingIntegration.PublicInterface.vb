' Routes investment events (trade stages, order stages, SIP charges and corporate action
' settlements) to core banking operations: blocking and releasing funds, posting auto-authorized
' entries, balance and rate enquiries, and reversals. The order, SIP and corporate action entry
' points run their work between RollbackProcedureTopLayer and RollbackProcedureBottomLayer. If the
' top layer returns Failure, both the work and the bottom layer are skipped. Every outcome reaches
' the caller through the ByRef status and error message parameters. objDataAccess serves the
' business data queries, and objDataAccess_Log serves the integration log that
' RollBackInCoreBanking reads to reverse the calls of a request row by row.
Imports IntegraIntegrationLib

Partial Public Class clsCoreBankingIntegration

    ''' <summary>
    ''' Acts only when parstrAssetClass is "TRE". For any other asset class whose order is found,
    ''' the status and message the caller passed in are left unchanged.
    ''' </summary>
    Private Sub ProcessTradeInCoreBankingPI(parstrAssetClass As String, parlngOrderNo As Long, parintOrderStage As enuOrderStage, parstrUserName As String, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String)
        LogRequest("ProcessTradeInCoreBankingPI", 1, enuLogType.MethodParameterLog, {"parstrAssetClass", "parlngOrderNo", "parintOrderStage", "parstrUserName", "parintIntegrationStatus", "parstrErrorMessage"}, {parstrAssetClass, parlngOrderNo, parintOrderStage, parstrUserName, parintIntegrationStatus, parstrErrorMessage})
        Dim objTable As DataTable = Nothing
        objTable = GetOrderDetails(parstrAssetClass, parlngOrderNo)
        ' An empty order table ends the call with Failure before any bank call is made. The table
        ' itself is used as returned, so GetOrderDetails must not return Nothing.
        If objTable.Rows.Count <= 0 Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Order details not found"
            LogRequest("ProcessTradeInCoreBankingPI", 2, enuLogType.MethodReturnLog, {"parintIntegrationStatus", "parstrErrorMessage"}, {parintIntegrationStatus, parstrErrorMessage})
            Exit Sub
        End If
        If parstrAssetClass = "TRE" Then
            Dim objRow As DataRow
            Dim strTransactionType As String

            objRow = objTable.Rows(0)
            ' Only the first row's TransactionType decides the branch. A DBNull value cannot be
            ' assigned to a String, so it throws InvalidCastException here.
            strTransactionType = objRow("TransactionType")
            objRow = Nothing
            Select Case parintOrderStage
                ' For a purchase, the block is released first and the debit entry is posted only
                ' if the release succeeded. For a sale, nothing is released, so the debit entry
                ' runs only if parintIntegrationStatus already held Success on entry.
                Case enuOrderStage.AutoCashSettlement

                    If strTransactionType = "Purchase" Then
                        ReleaseFund(parstrAssetClass, parlngOrderNo, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                    End If
                    If parintIntegrationStatus = enuIntegrationStatus.Success Then
                        AutoAuthorizedDebitEntryForBalanceTransfer(parstrAssetClass, parlngOrderNo, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                    End If
                ' Allocation blocks the purchase amount in the bank. Sales need no block and are
                ' marked Ignored.
                Case enuOrderStage.BulkOrderAllocation 'Block Fund in Bank
                    If strTransactionType = "Purchase" Then
                        FundBlock(parstrAssetClass, parlngOrderNo, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                    Else
                        parintIntegrationStatus = enuIntegrationStatus.Ignored
                    End If
                ' Cancelling an allocation undoes the block made at BulkOrderAllocation, so only
                ' purchases release funds.
                Case enuOrderStage.BulkOrderAllocationCancel 'Bulk User Allocation Cancel
                    If strTransactionType = "Purchase" Then
                        ReleaseFund(parstrAssetClass, parlngOrderNo, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                    Else
                        parintIntegrationStatus = enuIntegrationStatus.Ignored
                    End If
                ' A trade pool change blocks funds again for purchases by the same FundBlock call
                ' used at allocation.
                Case enuOrderStage.ChangeTradePool
                    If strTransactionType = "Purchase" Then
                        FundBlock(parstrAssetClass, parlngOrderNo, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                    Else
                        parintIntegrationStatus = enuIntegrationStatus.Ignored
                    End If

                ' Any other stage is reported as Ignored, not Failure, so callers that only test
                ' for Failure go on. No return log is written on this path.
                Case Else
                    parintIntegrationStatus = enuIntegrationStatus.Ignored
                    parstrErrorMessage = "Invalid Trade Stage"
                    Exit Sub
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Returns the balance in the bank account's own currency. The account currency code
    ''' GetBankBalance reports is read into a local and discarded.
    ''' </summary>
    Public Function BalanceEnquiry(parstrCustomerID As String, parstrBankAccountNo As String, parstrUserName As String, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String) As Decimal
        BalanceEnquiry = 0
        Dim intBankCurrencyCode As Integer = 0
        If (intIntegrationType = 0) Then
            parintIntegrationStatus = enuIntegrationStatus.Success
            Return 0
        End If
        ' The function name is passed ByRef, so GetBankBalance writes the balance straight into
        ' the return value. On failure the caller must read parintIntegrationStatus, because the
        ' return value alone does not show it.
        GetBankBalance(parstrCustomerID, parstrBankAccountNo, parstrUserName, BalanceEnquiry, intBankCurrencyCode, parintIntegrationStatus, parstrErrorMessage)
    End Function
    ''' <summary>
    ''' parstrParam1 and parstrParam2 are forwarded to GetCurrencyRate unchanged, and the rate it
    ''' writes into the return value is returned as is.
    ''' </summary>
    Public Function CurrencyRate(parstrFromCurrency As String, parstrTocurrency As String, parStrTranType As String, parstrParam1 As String, parstrParam2 As String, parstrUserName As String, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String) As Decimal
        CurrencyRate = 0
        If (intIntegrationType = 0) Then
            parintIntegrationStatus = enuIntegrationStatus.Success
            Return 0
        End If
        GetCurrencyRate(parstrFromCurrency, parstrTocurrency, parStrTranType, parstrParam1, parstrParam2, parstrUserName, CurrencyRate, parintIntegrationStatus, parstrErrorMessage)
    End Function
    ''' <summary>
    ''' Converts the account balance by multiplying it by the caller's rate whenever the currencies
    ''' differ, with no rounding. For example, a balance of 1000 at a rate of 0.25 gives 250. The
    ''' status from GetBankBalance is not checked, so callers must test it before trusting the
    ''' amount.
    ''' </summary>
    Public Function BalanceEnquiryInTransactionCurency(parstrCustomerID As String, parstrBankAccountNo As String, parintTransactionCurrencyCode As Integer, pardecCurrencyConversionRate As Decimal, parstrUserName As String, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String) As Decimal
        BalanceEnquiryInTransactionCurency = 0
        Dim decBankBalance As Decimal = 0
        Dim intBankCurrencyCode As Integer = 0
        Dim decConvAmount As Decimal = 0


        If (intIntegrationType = 0) Then
            parintIntegrationStatus = enuIntegrationStatus.Success
            Return 0
        End If

        GetBankBalance(parstrCustomerID, parstrBankAccountNo, parstrUserName, decBankBalance, intBankCurrencyCode, parintIntegrationStatus, parstrErrorMessage)

        ' intBankCurrencyCode holds what GetBankBalance set. If it left the code at 0, any
        ' non-zero transaction currency counts as different and the multiplication is applied.
        If parintTransactionCurrencyCode <> intBankCurrencyCode Then
            decConvAmount = decBankBalance * pardecCurrencyConversionRate
        Else
            decConvAmount = decBankBalance
        End If
        Return decConvAmount
    End Function
    ''' <summary>
    ''' Answers whether the transaction amount fits within the account balance once that balance is
    ''' expressed in the transaction currency. Log steps 1 to 6 record the input, the early exits,
    ''' the compared values and the result. The two unsupported-flow exits return without writing a
    ''' log.
    ''' </summary>
    Public Function IsBalanceAvailable(parstrCustomerID As String, parstrBankAccountNo As String, pardecTransactionAmount As Decimal, parintTransactionCurrencyCode As Integer, pardecCurrencyConversionRate As Decimal, parstrUserName As String, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String) As Boolean
        IsBalanceAvailable = False
        Dim decBankBalance As Decimal = 0
        Dim intBankCurrencyCode As Integer = 0
        Dim decConvAmount As Decimal = 0
        Dim strFundTransferFlow As String = String.Empty
        Dim intDecimalCount As Integer = 0
        LogRequest("IsBalanceAvailable", 1, enuLogType.MethodParameterLog, {"parstrCustomerID", "parstrBankAccountNo", "pardecTransactionAmount", "parintTransactionCurrencyCode", "pardecCurrencyConversionRate", "parstrUserName", "parintIntegrationStatus", "parstrErrorMessage"}, {parstrCustomerID, parstrBankAccountNo, pardecTransactionAmount, parintTransactionCurrencyCode, pardecCurrencyConversionRate, parstrUserName, parintIntegrationStatus, parstrErrorMessage})
        If intIntegrationType = 0 Then
            parintIntegrationStatus = enuIntegrationStatus.Success
            LogRequest("IsBalanceAvailable", 2, enuLogType.MethodReturnLog, {"parintIntegrationStatus"}, {parintIntegrationStatus})
            Return True
        End If
        GetBankBalance(parstrCustomerID, parstrBankAccountNo, parstrUserName, decBankBalance, intBankCurrencyCode, parintIntegrationStatus, parstrErrorMessage)

        ' Only Failure stops here. Any other status from GetBankBalance lets the check go on with
        ' the balance it returned.
        If parintIntegrationStatus = enuIntegrationStatus.Failure Then
            LogRequest("IsBalanceAvailable", 3, enuLogType.MethodReturnLog, {"parintIntegrationStatus", "ERROR_MESSAGE"}, {parintIntegrationStatus, parstrErrorMessage})
            Return False
        End If

        strFundTransferFlow = GetFundTransferFlow(parintTransactionCurrencyCode, intBankCurrencyCode)
        ' Both rejected flows fail before any conversion is done, so the balance is never compared
        ' for them.
        If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "MWI/FAW doesn't support one foreign currency to another foreign currency transfer. Get Account Balance cannot proceed"
            Return False
        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. Get Account Balance cannot proceed"
            Return False
        End If

        ' The converted balance is rounded to the decimal places of the transaction currency, not
        ' those of the account currency.
        intDecimalCount = GetCurrencyDecimal(parintTransactionCurrencyCode)

        ' Matching currency codes take precedence over the flow, and the balance is compared
        ' unrounded.
        If parintTransactionCurrencyCode = intBankCurrencyCode Then
            decConvAmount = decBankBalance
        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then 'LCY->LCY
            ' Same-class flows with different codes only round the balance; the rate is not
            ' applied. For example, 1000.005 rounded to 2 places gives 1000.01.
            decConvAmount = Math.Round(decBankBalance, intDecimalCount, MidpointRounding.AwayFromZero)
        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then 'LCY->FCY
            ' Local to foreign divides by the rate. A balance of 1000 at rate 3 with 2 decimals
            ' gives 333.33. A rate of 0 makes the Decimal division throw DivideByZeroException,
            ' which is not caught here.
            decConvAmount = Math.Round(decBankBalance / pardecCurrencyConversionRate, intDecimalCount, MidpointRounding.AwayFromZero)
        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then 'FCY->LCY
            ' Foreign to local multiplies by the rate. 250 at 4.1 gives 1025, and a midpoint such
            ' as 2.345 rounds away from zero to 2.35.
            decConvAmount = Math.Round(decBankBalance * pardecCurrencyConversionRate, intDecimalCount, MidpointRounding.AwayFromZero)
        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then 'FCY->FCY
            decConvAmount = Math.Round(decBankBalance, intDecimalCount, MidpointRounding.AwayFromZero)
        End If
        ' If the flow matched none of the branches, decConvAmount is still 0 here. Any positive
        ' amount then fails as insufficient, while an amount of 0 passes.
        LogRequest("IsBalanceAvailable", 4, enuLogType.MethodReturnLog, {"pardecTransactionAmount", "decConvAmount"}, {pardecTransactionAmount, decConvAmount})
        ' An amount equal to the converted balance counts as available.
        If pardecTransactionAmount <= decConvAmount Then
            parintIntegrationStatus = enuIntegrationStatus.Success
            LogRequest("IsBalanceAvailable", 5, enuLogType.MethodReturnLog, {"pardecTransactionAmount", "decConvAmount", "ReturnValue"}, {pardecTransactionAmount, decConvAmount, "True"})
            Return True
        Else
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Insufficient Balance"
            LogRequest("IsBalanceAvailable", 6, enuLogType.MethodReturnLog, {"parintIntegrationStatus", "ERROR_MESSAGE"}, {parintIntegrationStatus, parstrErrorMessage})
            Return False
        End If
    End Function
    ''' <summary>
    ''' Posts SIP charges as two chained entries: customer account to the investment account, then
    ''' investment account to income. The second entry runs only if the first succeeded. The
    ''' calendar ID stands in the order number slot of the rollback layers, and "SIP" stands in the
    ''' asset class slot.
    ''' </summary>
    Public Sub ProcessSIPCharges(parlngSIPCalendarID As Long, parstrUserName As String, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String)
        Dim strAccountType As String
        strAccountType = "SIP"
        RollbackProcedureTopLayer(strAccountType, parlngSIPCalendarID, parstrUserName, enuOrderStage.SIPCharges, parintIntegrationStatus, parstrErrorMessage)
        If parintIntegrationStatus = enuIntegrationStatus.Failure Then Exit Sub
        AutoAuthorizedDebitEntryForSIPChargesCASAToINV(parlngSIPCalendarID, parstrUserName, parintIntegrationStatus, parstrErrorMessage)
        If parintIntegrationStatus = enuIntegrationStatus.Success Then
            AutoAuthorizedDebitEntryForSIPChargesINVToIncome(parlngSIPCalendarID, parstrUserName, parintIntegrationStatus, parstrErrorMessage)

        End If
        ' The bottom layer runs whatever the legs returned, and it receives their final status and
        ' message.
        RollbackProcedureBottomLayer(strAccountType, parlngSIPCalendarID, parstrUserName, enuOrderStage.SIPCharges, parintIntegrationStatus, parstrErrorMessage)
    End Sub
    ''' <summary>
    ''' Loads the settlement details first, so a missing record fails before the top rollback layer
    ''' runs. Nothing is then recorded for rollback.
    ''' </summary>
    Public Sub ProcessCorporateActionSettlement(parstrAssetClass As String, parstrCAType As String, parlngTransactionNo As Long, pardecActualReceiptAmt As Decimal, parstrUserName As String, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String)
        Dim objTable As DataTable = Nothing
        Dim lngAccountCode As Long = 0
        ' Single quotes in the string parameters are doubled before they are embedded in the
        ' query. The numbers are concatenated as text.
        objTable = objDataAccess.GetTableBySQLQuery("Exec [dbo].[usp_GetCouponMaturitySettDtl] @AssetClass = '" & Replace(parstrAssetClass, "'", "''") & "', @CAType = '" & Replace(parstrCAType, "'", "''") & "', @TransactionNo = " & parlngTransactionNo & ", @ActualReceiptAmt = " & pardecActualReceiptAmt & "")
        If objTable.Rows.Count <= 0 Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Corporate Action Settlement details not found"
            Exit Sub
        End If
        Dim objRow As DataRow = objTable.Rows(0)
        ' AccountCode from the first settlement row is used as the customer ID in the credit
        ' facility check.
        lngAccountCode = objRow("AccountCode")
        objRow = Nothing
        RollbackProcedureTopLayer(parstrCAType, parlngTransactionNo, parstrUserName, enuOrderStage.CorporateActionSettlement, parintIntegrationStatus, parstrErrorMessage)
        If parintIntegrationStatus = enuIntegrationStatus.Failure Then Exit Sub
        ' The first leg credits the investment account from NOSTRO. It receives the already loaded
        ' settlement table, so the query is not repeated.
        AutoAuthorizedDebitEntryForCorporateActionSettNOSTROToINV(parstrAssetClass, parstrCAType, parlngTransactionNo, pardecActualReceiptAmt, parstrUserName, objTable, parintIntegrationStatus, parstrErrorMessage)
        If parintIntegrationStatus = enuIntegrationStatus.Success Then
            ' The second leg, which passes the amount on to the customer account, runs only if the
            ' first leg succeeded and IsClientWithNoCreditFacility returns True. Otherwise only
            ' the first leg is posted.
            If IsClientWithNoCreditFacility(lngAccountCode, "", 0) = True Then
                AutoAuthorizedDebitEntryForCorporateActionSettINVToCASA(parstrAssetClass, parstrCAType, parlngTransactionNo, pardecActualReceiptAmt, parstrUserName, objTable, parintIntegrationStatus, parstrErrorMessage)
            End If
        End If
        RollbackProcedureBottomLayer(parstrCAType, parlngTransactionNo, parstrUserName, enuOrderStage.CorporateActionSettlement, parintIntegrationStatus, parstrErrorMessage)
    End Sub
    Public Sub ProcessOrderInCoreBanking(parstrAssetClass As String, parlngOrderNo As Long, parintOrderStage As enuOrderStage, parlngCreditFacilitySettHeaderID As Long, parlngCreditFacilitySettDetailID As Long, parstrUserName As String, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String)
        ' Overload that passes Nothing for DataOutput.
        ProcessOrderInCoreBanking(parstrAssetClass, parlngOrderNo, parintOrderStage, parlngCreditFacilitySettHeaderID, parlngCreditFacilitySettDetailID, parstrUserName, parintIntegrationStatus, parstrErrorMessage, Nothing)
    End Sub
    ''' <summary>
    ''' Wraps ProcessOrderInCoreBankingPI between the two rollback layers and passes DataOutput
    ''' through to it. The bottom layer always runs after the PI call, whatever status that call
    ''' left.
    ''' </summary>
    Public Sub ProcessOrderInCoreBanking(parstrAssetClass As String, parlngOrderNo As Long, parintOrderStage As enuOrderStage, parlngCreditFacilitySettHeaderID As Long, parlngCreditFacilitySettDetailID As Long, parstrUserName As String, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String, DataOutput As Dictionary(Of String, String))
        RollbackProcedureTopLayer(parstrAssetClass, parlngOrderNo, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
        If parintIntegrationStatus = enuIntegrationStatus.Failure Then Exit Sub
        ProcessOrderInCoreBankingPI(parstrAssetClass, parlngOrderNo, parintOrderStage, parlngCreditFacilitySettHeaderID, parlngCreditFacilitySettDetailID, parstrUserName, parintIntegrationStatus, parstrErrorMessage, DataOutput)
        RollbackProcedureBottomLayer(parstrAssetClass, parlngOrderNo, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
    End Sub

    ''' <summary>
    ''' Reverses the bank calls logged under a request ID. It takes the rows
    ''' UspGetCoreBankingRequestForRollback returns, in the order returned, and stops at the first
    ''' Failure. Rows after the failing one stay unreversed, and rows already reversed stay
    ''' reversed. A missing dataset, table or row counts as Success with nothing to undo.
    ''' </summary>
    Public Sub RollBackInCoreBanking(pastrRequestID As String, parstrAssetClass As String, parlngOrderNo As Long, parstrUserName As String, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String)
        Dim dsRollBackdata As New DataSet
        Dim strGetRollBackData As String
        Try
            'Getting the rollback Data for the request id

            strGetRollBackData = "UspGetCoreBankingRequestForRollback '" + Replace(pastrRequestID, "'", "''") + "'"
            dsRollBackdata = objDataAccess_Log.GetDataSetBySQLQuery(strGetRollBackData)
            If Not dsRollBackdata Is Nothing Then

                'Case : If Rollback data Exists

                If dsRollBackdata.Tables.Count > 0 Then
                    If dsRollBackdata.Tables(0).Rows.Count > 0 Then
                        For Each objRow As DataRow In dsRollBackdata.Tables(0).Rows
                            Dim strInterface As String = Convert.ToString(objRow.Item("InterfaceName"))
                            Dim stringResponseApirefno As String = Convert.ToString(objRow.Item("ResponseAPIRefNo"))
                            Dim intInterfaceID As Integer = Convert.ToInt32(objRow.Item("InterfaceID"))
                            Dim intLogId As Integer = Convert.ToInt32(objRow.Item("LogID"))
                            Dim strOrderNo As String = Convert.ToString(objRow.Item("OrderNo"))
                            ' The logged interface name with "Reverse" appended is the name passed
                            ' to CoreBankingReverseAPI for the generic cases below.
                            strInterface = strInterface + "Reverse"

                            ' A row whose InterfaceID matches none of these cases is passed over,
                            ' and the status stays as the previous row, or the caller, left it.
                            Select Case intInterfaceID
                                Case enuCoreBankingInterface.UnauthorizedDebitEntry
                                    'First call the Delete 
                                    Dim strSql As String = "Select ISNULL(RollbackStatus,0) AS RollbackStatus from Dtl_CoreBankingOrderIntgLog WHERE LogID = " & intLogId & " and requestID = '" & Replace(pastrRequestID, "'", "''") & "'"
                                    Dim intRollbackStatus As Integer = Val(objDataAccess_Log.ExecuteScalar(strSql))
                                    If intRollbackStatus = 0 Then
                                        ' This case uses the fixed name
                                        ' "UnauthorizedDebitEntryDelete", not the logged name with
                                        ' "Reverse" appended.
                                        CoreBankingReverseAPI(39, "UnauthorizedDebitEntryDelete", intLogId, stringResponseApirefno, parstrUserName, parintIntegrationStatus, parstrErrorMessage)
                                        If parintIntegrationStatus = enuIntegrationStatus.Failure Then Exit Sub
                                    End If

                                Case enuCoreBankingInterface.ReleaseFund
                                    ' Calls ReleaseFund with the order number from the log row and
                                    ' the OrderConfirmation stage. The row is marked rolled back
                                    ' only after that call does not fail.
                                    ReleaseFund(parstrAssetClass, strOrderNo, parstrUserName, enuOrderStage.OrderConfirmation, parintIntegrationStatus, parstrErrorMessage) 'first Fund unblock call 
                                    If parintIntegrationStatus = enuIntegrationStatus.Failure Then Exit Sub
                                    UpdateCoreBankingRequestForRollback(intLogId, stringResponseApirefno, 1, intInterfaceID)
                                Case enuCoreBankingInterface.FundBlock
                                    ' Looks up the request's pending InterfaceID 25 entry, which
                                    ' must be deleted before the funds can be blocked again.
                                    Dim strSql As String = "Select LogID, ResponseAPIRefNo FROM Dtl_CoreBankingOrderIntgLog WHERE InterfaceID = 25 and RollbackStatus = 0 and requestID = '" & Replace(pastrRequestID, "'", "''") & "'"
                                    Dim RsdtReverseDebit As DataSet = objDataAccess_Log.GetDataSetBySQLQuery(strSql)
                                    ' The status is reset to Success so that the block is made
                                    ' again even when no pending InterfaceID 25 row exists.
                                    parintIntegrationStatus = enuIntegrationStatus.Success
                                    ' Only the first matching row is used, and the delete runs
                                    ' only if its LogID is positive.
                                    If Not RsdtReverseDebit Is Nothing AndAlso RsdtReverseDebit.Tables.Count > 0 AndAlso RsdtReverseDebit.Tables(0).Rows.Count > 0 Then
                                        Dim strResponseAPIRefNo As String = Convert.ToString(RsdtReverseDebit.Tables(0).Rows(0)("ResponseAPIRefNo"))
                                        Dim intReverseLogID As Integer = Convert.ToInt32(RsdtReverseDebit.Tables(0).Rows(0)("LogID"))
                                        If intReverseLogID > 0 Then
                                            CoreBankingReverseAPI(39, "UnauthorizedDebitEntryDelete", intReverseLogID, strResponseAPIRefNo, parstrUserName, parintIntegrationStatus, parstrErrorMessage)
                                            If parintIntegrationStatus = enuIntegrationStatus.Failure Then Exit Sub
                                        End If
                                    End If
                                    If parintIntegrationStatus = enuIntegrationStatus.Success Then
                                        ' This block uses parlngOrderNo from the caller, not the
                                        ' OrderNo of the log row. The FundBlock row is marked
                                        ' rolled back only after the new block does not fail.
                                        FundBlock(parstrAssetClass, parlngOrderNo, parstrUserName, enuOrderStage.OrderAuthorization, parintIntegrationStatus, parstrErrorMessage) 'Block Fund Again 
                                        If parintIntegrationStatus = enuIntegrationStatus.Failure Then Exit Sub
                                        UpdateCoreBankingRequestForRollback(intLogId, stringResponseApirefno, 1, intInterfaceID)
                                    End If

                                Case enuCoreBankingInterface.GSTIncomeAccountCredit
                                    CoreBankingReverseAPI(29, strInterface, intLogId, stringResponseApirefno, parstrUserName, parintIntegrationStatus, parstrErrorMessage)
                                    If parintIntegrationStatus = enuIntegrationStatus.Failure Then Exit Sub

                                    ' This runs only when the reverse call reported exactly
                                    ' Success. Other statuses that are not Failure skip it.
                                    If parintIntegrationStatus = enuIntegrationStatus.Success Then
                                        ' After the GST credit is reversed, the request's pending
                                        ' InterfaceID 25 row is marked rolled back with an empty
                                        ' reference and interface 0. A later FundBlock row in the
                                        ' same request then finds no pending row to delete.
                                        Dim strSql As String = "Select LogID FROM Dtl_CoreBankingOrderIntgLog WHERE InterfaceID = 25 and RollbackStatus = 0 and requestID = '" & Replace(pastrRequestID, "'", "''") & "'"
                                        Dim intFundBlockLogID As Integer = Val(objDataAccess_Log.ExecuteScalar(strSql))
                                        If intFundBlockLogID > 0 Then
                                            UpdateCoreBankingRequestForRollback(intFundBlockLogID, "", 1, 0)
                                        End If
                                    End If
                                Case enuCoreBankingInterface.IncomeAccountCredit
                                    ' The income, tax, SIP, balance enquiry and currency rate
                                    ' cases each pass a fixed numeric first argument and the
                                    ' logged interface name with "Reverse" appended. Each stops
                                    ' the loop on Failure.
                                    CoreBankingReverseAPI(28, strInterface, intLogId, stringResponseApirefno, parstrUserName, parintIntegrationStatus, parstrErrorMessage)
                                    If parintIntegrationStatus = enuIntegrationStatus.Failure Then Exit Sub
                                Case enuCoreBankingInterface.SIPIncomeAccountCredit
                                    CoreBankingReverseAPI(33, strInterface, intLogId, stringResponseApirefno, parstrUserName, parintIntegrationStatus, parstrErrorMessage)
                                    If parintIntegrationStatus = enuIntegrationStatus.Failure Then Exit Sub
                                Case enuCoreBankingInterface.CustomerDebitTaxAccount
                                    CoreBankingReverseAPI(27, strInterface, intLogId, stringResponseApirefno, parstrUserName, parintIntegrationStatus, parstrErrorMessage)
                                    If parintIntegrationStatus = enuIntegrationStatus.Failure Then Exit Sub
                                Case enuCoreBankingInterface.TaxAccountCredit
                                    CoreBankingReverseAPI(30, strInterface, intLogId, stringResponseApirefno, parstrUserName, parintIntegrationStatus, parstrErrorMessage)
                                    If parintIntegrationStatus = enuIntegrationStatus.Failure Then Exit Sub
                                Case enuCoreBankingInterface.CustomerDebitnAccountCredit
                                    'Nothing To be Done
                                    parintIntegrationStatus = enuIntegrationStatus.Success
                                Case enuCoreBankingInterface.SIPIncomeAccountManualCredit
                                    CoreBankingReverseAPI(32, strInterface, intLogId, stringResponseApirefno, parstrUserName, parintIntegrationStatus, parstrErrorMessage)
                                    If parintIntegrationStatus = enuIntegrationStatus.Failure Then Exit Sub
                                Case enuCoreBankingInterface.CustomerSIPFrequencyChange
                                    CoreBankingReverseAPI(35, strInterface, intLogId, stringResponseApirefno, parstrUserName, parintIntegrationStatus, parstrErrorMessage)
                                    If parintIntegrationStatus = enuIntegrationStatus.Failure Then Exit Sub
                                Case enuCoreBankingInterface.CustomerSIPTopup
                                    CoreBankingReverseAPI(36, strInterface, intLogId, stringResponseApirefno, parstrUserName, parintIntegrationStatus, parstrErrorMessage)
                                    If parintIntegrationStatus = enuIntegrationStatus.Failure Then Exit Sub
                                Case enuCoreBankingInterface.BalanceEnquiry
                                    CoreBankingReverseAPI(38, strInterface, intLogId, stringResponseApirefno, parstrUserName, parintIntegrationStatus, parstrErrorMessage)
                                    If parintIntegrationStatus = enuIntegrationStatus.Failure Then Exit Sub
                                Case enuCoreBankingInterface.CurrencyRate
                                    CoreBankingReverseAPI(37, strInterface, intLogId, stringResponseApirefno, parstrUserName, parintIntegrationStatus, parstrErrorMessage)
                                    If parintIntegrationStatus = enuIntegrationStatus.Failure Then Exit Sub
                            End Select
                        Next
                    Else
                        parintIntegrationStatus = enuIntegrationStatus.Success
                    End If
                Else
                    parintIntegrationStatus = enuIntegrationStatus.Success
                End If
            Else
                parintIntegrationStatus = enuIntegrationStatus.Success
            End If
        Catch ex As Exception
            ' Any exception thrown by the log queries or by the called methods ends the rollback
            ' here with Failure. Rows reversed before the exception are not undone again.
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Error In Core Banking - " + Err.Description
        End Try
    End Sub

End Class
