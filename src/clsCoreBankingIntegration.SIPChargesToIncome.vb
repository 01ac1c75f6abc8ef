' Posts a systematic investment plan's upfront fee to core banking as one auto-authorised fund
' transfer and logs the reference that comes back. The method reads the plan row and the
' wealth-manager ledger accounts. It then builds a delimited key/value request: header rows, a
' debit leg on the investment account, a credit leg on the income ledger and, when those two legs
' differ after conversion, a currency profit-and-loss leg. The fund-transfer flow for each
' currency pair picks how that leg's amount is worked out. Results go back through the ByRef
' status and message, every failure exits before the log call, and the method relies on class
' fields already holding the data access object, separators, machine details, booking date and an
' XmlDocument.
Option Explicit On

Imports System.Xml
Imports System.Data.SqlClient
Imports IntegraIntegrationLib.clsIntMiddleware
Imports System.Globalization

Partial Public Class clsCoreBankingIntegration

    'BRD 19117
    Private Sub AutoAuthorizedDebitEntryForSIPChargesINVToIncome(ByVal parlngSIPCalendarID As Long, _
                                                                 ByVal parstrUserName As String, _
                                                                 ByRef parintIntegrationStatus As enuIntegrationStatus, _
                                                                 ByRef parstrErrorMessage As String)
        Dim blnIsLastRow As Boolean
        Dim decForeignCurConversionRate As Decimal
        Dim decNetAmount As Decimal
        Dim decUpfrontFeesAmount As Decimal
        Dim dtSIPDtls As DataTable = Nothing
        Dim intBaseCurrencyCode As Integer
        Dim intIncomeBankCurrencyCode As Integer
        Dim intCurrencyDecimal As Integer
        Dim intINVCurrencyCode As Integer
        Dim intInvestmentBankCurrencyCode As Integer
        Dim lngOrderstageID As Long
        Dim lngOrderID As Long
        Dim lngOrderNo As Long
        Dim strAccountOfficer As String
        Dim strAccountType As String
        Dim strBaseCurrencyShortName As String
        Dim strBookingDate As String
        Dim strIncomeBankAccountNo As String
        Dim strIncomeCurrencyShortName As String
        Dim strCustomerID As String = String.Empty
        Dim strINVBankAccountNo As String
        Dim strINVCurrencyShortName As String
        Dim strINVCurrencyConRate As String
        Dim strTransactionFlow As String
        Dim strINVTxnNarration As String
        Dim strOrderNumber As String = String.Empty
        Dim strPLCategory As String
        Dim strProductCategory As String
        Dim strRMMapCode As String
        Dim strSIDate As String = String.Empty
        Dim strTxnAmtFCY As String
        Dim strINVFlatAmount As String
        Dim strChargeCode As String
        Dim strFTRefNo As String
        Dim strTxnCode As String = String.Empty

        'Initializing variables
        strBookingDate = String.Empty
        strINVFlatAmount = String.Empty
        strTxnAmtFCY = String.Empty
        strFTRefNo = String.Empty
        strINVBankAccountNo = String.Empty
        strIncomeBankAccountNo = String.Empty
        strINVCurrencyShortName = String.Empty
        strIncomeCurrencyShortName = String.Empty
        intINVCurrencyCode = 0
        intIncomeBankCurrencyCode = 0
        strINVCurrencyConRate = String.Empty
        strChargeCode = String.Empty
        strINVTxnNarration = String.Empty
        strPLCategory = String.Empty
        strAccountOfficer = String.Empty
        strProductCategory = String.Empty
        Dim strInvCrDrIndicator As String = String.Empty
        blnIsLastRow = False
        strRMMapCode = String.Empty
        ' Assigning Nothing to a Decimal gives 0, so the fee and the net amount start at zero.
        decUpfrontFeesAmount = Nothing
        ' Default of two places. It is replaced by the currency's own decimal count before any
        ' amount is rounded.
        intCurrencyDecimal = 2
        strTransactionFlow = String.Empty
        decNetAmount = Nothing
        decForeignCurConversionRate = Nothing

        intBaseCurrencyCode = GetBaseCurrencyCode()
        strBaseCurrencyShortName = GetBaseCurrencyShortName()
        intInvestmentBankCurrencyCode = 0
        lngOrderID = 0
        lngOrderstageID = 0
        lngOrderNo = 0
        strAccountType = String.Empty

        ' The calendar ID is a Long joined into the call text, so only digits reach the procedure.
        ' Mode 'S' with a NULL date selects by calendar ID.
        dtSIPDtls = objDataAccess.GetTableBySQLQuery("Exec usp_select_sipmasterInformation @SIDate = NULL , @SICalenderID = " & parlngSIPCalendarID & ", @Mode = 'S'")

        ' No row means there is nothing to charge: the method fails with a message and sends
        ' nothing.
        If dtSIPDtls.Rows.Count > 0 Then

            With dtSIPDtls.Rows(0)

                'Getting Customer ID
                strCustomerID = .Item("CustomerID")
                ' The plan date is sent as settlementdate in yyyyMMdd form. A DBNull in this or
                ' the other columns read here would throw on conversion rather than fail softly.
                strSIDate = CDate(.Item("sidate")).ToString("yyyyMMdd")

                'Getting Account Number
                strINVBankAccountNo = .Item("INVBankAccountNo")

                'Getting Currency Short Name
                strINVCurrencyShortName = .Item("INVCurrencyShortName")

                'Getting Currency code
                intINVCurrencyCode = .Item("INVCurrencyCode")

                'Getting Investment Currency Code
                intInvestmentBankCurrencyCode = .Item("INVCurrencyCode")

                'Getting Upfront Fees Charges
                decUpfrontFeesAmount = .Item("UpfrontFeesAmt")

                'Getting RMMapCode
                strRMMapCode = .Item("RMMapCode")

                ' Order number and order ID both take the calendar header ID. The ID is later used
                ' to build the order number, the transaction code, the narrations and the log key.
                lngOrderNo = .Item("siphdrcalid")
                lngOrderID = .Item("siphdrcalid")

            End With

        Else
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "SIP Calendar details not found"
            Exit Sub
        End If

        strAccountType = "SIP"

        Dim dtLedgerAccounts As DataTable = Nothing
        strSQLQuery = "Exec [dbo].[usp_GetLedgerAccountsOfWealthManagerBook]"
        ' Supplies the income leg: the upfront-fee account number becomes the credit leg's PL
        ' account, and its posting currency sets that leg's currency, decimals and rate.
        dtLedgerAccounts = objDataAccess.GetTableBySQLQuery(strSQLQuery)

        'Getting Income Bank account no and currency short name
        If dtLedgerAccounts.Rows.Count > 0 Then
            strIncomeBankAccountNo = dtLedgerAccounts.Rows(0)("UpfrontFeesBankAccountNo").ToString()
            strIncomeCurrencyShortName = dtLedgerAccounts.Rows(0)("UpfrontFeesPostingCurrencyShortName").ToString()
            intIncomeBankCurrencyCode = dtLedgerAccounts.Rows(0)("UpfrontFeesPostingCurrencyCode")
        Else
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Wealth manager books ledger account details not found"
            Exit Sub
        End If

        strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)

        ''Order Number & Transaction Code
        strOrderNumber = strAccountType & lngOrderID
        strTxnCode = strAccountType & lngOrderID

        'Posting date
        strBookingDate = datLastEODDatePlusOneDay.ToString("yyyyMMdd")

        strRequest = "CustID" & strColumnSeparators & strCustomerID & strRowSeparators
        strRequest = strRequest & "Orderno" & strColumnSeparators & strOrderNumber & strRowSeparators
        strRequest = strRequest & "settlementdate" & strColumnSeparators & strSIDate & strRowSeparators
        strRequest = strRequest & "TxnCode" & strColumnSeparators & strTxnCode & strRowSeparators
        strRequest = strRequest & "BookingDate" & strColumnSeparators & strBookingDate & strRowSeparators

        'Check Condition Based on Transaction Fund Transfer Flow
        strTransactionFlow = GetFundTransferFlow(intINVCurrencyCode, intInvestmentBankCurrencyCode)

        If strTransactionFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then

            ''Changes For BRD 19077 Backdated Transaction FX Sale and XRATE
            ''Put custom message if To Currency is Foreign Currency for JPY

            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "MWI/FAW doesn't support one foreign currency to another foreign currency transfer. " & _
                                 "Auto Authorized fund transfer for SIP Charges (Investment - Income) cannot proceed"
            Exit Sub

        ElseIf strTransactionFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then

            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. " & _
                                 "Auto Authorized fund transfer for SIP Charges (Investment - Income) cannot proceed"
            Exit Sub

        End If

        'Get number of Decimal to apply for Currency
        'In Old Version Currency Decimal Considering As Per Amount Currency.In New Version Currency Decimal Is Consider As Per Transaction Fund Flow Condition.
        'BRD 19077 Backdated Transaction FX Sale and XRATE
        intCurrencyDecimal = GetCurrencyDecimal(intINVCurrencyCode)

        'Changes For BRD 19077 Backdated Transaction FX Sale and XRATE
        'On 23 May 2018 Foreing Currency conversion rate pass as latest End of Day currency conversion rate for JPY
        decForeignCurConversionRate = GetCurrencyConversionRate(intINVCurrencyCode, intBaseCurrencyCode)

        If strTransactionFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then

            ' LCY->LCY: the fee is posted as is, and the FCY amount and rate are sent empty.
            strINVFlatAmount = Math.Round(decUpfrontFeesAmount, intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strTxnAmtFCY = ""
            strINVCurrencyConRate = ""

        ElseIf strTransactionFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then
            ' LCY->FCY: the amount is divided and then multiplied by the rate, which gets back
            ' about the fee. For fee 1000 and rate 3, 333.333… × 3 = 999.999… rounds to 1000.00,
            ' the FCY amount is 333.33 and the rate is sent as 3. A zero rate would throw
            ' DivideByZeroException here.
            strINVFlatAmount = Math.Round((decUpfrontFeesAmount / decForeignCurConversionRate) * decForeignCurConversionRate, intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strTxnAmtFCY = Math.Round(decUpfrontFeesAmount / decForeignCurConversionRate, intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strINVCurrencyConRate = decForeignCurConversionRate

        ElseIf strTransactionFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then
            ' FCY->LCY: the fee is converted by multiplying, for example 50 × 3.6725 = 183.625,
            ' which rounds away from zero to 183.63. No FCY amount or rate is sent.
            strINVFlatAmount = Math.Round(decUpfrontFeesAmount * decForeignCurConversionRate, intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strTxnAmtFCY = ""
            strINVCurrencyConRate = ""

        ElseIf strTransactionFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then
            strINVFlatAmount = Math.Round(decUpfrontFeesAmount * decForeignCurConversionRate, intCurrencyDecimal, MidpointRounding.AwayFromZero)
            ' FCY->FCY: the converted amount goes in the amount field, and the fee rounded in its
            ' own currency goes in the FCY amount field.
            strTxnAmtFCY = Math.Round(decUpfrontFeesAmount, intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strINVCurrencyConRate = decForeignCurConversionRate
        End If

        ' The string round-trips through the current culture on both sides. It is negated because
        ' this leg is a debit, so the credit leg can be added to it. If none of the four branches
        ' ran, the string would still be empty and Parse would throw.
        decNetAmount = Decimal.Parse(strINVFlatAmount) * -1

        strChargeCode = "263"
        strINVTxnNarration = "PUR " & strAccountType & lngOrderID
        strPLCategory = ""
        ' The debit leg names the investment bank account directly and leaves the PL category,
        ' account officer and product category blank. This leg is never the last row.
        strAccountOfficer = ""
        strProductCategory = ""
        strInvCrDrIndicator = "Dr"
        blnIsLastRow = False

        strRequest = strRequest & GetCrDrRequestStringForFundTransferAPI(strINVBankAccountNo, _
                                                                         strINVCurrencyShortName, _
                                                                         strINVFlatAmount, _
                                                                         strTxnAmtFCY, _
                                                                         strINVCurrencyConRate, _
                                                                         strChargeCode, _
                                                                         strINVTxnNarration, _
                                                                         strPLCategory, _
                                                                         strAccountOfficer, _
                                                                         strProductCategory, _
                                                                         strInvCrDrIndicator, _
                                                                         blnIsLastRow)

        'Check Condition Based on Transaction Fund Transfer Flow
        strTransactionFlow = GetFundTransferFlow(intIncomeBankCurrencyCode, intInvestmentBankCurrencyCode)

        If strTransactionFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then

            ''Changes For BRD 19077 Backdated Transaction FX Sale and XRATE
            ''Put custom message if To Currency is Foreign Currency for JPY

            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "MWI/FAW doesn't support one foreign currency to another foreign currency transfer. " & _
                                 "Auto Authorized fund transfer for SIP Charges (Investment - Income) cannot proceed"
            Exit Sub

        ElseIf strTransactionFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then

            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. " & _
                                 "Auto Authorized fund transfer for SIP Charges (Investment - Income) cannot proceed"
            Exit Sub

        End If

        'Get number of decimal to apply for currency
        intCurrencyDecimal = GetCurrencyDecimal(intIncomeBankCurrencyCode)

        'In Old Version Rate calculate base currency as per business logic.In New Version Incom Amount Need to consider rate as Base currency Because Row for Income bank Account Will be considered 
        'Changes For BRD 19077 Backdated Transaction FX Sale and XRATE
        decForeignCurConversionRate = GetCurrencyConversionRate(intIncomeBankCurrencyCode, intBaseCurrencyCode)

        'For Credit Investment Account
        If strTransactionFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then
            strINVFlatAmount = Math.Round(decUpfrontFeesAmount, intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strTxnAmtFCY = ""
            strINVCurrencyConRate = ""

        ElseIf strTransactionFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then
            ' Unlike the debit leg, LCY->FCY credits the fee itself here and sends the divided
            ' amount only as the FCY amount, with the rate.
            strINVFlatAmount = Math.Round(decUpfrontFeesAmount, intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strTxnAmtFCY = Math.Round(decUpfrontFeesAmount / decForeignCurConversionRate, intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strINVCurrencyConRate = decForeignCurConversionRate

        ElseIf strTransactionFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then
            strINVFlatAmount = Math.Round(decUpfrontFeesAmount * decForeignCurConversionRate, intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strTxnAmtFCY = ""
            strINVCurrencyConRate = ""

        ElseIf strTransactionFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then
            strINVFlatAmount = Math.Round(decUpfrontFeesAmount * decForeignCurConversionRate, intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strTxnAmtFCY = Math.Round(decUpfrontFeesAmount, intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strINVCurrencyConRate = decForeignCurConversionRate
        End If

        ' Net = credit − debit. A debit of 100.00 and a credit of 100.50 give 0.50, and a credit
        ' of 99.50 gives −0.50.
        decNetAmount = decNetAmount + Decimal.Parse(strINVFlatAmount)
        strChargeCode = "263"

        ''Modified For Master Code Implemetation On 26 Oct 2016
        strINVTxnNarration = strCustomerID & "-UF-" & strAccountType & lngOrderID
        ' The credit leg posts to a ledger rather than a bank account: the income account number
        ' goes in as the PL category, the RM map code as the account officer, and product
        ' category 22999 is used.
        strPLCategory = strIncomeBankAccountNo
        strAccountOfficer = strRMMapCode
        strProductCategory = "22999"
        strInvCrDrIndicator = "Cr"

        ' The credit leg is the last row only when both legs cancel exactly. Otherwise the
        ' P&L leg below is.
        If Math.Abs(decNetAmount) = 0 Then
            blnIsLastRow = True
        Else
            blnIsLastRow = False
        End If

        ' The bank account argument is empty because this leg posts to the ledger fields set
        ' above.
        strRequest = strRequest & GetCrDrRequestStringForFundTransferAPI("", _
                                                                         strIncomeCurrencyShortName, _
                                                                         strINVFlatAmount, _
                                                                         strTxnAmtFCY, _
                                                                         strINVCurrencyConRate, _
                                                                         strChargeCode, _
                                                                         strINVTxnNarration, _
                                                                         strPLCategory, _
                                                                         strAccountOfficer, _
                                                                         strProductCategory, _
                                                                         strInvCrDrIndicator, _
                                                                         blnIsLastRow)

        'Passing Income P&L entry if Net Amount is not 0; Cr when Net Amount < 0, Dr otherwise

        If Math.Abs(decNetAmount) > 0 Then

            ' The balancing entry is in base currency, so it is rounded to the base currency's
            ' decimals.
            intCurrencyDecimal = GetCurrencyDecimal(intBaseCurrencyCode)

            'Absolute value of Net Amount is passed as amount
            strINVFlatAmount = Math.Round(Math.Abs(decNetAmount), intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strTxnAmtFCY = ""
            strINVCurrencyConRate = ""

            strChargeCode = "263"
            strINVTxnNarration = strCustomerID & "-CCY PL-" & strAccountType & lngOrderID
            strPLCategory = "53004"
            strAccountOfficer = strRMMapCode
            strProductCategory = ""

            If decNetAmount < 0 Then
                strInvCrDrIndicator = "Cr"
            Else
                strInvCrDrIndicator = "Dr"
            End If

            ' The balancing leg is always the last row.
            blnIsLastRow = True

            strRequest = strRequest & GetCrDrRequestStringForFundTransferAPI("", _
                                                                             strBaseCurrencyShortName, _
                                                                             strINVFlatAmount, _
                                                                             strTxnAmtFCY, _
                                                                             strINVCurrencyConRate, _
                                                                             strChargeCode, _
                                                                             strINVTxnNarration, _
                                                                             strPLCategory, _
                                                                             strAccountOfficer, _
                                                                             strProductCategory, _
                                                                             strInvCrDrIndicator, _
                                                                             blnIsLastRow)

        End If

        ' Filled by the request call and then passed on to the log entry for this interface.
        Dim intRequestID As Integer = 0

        strResponse = ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, _
                                                                    strRequestHeader, _
                                                                    strRequest, _
                                                                    Interface_Name.FundTransferAPI, _
                                                                    intRequestID)

        ' VB's Trim returns an empty string for Nothing, so a missing reply and a blank reply both
        ' fail here.
        If Trim(strResponse) = "" Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Core Banking - Response Not Received"
            Exit Sub
        End If

        ' A malformed reply makes LoadXml throw XmlException rather than setting a Failure status.
        xResponse.LoadXml(strResponse)

        ' Item returns only the first child element named Data. If that element, Status, ErrorDesc
        ' or RefNo is missing, the lookup returns Nothing and reading InnerText throws.
        xData = xResponse.DocumentElement.Item("Data")
        strStatus = xData.GetElementsByTagName("Status").Item(0).InnerText
        strErrorDesc = xData.GetElementsByTagName("ErrorDesc").Item(0).InnerText

        ' Only the exact status "S" counts as success. Any other value fails, and the message
        ' includes core banking's ErrorDesc.
        If strStatus <> "S" Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Core Banking - Auto Authorized Fund Transfer For SIP Charges - Investment Account to Income Account Message Failed. Message From Core Banking: " & strErrorDesc
            Exit Sub
        End If
        ' Success is set before the reference is read, so an exception while reading RefNo or
        ' logging would leave the status already set to Success.
        parintIntegrationStatus = enuIntegrationStatus.Success
        strFTRefNo = xData.GetElementsByTagName("RefNo").Item(0).InnerText
        ' Only the success path reaches this call. It logs the reference against the "SIP" stage,
        ' the header ID and the SIP charges order stage for the fund-transfer interface.
        MaintainCoreBankingOrderIntgLogDtl(strAccountType, lngOrderID, enuOrderStage.SIPCharges, Interface_Name.FundTransferAPI, False, Nothing, intRequestID, strFTRefNo, False, 0, "", "")

    End Sub

End Class
