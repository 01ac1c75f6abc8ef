' Sends an order's fund postings to the core banking middleware in three ways. The first is a
' pending (un-authorized) debit built from the order's funding and investment accounts. The second
' authorizes that pending debit by its transaction id. The third is a one-step authorized posting
' whose request comes from a separate builder for order confirmation, loan repayment or balance
' transfer. Each method first asks APIAvailable whether the middleware function exists for
' intIntegrationType and reports Ignored if not; requests are name/value strings joined with the
' instance separators and sent with a header from getHeaderString, and only a reply Status of "S"
' counts as success. The request, response and parsed-status fields are instance state overwritten
' by every call, so calls on one instance must not overlap, and a pending debit must succeed
' before its returned id can be authorized.
Imports System.Xml
Imports enumApiFunctionID = IntegraIntegrationLib.clsIntMiddleware.Interface_Name

''' <summary>
''' Partial class for clsCoreBankingIntegration
''' </summary>
Partial Public Class clsCoreBankingIntegration

#Region " Core Banking Interface Methods "

#Region " Authorized/Un-Authorized Debit Entries "

    ''' <summary>
    ''' Builds and sends a pending debit for one order with up to three legs. The legs are a
    ''' debit on the source-of-funds account, a credit on the investment account and, when the
    ''' two converted amounts differ, a balancing gain/loss leg in base currency. The outcome
    ''' comes back through the ByRef status and message; on success the middleware's
    ''' TransactionId is returned for AuthorizeUnathorizedDebitEntry to authorize later.
    ''' </summary>
    Private Sub UnathorizedDebitEntry(ByVal parstrAssetClass As String, ByVal parlngOrderNo As Long, ByVal parstrUserName As String, ByVal parintOrderStage As enuOrderStage, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String, ByRef parstrUnauthorizedDebitEntryTransactionId As String)
        ' When the function is not offered the call is Ignored rather than failed, and nothing
        ' is read or sent.
        If APIAvailable(intIntegrationType, enumApiFunctionID.CBUnauthorizedDebitEntry) = False Then
            parintIntegrationStatus = enuIntegrationStatus.Ignored
            parstrErrorMessage = "API for Un-Authorized Debit Entry does not exists"
            Exit Sub
        End If

        Dim dtbOrderDetails As DataTable = Nothing
        Dim blIsExchangeBasedOrder As Boolean = False
        Dim intBaseCCYCode As Integer
        Dim intInvestmentCCYCode As Integer
        Dim strBaseCCY As String
        Dim lngCurrencyFundTransferFlow As String
        Dim lngBaseCCYDecimals As Integer
        Dim lngBaseCCYConversionRate As Decimal
        Dim lngTransactionLogId As Integer
        Dim dblPosAmount As Decimal
        Dim strRMMapCode As String

        Dim strTransactionType As String = String.Empty
        Dim strCustomerIDRefNo As String = String.Empty
        Dim strOrderNo As String = String.Empty
        Dim strCreditDebitDate As String = String.Empty
        Dim strTxnMnemonic As String = String.Empty
        Dim strBookingDate As String = String.Empty
        Dim strCreditDebitAmount As String = String.Empty
        Dim strCCYAmount As String = String.Empty
        Dim strAcctID As String = String.Empty
        Dim strCreditDebitAccountNo As String = String.Empty
        Dim strSOFCurrencyShortName As String = String.Empty
        Dim strCCYCode As String = String.Empty
        Dim intDebitCurrencyCode As Integer = 0
        Dim intCreditCurrencyCode As Integer = 0
        Dim strConvRate As String = String.Empty
        Dim strPAYCODE As String = String.Empty
        Dim strNarrative1 As String = String.Empty
        Dim strNarrative2 As String = String.Empty
        Dim strNarrative3 As String = String.Empty
        Dim strProductCategory As String = String.Empty
        Dim strDebit_Credit_Ind As String = String.Empty
        Dim blnIsLastRow As Boolean = False
        Dim datCreditDebitAmtInBaseCurrency As Decimal = 0
        Dim datCreditDebitAmtInBaseConversionRate As Decimal = 0

        'Base Changes
        lngBaseCCYDecimals = 2
        ' The base currency code and short name are looked up once and reused for conversion
        ' rates and for the gain/loss leg.
        lngTransactionLogId = 0
        lngCurrencyFundTransferFlow = String.Empty
        dblPosAmount = 0
        lngBaseCCYConversionRate = 0
        intBaseCCYCode = GetBaseCurrencyCode()
        strBaseCCY = GetBaseCurrencyShortName()
        strRMMapCode = String.Empty
        intInvestmentCCYCode = 0

        'Get data dtbOrderDetails
        dtbOrderDetails = GetOrderDetails(parstrAssetClass, parlngOrderNo)
        ' Only the first row of the order details is used; an empty table ends in Failure with
        ' the not-found message.
        If dtbOrderDetails.Rows.Count > 0 Then
            blIsExchangeBasedOrder = CType(dtbOrderDetails.Rows.Item(0)("IsExchangeBasedOrder"), Boolean)
            strTransactionType = dtbOrderDetails.Rows.Item(0)("TransactionType")
            ' Order number and transaction code are both the asset class joined to the order
            ' number, for example MF and 1234 give MF1234.
            strOrderNo = parstrAssetClass & parlngOrderNo
            strTxnMnemonic = parstrAssetClass & parlngOrderNo

            strBookingDate = datLastEODDatePlusOneDay.ToString("yyyyMMdd")

            ' Source-of-funds fields feed the debit leg and investment fields feed the credit
            ' leg. intInvestmentCCYCode equals the credit currency code, so the credit leg's
            ' flow check compares the investment currency with itself.
            With dtbOrderDetails.Rows(0)
                'Carriving CustID(Primary Client),CreditAC,DebitAC,CreditCCy,Debitccy,CreditCcy,Creditccy
                'Carriving SOF and Investment issuer CCy
                If strTransactionType.ToUpper = "PURCHASE" Then
                    ' Purchases of MA orders, and of MF orders that are not exchange-based,
                    ' settle on the day after the last EOD; every other purchase and every
                    ' non-purchase uses the order's SettlementDate.
                    If (parstrAssetClass = "MF" And blIsExchangeBasedOrder = False) Or (parstrAssetClass = "MA") Then
                        strCreditDebitDate = datLastEODDatePlusOneDay.ToString("yyyyMMdd")
                    Else
                        strCreditDebitDate = CType(.Item("SettlementDate"), Date).ToString("yyyyMMdd")
                    End If
                Else
                    strCreditDebitDate = CType(.Item("SettlementDate"), Date).ToString("yyyyMMdd")
                End If

                strCustomerIDRefNo = .Item("ClientUCCCode")
                strAcctID = .Item("SOFBankAccountNo")
                strCreditDebitAccountNo = .Item("INVBankAccountNo")
                ' The source-of-funds currency becomes the debit leg's currency.
                strSOFCurrencyShortName = .Item("SOFCurrencyShortName")
                strCCYCode = .Item("INVCurrencyShortName")
                intDebitCurrencyCode = .Item("SOFCurrencyCode")
                intCreditCurrencyCode = .Item("INVCurrencyCode")

                intInvestmentCCYCode = .Item("INVCurrencyCode")
                ' All legs start from the transaction's equity portion at confirmation or the
                ' order's at apply; any other stage fails before a request is built.
                If parintOrderStage = enuOrderStage.OrderConfirmation Then
                    datCreditDebitAmtInBaseCurrency = .Item("TransactionEquityPortionAmt")
                ElseIf parintOrderStage = enuOrderStage.OrderApply Then
                    datCreditDebitAmtInBaseCurrency = .Item("OrderEquityPortionAmt")
                Else
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "Un-Authorized Debit Entry not required at mentioned order stage"
                    Exit Sub
                End If

                strRMMapCode = CType(.Item("RMMapCode"), String)
                ' CCYExchRateforTrans is the order's own rate, used only by the debit leg's
                ' LCY->FCY and FCY->LCY conversions.
                datCreditDebitAmtInBaseConversionRate = .Item("CCYExchRateforTrans")
            End With

            ' The header fields are written first, and the currency legs are appended to the
            ' same request string below.
            strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)
            strRequest = "CustID" & strColumnSeparators & strCustomerIDRefNo & strRowSeparators
            strRequest = strRequest & "Orderno" & strColumnSeparators & strOrderNo & strRowSeparators
            strRequest = strRequest & "settlementdate" & strColumnSeparators & strCreditDebitDate & strRowSeparators
            strRequest = strRequest & "TxnCode" & strColumnSeparators & strTxnMnemonic & strRowSeparators
            strRequest = strRequest & "BookingDate" & strColumnSeparators & strBookingDate & strRowSeparators

            ' Finding the Entries of the Transactions 
            lngCurrencyFundTransferFlow = GetFundTransferFlow(intDebitCurrencyCode, intInvestmentCCYCode)

            If lngCurrencyFundTransferFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "MWI/SYRIRO doesn't support one foreign currency to another foreign currency transfer. Un-Authorized debit entry cannot proceed"
                Exit Sub
            ElseIf lngCurrencyFundTransferFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. Un-Authorized debit entry cannot proceed"
                Exit Sub
            Else
                ' Rounding uses the debit currency's decimal places, and conversion uses that
                ' currency's rate to the base currency.
                lngBaseCCYDecimals = GetCurrencyDecimal(intDebitCurrencyCode)
                lngBaseCCYConversionRate = GetCurrencyConversionRate(intDebitCurrencyCode, intBaseCCYCode)

                If lngCurrencyFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then
                    strCreditDebitAmount = Math.Round(datCreditDebitAmtInBaseCurrency, lngBaseCCYDecimals, MidpointRounding.AwayFromZero)
                    strCCYAmount = ""
                    strConvRate = ""
                ElseIf lngCurrencyFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then
                    ' With amount 1000, order rate 4, debit-to-base rate 3.75 and 2 decimals,
                    ' the currency amount is 1000 / 4 = 250.00. The posted amount is 250 *
                    ' 3.75 = 937.50, sent with rate 3.75.
                    strCreditDebitAmount = Math.Round(datCreditDebitAmtInBaseCurrency / datCreditDebitAmtInBaseConversionRate * lngBaseCCYConversionRate, lngBaseCCYDecimals, MidpointRounding.AwayFromZero)
                    strCCYAmount = Math.Round((datCreditDebitAmtInBaseCurrency / datCreditDebitAmtInBaseConversionRate), lngBaseCCYDecimals, MidpointRounding.AwayFromZero)
                    strConvRate = lngBaseCCYConversionRate
                ElseIf lngCurrencyFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then
                    ' FCY->LCY multiplies by the order's rate and LCY->LCY posts the amount
                    ' unchanged; both send an empty currency amount and rate.
                    strCreditDebitAmount = Math.Round(datCreditDebitAmtInBaseCurrency * datCreditDebitAmtInBaseConversionRate, lngBaseCCYDecimals, MidpointRounding.AwayFromZero)
                    strCCYAmount = ""
                    strConvRate = ""
                ElseIf lngCurrencyFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then
                    ' FCY->FCY posts the amount times the debit-to-base rate and sends the
                    ' unconverted amount as the currency amount.
                    strCreditDebitAmount = Math.Round(datCreditDebitAmtInBaseCurrency * lngBaseCCYConversionRate, lngBaseCCYDecimals, MidpointRounding.AwayFromZero)
                    strCCYAmount = Math.Round(datCreditDebitAmtInBaseCurrency, lngBaseCCYDecimals, MidpointRounding.AwayFromZero)
                    strConvRate = lngBaseCCYConversionRate
                End If
                ' The running balance starts as the negated debit. The rounded string is
                ' parsed back, so the balance uses the posted figure; both the implicit
                ' decimal-to-string conversion and Decimal.Parse follow the current culture.
                dblPosAmount = Decimal.Parse(strCreditDebitAmount) * (-1)

                strPAYCODE = "263"
                strNarrative1 = "PUR " & parstrAssetClass & parlngOrderNo
                strNarrative2 = ""
                strNarrative3 = ""
                strProductCategory = ""
                strDebit_Credit_Ind = "Dr"
                ' The debit leg is never the last row.
                blnIsLastRow = False
                strRequest = strRequest & GetCrDrRequestStringForFundTransferAPI(strAcctID, strSOFCurrencyShortName, strCreditDebitAmount, strCCYAmount, strConvRate, strPAYCODE, strNarrative1, strNarrative2, strNarrative3, strProductCategory, strDebit_Credit_Ind, blnIsLastRow)
            End If

            ' Credit leg: the flow is judged again for the investment account's currency. A
            ' failure here exits after the debit leg was appended, but nothing is sent.
            lngCurrencyFundTransferFlow = GetFundTransferFlow(intCreditCurrencyCode, intInvestmentCCYCode)
            If lngCurrencyFundTransferFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "MWI/SYRIRO doesn't support one foreign currency to another foreign currency transfer. Un-Authorized debit entry cannot proceed"
                Exit Sub
            ElseIf lngCurrencyFundTransferFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. Un-Authorized debit entry cannot proceed"
                Exit Sub
            Else
                ' Credit leg decimals and rate come from the credit currency; unlike the debit
                ' leg, the order's own rate is not used.
                lngBaseCCYDecimals = GetCurrencyDecimal(intCreditCurrencyCode)
                lngBaseCCYConversionRate = GetCurrencyConversionRate(intCreditCurrencyCode, intBaseCCYCode)
                If lngCurrencyFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then
                    strCreditDebitAmount = Math.Round(datCreditDebitAmtInBaseCurrency, lngBaseCCYDecimals, MidpointRounding.AwayFromZero)
                    strCCYAmount = ""
                    strConvRate = ""
                ElseIf lngCurrencyFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then
                    ' With amount 1000, credit-to-base rate 3.75 and 2 decimals, the posted
                    ' amount stays 1000.00 and the currency amount is 1000 / 3.75 = 266.67.
                    strCreditDebitAmount = Math.Round(datCreditDebitAmtInBaseCurrency, lngBaseCCYDecimals, MidpointRounding.AwayFromZero)
                    strCCYAmount = Math.Round((datCreditDebitAmtInBaseCurrency / lngBaseCCYConversionRate), lngBaseCCYDecimals, MidpointRounding.AwayFromZero)
                    strConvRate = lngBaseCCYConversionRate
                ElseIf lngCurrencyFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then
                    ' FCY->LCY multiplies by the credit-to-base rate and sends no currency
                    ' amount or rate.
                    strCreditDebitAmount = Math.Round(datCreditDebitAmtInBaseCurrency * lngBaseCCYConversionRate, lngBaseCCYDecimals, MidpointRounding.AwayFromZero)
                    strCCYAmount = ""
                    strConvRate = ""
                ElseIf lngCurrencyFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then
                    strCreditDebitAmount = Math.Round(datCreditDebitAmtInBaseCurrency * lngBaseCCYConversionRate, lngBaseCCYDecimals, MidpointRounding.AwayFromZero)
                    strCCYAmount = Math.Round(datCreditDebitAmtInBaseCurrency, lngBaseCCYDecimals, MidpointRounding.AwayFromZero)
                    strConvRate = lngBaseCCYConversionRate
                End If
                ' The balance becomes credit minus debit; with the figures 937.50 and 1000.00
                ' above it is 62.50.
                dblPosAmount += Decimal.Parse(strCreditDebitAmount)

                strPAYCODE = "263"
                strNarrative1 = "PUR " & parstrAssetClass & parlngOrderNo
                strNarrative2 = ""
                strNarrative3 = ""
                strProductCategory = ""
                strDebit_Credit_Ind = "Cr"
                ' The credit leg is the last row only when debit and credit are equal,
                ' which is exactly when no gain/loss leg follows.
                If Math.Abs(dblPosAmount) = 0 Then
                    blnIsLastRow = True
                Else
                    blnIsLastRow = False
                End If
                strRequest = strRequest & GetCrDrRequestStringForFundTransferAPI(strCreditDebitAccountNo, strCCYCode, strCreditDebitAmount, strCCYAmount, strConvRate, strPAYCODE, strNarrative1, strNarrative2, strNarrative3, strProductCategory, strDebit_Credit_Ind, blnIsLastRow)
            End If

            ' Any difference is posted as a third leg in base currency with no account number,
            ' rounded to the base currency's decimals. A balance of 62.50 gives a debit of
            ' 62.50 and a negative balance gives a credit, so the three legs net to zero.
            If Math.Abs(dblPosAmount) > 0 Then
                lngBaseCCYDecimals = GetCurrencyDecimal(intBaseCCYCode)

                strCreditDebitAmount = Math.Round(Math.Abs(dblPosAmount), lngBaseCCYDecimals, MidpointRounding.AwayFromZero)
                strCCYAmount = ""
                strConvRate = ""
                strPAYCODE = "263"
                ' The narratives carry the customer reference with the order code, the fixed
                ' code 53004 and the RM map code.
                strNarrative1 = strCustomerIDRefNo & "-CCY PL-" & parstrAssetClass & parlngOrderNo
                strNarrative2 = "53004"
                ' SKT_PRO_NOTIF_REFNO 
                strNarrative3 = strRMMapCode
                strProductCategory = ""

                If dblPosAmount < 0 Then
                    strDebit_Credit_Ind = "Cr"
                Else
                    strDebit_Credit_Ind = "Dr"
                End If

                ' The gain/loss leg is always the last row.
                blnIsLastRow = True

                strRequest = strRequest & GetCrDrRequestStringForFundTransferAPI("", strBaseCCY, _
                                                strCreditDebitAmount, strCCYAmount, strConvRate, _
                                                strPAYCODE, _
                                                strNarrative1, strNarrative2, strNarrative3, strProductCategory, _
                                                strDebit_Credit_Ind, _
                                                blnIsLastRow)
            End If

            ' The same lngTransactionLogId variable goes to the middleware call and, on
            ' success, to the log detail.
            strResponse = ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, strRequestHeader, strRequest, enumApiFunctionID.CBUnauthorizedDebitEntry, lngTransactionLogId)
            ' A blank reply is a Failure. Otherwise the reply must be XML whose root has a
            ' Data child holding Status and ErrorDesc, because each element is read at index 0
            ' without a check.
            If Trim(strResponse) = "" Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core Banking - Response Not Received"
            Else
                xResponse.LoadXml(strResponse)
                xData = xResponse.DocumentElement.Item("Data")
                strStatus = xData.GetElementsByTagName("Status")(0).InnerText
                strErrorDesc = xData.GetElementsByTagName("ErrorDesc")(0).InnerText

                ' Only "S" is success: the returned TransactionId is handed back to the caller
                ' and logged. Every other status becomes a Failure carrying the middleware's
                ' ErrorDesc.
                If strStatus = "S" Then
                    parintIntegrationStatus = enuIntegrationStatus.Success
                    parstrUnauthorizedDebitEntryTransactionId = xData.GetElementsByTagName("TransactionId")(0).InnerText

                    MaintainCoreBankingOrderIntgLogDtl(parstrAssetClass, parlngOrderNo, parintOrderStage, enumApiFunctionID.CBUnauthorizedDebitEntry, _
                                                        False, VantageIntegrationInterface.NotApplicable, lngTransactionLogId, parstrUnauthorizedDebitEntryTransactionId, _
                                                        False, 0L, "", "")
                Else
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "Core Banking - Un-Authorized Debit Entry Message Failed. Message From Core Banking: " & strErrorDesc
                End If
            End If
        Else
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Order/Transaction details not found"
        End If

    End Sub

    ''' <summary>
    ''' Authorizes a pending debit by sending only its TransactionId, as returned by
    ''' UnathorizedDebitEntry. On success the reply's TransactionId is recorded in the
    ''' integration log under the authorize function.
    ''' </summary>
    Private Sub AuthorizeUnathorizedDebitEntry(ByVal parstrAssetClass As String, ByVal parlngOrderNo As Long, ByVal parintOrderStage As enuOrderStage, ByVal parstrUnauthorizedDebitEntryTransactionId As String, ByVal parstrUserName As String, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String)
        If APIAvailable(intIntegrationType, enumApiFunctionID.CBAuthorizeUnauthorizedEntry) = False Then
            parintIntegrationStatus = enuIntegrationStatus.Ignored
            parstrErrorMessage = "API for Authorize Un-Authorized Debit Entry does not exists"
            Exit Sub
        End If

        Dim lngTransactionLogId As Integer = 0
        Dim strRespTransactionId As String = String.Empty

        strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)
        ' The request is a single name/value pair with no trailing row separator, unlike the
        ' multi-field request of the pending debit.
        strRequest = "TransactionId" & strColumnSeparators & parstrUnauthorizedDebitEntryTransactionId
        strResponse = ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, strRequestHeader, strRequest, enumApiFunctionID.CBAuthorizeUnauthorizedEntry, lngTransactionLogId)

        If Trim(strResponse) = "" Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Core Banking - Response Not Received"
        Else
            ' Reply handling matches UnathorizedDebitEntry: "S" is success and anything else
            ' is a Failure with ErrorDesc. No out parameter returns an id to the caller.
            xResponse.LoadXml(strResponse)
            xData = xResponse.DocumentElement.Item("Data")
            strStatus = xData.GetElementsByTagName("Status")(0).InnerText
            strErrorDesc = xData.GetElementsByTagName("ErrorDesc")(0).InnerText

            If strStatus = "S" Then
                parintIntegrationStatus = enuIntegrationStatus.Success

                ' The id logged is taken from the reply, not the
                ' parstrUnauthorizedDebitEntryTransactionId that was sent.
                strRespTransactionId = xData.GetElementsByTagName("TransactionId")(0).InnerText

                MaintainCoreBankingOrderIntgLogDtl(parstrAssetClass, parlngOrderNo, parintOrderStage, enumApiFunctionID.CBAuthorizeUnauthorizedEntry, _
                                                    False, VantageIntegrationInterface.NotApplicable, lngTransactionLogId, strRespTransactionId, _
                                                    False, 0L, "", "")
            Else
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core Banking - Authorize Un-Authorized Debit Entry Message Failed. Message From Core Banking: " & strErrorDesc
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sends a posting that is authorized in one step, with the request body built by the
    ''' routine chosen by intFundTransferLocation. The credit facility settlement header and
    ''' detail ids are passed only to the loan repayment and balance transfer builders.
    ''' </summary>
    Private Sub AutoAuthorizedDebitEntry(ByVal parstrAssetClass As String, ByVal intFundTransferLocation As enuFundTransferLocation, ByVal parlngOrderNo As Long, ByVal parlngCreditFacilitySettHeaderID As Long, ByVal parlngCreditFacilitySettDetailID As Long, ByVal parstrUserName As String, ByVal parintOrderStage As enuOrderStage, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String)
        If APIAvailable(intIntegrationType, enumApiFunctionID.CBMakeAuthorizedDebitEntry) = False Then
            parintIntegrationStatus = enuIntegrationStatus.Ignored
            parstrErrorMessage = "API for Auto-Authorized Debit Entry does not exists"
            Exit Sub
        End If

        Dim lngTransactionLogId As Integer = 0
        Dim strRespRefNo As String = String.Empty

        strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)

        ' Each builder writes strRequest and may set parintIntegrationStatus; only the order
        ' confirmation path is logged before and after building.
        If intFundTransferLocation = enuFundTransferLocation.OrderConfirmation Then
            ' Every LogRequest call here passes the same parameter names with a different
            ' number, so entries from this method can be told apart by step. The values for
            ' strTransactionType, blIsChildOrder and blIsExchangeBasedOrder are fixed as
            ' empty, empty and True, not read from the order.
            Me.LogRequest("AutoAuthorizedDebitEntry", 14, enuLogType.Outgoing, New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", "blIsExchangeBasedOrder", _
                                                                               "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, _
                                                        parstrAssetClass, parlngOrderNo, "", "", True, parstrUserName, parintOrderStage, parintIntegrationStatus, _
                                                        parstrErrorMessage)
            GetRequestStringForOrderConfirmation(parstrAssetClass, parlngOrderNo, parintOrderStage, parintIntegrationStatus, parstrErrorMessage, strRequest)
            Me.LogRequest("AutoAuthorizedDebitEntry", 26, enuLogType.Outgoing, New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", "blIsExchangeBasedOrder", _
                                                                               "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, _
                                                        parstrAssetClass, parlngOrderNo, "", "", True, parstrUserName, parintOrderStage, parintIntegrationStatus, _
                                                        parstrErrorMessage)
        ElseIf intFundTransferLocation = enuFundTransferLocation.LoanRepayment Then
            GetRequestStringForLoanRepayment(parstrAssetClass, parlngCreditFacilitySettHeaderID, parlngCreditFacilitySettDetailID, parintIntegrationStatus, parstrErrorMessage, strRequest, parlngOrderNo)
        ElseIf intFundTransferLocation = enuFundTransferLocation.BalanceTransfer Then
            GetRequestStringForBalanceTransfer(parstrAssetClass, parlngCreditFacilitySettHeaderID, parlngCreditFacilitySettDetailID, parintIntegrationStatus, parstrErrorMessage, strRequest, parlngOrderNo)
        End If
        ' Only Failure stops the call before sending. If a builder leaves the status
        ' untouched, the value passed in by the caller is what is tested here.
        If parintIntegrationStatus = enuIntegrationStatus.Failure Then
            Exit Sub
        End If

        Me.LogRequest("AutoAuthorizedDebitEntry", 27, enuLogType.Outgoing, New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", "blIsExchangeBasedOrder", _
                                                                               "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, _
                                                        parstrAssetClass, parlngOrderNo, "", "", True, parstrUserName, parintOrderStage, parintIntegrationStatus, _
                                                        parstrErrorMessage)
        ' The same lngTransactionLogId goes to the middleware call and, on success, to the log
        ' detail.
        strResponse = ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, strRequestHeader, strRequest, enumApiFunctionID.CBMakeAuthorizedDebitEntry, lngTransactionLogId)
        Me.LogRequest("AutoAuthorizedDebitEntry", 28, enuLogType.Outgoing, New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", "blIsExchangeBasedOrder", _
                                                                               "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, _
                                                        parstrAssetClass, parlngOrderNo, "", "", True, parstrUserName, parintOrderStage, parintIntegrationStatus, _
                                                        parstrErrorMessage)

        ' A blank reply is a Failure and is logged under its own step number.
        If Trim(strResponse) = "" Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Core Banking - Response Not Received"
            Me.LogRequest("AutoAuthorizedDebitEntry", 29, enuLogType.Outgoing, New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", "blIsExchangeBasedOrder", _
                                                                               "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, _
                                                        parstrAssetClass, parlngOrderNo, "", "", True, parstrUserName, parintOrderStage, parintIntegrationStatus, _
                                                        parstrErrorMessage)
        Else
            ' The reply must be XML whose root has a Data child holding Status and ErrorDesc,
            ' because each element is read at index 0 without a check.
            xResponse.LoadXml(strResponse)
            xData = xResponse.DocumentElement.Item("Data")
            strStatus = xData.GetElementsByTagName("Status")(0).InnerText
            strErrorDesc = xData.GetElementsByTagName("ErrorDesc")(0).InnerText

            ' Success reads a RefNo rather than a TransactionId, and that reference is what is
            ' written to the integration log.
            If strStatus = "S" Then
                parintIntegrationStatus = enuIntegrationStatus.Success

                strRespRefNo = xData.GetElementsByTagName("RefNo")(0).InnerText
                Me.LogRequest("AutoAuthorizedDebitEntry", 30, enuLogType.Outgoing, New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", "blIsExchangeBasedOrder", _
                                                                               "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, _
                                                        parstrAssetClass, parlngOrderNo, "", "", True, parstrUserName, parintOrderStage, parintIntegrationStatus, _
                                                        parstrErrorMessage)

                MaintainCoreBankingOrderIntgLogDtl(parstrAssetClass, parlngOrderNo, parintOrderStage, enumApiFunctionID.CBMakeAuthorizedDebitEntry, _
                                                    False, VantageIntegrationInterface.NotApplicable, lngTransactionLogId, strRespRefNo, _
                                                    False, 0L, "", "")
                Me.LogRequest("AutoAuthorizedDebitEntry", 33, enuLogType.Outgoing, New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", "blIsExchangeBasedOrder", _
                                                                               "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, _
                                                        parstrAssetClass, parlngOrderNo, "", "", True, parstrUserName, parintOrderStage, parintIntegrationStatus, _
                                                        parstrErrorMessage)
            Else
                ' Any status other than "S" is a Failure carrying the middleware's ErrorDesc,
                ' and nothing is written to the integration log.
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core Banking - Auto Authorized Debit Entry Message Failed. Message From Core Banking: " & strErrorDesc
                Me.LogRequest("AutoAuthorizedDebitEntry", 36, enuLogType.Outgoing, New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", "blIsExchangeBasedOrder", _
                                                                               "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, _
                                                        parstrAssetClass, parlngOrderNo, "", "", True, parstrUserName, parintOrderStage, parintIntegrationStatus, _
                                                        parstrErrorMessage)
            End If
        End If

    End Sub

#End Region

#End Region

End Class
