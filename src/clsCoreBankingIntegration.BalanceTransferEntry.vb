' Posts an automatic debit and credit fund-transfer entry to core banking for a redemption order
' when the client has no credit facility. The order row supplies the amounts, the two bank
' accounts and their currencies, and the exchange rates. Each leg is classified by
' GetFundTransferFlow, converted and rounded, then appended through
' GetCrDrRequestStringForFundTransferAPI to one delimited request string. When the two legs differ
' after rounding, a third currency profit or loss line in the base currency makes up the
' difference. The reply XML is checked for status "S", and its RefNo is recorded through
' MaintainCoreBankingOrderIntgLogDtl.
#Region "IMPORTS"
Imports IntegraIntegrationLib
#End Region

Partial Public Class clsCoreBankingIntegration
    ''' <summary>
    ''' Returns early with Failure and a message for a missing order, an unsupported order stage, an
    ''' unsupported currency flow, an empty reply or a non-"S" status. When no entry is required
    ''' (purchase, another transaction type, or a client with a credit facility), it sends nothing
    ''' and leaves parintIntegrationStatus and parstrErrorMessage unchanged.
    ''' </summary>
    Private Sub AutoAuthorizedDebitEntryForBalanceTransfer(ByVal parstrAssetClass As String, ByVal parlngOrderNo As Long, ByVal parstrUserName As String, ByVal parintOrderStage As enuOrderStage, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String)
        Dim rsTemp As DataTable = Nothing
        Dim blnAutoAuthDebitEntryReqd As Boolean

        Dim lngClientCode As Long
        Dim strClientUCCCode As String
        Dim strSettlementDate As String

        Dim strDisbursalAcc As String
        Dim strRepaymentAcc As String
        Dim strLoadDate As String
        Dim strTransactionType As String

        Dim dblOrderAmt As Decimal
        Dim dblUpfrontFeesAmt As Decimal
        Dim dblTransferChargeAmt As Decimal
        Dim strTransferChargeType As String
        Dim strRMMapCode As String
        Dim dblCCYExchRateforTrans As Decimal
        Dim dblCCYExchRateforFeesPost As Decimal

        Dim strOrderno As String
        Dim strCoreBankingOrderNo As String

        Dim intRequestID As Integer
        Dim strResponseRefNo As String

        Dim blnIsLastRow As Boolean

        Dim strTxnAmtFCY As String
        Dim strExchangeRate As String

        Dim dblNetAmtToDebitFromCustAcct As Decimal

        Dim dblTransferAmt As Decimal

        Dim strTransMapRefNo As String
        Dim strTransGLMapCode As String
        Dim strTransDesc As String
        Dim strTransOurBankRef As String
        Dim strTransCustRef As String
        Dim strTransCrDrFlg As String

        Dim strTransWDFlowType As String

        Dim strFundsInCCY As String

        Dim strSOFBankCCY As String
        Dim strINVBankCCY As String
        Dim intINVBankCCY As Integer
        Dim intSOFBankCCY As Integer
        Dim intCCY As Integer

        Dim dblPostCCYConvRate As Decimal
        Dim intBankDecimals As Integer

        Dim intCoreBankingBaseCCY As Integer

        Dim strCoreBankingBaseCCYShortName As String

#Region "Initialisation"

        strClientUCCCode = String.Empty
        strOrderno = String.Empty
        strSettlementDate = String.Empty
        strCoreBankingOrderNo = String.Empty
        strLoadDate = String.Empty
        strFundsInCCY = String.Empty
        strTxnAmtFCY = String.Empty
        strResponseRefNo = String.Empty
        strDisbursalAcc = String.Empty
        strRepaymentAcc = String.Empty
        strINVBankCCY = String.Empty
        strSOFBankCCY = String.Empty

        intINVBankCCY = 0
        intSOFBankCCY = 0

        strExchangeRate = String.Empty
        strTransGLMapCode = String.Empty
        strTransDesc = String.Empty
        strTransMapRefNo = String.Empty
        strTransOurBankRef = String.Empty
        strTransCustRef = String.Empty
        strTransCrDrFlg = String.Empty

        blnIsLastRow = False

        dblUpfrontFeesAmt = 0
        dblTransferChargeAmt = 0
        strTransactionType = String.Empty
        strRMMapCode = String.Empty

        dblOrderAmt = 0

        blnAutoAuthDebitEntryReqd = False

        dblCCYExchRateforTrans = 0
        dblCCYExchRateforFeesPost = 0

        ' Default of 2 decimals; each leg replaces it with the decimals of its own bank currency
        ' before rounding.
        intBankDecimals = 2

        lngClientCode = 0

        strTransWDFlowType = String.Empty

        dblTransferAmt = 0
        dblNetAmtToDebitFromCustAcct = 0
        dblPostCCYConvRate = 0

#End Region

        ' The base currency code is the conversion target for every GetCurrencyConversionRate call
        ' and the currency of the profit or loss line.
        intCoreBankingBaseCCY = GetBaseCurrencyCode()
        strCoreBankingBaseCCYShortName = GetBaseCurrencyShortName()

        intCCY = 0
        strTransferChargeType = String.Empty


        '--------- Auto Authorised debit entry: Balance Transfer Transaction -----------------------------
        rsTemp = GetOrderDetails(parstrAssetClass, parlngOrderNo)
        LogRequest("GetOrderDetails", 32, enuLogType.Trace, New String() {"parstrAssetClass", "parlngOrderNo"}, parstrAssetClass, parlngOrderNo)

        ' Only the first row is read; extra rows are ignored.
        If rsTemp.Rows.Count > 0 Then
            With rsTemp.Rows(0)

                lngClientCode = CLng(.Item("AccountCode"))
                strClientUCCCode = CStr(.Item("ClientUCCCode"))
                ' The settlement date is sent as yyyyMMdd text, e.g. 2 Mar becomes ...0302.
                strSettlementDate = CDate(.Item("SettlementDate")).ToString("yyyyMMdd")
                strTransactionType = CStr(.Item("TransactionType"))

                dblUpfrontFeesAmt = CDec(.Item("UpfrontFeesAmt"))
                dblTransferChargeAmt = CDec(.Item("TransferChargeAmt"))
                strTransferChargeType = CStr(.Item("TransferChargeType"))

                ' Order confirmation uses the executed TransactionAmt and order apply uses the
                ' requested OrderAmt; any other stage fails here, before the account and currency
                ' fields are read.
                If parintOrderStage = enuOrderStage.OrderConfirmation Then
                    dblOrderAmt = CDec(.Item("TransactionAmt"))
                ElseIf parintOrderStage = enuOrderStage.OrderApply Then
                    dblOrderAmt = CDec(.Item("OrderAmt"))
                Else
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "Auto-Authorized Debit Entry not required at mentioned order stage"
                    Return
                End If

                strRMMapCode = CStr(.Item("RMMapCode"))

                ' CCYExchRateforTrans is used only on the credit leg for LCY->FCY and FCY->LCY;
                ' CCYExchRateforFeesPost is read but not used later in this method.
                dblCCYExchRateforTrans = CDec(.Item("CCYExchRateforTrans"))
                dblCCYExchRateforFeesPost = CDec(.Item("CCYExchRateforFeesPost"))

                ' Case-insensitive match; a purchase, or any type other than these two, leaves the
                ' flag False so no request is sent.
                If strTransactionType.ToUpper() = "PURCHASE" Then
                    '-- Don't do anything

                    blnAutoAuthDebitEntryReqd = False

                ElseIf strTransactionType.ToUpper() = "REDEMPTION" Then

                    ' On a redemption the debit leg uses the INV bank account and currency and the
                    ' credit leg uses the SOF bank account and currency.
                    strDisbursalAcc = CStr(.Item("INVBankAccountNo"))
                    strRepaymentAcc = CStr(.Item("SOFBankAccountNo"))

                    strINVBankCCY = CStr(.Item("INVCurrencyShortName"))
                    strSOFBankCCY = CStr(.Item("SOFCurrencyShortName"))

                    intINVBankCCY = CInt(.Item("INVCurrencyCode"))
                    intSOFBankCCY = CInt(.Item("SOFCurrencyCode"))
                    ' intCCY holds the INV currency code, so both flow checks compare a bank
                    ' currency with the INV currency.
                    intCCY = CInt(.Item("INVCurrencyCode"))

                    ' The entry is built only for clients that IsClientWithNoCreditFacility
                    ' reports as having no credit facility.
                    If IsClientWithNoCreditFacility(lngClientCode, parstrAssetClass, parlngOrderNo) Then
                        blnAutoAuthDebitEntryReqd = True
                    Else
                        blnAutoAuthDebitEntryReqd = False
                    End If
                End If

            End With
        Else
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Order details not found"
            Return
        End If

#Region "Calling Fund Transfer TXN"

        ' Everything below runs only for a qualifying redemption; the order reference is asset
        ' class plus order number (e.g. "DB" and 123 give "DB123") and is sent as both Orderno and
        ' TxnCode.
        If blnAutoAuthDebitEntryReqd = True Then

            strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)
            strOrderno = parstrAssetClass & parlngOrderNo
            strCoreBankingOrderNo = parstrAssetClass & parlngOrderNo
            strLoadDate = datLastEODDatePlusOneDay.ToString("yyyyMMdd")

            ' The five header pairs come first; each leg's Cr/Dr block is appended after them in
            ' the order debit, credit, then profit or loss.
            strRequest = "CustID" & strColumnSeparators & strClientUCCCode & strRowSeparators
            strRequest = strRequest & "Orderno" & strColumnSeparators & strOrderno & strRowSeparators
            strRequest = strRequest & "settlementdate" & strColumnSeparators & strSettlementDate & strRowSeparators
            strRequest = strRequest & "TxnCode" & strColumnSeparators & strCoreBankingOrderNo & strRowSeparators
            strRequest = strRequest & "BookingDate" & strColumnSeparators & strLoadDate & strRowSeparators

            If strTransactionType.ToUpper() = "REDEMPTION" Then
                ' For asset class DB with charge type "E", the transfer charge is also deducted:
                ' 1000 − (10 + 5) = 985; in every other case only the upfront fee is deducted:
                ' 1000 − 10 = 990.
                If (parstrAssetClass = "DB" And strTransferChargeType = "E") Then
                    dblTransferAmt = dblOrderAmt - (dblUpfrontFeesAmt + dblTransferChargeAmt)
                Else
                    dblTransferAmt = dblOrderAmt - dblUpfrontFeesAmt
                End If
            End If

            ' Debit leg. The flow is classified before any conversion, so an unsupported flow
            ' fails without posting anything.
            strTransWDFlowType = GetFundTransferFlow(intINVBankCCY, intCCY)

            If strTransWDFlowType = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "MWI/FAW doesn't support one foreign currency to another foreign currency transfer. Auto Authorized Debit Entry for Balance Transfer in Order Confirmation cannot proceed"
                Return
            ElseIf strTransWDFlowType = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. Auto Authorized Debit Entry for Balance Transfer in Order Confirmation cannot proceed"
                Return
            End If

            ' Decimals and posting rate come from the INV bank currency; the rate converts that
            ' currency to the base currency.
            intBankDecimals = GetCurrencyDecimal(intINVBankCCY)
            dblPostCCYConvRate = GetCurrencyConversionRate(intINVBankCCY, intCoreBankingBaseCCY)


            ' Rounding is AwayFromZero at the bank's decimals, so 985.125 at 2 decimals becomes
            ' 985.13.
            If strTransWDFlowType = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then

                strFundsInCCY = CStr(Math.Round(dblTransferAmt, intBankDecimals, MidpointRounding.AwayFromZero))
                strTxnAmtFCY = ""
                strExchangeRate = ""

            ElseIf strTransWDFlowType = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then

                strFundsInCCY = CStr(Math.Round(dblTransferAmt, intBankDecimals, MidpointRounding.AwayFromZero))
                ' The amount stays in the local currency, and its foreign equivalent is the amount
                ' divided by the posting rate, e.g. 3750 / 3.75 = 1000.00; a zero rate throws
                ' DivideByZeroException.
                strTxnAmtFCY = CStr(Math.Round(dblTransferAmt / dblPostCCYConvRate, intBankDecimals, MidpointRounding.AwayFromZero))
                strExchangeRate = CStr(dblPostCCYConvRate)

            ElseIf strTransWDFlowType = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then

                ' A foreign amount is brought to the local currency with the posting rate, e.g.
                ' 985 × 3.75 = 3693.75, and no foreign fields are sent.
                strFundsInCCY = CStr(Math.Round(dblTransferAmt * dblPostCCYConvRate, intBankDecimals, MidpointRounding.AwayFromZero))
                strTxnAmtFCY = ""
                strExchangeRate = ""

            ElseIf strTransWDFlowType = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then

                strFundsInCCY = CStr(Math.Round(dblTransferAmt * dblPostCCYConvRate, intBankDecimals, MidpointRounding.AwayFromZero))
                strTxnAmtFCY = CStr(Math.Round(dblTransferAmt, intBankDecimals, MidpointRounding.AwayFromZero))
                strExchangeRate = CStr(dblPostCCYConvRate)
            End If


            ' The debit is held as a negative running net, so the credit leg added later cancels
            ' it exactly when both rounded amounts agree.
            dblNetAmtToDebitFromCustAcct = Decimal.Parse(strFundsInCCY) * -1

            strTransGLMapCode = "263"
            strTransDesc = "TRF TO CUST ACCT"
            strTransMapRefNo = ""
            strTransOurBankRef = ""
            strTransCustRef = ""

            ' GL map 263 with the flag "Dr" debits the INV bank account.
            strTransCrDrFlg = "Dr"

            blnIsLastRow = False

            strRequest = strRequest & GetCrDrRequestStringForFundTransferAPI(strDisbursalAcc, strINVBankCCY, strFundsInCCY, strTxnAmtFCY, strExchangeRate, strTransGLMapCode, strTransDesc, strTransMapRefNo, strTransOurBankRef, strTransCustRef, strTransCrDrFlg, blnIsLastRow)


            ' Credit leg. The flow is classified again for the SOF currency, and an unsupported
            ' flow here also fails before anything is sent.
            strTransWDFlowType = GetFundTransferFlow(intSOFBankCCY, intCCY)

            If strTransWDFlowType = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "MWI/FAW doesn't support one foreign currency to another foreign currency transfer. Auto Authorized Debit Entry for Balance Transfer in Order Confirmation cannot proceed"
                Return
            ElseIf strTransWDFlowType = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. Auto Authorized Debit Entry for Balance Transfer in Order Confirmation cannot proceed"
                Return
            End If

            ' Decimals and posting rate are reloaded for the SOF currency, replacing the debit
            ' leg's values.
            intBankDecimals = GetCurrencyDecimal(intSOFBankCCY)
            dblPostCCYConvRate = GetCurrencyConversionRate(intSOFBankCCY, intCoreBankingBaseCCY)

            If strTransWDFlowType = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then

                strFundsInCCY = CStr(Math.Round(dblTransferAmt, intBankDecimals, MidpointRounding.AwayFromZero))
                strTxnAmtFCY = ""
                strExchangeRate = ""

            ElseIf strTransWDFlowType = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then

                ' The amount is first taken to the foreign currency with the order's transaction
                ' rate and then revalued with the posting rate, e.g. 3750 / 3.75 = 1000 × 3.76 =
                ' 3760; a difference from the debit leg flows into the profit or loss line.
                strFundsInCCY = CStr(Math.Round(dblTransferAmt / dblCCYExchRateforTrans * dblPostCCYConvRate, intBankDecimals, MidpointRounding.AwayFromZero))
                strTxnAmtFCY = CStr(Math.Round(dblTransferAmt / dblCCYExchRateforTrans, intBankDecimals, MidpointRounding.AwayFromZero))
                strExchangeRate = CStr(dblPostCCYConvRate)

            ElseIf strTransWDFlowType = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then

                ' Unlike the debit leg, this uses the order's transaction rate instead of the
                ' posting rate: 985 × 3.75 = 3693.75.
                strFundsInCCY = CStr(Math.Round(dblTransferAmt * dblCCYExchRateforTrans, intBankDecimals, MidpointRounding.AwayFromZero))
                strTxnAmtFCY = ""
                strExchangeRate = ""

            ElseIf strTransWDFlowType = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then
                strFundsInCCY = CStr(Math.Round(dblTransferAmt * dblPostCCYConvRate, intBankDecimals, MidpointRounding.AwayFromZero))
                strTxnAmtFCY = CStr(Math.Round(dblTransferAmt, intBankDecimals, MidpointRounding.AwayFromZero))
                strExchangeRate = CStr(dblPostCCYConvRate)
            End If

            ' Net is credit minus debit after rounding; e.g. −3693.75 + 3693.70 = −0.05.
            dblNetAmtToDebitFromCustAcct = dblNetAmtToDebitFromCustAcct + Decimal.Parse(strFundsInCCY)

            strTransGLMapCode = "263"
            strTransDesc = "TRF TO CUST ACCT"
            strTransMapRefNo = ""
            strTransOurBankRef = ""
            strTransCustRef = ""

            strTransCrDrFlg = "Cr"

            ' A zero net means both legs posted the same amount; the credit leg is then the
            ' last row, and otherwise it is not.
            If Math.Abs(dblNetAmtToDebitFromCustAcct) = 0 Then
                blnIsLastRow = True
            Else
                blnIsLastRow = False
            End If

            strRequest = strRequest & GetCrDrRequestStringForFundTransferAPI(strRepaymentAcc, strSOFBankCCY, strFundsInCCY, strTxnAmtFCY, strExchangeRate, strTransGLMapCode, strTransDesc, strTransMapRefNo, strTransOurBankRef, strTransCustRef, strTransCrDrFlg, blnIsLastRow)

            ' A nonzero net adds a balancing line in the base currency, rounded to that currency's
            ' decimals.
            If Math.Abs(dblNetAmtToDebitFromCustAcct) > 0 Then

                intBankDecimals = GetCurrencyDecimal(intCoreBankingBaseCCY)

                ' The line carries the absolute net, e.g. 0.05, and its sign decides the flag
                ' below.
                strFundsInCCY = CStr(Math.Round(Math.Abs(dblNetAmtToDebitFromCustAcct), intBankDecimals, MidpointRounding.AwayFromZero))
                strTxnAmtFCY = ""
                strExchangeRate = ""
                strTransGLMapCode = "263"
                ' The description joins UCC, "-CCY PL-" and the order reference, e.g. "C1-CCY
                ' PL-DB123", and the RM map code is sent as our bank reference.
                strTransDesc = strClientUCCCode & "-CCY PL-" & parstrAssetClass & parlngOrderNo
                strTransMapRefNo = "53004"
                strTransOurBankRef = strRMMapCode
                strTransCustRef = ""

                ' A negative net means the credit leg was smaller than the debit, so this line is
                ' a credit to balance it; a positive net makes it a debit.
                If dblNetAmtToDebitFromCustAcct < 0 Then
                    strTransCrDrFlg = "Cr"
                Else
                    strTransCrDrFlg = "Dr"
                End If

                ' The profit or loss line is always the last row and has an empty account number.
                blnIsLastRow = True
                strRequest = strRequest & GetCrDrRequestStringForFundTransferAPI("", strCoreBankingBaseCCYShortName, _
                                            strFundsInCCY, strTxnAmtFCY, strExchangeRate, _
                                            strTransGLMapCode, strTransDesc, strTransMapRefNo, _
                                            strTransOurBankRef, strTransCustRef, strTransCrDrFlg, blnIsLastRow)
            End If

            LogRequest("Before Calling ProcessIntegraRequestAndReturnIntegraResponse", 32, enuLogType.Trace, New String() {"strRequest"}, strRequest)
            ' Reset before the call, which fills it by reference with the request ID later
            ' written to the integration log.
            intRequestID = 0
            strResponse = ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, strRequestHeader, strRequest, clsIntMiddleware.Interface_Name.CoreBanking, intRequestID)

            ' A reply that is blank after trimming counts as no response received.
            If Trim(strResponse) = "" Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core Banking - Response Not Received"
                Return
            Else

                ' With XmlResolver set to Nothing, external resources named in the reply are not
                ' resolved while it is parsed.
                xResponse.XmlResolver = Nothing
                xResponse.LoadXml(strResponse)
                xData = xResponse.DocumentElement.Item("Data")

                ' Status and ErrorDesc are read from the first matching elements under Data; if
                ' either element is absent, Item(0) is Nothing and reading InnerText throws
                ' instead of returning a failure status.
                strStatus = xData.GetElementsByTagName("Status").Item(0).InnerText
                strErrorDesc = xData.GetElementsByTagName("ErrorDesc").Item(0).InnerText
                ' Only "S" counts as success; the bank's error text is appended to the failure
                ' message.
                If strStatus <> "S" Then
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "Core Banking - Auto Authorized Debit Entry Message Failed. Message From Core Banking: " & strErrorDesc
                    Return
                Else
                    parintIntegrationStatus = enuIntegrationStatus.Success
                    ' Success is set before RefNo is read, so a reply without RefNo throws after
                    ' the status has already been set to Success.
                    strResponseRefNo = xData.GetElementsByTagName("RefNo").Item(0).InnerText

                    ' The bank reference and request ID are stored against the order
                    ' and stage only on success; no log entry is written on failure.
                    MaintainCoreBankingOrderIntgLogDtl(parstrAssetClass, parlngOrderNo, parintOrderStage, clsIntMiddleware.Interface_Name.CoreBanking, False, VantageIntegrationInterface.NA, intRequestID, strResponseRefNo, False, 0, "", "")

                End If

            End If

        End If

#End Region

    End Sub

End Class
