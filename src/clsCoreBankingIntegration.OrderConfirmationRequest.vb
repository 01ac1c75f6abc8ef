' Turns one order's stored details into a delimited posting request for the core-banking
' fund-transfer API, building it in the class-level strRequest. The order row decides which bank
' account is debited and which is credited, then the method appends header fields, a customer
' debit leg, a settlement credit leg, optional upfront-fee and transfer-charge credit legs, and a
' balancing currency profit/loss leg. Each leg's amount is converted through GetFundTransferFlow,
' GetCurrencyDecimal and GetCurrencyConversionRate. Each leg's rounded base-currency figure is
' added to a running signed total, and whatever is left of that total drives the balancing leg. An
' unsupported currency pairing stops the build early with a failure status and message.
Imports System.Math
Partial Public Class clsCoreBankingIntegration

#Region "Send Auto-Authorized Debit Entry For Order Confirmation"
    ''' <summary>
    ''' Builds strRequest for the order named by asset class and number, but only at the OrderApply
    ''' or OrderConfirmation stage. Failures are reported only through parintIntegrationStatus and
    ''' parstrErrorMessage. On success neither is assigned, so the caller's initial values stand. An
    ''' exit before the header assignment leaves strRequest as it was. A later exit leaves it
    ''' holding whatever legs were already appended.
    ''' </summary>
    Private Sub GetRequestStringForOrderConfirmation(ByVal parstrAssetClass As String, ByVal parlngOrderNo As Long, _
                                                        ByVal parintOrderStage As enuOrderStage, _
                                                        ByRef parintIntegrationStatus As enuIntegrationStatus, _
                                                        ByRef parstrErrorMessage As String, _
                                                        ByRef parstrRequest As String)

        'Description: This function will prepare Request stream to  invoke Auto-Authorized Debit Entry For Order Confirmation.
        '----------------------------------------------------------------------------------
        'Modification History
        '----------------------------------------------------------------------------------
        '  Sr No.   Date            Modification
        '----------------------------------------------------------------------------------
        '  1.       16-Jun-2010   [Issue No: 178403] Auto Debit Product Credit    '
        '----------------------------------------------------------------------------------
        Dim dtOrderDetails As DataTable = Nothing
        Dim dtLedgerAccounts As DataTable
        Dim blnIsExchangeBasedOrder As Boolean = False
        Dim intSettlementCurrencyCode As Integer
        Dim intDebitCurrencyCode As Integer
        Dim intCreditCurrencyCode As Integer
        Dim intDebitCurrencyCodeBasedOnCurrency As Integer
        Dim intCreditCurrencyCodeBasedOnCurrency As Integer

        Dim lngCustomerAccountCode As Long
        Dim strOrderNo As String = String.Empty
        Dim strTxnCode As String = String.Empty
        Dim strNarration As String = String.Empty
        Dim strTransactionType As String = String.Empty

        Dim strDebitBankAccountNo As String
        Dim strCreditBankAccountNo As String
        Dim strDebitBankAccountNoBasedOnCurrency As String
        Dim strCreditBankAccountNoBasedOnCurrency As String

        Dim decUpfrontFeesAmt As Decimal
        Dim decTransferChargeAmt As Decimal

        Dim strDebitCurrencyShortName As String
        Dim strCreditCurrencyShortName As String

        Dim strDebitCurrencyShortNameBasedOnCurrency As String
        Dim strCreditCurrencyShortNameBasedOnCurrency As String

        Dim strTransactionCode As String = String.Empty
        Dim strPLCategory As String = String.Empty
        Dim strAccountOfficer As String = String.Empty
        Dim strProductCategory As String = String.Empty
        Dim strType As String = String.Empty
        Dim strBookingDate As String = String.Empty
        Dim strUCCCode As String = String.Empty

        Dim strTransactionAmtLCY As String = String.Empty
        Dim strTransactionAmtFCY As String = String.Empty
        Dim strExchangeRate As String = String.Empty

        Dim strRMMapCode As String = String.Empty

        Dim strValueDate As String = String.Empty

        Dim strFundsTransferFlow As String = String.Empty
        Dim intBaseCurrencyCode As Integer
        Dim strBaseCurrencyShortName As String
        Dim decExchangeRate As Decimal
        Dim intDecimals As Integer = 2
        Dim strTransferChargesTreatmentType As String = String.Empty
        Dim blnIsLastRow As Boolean
        Dim decExchangeRateforTrans As Decimal
        Dim decExchangeRate_UpfrontFees As Decimal
        Dim decExchangeRateforFeesPost As Decimal
        Dim decTransactionAmtLCL As Decimal
        Dim decTotalDebitAmount As Decimal
        Dim decTransactionAmt As Decimal

        ' The base currency is fetched once. It is the target of the conversion rates below and
        ' the currency of the balancing leg.
        intBaseCurrencyCode = GetBaseCurrencyCode()
        strBaseCurrencyShortName = GetBaseCurrencyShortName()

        strDebitBankAccountNo = String.Empty
        strCreditBankAccountNo = String.Empty
        strDebitCurrencyShortName = String.Empty
        strCreditCurrencyShortName = String.Empty
        strDebitBankAccountNoBasedOnCurrency = String.Empty
        strCreditBankAccountNoBasedOnCurrency = String.Empty
        strDebitCurrencyShortNameBasedOnCurrency = String.Empty
        strCreditCurrencyShortNameBasedOnCurrency = String.Empty
        intDebitCurrencyCode = 0
        intCreditCurrencyCode = 0
        intSettlementCurrencyCode = 0
        decExchangeRate_UpfrontFees = Decimal.Zero
        decTransactionAmt = Decimal.Zero
        ' Only the first row of the order details is read. An empty table skips straight to the
        ' 'Order details not found' failure at the end.
        dtOrderDetails = GetOrderDetails(parstrAssetClass, parlngOrderNo)
        If dtOrderDetails.Rows.Count > 0 Then
            With dtOrderDetails.Rows(0)
                ' Used only to choose the value date for mutual-fund purchases below.
                blnIsExchangeBasedOrder = .Item("IsExchangeBasedOrder")

                strTransactionType = .Item("TransactionType")
                ' ToUpper makes the match case-insensitive. A type other than PURCHASE or
                ' REDEMPTION leaves the bank accounts empty and the debit and credit currency
                ' codes at zero.
                If strTransactionType.ToUpper = "PURCHASE" Then
                    'Change : 20220204
                    'We are asking to transfer from customer investment bank account on value-date , 
                    'Settlement date for Mutual Fund is other day only. But we need to pass the entry with EOD date for MF transaction.         
                    'Change Dt : 02 March 2022 Resolved After going live using one day plus change
                    If (parstrAssetClass = "MF" And blnIsExchangeBasedOrder = False) Or parstrAssetClass = "MA" Then
                        ' Non-exchange MF purchases and every MA purchase take the day after the
                        ' last EOD date as the value date. Every other order uses its stored
                        ' SettlementDate. Both are formatted as eight-digit yyyyMMdd text.
                        strValueDate = datLastEODDatePlusOneDay.ToString("yyyyMMdd")
                    Else
                        strValueDate = CDate(.Item("SettlementDate")).ToString("yyyyMMdd")
                    End If
                Else
                    strValueDate = CDate(.Item("SettlementDate")).ToString("yyyyMMdd")
                End If
                'code change for multiple portolio mapping : Starts here
                lngCustomerAccountCode = .Item("AccountCode")
                'code change for multiple portolio mapping : Ends here
                strUCCCode = .Item("ClientUCCCode")
                ' A zero fee or charge suppresses its own posting leg further down. It also
                ' changes which leg is marked as the last row.
                decUpfrontFeesAmt = .Item("UpfrontFeesAmt")
                decTransferChargeAmt = .Item("TransferChargeAmt")
                ' The treatment type matters only for DB orders. For purchases, 'E' raises the
                ' customer debit and 'I' lowers the settlement credit. For redemptions, 'I' raises
                ' the debit and 'E' lowers the credit.
                strTransferChargesTreatmentType = .Item("TransferChargeType")
                ' The stage picks the base amount: confirmation uses TransactionAmt and apply uses
                ' OrderAmt. Any other stage fails before strRequest is touched.
                If parintOrderStage = enuOrderStage.OrderConfirmation Then
                    LogRequest("GetRequestStringForOrderConfirmation", 15, enuLogType.Information, _
                               New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", "blIsExchangeBasedOrder", _
                               "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, _
                               parstrAssetClass, parlngOrderNo, "", "", True, "", parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                    decTransactionAmt = .Item("TransactionAmt")
                    LogRequest("GetRequestStringForOrderConfirmation", 16, enuLogType.Information, _
                               New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", "blIsExchangeBasedOrder", _
                               "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, _
                               parstrAssetClass, parlngOrderNo, "", "", True, "", parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                ElseIf parintOrderStage = enuOrderStage.OrderApply Then
                    decTransactionAmt = .Item("OrderAmt")
                Else
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "Auto-Authorized Debit Entry not required at mentioned order stage"
                    Exit Sub
                End If
                ' Logs the chosen amount next to both candidates, so the stage-based pick can be
                ' checked afterwards.
                LogRequest("GetRequestStringForOrderConfirmation", 101, enuLogType.Information, _
                               New String() {"decTransactionAmt", "TransactionAmt", "OrderAmt"}, decTransactionAmt, .Item("TransactionAmt"), .Item("OrderAmt"))

                strRMMapCode = .Item("RMMapCode")
                decExchangeRateforTrans = .Item("CCYExchRateforTrans")
                decExchangeRateforFeesPost = .Item("CCYExchRateforFeesPost")
                ' The settlement currency used in the flow checks below is the investment bank's
                ' currency. So for a purchase the debit leg compares that currency with itself,
                ' and for a redemption the credit leg does.
                intSettlementCurrencyCode = .Item("INVCurrencyCode")

                If strTransactionType.ToUpper = "PURCHASE" Then
                    LogRequest("GetRequestStringForOrderConfirmation", 17, enuLogType.Information, _
                               New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", "blIsExchangeBasedOrder", _
                               "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, _
                               parstrAssetClass, parlngOrderNo, "", "", True, "", parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                    ' On a purchase the INV bank account is debited and the SET account credited.
                    ' The redemption branch swaps every account, currency name and code.
                    strDebitBankAccountNo = .Item("INVBankAccountNo")
                    strCreditBankAccountNo = .Item("SETBankAccountNo")
                    strDebitCurrencyShortName = .Item("INVCurrencyShortName")
                    strCreditCurrencyShortName = .Item("SETCurrencyShortName")
                    intDebitCurrencyCode = .Item("INVCurrencyCode")
                    intCreditCurrencyCode = .Item("SETCurrencyCode")
                    LogRequest("GetRequestStringForOrderConfirmation", 18, enuLogType.Information, _
                               New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", "blIsExchangeBasedOrder", _
                               "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, _
                               parstrAssetClass, parlngOrderNo, "", "", True, "", parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                ElseIf strTransactionType.ToUpper = "REDEMPTION" Then
                    strDebitBankAccountNo = .Item("SETBankAccountNo")
                    strCreditBankAccountNo = .Item("INVBankAccountNo")
                    strDebitCurrencyShortName = .Item("SETCurrencyShortName")
                    strCreditCurrencyShortName = .Item("INVCurrencyShortName")
                    intDebitCurrencyCode = .Item("SETCurrencyCode")
                    intCreditCurrencyCode = .Item("INVCurrencyCode")
                End If

                'Get Currency specific bank Accounts: Starts
                dtLedgerAccounts = Nothing
                ' The first row of the stored procedure's result supplies the upfront-fee and
                ' transfer-charge posting accounts and currencies. With no rows they stay empty
                ' and their codes stay zero. They are read only when the matching fee amount is
                ' non-zero.
                strSQLQuery = "Exec [dbo].[usp_GetLedgerAccountsOfWealthManagerBook]"
                dtLedgerAccounts = objDataAccess.GetTableBySQLQuery(strSQLQuery)
                If dtLedgerAccounts.Rows.Count > 0 Then
                    LogRequest("GetRequestStringForOrderConfirmation", 19, enuLogType.Information, _
                               New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", "blIsExchangeBasedOrder", _
                               "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, _
                               parstrAssetClass, parlngOrderNo, "", "", True, "", parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                    strDebitBankAccountNoBasedOnCurrency = dtLedgerAccounts.Rows(0).Item("UpfrontFeesBankAccountNo").ToString
                    strCreditBankAccountNoBasedOnCurrency = dtLedgerAccounts.Rows(0).Item("TransferChargesBankAccountNo").ToString
                    strDebitCurrencyShortNameBasedOnCurrency = dtLedgerAccounts.Rows(0).Item("UpfrontFeesPostingCurrencyShortName").ToString
                    strCreditCurrencyShortNameBasedOnCurrency = dtLedgerAccounts.Rows(0).Item("TransferChargesPostingCurrencyShortName").ToString
                    intDebitCurrencyCodeBasedOnCurrency = dtLedgerAccounts.Rows(0).Item("UpfrontFeesPostingCurrencyCode")
                    intCreditCurrencyCodeBasedOnCurrency = dtLedgerAccounts.Rows(0).Item("TransferChargesPostingCurrencyCode")
                End If
                'Get Currency specific bank Accounts: Ends

                strOrderNo = parstrAssetClass & parlngOrderNo
                strTxnCode = parstrAssetClass & parlngOrderNo
                ' The booking date is always the day after the last EOD date, whatever value date
                ' was chosen above.
                strBookingDate = datLastEODDatePlusOneDay.ToString("yyyyMMdd")
                'Send Request in Integra format : Starts

                strRequest = "CustID" & strColumnSeparators & strUCCCode & strRowSeparators
                strRequest += "Orderno" & strColumnSeparators & strOrderNo & strRowSeparators
                strRequest += "settlementdate" & strColumnSeparators & strValueDate & strRowSeparators
                strRequest += "TxnCode" & strColumnSeparators & strTxnCode & strRowSeparators
                strRequest += "BookingDate" & strColumnSeparators & strBookingDate & strRowSeparators
                ' GetFundTransferFlow classifies the debit bank currency against the settlement
                ' currency. For the customer legs, both the foreign-to-other-foreign flow and the
                ' unmatched flow abort, leaving only the header in strRequest.
                strFundsTransferFlow = GetFundTransferFlow(intDebitCurrencyCode, intSettlementCurrencyCode)
                If strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
                    LogRequest("GetRequestStringForOrderConfirmation", 21, enuLogType.Information, _
                               New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", "blIsExchangeBasedOrder", _
                               "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, _
                               parstrAssetClass, parlngOrderNo, "", "", True, "", parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "MWI/FAW doesn't support one foreign currency to another foreign currency transfer. Auto Authorized Debit Entry for " & _
                    "Order Confirmation cannot proceed"
                    Exit Sub
                ElseIf strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
                    LogRequest("GetRequestStringForOrderConfirmation", 22, enuLogType.Information, _
                               New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", "blIsExchangeBasedOrder", _
                               "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, _
                               parstrAssetClass, parlngOrderNo, "", "", True, "", parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. " & _
                        "Auto Authorized Debit Entry for Order Confirmation cannot proceed"
                    Exit Sub
                End If

                ' Both the rounding precision and the rate to base come from the debit bank's
                ' currency.
                intDecimals = GetCurrencyDecimal(intDebitCurrencyCode)
                decExchangeRate = GetCurrencyConversionRate(intDebitCurrencyCode, intBaseCurrencyCode)

                If strTransactionType.ToUpper = "PURCHASE" Then
                    If parstrAssetClass = "DB" And strTransferChargesTreatmentType = "E" Then
                        ' The customer debit is grossed up by the fees it bears. A purchase always
                        ' adds the upfront fee, and DB 'E' purchases add the transfer charge too,
                        ' e.g. 1000 + 10 + 5 = 1015.
                        decTransactionAmtLCL = decTransactionAmt + decUpfrontFeesAmt + decTransferChargeAmt
                    Else
                        decTransactionAmtLCL = decTransactionAmt + decUpfrontFeesAmt
                    End If
                    LogRequest("GetRequestStringForOrderConfirmation", 23, enuLogType.Information, _
                               New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", "blIsExchangeBasedOrder", _
                               "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, _
                               parstrAssetClass, parlngOrderNo, "", "", True, "", parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                ElseIf strTransactionType.ToUpper = "REDEMPTION" Then
                    If parstrAssetClass = "DB" And strTransferChargesTreatmentType = "I" Then
                        ' A redemption debits the settlement account for the base amount. DB 'I'
                        ' orders add the transfer charge, e.g. 1000 + 5 = 1005.
                        decTransactionAmtLCL = decTransactionAmt + decTransferChargeAmt
                    Else
                        decTransactionAmtLCL = decTransactionAmt
                    End If
                End If
                LogRequest("GetRequestStringForOrderConfirmation", 102, enuLogType.Information, _
                           New String() {"decTransactionAmtLCL", "decTransferChargeAmt"}, decTransactionAmtLCL, decTransferChargeAmt)
                ' The flow decides which figures are sent: the LCY amount is always filled, while
                ' the FCY amount and rate are filled only in the _FCY flows. Round returns a
                ' Decimal that is converted to text here, and that text is parsed again further
                ' down.
                If strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then
                    strTransactionAmtLCY = Round(decTransactionAmtLCL, intDecimals, MidpointRounding.AwayFromZero)
                    strTransactionAmtFCY = ""
                    strExchangeRate = ""
                ElseIf strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then
                    strTransactionAmtLCY = Round(decTransactionAmtLCL, intDecimals, MidpointRounding.AwayFromZero)
                    ' LCY_FCY keeps the amount as LCY and divides it for FCY, e.g. 1015 at rate 80
                    ' gives FCY 1015 / 80 = 12.6875, rounded away from zero to 12.69.
                    strTransactionAmtFCY = Round(decTransactionAmtLCL / decExchangeRate, intDecimals, MidpointRounding.AwayFromZero)
                    strExchangeRate = decExchangeRate
                ElseIf strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then
                    ' FCY_LCY sends only the base figure, the amount times the debit-to-base rate,
                    ' e.g. 1015 × 80 = 81200.00, with FCY and rate left empty.
                    strTransactionAmtLCY = Round(decTransactionAmtLCL * decExchangeRate, intDecimals, MidpointRounding.AwayFromZero)
                    strTransactionAmtFCY = ""
                    strExchangeRate = ""
                ElseIf strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then
                    ' FCY_FCY sends both figures and the rate, e.g. LCY 81200.00 and FCY 1015.00
                    ' at rate 80.
                    strTransactionAmtLCY = Round(decTransactionAmtLCL * decExchangeRate, intDecimals, MidpointRounding.AwayFromZero)
                    strTransactionAmtFCY = Round(decTransactionAmtLCL, intDecimals, MidpointRounding.AwayFromZero)
                    strExchangeRate = decExchangeRate
                End If

                LogRequest("GetRequestStringForOrderConfirmation", 103, enuLogType.Information, _
                           New String() {"strTransactionAmtFCY", "strTransactionAmtLCY"}, strTransactionAmtFCY, strTransactionAmtLCY)
                ' The rounded LCY text is parsed back and negated, so the running total starts at
                ' minus the debit, e.g. -81200. Later credit legs add to it, and whatever remains
                ' becomes the balancing leg.
                decTotalDebitAmount = Decimal.Parse(strTransactionAmtLCY) * -1
                decTransactionAmtLCL = Decimal.Zero
                ' Transaction codes pass through unchanged: 601 on the customer debit, 602 on the
                ' settlement credit, and 263 on the fee and balancing legs.
                strTransactionCode = "601"

                If strTransactionType.ToUpper = "PURCHASE" Then
                    strNarration = "PUR " & parstrAssetClass & parlngOrderNo
                ElseIf strTransactionType.ToUpper = "REDEMPTION" Then
                    strNarration = "RDMN " & parstrAssetClass & parlngOrderNo
                End If
                strPLCategory = ""
                strAccountOfficer = ""
                strProductCategory = ""
                strType = "Dr"
                ' The customer debit always goes out with the final flag False. Each later leg
                ' computes that flag from which legs are still to follow.
                blnIsLastRow = False

                LogRequest("GetRequestStringForOrderConfirmation", 24, enuLogType.Information, _
                           New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", "blIsExchangeBasedOrder", _
                               "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, _
                               parstrAssetClass, parlngOrderNo, "", "", True, "", parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                ' Appends the customer debit leg from its bank account, currency, amounts, rate
                ' and descriptors. Each later leg uses the same call with its own account and
                ' flag.
                strRequest += GetCrDrRequestStringForFundTransferAPI(strDebitBankAccountNo, strDebitCurrencyShortName, strTransactionAmtLCY, strTransactionAmtFCY, _
                          strExchangeRate, strTransactionCode, strNarration, strPLCategory, _
                          strAccountOfficer, strProductCategory, strType, blnIsLastRow)
                LogRequest("GetRequestStringForOrderConfirmation", 25, enuLogType.Information, _
                           New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", "blIsExchangeBasedOrder", _
                               "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, _
                               parstrAssetClass, parlngOrderNo, "", "", True, "", parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                'Send Request in Integra format : Ends

                'Perform Flow for Settlement currency and Credit bank if they differ: Starts

                strFundsTransferFlow = GetFundTransferFlow(intCreditCurrencyCode, intSettlementCurrencyCode)
                ' The same pairing check is applied to the credit bank currency. An abort here
                ' leaves the header and the debit leg already in strRequest.
                If strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "MWI/FAW doesn't support one foreign currency to another foreign currency transfer. Auto Authorized Debit Entry for " & _
                    "Order Confirmation cannot proceed"
                    Exit Sub
                ElseIf strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. " & _
                        "Auto Authorized Debit Entry for Order Confirmation cannot proceed"
                    Exit Sub
                End If

                ' Precision and rate now come from the credit bank's currency.
                intDecimals = GetCurrencyDecimal(intCreditCurrencyCode)
                decExchangeRate = GetCurrencyConversionRate(intCreditCurrencyCode, intBaseCurrencyCode)

                ' The settlement credit is reduced by the fees it bears. DB 'I' purchases deduct
                ' the transfer charge, e.g. 1000 - 5 = 995. Redemptions always deduct the upfront
                ' fee, and DB 'E' redemptions deduct the transfer charge too, e.g. 1000 - (10 + 5)
                ' = 985.
                If strTransactionType.ToUpper = "PURCHASE" Then
                    If parstrAssetClass = "DB" And strTransferChargesTreatmentType = "I" Then
                        decTransactionAmtLCL = decTransactionAmt - decTransferChargeAmt
                    Else
                        decTransactionAmtLCL = decTransactionAmt
                    End If
                ElseIf strTransactionType.ToUpper = "REDEMPTION" Then
                    If parstrAssetClass = "DB" And strTransferChargesTreatmentType = "E" Then
                        decTransactionAmtLCL = decTransactionAmt - (decUpfrontFeesAmt + decTransferChargeAmt)
                    Else
                        decTransactionAmtLCL = decTransactionAmt - decUpfrontFeesAmt
                    End If
                End If
                LogRequest("GetRequestStringForOrderConfirmation", 104, enuLogType.Information, _
                           New String() {"decTransactionAmtLCL", "decTransactionAmt"}, decTransactionAmtLCL, decTransactionAmt)
                If strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then
                    strTransactionAmtLCY = Round(decTransactionAmtLCL, intDecimals, MidpointRounding.AwayFromZero)
                    strTransactionAmtFCY = ""
                    strExchangeRate = ""
                ElseIf strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then
                    strTransactionAmtLCY = Round(decTransactionAmtLCL, intDecimals, MidpointRounding.AwayFromZero)
                    strTransactionAmtFCY = Round(decTransactionAmtLCL / decExchangeRate, intDecimals, MidpointRounding.AwayFromZero)
                    strExchangeRate = decExchangeRate
                ElseIf strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then
                    strTransactionAmtLCY = Math.Round(decTransactionAmtLCL * decExchangeRate, intDecimals, MidpointRounding.AwayFromZero)
                    strTransactionAmtFCY = ""
                    strExchangeRate = ""
                ElseIf strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then
                    strTransactionAmtLCY = Math.Round(decTransactionAmtLCL * decExchangeRate, intDecimals, MidpointRounding.AwayFromZero)
                    strTransactionAmtFCY = Math.Round(decTransactionAmtLCL, intDecimals, MidpointRounding.AwayFromZero)
                    strExchangeRate = decExchangeRate
                End If
                LogRequest("GetRequestStringForOrderConfirmation", 105, enuLogType.Information, _
                           New String() {"strTransactionAmtLCY", "strTransactionAmtFCY", "strExchangeRate"}, strTransactionAmtLCY, strTransactionAmtFCY, strExchangeRate)
                ' The credit's LCY offsets the negative debit. With one currency throughout and no
                ' fees, -1000 + 1000 = 0, so no balancing leg is built.
                decTotalDebitAmount = decTotalDebitAmount + Decimal.Parse(strTransactionAmtLCY)
                decTransactionAmtLCL = Decimal.Zero
                strTransactionCode = "602"

                If strTransactionType.ToUpper = "PURCHASE" Then
                    strNarration = "PUR " & parstrAssetClass & parlngOrderNo
                ElseIf strTransactionType.ToUpper = "REDEMPTION" Then
                    strNarration = "RDMN " & parstrAssetClass & parlngOrderNo
                End If
                strPLCategory = ""
                strAccountOfficer = ""
                strProductCategory = ""
                strType = "Cr"
                ' The credit leg is the last row only when neither fee leg nor a
                ' balancing leg will follow it.
                If decUpfrontFeesAmt = Decimal.Zero And decTransferChargeAmt = Decimal.Zero And Abs(decTotalDebitAmount) = Decimal.Zero Then
                    blnIsLastRow = True
                Else
                    blnIsLastRow = False
                End If

                strRequest += GetCrDrRequestStringForFundTransferAPI(strCreditBankAccountNo, strCreditCurrencyShortName, strTransactionAmtLCY, strTransactionAmtFCY, _
                                     strExchangeRate, strTransactionCode, strNarration, strPLCategory, _
                                     strAccountOfficer, strProductCategory, strType, blnIsLastRow)
                'Perform Flow for Settlement currency and Credit bank if they differ: Ends

                If decUpfrontFeesAmt <> Decimal.Zero Then
                    'Perform Flow for Settlement currency and UpFront Fees bank if they differ: Starts
                    strFundsTransferFlow = GetFundTransferFlow(intDebitCurrencyCodeBasedOnCurrency, intSettlementCurrencyCode)
                    ' Only an unmatched pairing aborts a fee leg. Unlike the customer legs, the
                    ' foreign-to-other-foreign flow is converted below.
                    If strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
                        parintIntegrationStatus = enuIntegrationStatus.Failure
                        parstrErrorMessage = "Neither Investment Bank nor Credit bank (Upfront fees bank) currency is matching with the base currency. " & _
                        "Auto Authorized Debit Entry for Order Confirmation cannot proceed"
                        Exit Sub
                    End If

                    intDecimals = GetCurrencyDecimal(intDebitCurrencyCodeBasedOnCurrency)
                    ' Two rates apply: settlement currency to the fee account's currency, and the
                    ' fee account's currency to base.
                    decExchangeRate_UpfrontFees = GetCurrencyConversionRate(intSettlementCurrencyCode, intDebitCurrencyCodeBasedOnCurrency)
                    decExchangeRate = GetCurrencyConversionRate(intDebitCurrencyCodeBasedOnCurrency, intBaseCurrencyCode)

                    If strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then
                        strTransactionAmtLCY = Round(decUpfrontFeesAmt, intDecimals, MidpointRounding.AwayFromZero)
                        strTransactionAmtFCY = ""
                        strExchangeRate = ""
                    ElseIf strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then
                        strTransactionAmtLCY = Round(decUpfrontFeesAmt, intDecimals, MidpointRounding.AwayFromZero)
                        strTransactionAmtFCY = Round(decUpfrontFeesAmt / decExchangeRate, intDecimals, MidpointRounding.AwayFromZero)
                        strExchangeRate = decExchangeRate
                    ElseIf strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then
                        ' FCY_LCY converts the fee with the settlement-to-fee-account rate rather
                        ' than the rate to base.
                        strTransactionAmtLCY = Round(decUpfrontFeesAmt * decExchangeRate_UpfrontFees, intDecimals, MidpointRounding.AwayFromZero)
                        strTransactionAmtFCY = ""
                        strExchangeRate = ""
                    ElseIf strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then
                        strTransactionAmtLCY = Round(decUpfrontFeesAmt * decExchangeRate, intDecimals, MidpointRounding.AwayFromZero)
                        strTransactionAmtFCY = Math.Round(decUpfrontFeesAmt, intDecimals, MidpointRounding.AwayFromZero)
                        strExchangeRate = decExchangeRate
                    ElseIf strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
                        ' OFCY_AFCY chains both rates. For example, fee 10 at 1.1 gives FCY 11.00,
                        ' and at 80 to base gives LCY 880.00.
                        strTransactionAmtLCY = Math.Round(decUpfrontFeesAmt * decExchangeRate_UpfrontFees * decExchangeRate, intDecimals, MidpointRounding.AwayFromZero)
                        strTransactionAmtFCY = Math.Round(decUpfrontFeesAmt * decExchangeRate_UpfrontFees, intDecimals, MidpointRounding.AwayFromZero)
                        strExchangeRate = decExchangeRate
                    End If
                    LogRequest("GetRequestStringForOrderConfirmation", 106, enuLogType.Information, _
                              New String() {"strTransactionAmtLCY", "strTransactionAmtFCY", "strExchangeRate"}, strTransactionAmtLCY, strTransactionAmtFCY, strExchangeRate)

                    ' Adding the fee's LCY pulls a purchase debit that already included the fee
                    ' back toward zero, e.g. -1010 + 1000 + 10 = 0.
                    decTotalDebitAmount = decTotalDebitAmount + Decimal.Parse(strTransactionAmtLCY)
                    strTransactionCode = "263"
                    ' The narration is the UCC code, then '-UF-', then asset class and order
                    ' number. The RM map code goes in as account officer and 22999 as product category.
                    strNarration = strUCCCode & "-UF" & "-" & parstrAssetClass & parlngOrderNo
                    strPLCategory = ""
                    strAccountOfficer = strRMMapCode
                    strProductCategory = "22999"
                    strType = "Cr"
                    ' The last row only when no transfer-charge leg follows and the total
                    ' already balances, so no balancing leg will be added.
                    If decTransferChargeAmt = Decimal.Zero And Abs(decTotalDebitAmount) = Decimal.Zero Then
                        blnIsLastRow = True
                    Else
                        blnIsLastRow = False
                    End If
                    strRequest += GetCrDrRequestStringForFundTransferAPI(strDebitBankAccountNoBasedOnCurrency, strDebitCurrencyShortNameBasedOnCurrency, strTransactionAmtLCY, strTransactionAmtFCY, _
                                                                     strExchangeRate, strTransactionCode, strNarration, strPLCategory, _
                                                                     strAccountOfficer, strProductCategory, strType, blnIsLastRow)
                End If

                'Perform Flow for Settlement currency and Build-In fees bank if they differ: Starts
                If decTransferChargeAmt <> Decimal.Zero Then
                    ' Follows the same steps as the upfront-fee leg, using the transfer-charge
                    ' account and currency. decExchangeRate_UpfrontFees is reused to hold the
                    ' settlement-to-transfer-account rate.
                    strFundsTransferFlow = GetFundTransferFlow(intCreditCurrencyCodeBasedOnCurrency, intSettlementCurrencyCode)
                    If strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
                        parintIntegrationStatus = enuIntegrationStatus.Failure
                        parstrErrorMessage = "Neither Investment Bank nor Credit bank (Build-In fees/Transfer charges bank) currency is matching with the base currency. " & _
                        "Auto Authorized Debit Entry for Order Confirmation cannot proceed"
                        Exit Sub
                    End If

                    intDecimals = GetCurrencyDecimal(intCreditCurrencyCodeBasedOnCurrency)
                    decExchangeRate_UpfrontFees = GetCurrencyConversionRate(intSettlementCurrencyCode, intCreditCurrencyCodeBasedOnCurrency)
                    decExchangeRate = GetCurrencyConversionRate(intCreditCurrencyCodeBasedOnCurrency, intBaseCurrencyCode)

                    If strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then
                        strTransactionAmtLCY = Math.Round(decTransferChargeAmt, intDecimals, MidpointRounding.AwayFromZero)
                        strTransactionAmtFCY = ""
                        strExchangeRate = ""
                    ElseIf strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then
                        strTransactionAmtLCY = Math.Round(decTransferChargeAmt, intDecimals, MidpointRounding.AwayFromZero)
                        strTransactionAmtFCY = Math.Round(decTransferChargeAmt / decExchangeRate, intDecimals, MidpointRounding.AwayFromZero)
                        strExchangeRate = decExchangeRate
                    ElseIf strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then
                        strTransactionAmtLCY = Math.Round(decTransferChargeAmt * decExchangeRate_UpfrontFees, intDecimals, MidpointRounding.AwayFromZero)
                        strTransactionAmtFCY = ""
                        strExchangeRate = ""
                    ElseIf strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then
                        strTransactionAmtLCY = Math.Round(decTransferChargeAmt * decExchangeRate, intDecimals, MidpointRounding.AwayFromZero)
                        strTransactionAmtFCY = Math.Round(decTransferChargeAmt, intDecimals, MidpointRounding.AwayFromZero)
                        strExchangeRate = decExchangeRate
                    ElseIf strFundsTransferFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
                        strTransactionAmtLCY = Math.Round(decTransferChargeAmt * decExchangeRate_UpfrontFees * decExchangeRate, intDecimals, MidpointRounding.AwayFromZero)
                        strTransactionAmtFCY = Math.Round(decTransferChargeAmt * decExchangeRate_UpfrontFees, intDecimals, MidpointRounding.AwayFromZero)
                        strExchangeRate = decExchangeRate
                    End If
                    LogRequest("GetRequestStringForOrderConfirmation", 106, enuLogType.Information, _
                             New String() {"strTransactionAmtLCY", "strTransactionAmtFCY", "strExchangeRate"}, strTransactionAmtLCY, strTransactionAmtFCY, strExchangeRate)

                    decTotalDebitAmount = decTotalDebitAmount + Decimal.Parse(strTransactionAmtLCY)
                    strTransactionCode = "263"
                    ' '-IB-' tells this narration apart from the upfront-fee leg, which shares
                    ' transaction code 263 and product category 22999.
                    strNarration = strUCCCode & "-IB" & "-" & parstrAssetClass & parlngOrderNo
                    strPLCategory = ""
                    strAccountOfficer = strRMMapCode
                    strProductCategory = "22999"
                    strType = "Cr"
                    ' This is the last fee leg, so it is the last row exactly when no balancing
                    ' leg follows.
                    If Abs(decTotalDebitAmount) = Decimal.Zero Then
                        blnIsLastRow = True
                    Else
                        blnIsLastRow = False
                    End If
                    strRequest += GetCrDrRequestStringForFundTransferAPI(strCreditBankAccountNoBasedOnCurrency, strCreditCurrencyShortNameBasedOnCurrency, strTransactionAmtLCY, strTransactionAmtFCY, _
                                                                     strExchangeRate, strTransactionCode, strNarration, strPLCategory, _
                                                                     strAccountOfficer, strProductCategory, strType, blnIsLastRow)

                End If

                ' Any residue left in the total, such as from differing rates or rounding, is
                ' posted in the base currency with no bank account. This makes the request's LCY
                ' figures net to zero.
                If Abs(decTotalDebitAmount) > Decimal.Zero Then
                    intDecimals = GetCurrencyDecimal(intBaseCurrencyCode)
                    ' The residue is rounded to base-currency decimals and sent as an absolute
                    ' value, with FCY and rate empty. The Cr/Dr type carries the sign instead.
                    strTransactionAmtLCY = Round(Abs(decTotalDebitAmount), intDecimals, MidpointRounding.AwayFromZero)
                    strTransactionAmtFCY = ""
                    strExchangeRate = ""
                    strTransactionCode = "263"
                    strNarration = strUCCCode & "-CCY PL" & "-" & parstrAssetClass & parlngOrderNo
                    ' PL category 53004 and the '-CCY PL-' narration set this leg apart from the
                    ' fee legs under transaction code 263.
                    strPLCategory = "53004"
                    strAccountOfficer = strRMMapCode
                    strProductCategory = ""
                    ' A negative total means the debit exceeded the credits, so the gap is
                    ' credited, e.g. -50 gives Cr 50. A positive total is debited.
                    If decTotalDebitAmount < Decimal.Zero Then
                        strType = "Cr"
                    Else
                        strType = "Dr"
                    End If
                    ' The balancing leg is always the last row, being the last entry appended.
                    blnIsLastRow = True
                    strRequest += GetCrDrRequestStringForFundTransferAPI("", strBaseCurrencyShortName, strTransactionAmtLCY, strTransactionAmtFCY, _
                                                                     strExchangeRate, strTransactionCode, strNarration, strPLCategory, _
                                                                     strAccountOfficer, strProductCategory, strType, blnIsLastRow)

                    LogRequest("GetRequestStringForOrderConfirmation", 105, enuLogType.Information, _
                              New String() {"strRequest"}, strRequest)

                End If

                'Perform Flow for Settlement currency and Build-In fees bank if they differ: Ends

                LogRequest("GetRequestStringForOrderConfirmation", 26, enuLogType.Information, _
                               New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", "blIsExchangeBasedOrder", _
                               "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, _
                               parstrAssetClass, parlngOrderNo, "", "", True, "", parintOrderStage, parintIntegrationStatus, parstrErrorMessage)

            End With
        Else
            ' Reached when GetOrderDetails returns no rows. strRequest is left untouched.
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Order details not found"
        End If
    End Sub

#End Region

End Class 'clsCoreBankingIntegration
