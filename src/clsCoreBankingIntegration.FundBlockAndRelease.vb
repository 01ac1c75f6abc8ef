' Blocks, amends and releases funds in the core banking system for an order, and creates a
' leverage loan through a stored procedure. FundBlock reads the order, picks the SOF or INV
' account, converts the order amount by the transfer flow and sends either an amend request or a
' new block. When the amend API is not usable for an existing block, it first calls ReleaseFund
' and then sends a new block. Requests are key and value rows joined by the class's column and row
' separators. XML responses are read through shared fields, so each call overwrites the request,
' response and query state. A successful call stores or clears the block reference and writes an
' integration log row.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports IntegraIntegrationLib.clsIntMiddleware

Partial Public Class clsCoreBankingIntegration

    ''' <summary>
    ''' Computes the amount to block and either amends the existing block or places a new one,
    ''' then stores the returned reference. Results come back through the ByRef status and
    ''' message.
    ''' </summary>
    Private Sub FundBlock(ByVal parstrAssetClass As String, ByVal parlngOrderNo As Long, _
            ByVal parstrUserName As String, ByVal parintOrderStage As enuOrderStage, _
            ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String)

        Dim dtbCBInputParameters As DataTable = Nothing
        Dim decAmountToBlock As Decimal = 0.0
        Dim intPreviousOrderAuthID As Integer = 0
        Dim intInterfaceID As Integer
        Dim intDecimalPoint As Integer = 2
        Dim intInvTrfCurCode As Integer = 0

        Dim strClientUCC As String = String.Empty
        Dim strAccNo As String = String.Empty
        Dim strAccCcy As String = String.Empty
        Dim intRequestID As Integer = 0
        Dim strNewBlockRef As String = String.Empty
        Dim strRefNo As String = String.Empty
        Dim strBlockRef As String = String.Empty
        Dim strFundTransferFlow As String = String.Empty
        Dim intMatchingAccCurCode As Integer = 0

        Dim objRow As DataRow

        ' When the fund block API is unavailable nothing runs, and the caller's status and
        ' message are left unchanged.
        If APIAvailable(intIntegrationType, enuCoreBankingInterfaces.CoreBankingInterface_FundBlock) Then

            ' Get the Latest Authorization Status
            If parstrAssetClass <> "TRE" Then
                ' Orders other than TRE are blocked only once their latest authorization
                ' status is "A"; any other status returns Ignored. If no authorization row
                ' exists, the block goes ahead.
                strSQLQuery = "Exec [dbo].[usp_GetOrderMaxAuthStatus] " & _
                                    "@AssetClass = '" & Replace(parstrAssetClass, "'", "''") & "', @OrderNo = " & parlngOrderNo & ""
                dtbCBInputParameters = objDataAccess.GetTableBySQLQuery(strSQLQuery)

                If dtbCBInputParameters.Rows.Count > 0 Then
                    objRow = dtbCBInputParameters.Rows(0)
                    intPreviousOrderAuthID = objRow("AuthTypeID")

                    If objRow("AuthStatus") <> "A" Then
                        parintIntegrationStatus = enuIntegrationStatus.Ignored
                        parstrErrorMessage = "Fund block not required at this stage"
                        Return
                    End If
                    objRow = Nothing
                End If
            End If

            dtbCBInputParameters = GetOrderDetails(parstrAssetClass, parlngOrderNo)

            If dtbCBInputParameters.Rows.Count > 0 Then
                objRow = dtbCBInputParameters.Rows(0)

                intInvTrfCurCode = objRow("INVCurrencyCode")
                ' The rounding precision always comes from the SOF currency, even when the INV
                ' account is chosen below. It falls back to 2 only if this line is never
                ' reached.
                intDecimalPoint = GetCurrencyDecimal(objRow("SOFCurrencyCode"))

                strSQLQuery = "Select 1 From TblOrderBankAccount Where OrdBankAccID = 1 And IsRequired = 1"
                ' A required bank account row with ID 1 selects the SOF account, currency and
                ' currency code. Otherwise the INV columns are used. ReleaseFund makes the
                ' same choice, so both act on the same account.
                If objDataAccess.GetTableBySQLQuery(strSQLQuery).Rows.Count > 0 Then
                    strClientUCC = objRow("ClientUCCCode")
                    strAccNo = objRow("SOFBankAccountNo")
                    strAccCcy = objRow("SOFCurrencyShortName")
                    strBlockRef = objRow("BlockRefNo")
                    intMatchingAccCurCode = objRow("SOFCurrencyCode")
                Else
                    strClientUCC = objRow("ClientUCCCode")
                    strAccNo = objRow("INVBankAccountNo")
                    strAccCcy = objRow("INVCurrencyShortName")
                    strBlockRef = objRow("BlockRefNo")
                    intMatchingAccCurCode = objRow("INVCurrencyCode")
                End If

                ' Check the Available Fund in Currency
                Call GetBankBalance(strClientUCC, strAccNo, parstrUserName, _
                                                  0, 0, parintIntegrationStatus, parstrErrorMessage)
                ' The balance call acts only as a gate: only a Failure status stops the block,
                ' and the balance is not compared with the amount here.
                If parintIntegrationStatus = enuIntegrationStatus.Failure Then
                    Return
                End If

                ' Get the flow of Fund Transfer
                strFundTransferFlow = GetFundTransferFlow(intMatchingAccCurCode, intInvTrfCurCode)
                ' The flow compares the chosen account's currency code with the INV transfer
                ' currency. Example with OrderEquityPortionAmt 1000, CCYExchRateforTrans 4 and
                ' 2 decimals: LCY->FCY gives 1000/4 = 250.00 and FCY->LCY gives 1000*4 =
                ' 4000.00. Same-currency flows keep 1000.00. Any flow not listed leaves the
                ' amount at 0.
                If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "MWI/FAW doesn't support one foreign currency to another foreign currency transfer. Amount blocking cannot proceed"
                    Return
                ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. Amount blocking cannot proceed"
                    Return
                ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then
                    ' AwayFromZero rounds midpoints outward, so 12.345 at 2 decimals becomes
                    ' 12.35, not the banker's 12.34.
                    decAmountToBlock = Math.Round(objRow("OrderEquityPortionAmt"), intDecimalPoint, MidpointRounding.AwayFromZero)
                ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then
                    decAmountToBlock = Math.Round(objRow("OrderEquityPortionAmt") / objRow("CCYExchRateforTrans"), intDecimalPoint, MidpointRounding.AwayFromZero)
                ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then
                    decAmountToBlock = Math.Round(objRow("OrderEquityPortionAmt") * objRow("CCYExchRateforTrans"), intDecimalPoint, MidpointRounding.AwayFromZero)
                ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then
                    decAmountToBlock = Math.Round(objRow("OrderEquityPortionAmt"), intDecimalPoint, MidpointRounding.AwayFromZero)
                End If
                objRow = Nothing
            Else
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Order details not found"
                Return
            End If

            ' Identity checks run after the amount is computed but before any request is sent.
            If Trim(strClientUCC) = "" Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Client UCC not present. Amount blocking cannot be processed"
                Return
            End If

            If Trim(strAccNo) = "" Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Bank Account No not present. Amount blocking cannot be processed"
                Return
            End If

            ' The reference is a prefix plus the order number, e.g. MF order 4521 gives
            ' "2004521". Other asset classes, TRE included, send an empty RefNo.
            If parstrAssetClass = "DB" Then
                strRefNo = "100" & parlngOrderNo
            ElseIf parstrAssetClass = "MF" Then
                strRefNo = "200" & parlngOrderNo
            ElseIf parstrAssetClass = "MA" Then
                strRefNo = "300" & parlngOrderNo
            End If

            intInterfaceID = 0

            strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)

            ' An existing block reference means funds are already held. Amending needs both
            ' the amend API and core banking enabled for the account; otherwise the old hold
            ' is released and, only once it is, a new one placed.
            If Not String.IsNullOrEmpty(strBlockRef) Then
                If APIAvailable(intIntegrationType, enuCoreBankingInterfaces.CoreBankingInterface_FundBlockAmend) And IsCoreBankingIntegrationEnabledForBank(strAccNo) Then
                    ' The amend request identifies the hold by TransactionId and sends only
                    ' the new amount, with no currency or reference fields.
                    strRequest = "CustID" & strColumnSeparators & strClientUCC & strRowSeparators
                    strRequest &= "TransactionId" & strColumnSeparators & strBlockRef & strRowSeparators
                    strRequest &= "AccountNo" & strColumnSeparators & strAccNo & strRowSeparators
                    ' The decimal is turned into text by default string conversion, so its
                    ' format follows the current culture.
                    strRequest &= "Amount" & strColumnSeparators & decAmountToBlock & ""
                    intInterfaceID = enuCoreBankingInterfaces.CoreBankingInterface_FundBlockAmend
                Else
                    ' Release Fund
                    Call ReleaseFund(parstrAssetClass, parlngOrderNo, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                    If parintIntegrationStatus <> enuIntegrationStatus.Success Then Return

                    ' Fund block
                    strRequest = "CustID" & strColumnSeparators & strClientUCC & strRowSeparators
                    strRequest &= "AccountNo" & strColumnSeparators & strAccNo & strRowSeparators
                    strRequest &= "AccCurr" & strColumnSeparators & strAccCcy & strRowSeparators
                    strRequest &= "Amount" & strColumnSeparators & decAmountToBlock & strRowSeparators
                    strRequest &= "RefNo" & strColumnSeparators & strRefNo & strRowSeparators
                    strRequest &= "RefType" & strColumnSeparators & "" & strRowSeparators
                    strRequest &= "RefDesc1" & strColumnSeparators & "" & strRowSeparators
                    strRequest &= "RefDesc2" & strColumnSeparators & "" & strRowSeparators
                    strRequest &= "HoldExpiryDate" & strColumnSeparators & ""

                    ' The request is rebuilt after ReleaseFund because that call overwrites
                    ' the shared strRequest, and its Success is replaced by this block's
                    ' result.
                    intInterfaceID = enuCoreBankingInterfaces.CoreBankingInterface_FundBlock
                End If
            Else
                ' Fund block
                strRequest = "CustID" & strColumnSeparators & strClientUCC & strRowSeparators
                strRequest &= "AccountNo" & strColumnSeparators & strAccNo & strRowSeparators
                strRequest &= "AccCurr" & strColumnSeparators & strAccCcy & strRowSeparators
                strRequest &= "Amount" & strColumnSeparators & decAmountToBlock & strRowSeparators
                strRequest &= "RefNo" & strColumnSeparators & strRefNo & strRowSeparators
                strRequest &= "RefType" & strColumnSeparators & "" & strRowSeparators
                strRequest &= "RefDesc1" & strColumnSeparators & "" & strRowSeparators
                strRequest &= "RefDesc2" & strColumnSeparators & "" & strRowSeparators
                strRequest &= "HoldExpiryDate" & strColumnSeparators & ""

                intInterfaceID = enuCoreBankingInterfaces.CoreBankingInterface_FundBlock
            End If

            ' The interface ID chooses amend or block. Whatever intRequestID holds after this
            ' call is what the log records.
            strResponse = ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, strRequestHeader, _
                                                            strRequest, intInterfaceID, intRequestID)
            If Trim(strResponse) = "" Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core Banking - Response Not Received"
                Return
            End If
            ' The response must have a Data element holding Status, ErrorDesc and RefNo. A
            ' missing element throws here, and with no handler in this method the exception
            ' goes to the caller.
            xResponse.LoadXml(strResponse)
            xData = xResponse.DocumentElement("Data")
            strStatus = xData.GetElementsByTagName("Status")(0).InnerText
            strErrorDesc = xData.GetElementsByTagName("ErrorDesc")(0).InnerText

            ' Only "S" counts as success; any other status returns Failure with the core
            ' banking error text.
            If strStatus <> "S" Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core Banking - Fund Block Message Failed. Message From Core Banking: " & strErrorDesc
                Return
            End If

            ' The returned RefNo becomes the stored block reference, which later amend and
            ' release calls send back.
            strNewBlockRef = xData.GetElementsByTagName("RefNo")(0).InnerText
            parintIntegrationStatus = enuIntegrationStatus.Success
            Call UpdateBlockRefNoInMWI(parstrAssetClass, parlngOrderNo, strNewBlockRef, decAmountToBlock)

            ' The log uses the fund block interface name for both new blocks and amendments.
            Call MaintainCoreBankingOrderIntgLogDtl(parstrAssetClass, parlngOrderNo, parintOrderStage, _
                Interface_Name.Interface_FB_Fund_Block, False, _
                        0, intRequestID, strNewBlockRef, False, 0, "", "")

        End If

    End Sub

    ''' <summary>
    ''' Removes the hold recorded for the order and clears the stored reference; status and
    ''' message come back through ByRef.
    ''' </summary>
    Private Sub ReleaseFund(ByVal parstrAssetClass As String, ByVal parlngOrderNo As Long, _
            ByVal parstrUserName As String, ByVal parintOrderStage As enuOrderStage, _
            ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String)

        Dim dtbCBInputParameters As DataTable = Nothing
        Dim objRow As DataRow
        Dim strClientUCC As String = String.Empty
        Dim strAccNo As String = String.Empty
        Dim strBlockRef As String = String.Empty
        Dim intRequestID As Integer = 0

        ' Unlike FundBlock, a missing API here is reported as Ignored rather than leaving the
        ' status unchanged.
        If Not APIAvailable(intIntegrationType, enuCoreBankingInterfaces.CoreBankingInterface_FundUnBlock) Then
            parintIntegrationStatus = enuIntegrationStatus.Ignored
            parstrErrorMessage = "API for AccountUnHold does not exists"
            Return
        End If

        dtbCBInputParameters = GetOrderDetails(parstrAssetClass, parlngOrderNo)

        If dtbCBInputParameters.Rows.Count > 0 Then
            objRow = dtbCBInputParameters.Rows(0)

            strSQLQuery = "Select 1 From TblOrderBankAccount Where OrdBankAccID = 1 And IsRequired = 1"
            ' Same account choice as FundBlock, so the release targets the account that was
            ' blocked.
            If objDataAccess.GetTableBySQLQuery(strSQLQuery).Rows.Count > 0 Then
                strClientUCC = objRow("ClientUCCCode")
                strAccNo = objRow("SOFBankAccountNo")
                strBlockRef = objRow("BlockRefNo")
            Else
                strClientUCC = objRow("ClientUCCCode")
                strAccNo = objRow("INVBankAccountNo")
                strBlockRef = objRow("BlockRefNo")
            End If
            objRow = Nothing
        Else
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Order details not found"
            Return
        End If

        ' The block reference is checked before the UCC and account, so an order with no hold
        ' reports Ignored even if those are missing.
        If Trim(strBlockRef) = "" Then
            parintIntegrationStatus = enuIntegrationStatus.Ignored
            parstrErrorMessage = "Account is not blocked. Release of fund not required"
            Return
        End If

        If Trim(strClientUCC) = "" Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Client UCC not present. Release of fund block cannot be processed"
            Return
        End If

        If Trim(strAccNo) = "" Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Bank Account No not present. Release of fund block cannot be processed"
            Return
        End If

        strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)

        strRequest = "CustID" & strColumnSeparators & strClientUCC & strRowSeparators
        strRequest &= "AccountNo" & strColumnSeparators & strAccNo & strRowSeparators
        ' RefNo is the last row, so no row separator follows it.
        strRequest &= "RefNo" & strColumnSeparators & strBlockRef

        strResponse = ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, strRequestHeader, _
                                                            strRequest, enuCoreBankingInterfaces.CoreBankingInterface_FundUnBlock, intRequestID)
        If Trim(strResponse) = "" Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Core Banking - Response Not Received"
            Return
        End If
        ' Handle Response
        xResponse.LoadXml(strResponse)
        xData = xResponse.DocumentElement("Data")
        strStatus = xData.GetElementsByTagName("Status")(0).InnerText
        strErrorDesc = xData.GetElementsByTagName("ErrorDesc")(0).InnerText

        ' Only "S" counts as success; the stored reference is kept on failure.
        If strStatus <> "S" Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Core Banking - Release Fund Message Failed. Message From Core Banking: " & strErrorDesc
            Return
        End If

        parintIntegrationStatus = enuIntegrationStatus.Success
        ' An empty reference and zero amount reverse the values FundBlock stores after a
        ' successful block.
        Call UpdateBlockRefNoInMWI(parstrAssetClass, parlngOrderNo, "", 0.0)

        ' The log records the reference that was released, since the stored one has just been
        ' cleared.
        Call MaintainCoreBankingOrderIntgLogDtl(parstrAssetClass, parlngOrderNo, parintOrderStage, _
                Interface_Name.Interface_FB_Fund_Unblock, False, _
                        0, intRequestID, strBlockRef, False, 0, "", "")

    End Sub

#Region " Loan Creation "

    ''' <summary>
    ''' Runs the confirmation procedure that creates the loan, returns its output table and loan
    ''' number, writes the loan number to the leverage order, and logs the attempt.
    ''' </summary>
    Private Sub LoanCreationInVantage( _
    ByVal parstrAssetClass As String, ByVal parlngOrderNo As Long, ByVal parintOrderStage As enuOrderStage, _
    ByVal parlngCreditApplicationNo As Long, ByVal parstrParameter As String, _
    ByRef parstrMWILoanNo As String, ByRef pardtOutputFromVantage As DataTable, _
    ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String)

        Dim objSQLDataAdapter As SqlClient.SqlDataAdapter
        Dim objParamReturnException As SqlClient.SqlParameter
        Dim objParamReturnErrorMessage As SqlClient.SqlParameter

        Try

            ' This return is inside the Try, so the Finally block still runs and logs the
            ' Ignored outcome.
            If VantageIntegration() = False Then
                parintIntegrationStatus = enuIntegrationStatus.Ignored
                parstrErrorMessage = "Loan creation in Vantage not required"
                Return
            End If

            ' blException is a class field and is reset so a flag from an earlier call cannot
            ' mark this one failed. With an empty parameter no procedure runs and the result
            ' is Success.
            blException = False
            parstrErrorMessage = ""

            ' Create Loan in Vantage system
            If Not String.IsNullOrEmpty(parstrParameter) Then

                objSqlCommand.Parameters.Clear()

                ' A timeout of 0 lets the procedure run with no time limit.
                objSqlCommand.CommandTimeout = 0
                objSqlCommand.CommandType = CommandType.StoredProcedure
                objSqlCommand.CommandText = "Usp_BuyOrderConfirmation_UpdateInVantage"

                objParamReturnException = New SqlClient.SqlParameter("@Exception", 0)
                objParamReturnException.SqlDbType = SqlDbType.Bit
                objParamReturnException.Direction = ParameterDirection.Output

                objParamReturnErrorMessage = New SqlClient.SqlParameter("@ErrorMsg", "")
                objParamReturnErrorMessage.SqlDbType = SqlDbType.VarChar
                ' Output varchar parameters need an explicit size; 4000 bounds the returned
                ' error text.
                objParamReturnErrorMessage.Size = 4000
                objParamReturnErrorMessage.Direction = ParameterDirection.Output

                objSqlCommand.Parameters.AddWithValue("@Parameter", parstrParameter)
                objSqlCommand.Parameters.Add(objParamReturnException)
                objSqlCommand.Parameters.Add(objParamReturnErrorMessage)

                objSQLDataAdapter = New SqlClient.SqlDataAdapter(objSqlCommand)

                pardtOutputFromVantage = New DataTable()

                ' Fill runs the procedure and loads its first result set. The output
                ' parameters are read only after Fill returns.
                objSQLDataAdapter.Fill(pardtOutputFromVantage)

                blException = Convert.ToBoolean(objParamReturnException.Value)
                ' The message is set whether or not the procedure reported an exception.
                parstrErrorMessage = "Message From Vantage - " & Convert.ToString(objParamReturnErrorMessage.Value)

            End If

            If blException Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                Return
            Else
                parintIntegrationStatus = enuIntegrationStatus.Success
            End If

        Catch ex As Exception
            ' The exception text is appended, so any message from the procedure is kept in
            ' front of it.
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage &= " : Error Occure in LoanCreationInVantage - " & ex.Message & " : Source " & ex.Source
        Finally
            ' Finally runs on every exit, including the early returns and the catch.
            If parintIntegrationStatus = enuIntegrationStatus.Success Then
                If pardtOutputFromVantage.Rows.Count > 0 Then
                    ' The loan number comes from the first result row's MwiLoanNo column.
                    parstrMWILoanNo = pardtOutputFromVantage.Rows(0).Item("MwiLoanNo")
                    ' The update touches only rows whose loan number is null, empty or '0', so
                    ' an existing number is never overwritten. Quotes are doubled to keep the
                    ' literal intact.
                    strSQLQuery = "Update [dbo].[TblLeverageOrderDetails] " & _
                            " Set [LoanAccountNo] = '" & Replace(parstrMWILoanNo, "'", "''") & "' " & _
                            " Where [AssetClass] = '" & Replace(parstrAssetClass, "'", "''") & "' " & _
                            " And [CreditApplicationNo] = " & parlngCreditApplicationNo & _
                            "  And IsNull([LoanAccountNo], '') In ('', '0')"
                    objDataAccess.ExecuteNonQuery(strSQLQuery)
                Else
                    ' A successful run that returns no rows is downgraded to Failure.
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "Output not received from Vanatge after Loan Creation"
                End If
            End If
            ' Every outcome is logged under the Vantage loan creation interface, with the
            ' input parameter and final message joined as the log text.
            Call MaintainCoreBankingOrderIntgLogDtl(parstrAssetClass, parlngOrderNo, parintOrderStage, _
            0, True, _
                    VantageIntegrationInterface.LoanCreation, 0, parstrMWILoanNo, False, 0, "", _
                    parstrParameter & " : " & parstrErrorMessage)
        End Try

    End Sub

#End Region

End Class
