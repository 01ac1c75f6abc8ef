' Builds and sends one core-banking fund transfer for a corporate-action settlement. The transfer
' has a debit leg on the settlement bank account and a credit leg on the investment account, plus
' a balancing profit-and-loss leg when the two legs' amounts differ. The request is a flat
' delimited string: header pairs come first, then one block per leg from
' GetCrDrRequestStringForFundTransferAPI, and only the final block is left unterminated.
' Class-level fields carry the separators, machine details and booking date into the request and
' keep the latest request, reply and parsed status. Results go back through the ByRef status and
' message, and a successful reply's reference number is logged.
Imports System.Data.SqlClient
Imports IntegraIntegrationLib

Partial Public Class clsCoreBankingIntegration

    ''' <summary>
    ''' Returns one leg as a "&lt;CrDr" marker followed by eleven name/value pairs in fixed
    ''' order. Legs are simply concatenated, so the caller must set parblIsLastRow only on the
    ''' final leg; that leg gets no trailing row separator.
    ''' </summary>
    Private Function GetCrDrRequestStringForFundTransferAPI(ByVal parstrAccountNo As String, ByVal parstrTxnCurr As String, ByVal parstrTxnAmount As String, ByVal parstrTxnAmountFCY As String, ByVal parstrExchRate As String, ByVal parstrTransactionCode As String, ByVal parstrNarration As String, ByVal parstrPlCategory As String, ByVal parstrAccountOfficer As String, ByVal parstrProductCategory As String, ByVal parstrType As String, ByVal parblIsLastRow As Boolean) As String

        Dim strData As String

        strData = String.Empty

        ' The header-level column separator after the marker splits the block tag from its
        ' child pairs.
        strData = "<CrDr" & strColumnSeparators

        strData = strData & "AccountNo" & strChildColumnSeparators & parstrAccountNo & strChildRowSeparators
        strData = strData & "TxnCurr" & strChildColumnSeparators & parstrTxnCurr & strChildRowSeparators
        strData = strData & "TxnAmount" & strChildColumnSeparators & parstrTxnAmount & strChildRowSeparators
        strData = strData & "TxnAmountFCY" & strChildColumnSeparators & parstrTxnAmountFCY & strChildRowSeparators
        strData = strData & "ExchRate" & strChildColumnSeparators & parstrExchRate & strChildRowSeparators
        strData = strData & "TransactionCode" & strChildColumnSeparators & parstrTransactionCode & strChildRowSeparators
        strData = strData & "Narration" & strChildColumnSeparators & parstrNarration & strChildRowSeparators
        strData = strData & "PlCategory" & strChildColumnSeparators & parstrPlCategory & strChildRowSeparators
        strData = strData & "AccountOfficer" & strChildColumnSeparators & parstrAccountOfficer & strChildRowSeparators
        strData = strData & "ProductCategory" & strChildColumnSeparators & parstrProductCategory & strChildRowSeparators
        ' Every non-final block ends with the header-level row separator, which splits it from
        ' the next block or pair.
        If parblIsLastRow = False Then
            strData = strData & "Type" & strChildColumnSeparators & parstrType & strRowSeparators
        Else
            strData = strData & "Type" & strChildColumnSeparators & parstrType
        End If

        Return strData

    End Function

    ''' <summary>
    ''' Posts the settlement transfer using only the first row of pardtCASettDtl. Any failure
    ''' sets parintIntegrationStatus to Failure and a message, then exits before anything is
    ''' sent or logged. Success is set only when the core replies with status "S".
    ''' </summary>
    Private Sub AutoAuthorizedDebitEntryForCorporateActionSettNOSTROToINV(ByVal parstrAssetClass As String, _
                                                                          ByVal parstrCAType As String, _
                                                                          ByVal parlngTransactionNo As Long, _
                                                                          ByVal pardecActualReceiptAmt As Decimal, _
                                                                          ByVal parstrUserName As String, _
                                                                          ByVal pardtCASettDtl As DataTable, _
                                                                          ByRef parintIntegrationStatus As enuIntegrationStatus, _
                                                                          ByRef parstrErrorMessage As String)

        Dim decFundTransferTxnAmt As Decimal
        Dim decFundBalance As Decimal
        Dim decConversionRate As Decimal
        Dim intTxnCurrDecimal As Integer
        Dim intSetCurrencyCode As Integer
        Dim intInvCurrencyCode As Integer
        Dim intTransactionNo As Long
        Dim strBaseCurrencyShortName As String
        Dim strBookingDate As String
        Dim strSetCurrShortName As String
        Dim strINVCurrShortName As String
        Dim strOrderNo As String
        Dim strCrDrRelatedTransactionCode As String
        Dim strTxnAmt As String
        Dim strTxnAmtFCY As String
        Dim strExchangeRate As String
        Dim strType As String
        Dim strNostroAccountNo As String
        Dim strINVAccountNo As String
        Dim strNarration As String
        Dim strPLCategory As String
        Dim strAccountOfficer As String
        Dim strProductCategory As String
        Dim blnIsLastRow As Boolean
        Dim strRMMapCode As String
        Dim lngFundTransferFlow As String
        Dim strCustID As String
        Dim strSettlementDate As String
        Dim strTxnCode As String
        Dim strUniqueRefNo As String
        Dim intBaseCurrencyCode As Integer
        Dim intSecCurrencyCode As Integer
        Dim intRequestID As Integer
        Dim rowSetDtl As DataRow

        strCustID = String.Empty
        strSettlementDate = String.Empty
        strTxnCode = String.Empty
        strOrderNo = String.Empty
        strBookingDate = String.Empty
        strTxnAmt = String.Empty
        strTxnAmtFCY = String.Empty
        strUniqueRefNo = String.Empty
        strNostroAccountNo = String.Empty
        strINVAccountNo = String.Empty
        strSetCurrShortName = String.Empty
        strINVCurrShortName = String.Empty
        intSetCurrencyCode = 0
        intInvCurrencyCode = 0
        strExchangeRate = String.Empty
        strCrDrRelatedTransactionCode = String.Empty
        strNarration = String.Empty
        strPLCategory = String.Empty
        strAccountOfficer = String.Empty
        strProductCategory = String.Empty
        strType = String.Empty
        blnIsLastRow = False
        strRMMapCode = String.Empty
        decFundTransferTxnAmt = 0
        intTransactionNo = 0
        intTxnCurrDecimal = 2
        lngFundTransferFlow = String.Empty
        decFundBalance = 0
        decConversionRate = 0
        ' The base currency is the reference for the rates and for the profit-and-loss leg's
        ' currency and decimals.
        intBaseCurrencyCode = GetBaseCurrencyCode()
        strBaseCurrencyShortName = GetBaseCurrencyShortName()
        intSecCurrencyCode = 0

        With pardtCASettDtl
            ' Only row 0 is read; any further rows in the table are ignored.
            rowSetDtl = .Rows(0)
            strCustID = rowSetDtl.Item("ClientUCCCode")
            strSettlementDate = Now.Date.ToString("yyyyMMdd")
            decFundTransferTxnAmt = rowSetDtl.Item("ActualReceiptAmt")
            strNostroAccountNo = rowSetDtl.Item("SETBankAccountNo")
            strINVAccountNo = rowSetDtl.Item("INVBankAccountNo")
            strSetCurrShortName = rowSetDtl.Item("SETCurrencyShortName")
            strINVCurrShortName = rowSetDtl.Item("INVCurrencyShortName")
            intSetCurrencyCode = rowSetDtl.Item("SETCurrencyCode")
            intInvCurrencyCode = rowSetDtl.Item("INVCurrencyCode")
            intTransactionNo = rowSetDtl.Item("TransactionNo")
            intSecCurrencyCode = rowSetDtl.Item("SECCurrencyCode")
            strRMMapCode = rowSetDtl.Item("RMMapCode")

            strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)

            ' Order number and transaction code are the same text. For example, asset class
            ' "EQ", type "DIV" and transaction 123 give "EQDIV123".
            strOrderNo = parstrAssetClass & parstrCAType & intTransactionNo
            strTxnCode = parstrAssetClass & parstrCAType & intTransactionNo
            strBookingDate = datLastEODDatePlusOneDay.ToString("yyyyMMdd")

            ' Header pairs come before any CrDr block, each ended by the header-level row
            ' separator.
            strRequest = "CustID" & strColumnSeparators & strCustID & strRowSeparators
            strRequest = strRequest & "Orderno" & strColumnSeparators & strOrderNo & strRowSeparators
            strRequest = strRequest & "settlementdate" & strColumnSeparators & strSettlementDate & strRowSeparators
            strRequest = strRequest & "TxnCode" & strColumnSeparators & strTxnCode & strRowSeparators
            strRequest = strRequest & "BookingDate" & strColumnSeparators & strBookingDate & strRowSeparators

            ' ########## Deduct fund from Nostro (Settlement Bank) Account ##########
            lngFundTransferFlow = GetFundTransferFlow(intSetCurrencyCode, intSecCurrencyCode)
            ' The debit leg's flow comes from the settlement currency against the security
            ' currency. Either stop label ends the method before any request is sent.
            If lngFundTransferFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "MWI/FAW doesn't support one foreign currency to another foreign currency transfer. Auto Authorized Debit Entry for Corporate Action Settlement (Nostro - Investment) cannot proceed"
                Exit Sub
            ElseIf lngFundTransferFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. Auto Authorized Debit Entry for Corporate Action Settlement (Nostro - Investment) cannot proceed"
                Exit Sub
            End If
            ' Rounding uses the settlement currency's decimals, and decConversionRate holds the
            ' settlement-to-base conversion rate.
            intTxnCurrDecimal = GetCurrencyDecimal(intSetCurrencyCode)
            decConversionRate = GetCurrencyConversionRate(intSetCurrencyCode, intBaseCurrencyCode)

            If lngFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then
                ' Math.Round returns a Decimal, which is implicitly converted to text here;
                ' the same happens for the FCY amount and rate below.
                strTxnAmt = Math.Round(decFundTransferTxnAmt, intTxnCurrDecimal, MidpointRounding.AwayFromZero)
                strTxnAmtFCY = ""
                strExchangeRate = ""
            ElseIf lngFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then
                strTxnAmt = Math.Round(decFundTransferTxnAmt, intTxnCurrDecimal, MidpointRounding.AwayFromZero)
                ' For example, amount 1000 at rate 4 with 2 decimals gives TxnAmt 1000 and
                ' TxnAmtFCY 250.
                strTxnAmtFCY = Math.Round(decFundTransferTxnAmt / decConversionRate, intTxnCurrDecimal, MidpointRounding.AwayFromZero)
                strExchangeRate = decConversionRate
            ElseIf lngFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then
                strTxnAmt = Math.Round(decFundTransferTxnAmt * decConversionRate, intTxnCurrDecimal, MidpointRounding.AwayFromZero)
                strTxnAmtFCY = ""
                strExchangeRate = ""
            ElseIf lngFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then
                ' For example, amount 1000.005 at rate 1.25 with 2 decimals gives TxnAmt
                ' 1250.01 (from 1250.00625) and TxnAmtFCY 1000.01, because midpoints round
                ' away from zero.
                strTxnAmt = Math.Round(decFundTransferTxnAmt * decConversionRate, intTxnCurrDecimal, MidpointRounding.AwayFromZero)
                strTxnAmtFCY = Math.Round(decFundTransferTxnAmt, intTxnCurrDecimal, MidpointRounding.AwayFromZero)
                strExchangeRate = decConversionRate
            End If

            ' Starts the running balance as minus the debit leg's TxnAmt, so the credit leg
            ' can be netted against it.
            decFundBalance = Decimal.Parse(strTxnAmt) * (-1)

            ' The transaction code is passed through to the core as a literal; the credit and
            ' balancing legs use their own literals.
            strCrDrRelatedTransactionCode = "601"
            strNarration = UCase(parstrCAType) & " " & intTransactionNo
            strPLCategory = ""
            strAccountOfficer = ""
            strProductCategory = ""
            strType = "Dr"
            ' The debit leg is never last, because a credit leg always follows.
            blnIsLastRow = False

            strRequest = strRequest & GetCrDrRequestStringForFundTransferAPI(strNostroAccountNo, strSetCurrShortName, strTxnAmt, strTxnAmtFCY, strExchangeRate, strCrDrRelatedTransactionCode, strNarration, strPLCategory, strAccountOfficer, strProductCategory, strType, blnIsLastRow)


            ' ########## Credit fund into Investment Account ##########
            lngFundTransferFlow = GetFundTransferFlow(intInvCurrencyCode, intSecCurrencyCode)
            ' The credit leg repeats the same checks and branches, but takes its flow,
            ' decimals and rate from the investment currency.
            If lngFundTransferFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "MWI/FAW doesn't support one foreign currency to another foreign currency transfer. Auto Authorized Debit Entry for Corporate Action Settlement (Nostro - Investment) cannot proceed"
                Exit Sub
            ElseIf lngFundTransferFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. Auto Authorized Debit Entry for Corporate Action Settlement (Nostro - Investment) cannot proceed"
                Exit Sub
            End If
            intTxnCurrDecimal = GetCurrencyDecimal(intInvCurrencyCode)
            decConversionRate = GetCurrencyConversionRate(intInvCurrencyCode, intBaseCurrencyCode)

            If lngFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then
                strTxnAmt = Math.Round(decFundTransferTxnAmt, intTxnCurrDecimal, MidpointRounding.AwayFromZero)
                strTxnAmtFCY = ""
                strExchangeRate = ""
            ElseIf lngFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then
                strTxnAmt = Math.Round(decFundTransferTxnAmt, intTxnCurrDecimal, MidpointRounding.AwayFromZero)
                strTxnAmtFCY = Math.Round(decFundTransferTxnAmt / decConversionRate, intTxnCurrDecimal, MidpointRounding.AwayFromZero)
                strExchangeRate = decConversionRate
            ElseIf lngFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then
                strTxnAmt = Math.Round(decFundTransferTxnAmt * decConversionRate, intTxnCurrDecimal, MidpointRounding.AwayFromZero)
                strTxnAmtFCY = ""
                strExchangeRate = ""
            ElseIf lngFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then
                strTxnAmt = Math.Round(decFundTransferTxnAmt * decConversionRate, intTxnCurrDecimal, MidpointRounding.AwayFromZero)
                strTxnAmtFCY = Math.Round(decFundTransferTxnAmt, intTxnCurrDecimal, MidpointRounding.AwayFromZero)
                strExchangeRate = decConversionRate
            End If

            ' This is the credit TxnAmt minus the debit TxnAmt. For example, a debit of
            ' 1250.01 and a credit of 1250.00 leave -0.01.
            decFundBalance = decFundBalance + Decimal.Parse(strTxnAmt)

            strCrDrRelatedTransactionCode = "602"
            strNarration = UCase(parstrCAType) & " " & intTransactionNo
            strPLCategory = ""
            strAccountOfficer = ""
            strProductCategory = ""
            strType = "Cr"
            ' When the legs net to zero, no balancing leg follows, so the credit block must be
            ' the last one.
            If Math.Abs(decFundBalance) = 0 Then
                blnIsLastRow = True
            Else
                blnIsLastRow = False
            End If

            strRequest = strRequest & GetCrDrRequestStringForFundTransferAPI(strINVAccountNo, strINVCurrShortName, strTxnAmt, strTxnAmtFCY, strExchangeRate, strCrDrRelatedTransactionCode, strNarration, strPLCategory, strAccountOfficer, strProductCategory, strType, blnIsLastRow)

            ' ########## Credit PL into pool code if the currency after the debit and credit is not balanced in base currency ###########
            If Math.Abs(decFundBalance) > 0 Then
                ' The balancing leg is rounded to the base currency's decimals and posted in
                ' the base currency.
                intTxnCurrDecimal = GetCurrencyDecimal(intBaseCurrencyCode)
                ' The absolute value is sent; the direction goes into the Type field below. In
                ' the example above, 0.01 is sent.
                strTxnAmt = Math.Round(Math.Abs(decFundBalance), intTxnCurrDecimal, MidpointRounding.AwayFromZero)
                strTxnAmtFCY = ""
                strExchangeRate = ""

                strCrDrRelatedTransactionCode = "263"
                ' For example, customer "C1" with "EQDIV123" gives the narration "C1-CCY
                ' PL-EQDIV123".
                strNarration = strCustID & "-CCY PL-" & parstrAssetClass & parstrCAType & intTransactionNo
                ' The PL category is passed as a literal, and the account officer field
                ' carries the row's RMMapCode.
                strPLCategory = "53004"
                strAccountOfficer = strRMMapCode
                strProductCategory = ""

                ' A negative balance means the debit exceeded the credit, so the difference is
                ' credited; a positive balance is debited.
                If decFundBalance < 0 Then
                    strType = "Cr"
                Else
                    strType = "Dr"
                End If

                blnIsLastRow = True

                ' The account number is sent empty; this leg is identified by its PL category
                ' and account officer instead.
                strRequest = strRequest & GetCrDrRequestStringForFundTransferAPI("", strBaseCurrencyShortName, strTxnAmt, strTxnAmtFCY, strExchangeRate, strCrDrRelatedTransactionCode, strNarration, strPLCategory, strAccountOfficer, strProductCategory, strType, blnIsLastRow)
            End If

            ' The request call fills intRequestID, which the log entry then records.
            intRequestID = 0
            strResponse = ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, strRequestHeader, strRequest, clsIntMiddleware.Interface_Name.FundTransfer, intRequestID)

            ' A blank or whitespace-only reply counts as failure, and nothing is logged.
            If Trim(strResponse) = "" Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core Banking - Response Not Received"
                Exit Sub
            End If

            xResponse.XmlResolver = Nothing
            xResponse.LoadXml(strResponse)
            ' Status and ErrorDesc are taken from the first matching element under the reply's
            ' Data element.
            xData = xResponse.DocumentElement("Data")
            strStatus = xData.GetElementsByTagName("Status")(0).InnerText
            strErrorDesc = xData.GetElementsByTagName("ErrorDesc")(0).InnerText

            ' Any status other than "S" is a failure, and the core's error text is appended to
            ' the message.
            If strStatus <> "S" Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core Banking - Auto Authorized Fund Transfer For Corporate Action Settlement - Nostro (Settlement Bank) Account to Investment Account Message Failed. Message From Core Banking: " & strErrorDesc
                Exit Sub
            Else
                parintIntegrationStatus = enuIntegrationStatus.Success

                ' The bank's RefNo is logged against the transaction number passed in, not the
                ' one read from the table row.
                strUniqueRefNo = xData.GetElementsByTagName("RefNo")(0).InnerText
                MaintainCoreBankingOrderIntgLogDtl(parstrCAType, parlngTransactionNo, enuOrderStage.CorporateActionSettlement, clsIntMiddleware.Interface_Name.FundTransfer, False, VantageIntegrationInterface.CBS, intRequestID, strUniqueRefNo, False, 0, "", "")
            End If
            ' Only the row reference is cleared; the request and reply fields keep this call's
            ' values until the next call.
            rowSetDtl = Nothing
        End With

    End Sub

End Class
