' Builds fund-transfer requests for core banking, sends them, and logs the returned reference for
' two cases: corporate-action settlements and SIP charges. Each method first reads account and
' currency details, from a passed table or a stored procedure, and writes header key/value entries
' into the shared strRequest field. For each leg it gets a flow label from GetFundTransferFlow,
' rejects two of the labels, rounds the amount for that currency, and appends the leg through
' GetCrDrRequestStringForFundTransferAPI. The debit and credit amounts are netted in
' decFundBalance, and any nonzero remainder adds a currency profit/loss leg in base currency. The
' finished request goes through ProcessIntegraRequestAndReturnIntegraResponse, the XML reply's
' Status decides the outcome, and on success MaintainCoreBankingOrderIntgLogDtl records the RefNo;
' results return through ByRef status and message arguments.
Option Strict Off
Option Explicit On

Imports System
Imports System.Math
Imports System.Xml
Imports IntegraIntegrationLib

Partial Public Class clsCoreBankingIntegration

    ''' <summary>
    ''' Posts a corporate-action settlement as a debit from the investment account and a credit to
    ''' the source-of-funds (CASA) account, adding a profit/loss leg when the converted amounts do
    ''' not net to zero. Only the first row of pardtCASettDtl is read, so the table must have at
    ''' least one row. On success the core banking RefNo is logged against parstrCAType and
    ''' parlngTransactionNo.
    ''' </summary>
    Private Sub AutoAuthorizedDebitEntryForCorporateActionSettINVToCASA(ByVal parstrAssetClass As String, ByVal parstrCAType As String, ByVal parlngTransactionNo As Long, ByVal pardecActualReceiptAmt As Decimal, ByVal parstrUserName As String, ByVal pardtCASettDtl As DataTable, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String)
        '------------------------------------------------------------------------------------------
        'Function                 :        AutoAuthorizedDebitEntryForCorporateActionSettINVToCASA()
        'Returns                  :        Nothing
        'Description              :        Calls Fund Transfer
        '------------------------------------------------------------------------------------------
        'Declaration
        Dim strClientUCCCode As String = String.Empty
        Dim strLastEODDatePlusOneDay As String = String.Empty
        Dim strOrderNo As String = String.Empty
        Dim strCrDrFlag As String = String.Empty
        Dim strActualExchangeAmt As String = String.Empty
        Dim strbaseamount As String = String.Empty
        Dim strSettlementDate As String = String.Empty
        Dim strTransactionCode As String = String.Empty
        Dim strRefNo As String = String.Empty
        Dim strINVBankAccountNo As String = String.Empty
        Dim strSOFBankAccountNo As String = String.Empty
        Dim strINVCurrencyShortName As String = String.Empty
        Dim strSOFCurrencyShortName As String = String.Empty
        Dim intINVCurrencyCode As Integer = 0
        Dim intSOFCurrencyCode As Integer = 0
        Dim strConversionRate As String = String.Empty
        Dim strTransactionRemarks As String = String.Empty
        Dim strPLCategory As String = String.Empty
        Dim strProductCategory As String = String.Empty
        Dim strAccountOfficer As String = String.Empty
        Dim blnIsLastRow As Boolean = False
        Dim decFundBalance As Decimal = 0
        Dim blnCoreOrd As Boolean = False
        Dim strCoreOrder As String = String.Empty
        Dim decConversionRate As Decimal = 0
        Dim decActualReceiptAmt As Decimal = 0
        Dim decNetConversionRate As Decimal = 0
        Dim lngTransactionNo As Long = 0
        ' Holds the number of decimal places used to round the current leg; it is reloaded for
        ' each leg from GetCurrencyDecimal.
        Dim intCaseOfDebit As Integer = 2
        Dim strFundTransferFlow As String = String.Empty
        Dim intBaseCurrencyCode As Integer
        Dim strBaseCurrencyShortName As String

        Dim intExposureCurrencyCode As Integer
        Dim strRMMapCode As String = String.Empty
        Dim intRequestID As Integer

        ' The base currency is the conversion target for every leg and the currency of any
        ' profit/loss leg.
        intBaseCurrencyCode = GetBaseCurrencyCode()
        strBaseCurrencyShortName = GetBaseCurrencyShortName()
        intExposureCurrencyCode = 0

        ' The row's TransactionNo builds the order number, while parlngTransactionNo is used only
        ' for the log. With Option Strict Off each Item value converts implicitly, so a DBNull in
        ' any of these columns fails the assignment.
        With pardtCASettDtl.Rows(0)
            strClientUCCCode = .Item("ClientUCCCode")
            ' Settlement date is today's system date, while BookingDate below comes from the last
            ' EOD date plus one day.
            strSettlementDate = Now.Date.ToString("yyyyMMdd")

            decActualReceiptAmt = .Item("ActualReceiptAmt")

            ' CCYExchRateForTransfer is used only on the CASA credit leg, and only for its
            ' LCY->FCY and FCY->LCY formulas; every other formula uses GetCurrencyConversionRate.
            decNetConversionRate = .Item("CCYExchRateForTransfer")

            strINVBankAccountNo = .Item("INVBankAccountNo")
            strSOFBankAccountNo = .Item("SOFBankAccountNo")
            strINVCurrencyShortName = .Item("INVCurrencyShortName")
            strSOFCurrencyShortName = .Item("SOFCurrencyShortName")
            intINVCurrencyCode = .Item("INVCurrencyCode")
            intSOFCurrencyCode = .Item("SOFCurrencyCode")
            lngTransactionNo = .Item("TransactionNo")
            ' Exposure currency is the investment currency, so the investment leg's flow is
            ' computed with the same code on both sides, and the CASA leg compares the CASA
            ' currency with the investment currency.
            intExposureCurrencyCode = .Item("INVCurrencyCode")
            strRMMapCode = .Item("RMMapCode")
        End With

        strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)
        ' Order number and TxnCode carry the same value: asset class, CA type and row
        ' TransactionNo concatenated, so "X", "Y" and 55 give "XY55".
        strCoreOrder = parstrAssetClass & parstrCAType & lngTransactionNo
        strOrderNo = parstrAssetClass & parstrCAType & lngTransactionNo

        strLastEODDatePlusOneDay = datLastEODDatePlusOneDay.ToString("yyyyMMdd")

        ' Header entries are written first and in this order; the leg strings are appended after
        ' them.
        strRequest = "CustID" & strColumnSeparators & strClientUCCCode & strRowSeparators
        strRequest = strRequest & "Orderno" & strColumnSeparators & strCoreOrder & strRowSeparators
        strRequest = strRequest & "settlementdate" & strColumnSeparators & strSettlementDate & strRowSeparators
        strRequest = strRequest & "TxnCode" & strColumnSeparators & strOrderNo & strRowSeparators
        strRequest = strRequest & "BookingDate" & strColumnSeparators & strLastEODDatePlusOneDay & strRowSeparators

        ' First leg: the investment account debit.
        strFundTransferFlow = GetFundTransferFlow(intINVCurrencyCode, intExposureCurrencyCode)

        If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "MWI/FAW doesn't support one foreign currency to another foreign currency transfer. Auto Authorized Debit Entry for Corporate Action Settlement (Investment - CASA) cannot proceed"
            Exit Sub
        End If

        'Check for the exchange rate and amount
        If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. Auto Authorized Debit Entry for Corporate Action Settlement (Investment - CASA) cannot proceed"
            Exit Sub
        End If

        ' Precision and rate are looked up for the investment currency against the base currency
        ' before a formula is chosen.
        intCaseOfDebit = GetCurrencyDecimal(intINVCurrencyCode)
        decConversionRate = GetCurrencyConversionRate(intINVCurrencyCode, intBaseCurrencyCode)

        ' Each branch sets the posted amount and, for cross-currency legs, a base amount and rate;
        ' LCY->LCY and FCY->LCY send an empty base amount and rate. Option Strict Off turns the
        ' rounded decimals into strings implicitly.
        If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then
            strActualExchangeAmt = Math.Round(decActualReceiptAmt, intCaseOfDebit, MidpointRounding.AwayFromZero)
            strbaseamount = ""
            strConversionRate = ""

        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then
            ' Example: a receipt of 1000 at rate 4 posts amount 1000 with base amount 250, and
            ' rate 4 is sent alongside.
            strActualExchangeAmt = Math.Round(decActualReceiptAmt, intCaseOfDebit, MidpointRounding.AwayFromZero)
            strbaseamount = Math.Round(decActualReceiptAmt / decConversionRate, intCaseOfDebit, MidpointRounding.AwayFromZero)
            strConversionRate = decConversionRate

        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then
            ' Example: a receipt of 100 at rate 3.5 posts 350. Midpoints round away from zero, so
            ' 10.125 at 2 decimals becomes 10.13.
            strActualExchangeAmt = Math.Round(decActualReceiptAmt * decConversionRate, intCaseOfDebit, MidpointRounding.AwayFromZero)
            strbaseamount = ""
            strConversionRate = ""

        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then
            ' FCY->FCY posts the receipt times the rate as the amount and the unconverted receipt
            ' as the base amount.
            strActualExchangeAmt = Math.Round(decActualReceiptAmt * decConversionRate, intCaseOfDebit, MidpointRounding.AwayFromZero)
            strbaseamount = Math.Round(decActualReceiptAmt, intCaseOfDebit, MidpointRounding.AwayFromZero)
            strConversionRate = decConversionRate

        End If

        ' The debit starts the balance as a negative value so the credit can be netted against it.
        ' If the flow matched none of the four branches, the amount string is still empty here and
        ' Decimal.Parse throws a FormatException.
        decFundBalance = Decimal.Parse(strActualExchangeAmt) * (-1)
        strTransactionCode = "263"
        strTransactionRemarks = "TRF TO CUST ACCT"
        strPLCategory = ""
        strAccountOfficer = ""
        strProductCategory = ""
        strCrDrFlag = "Dr"
        ' The debit leg is never the last row.
        blnIsLastRow = False

        strRequest = strRequest & GetCrDrRequestStringForFundTransferAPI(strINVBankAccountNo, strINVCurrencyShortName, strActualExchangeAmt, strbaseamount, strConversionRate, strTransactionCode, strTransactionRemarks, strPLCategory, strAccountOfficer, strProductCategory, strCrDrFlag, blnIsLastRow)

        ' Second leg: the CASA credit; the same two rejection results stop the method before
        ' sending.
        strFundTransferFlow = GetFundTransferFlow(intSOFCurrencyCode, intExposureCurrencyCode)

        'Check for the exchange rate and amount
        If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "MWI/FAW doesn't support one foreign currency to another foreign currency transfer. Auto Authorized Debit Entry for Corporate Action Settlement (Investment - CASA) cannot proceed"
            Exit Sub
        End If

        If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. Auto Authorized Debit Entry for Corporate Action Settlement (Investment - CASA) cannot proceed"
            Exit Sub
        End If

        ' Precision and rate are reloaded for the CASA currency, replacing the investment-leg
        ' values.
        intCaseOfDebit = GetCurrencyDecimal(intSOFCurrencyCode)
        decConversionRate = GetCurrencyConversionRate(intSOFCurrencyCode, intBaseCurrencyCode)

        If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then
            strActualExchangeAmt = Math.Round(decActualReceiptAmt, intCaseOfDebit, MidpointRounding.AwayFromZero)
            strbaseamount = ""
            strConversionRate = ""

        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then
            ' Unlike the first leg, these cross-currency formulas go through the row's net
            ' transfer rate. Example: receipt 1000, net rate 4 and rate 4.1 give base amount 250
            ' and amount 1025, the product using the unrounded quotient.
            strActualExchangeAmt = Math.Round((decActualReceiptAmt / decNetConversionRate) * decConversionRate, intCaseOfDebit, MidpointRounding.AwayFromZero)
            strbaseamount = Math.Round((decActualReceiptAmt / decNetConversionRate), intCaseOfDebit, MidpointRounding.AwayFromZero)
            strConversionRate = decConversionRate

        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then
            ' Example: a receipt of 100 at net rate 3.5 posts 350.
            strActualExchangeAmt = Math.Round(decActualReceiptAmt * decNetConversionRate, intCaseOfDebit, MidpointRounding.AwayFromZero)
            strbaseamount = ""
            strConversionRate = ""

        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then
            strActualExchangeAmt = Math.Round(decActualReceiptAmt * decConversionRate, intCaseOfDebit, MidpointRounding.AwayFromZero)
            strbaseamount = Math.Round(decActualReceiptAmt, intCaseOfDebit, MidpointRounding.AwayFromZero)
            strConversionRate = decConversionRate

        End If

        ' The balance is the credit minus the debit; a debit of 1000.00 and a credit of 998.50
        ' leave -1.50.
        decFundBalance = decFundBalance + Decimal.Parse(strActualExchangeAmt)
        strTransactionCode = "263"
        strTransactionRemarks = "TRF FRM INV ACCT"
        strPLCategory = ""
        strAccountOfficer = ""
        strProductCategory = ""
        strCrDrFlag = "Cr"
        ' Exactly one leg in each request is marked as the last row: this credit when the
        ' legs net to zero, otherwise the profit/loss leg below.
        If Math.Abs(decFundBalance) = 0 Then
            blnIsLastRow = True
        Else
            blnIsLastRow = False
        End If

        strRequest = strRequest & GetCrDrRequestStringForFundTransferAPI(strSOFBankAccountNo, strSOFCurrencyShortName, strActualExchangeAmt, strbaseamount, strConversionRate, strTransactionCode, strTransactionRemarks, strPLCategory, strAccountOfficer, strProductCategory, strCrDrFlag, blnIsLastRow)

        'PnL
        If Math.Abs(decFundBalance) > 0 Then

            ' A nonzero balance is booked in base currency for its absolute value; the -1.50
            ' example posts 1.50 as Cr, while a positive balance posts Dr.
            intCaseOfDebit = GetCurrencyDecimal(intBaseCurrencyCode)
            strActualExchangeAmt = Math.Round(Math.Abs(decFundBalance), intCaseOfDebit, MidpointRounding.AwayFromZero)
            strbaseamount = ""
            strConversionRate = ""
            strTransactionCode = "263"
            ' Remarks join the client code, "-CCY PL-" and the order number. The account number
            ' passed below is empty, and the account officer field carries the RM map code.
            strTransactionRemarks = strClientUCCCode & "-CCY PL-" & parstrAssetClass & parstrCAType & lngTransactionNo
            strPLCategory = "53004"
            strAccountOfficer = strRMMapCode
            strProductCategory = ""
            If decFundBalance < 0 Then
                strCrDrFlag = "Cr"
            Else
                strCrDrFlag = "Dr"
            End If
            blnIsLastRow = True
            strRequest = strRequest & GetCrDrRequestStringForFundTransferAPI("", strBaseCurrencyShortName, strActualExchangeAmt, strbaseamount, strConversionRate, strTransactionCode, strTransactionRemarks, strPLCategory, strAccountOfficer, strProductCategory, strCrDrFlag, blnIsLastRow)

        End If
        ' intRequestID is passed to the request call and later to the log entry, which ties the
        ' log to the middleware request.
        intRequestID = 0
        strResponse = ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, strRequestHeader, strRequest, clsIntMiddleware.Interface_Name.eAccount_Integration, intRequestID)
        ' A blank or whitespace-only reply counts as no response and fails without parsing.
        If Trim(strResponse) = "" Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Core Banking - Response Not Received"
            Exit Sub
        End If
        ' The reply must be XML whose root has a Data child holding Status and ErrorDesc; if any
        ' of these is absent the lookups throw instead of returning Failure. xResponse must
        ' already hold an XmlDocument instance.
        xResponse.LoadXml(strResponse)
        xData = xResponse.DocumentElement.Item("Data")
        strStatus = xData.GetElementsByTagName("Status").Item(0).InnerText
        strErrorDesc = xData.GetElementsByTagName("ErrorDesc").Item(0).InnerText

        ' Any status other than "S" fails and appends the core banking error text; RefNo is read
        ' only on success.
        If Not strStatus = "S" Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Core Banking - Auto Authorized Fund Transfer For Corporate Action Settlement - Investment Account to CASA Account Message Failed. Message From Core Banking: " & strErrorDesc
            Exit Sub
        Else
            parintIntegrationStatus = enuIntegrationStatus.Success
            strRefNo = xData.GetElementsByTagName("RefNo").Item(0).InnerText
            ' Logs under the CA type and the caller's transaction number with the
            ' CorporateActionSettlement stage.
            MaintainCoreBankingOrderIntgLogDtl(parstrCAType, parlngTransactionNo, enuOrderStage.CorporateActionSettlement, clsIntMiddleware.Interface_Name.eAccount_Integration, False, VantageIntegrationInterface.None, intRequestID, strRefNo, False, 0, "", "")
        End If

    End Sub

    ''' <summary>
    ''' Posts SIP upfront charges the other way: a debit from the source-of-funds (CASA) account and
    ''' a credit to the investment account, with the same netting and profit/loss leg. Details come
    ''' from usp_select_sipmasterInformation in mode 'S' for the calendar ID. Only the first row is
    ''' read, and an empty result returns Failure.
    ''' </summary>
    Private Sub AutoAuthorizedDebitEntryForSIPChargesCASAToINV(ByVal parlngSIPCalendarID As Long, ByVal parstrUserName As String, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String)
        '------------------------------------------------------------------------------------------
        'Function                 :          AutoAuthorizedDebitEntryForSIPChargesCASAToINV()
        'Returns                  :          Nothing
        'Description              :          Calls Fund Transfer
        '------------------------------------------------------------------------------------------
        'Variables required
        Dim strClientUCCCode As String = String.Empty
        Dim strLastEODDatePlusOneDay As String = String.Empty
        Dim strOrderNo As String = String.Empty
        Dim strCrDrFlag As String = String.Empty
        Dim strActualExchangeAmt As String = String.Empty
        Dim strbaseamount As String = String.Empty
        Dim strSettlementDate As String = String.Empty
        Dim strTransactionCode As String = String.Empty
        Dim strRefNo As String = String.Empty
        Dim strINVBankAccountNo As String = String.Empty
        Dim strSOFBankAccountNo As String = String.Empty
        Dim strINVCurrencyShortName As String = String.Empty
        Dim strSOFCurrencyShortName As String = String.Empty
        Dim intINVCurrencyCode As Integer = 0
        Dim intSOFCurrencyCode As Integer = 0
        Dim strConversionRate As String = String.Empty
        Dim strTransactionRemarks As String = String.Empty
        Dim strPLCategory As String = String.Empty
        Dim strProductCategory As String = String.Empty
        Dim strAccountOfficer As String = String.Empty
        Dim blnIsLastRow As Boolean = False
        Dim decFundBalance As Decimal = 0
        Dim strCoreOrder As String = String.Empty
        Dim decConversionRate As Decimal = 0
        Dim decActualReceiptAmt As Decimal = 0
        Dim lngSIPHdrCalID As Long
        Dim intCaseOfDebit As Integer = 2
        Dim strFundTransferFlow As String = String.Empty
        Dim intBaseCurrencyCode As Integer
        Dim strBaseCurrencyShortName As String
        Dim intExposureCurrencyCode As Integer
        Dim strRMMapCode As String = String.Empty

        Dim lngTransactionNo As Long
        Dim lngSIPCalID As Long
        Dim strAccountType As String
        Dim dt As DataTable = Nothing
        Dim intRequestID As Integer

        intBaseCurrencyCode = GetBaseCurrencyCode()
        strBaseCurrencyShortName = GetBaseCurrencyShortName()
        intExposureCurrencyCode = 0
        lngTransactionNo = 0
        lngSIPCalID = 0
        lngSIPHdrCalID = 0
        strAccountType = String.Empty

        ' The calendar ID is concatenated into the statement text, and the date argument is passed
        ' as NULL.
        dt = objDataAccess.GetTableBySQLQuery("Exec usp_select_sipmasterInformation @SIDate = NULL , @SICalenderID = " & parlngSIPCalendarID & ", @Mode = 'S'")

        If dt.Rows.Count > 0 Then
            With dt.Rows(0)
                strClientUCCCode = .Item("CustomerID")
                ' Settlement date comes from the SIP row's sidate rather than the current date.
                strSettlementDate = CDate(.Item("sidate")).ToString("yyyyMMdd")
                strSOFBankAccountNo = .Item("SOFBankAccountNo")
                strINVBankAccountNo = .Item("INVBankAccountNo")
                strSOFCurrencyShortName = .Item("SOFCurrencyShortName")
                strINVCurrencyShortName = .Item("INVCurrencyShortName")
                intSOFCurrencyCode = .Item("SOFCurrencyCode")
                intINVCurrencyCode = .Item("INVCurrencyCode")
                intExposureCurrencyCode = .Item("INVCurrencyCode")
                ' UpfrontFeesAmt is the amount moved; it reuses the receipt-amount variable.
                decActualReceiptAmt = .Item("UpfrontFeesAmt")
                strRMMapCode = .Item("RMMapCode")
                ' siphdrcalid serves as both the header ID and the transaction number, and the
                ' account type is fixed to "SIP".
                lngSIPHdrCalID = .Item("siphdrcalid")
                lngTransactionNo = .Item("siphdrcalid")
                strAccountType = "SIP"

            End With

        Else
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "SIP Calendar details not found"
            Exit Sub

        End If

        strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)
        ' Order number and TxnCode are "SIP" plus the header ID, so 1234 gives "SIP1234"; the same
        ' text follows "PUR " in the remarks on both legs.
        strCoreOrder = strAccountType & lngTransactionNo
        strOrderNo = strAccountType & lngTransactionNo

        strLastEODDatePlusOneDay = datLastEODDatePlusOneDay.ToString("yyyyMMdd")

        strRequest = "CustID" & strColumnSeparators & strClientUCCCode & strRowSeparators
        strRequest = strRequest & "Orderno" & strColumnSeparators & strCoreOrder & strRowSeparators
        strRequest = strRequest & "settlementdate" & strColumnSeparators & strSettlementDate & strRowSeparators
        strRequest = strRequest & "TxnCode" & strColumnSeparators & strOrderNo & strRowSeparators
        strRequest = strRequest & "BookingDate" & strColumnSeparators & strLastEODDatePlusOneDay & strRowSeparators

        ' First leg here is the CASA debit, with its flow computed against the investment
        ' currency.
        strFundTransferFlow = GetFundTransferFlow(intSOFCurrencyCode, intExposureCurrencyCode)

        'Check for the exchange rate and amount
        If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "MWI/FAW doesn't support one foreign currency to another foreign currency transfer. Auto Authorized fund transfer for SIP Charges (CASA - Investment) cannot proceed"
            Exit Sub
        End If

        If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. Auto Authorized fund transfer for SIP Charges (CASA - Investment) cannot proceed"
            Exit Sub
        End If

        intCaseOfDebit = GetCurrencyDecimal(intSOFCurrencyCode)
        decConversionRate = GetCurrencyConversionRate(intSOFCurrencyCode, intBaseCurrencyCode)

        If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then
            strActualExchangeAmt = Math.Round(decActualReceiptAmt, intCaseOfDebit, MidpointRounding.AwayFromZero)
            strbaseamount = ""
            strConversionRate = ""

        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then
            ' The receipt is divided by the rate and multiplied back before rounding, so a receipt
            ' of 1000 at rate 4 posts 1000 with base amount 250.
            strActualExchangeAmt = Math.Round((decActualReceiptAmt / decConversionRate) * decConversionRate, intCaseOfDebit, MidpointRounding.AwayFromZero)
            strbaseamount = Math.Round((decActualReceiptAmt / decConversionRate), intCaseOfDebit, MidpointRounding.AwayFromZero)
            strConversionRate = decConversionRate

        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then
            strActualExchangeAmt = Math.Round(decActualReceiptAmt * decConversionRate, intCaseOfDebit, MidpointRounding.AwayFromZero)
            strbaseamount = ""
            strConversionRate = ""

        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then
            strActualExchangeAmt = Math.Round(decActualReceiptAmt * decConversionRate, intCaseOfDebit, MidpointRounding.AwayFromZero)
            strbaseamount = Math.Round(decActualReceiptAmt, intCaseOfDebit, MidpointRounding.AwayFromZero)
            strConversionRate = decConversionRate

        End If

        ' The negated debit starts the netting balance, as in the corporate-action method; the
        ' same empty-string parse behaviour applies if no branch matched.
        decFundBalance = Decimal.Parse(strActualExchangeAmt) * (-1)
        strTransactionCode = "263"
        strTransactionRemarks = "PUR " & strAccountType & lngTransactionNo
        strPLCategory = ""
        strAccountOfficer = ""
        strProductCategory = ""
        strCrDrFlag = "Dr"
        blnIsLastRow = False

        strRequest = strRequest & GetCrDrRequestStringForFundTransferAPI(strSOFBankAccountNo, strSOFCurrencyShortName, strActualExchangeAmt, strbaseamount, strConversionRate, strTransactionCode, strTransactionRemarks, strPLCategory, strAccountOfficer, strProductCategory, strCrDrFlag, blnIsLastRow)

        ' Second leg is the investment credit; its flow passes the investment currency as both
        ' arguments.
        strFundTransferFlow = GetFundTransferFlow(intINVCurrencyCode, intExposureCurrencyCode)

        'Check for the exchange rate and amount
        If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "MWI/FAW doesn't support one foreign currency to another foreign currency transfer. Auto Authorized fund transfer for SIP Charges (CASA - Investment) cannot proceed"
            Exit Sub
        End If

        If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. Auto Authorized fund transfer for SIP Charges (CASA - Investment) cannot proceed"
            Exit Sub
        End If

        ' Precision and rate switch to the investment currency; with no net transfer rate in this
        ' method, every formula uses GetCurrencyConversionRate.
        intCaseOfDebit = GetCurrencyDecimal(intINVCurrencyCode)
        decConversionRate = GetCurrencyConversionRate(intINVCurrencyCode, intBaseCurrencyCode)

        If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then
            strActualExchangeAmt = Math.Round(decActualReceiptAmt, intCaseOfDebit, MidpointRounding.AwayFromZero)
            strbaseamount = ""
            strConversionRate = ""

        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then
            strActualExchangeAmt = Math.Round(decActualReceiptAmt, intCaseOfDebit, MidpointRounding.AwayFromZero)
            strbaseamount = Math.Round(decActualReceiptAmt / decConversionRate, intCaseOfDebit, MidpointRounding.AwayFromZero)
            strConversionRate = decConversionRate

        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then
            strActualExchangeAmt = Math.Round(decActualReceiptAmt * decConversionRate, intCaseOfDebit, MidpointRounding.AwayFromZero)
            strbaseamount = ""
            strConversionRate = ""

        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then
            strActualExchangeAmt = Math.Round(decActualReceiptAmt * decConversionRate, intCaseOfDebit, MidpointRounding.AwayFromZero)
            strbaseamount = Math.Round(decActualReceiptAmt, intCaseOfDebit, MidpointRounding.AwayFromZero)
            strConversionRate = decConversionRate

        End If

        ' The balance is the credit minus the debit; zero sets the flag on this leg, and any other
        ' value adds the profit/loss leg.
        decFundBalance = decFundBalance + Decimal.Parse(strActualExchangeAmt)
        strTransactionCode = "263"
        strTransactionRemarks = "PUR " & strAccountType & lngTransactionNo
        strPLCategory = ""
        strAccountOfficer = ""
        strProductCategory = ""
        strCrDrFlag = "Cr"
        If Math.Abs(decFundBalance) = 0 Then
            blnIsLastRow = True
        Else
            blnIsLastRow = False
        End If

        strRequest = strRequest & GetCrDrRequestStringForFundTransferAPI(strINVBankAccountNo, strINVCurrencyShortName, strActualExchangeAmt, strbaseamount, strConversionRate, strTransactionCode, strTransactionRemarks, strPLCategory, strAccountOfficer, strProductCategory, strCrDrFlag, blnIsLastRow)

        ' The profit/loss leg mirrors the corporate-action one: the absolute balance in base
        ' currency, Cr when negative and Dr when positive, with remarks ending in the SIP order
        ' number.
        If Math.Abs(decFundBalance) > 0 Then

            intCaseOfDebit = GetCurrencyDecimal(intBaseCurrencyCode)
            strActualExchangeAmt = Math.Round(Math.Abs(decFundBalance), intCaseOfDebit, MidpointRounding.AwayFromZero)
            strbaseamount = ""
            strConversionRate = ""
            strTransactionCode = "263"
            strTransactionRemarks = strClientUCCCode & "-CCY PL-" & strAccountType & lngTransactionNo
            strPLCategory = "53004"
            strAccountOfficer = strRMMapCode
            strProductCategory = ""
            If decFundBalance < 0 Then
                strCrDrFlag = "Cr"
            Else
                strCrDrFlag = "Dr"
            End If
            blnIsLastRow = True
            strRequest = strRequest & GetCrDrRequestStringForFundTransferAPI("", strBaseCurrencyShortName, strActualExchangeAmt, strbaseamount, strConversionRate, strTransactionCode, strTransactionRemarks, strPLCategory, strAccountOfficer, strProductCategory, strCrDrFlag, blnIsLastRow)

        End If

        intRequestID = 0
        ' Uses the same middleware call and reply parsing as the corporate-action method, so the
        ' reply needs the same XML shape.
        strResponse = ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, strRequestHeader, strRequest, clsIntMiddleware.Interface_Name.eAccount_Integration, intRequestID)
        If Trim(strResponse) = "" Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Core Banking - Response Not Received"
            Exit Sub
        End If
        xResponse.LoadXml(strResponse)
        xData = xResponse.DocumentElement.Item("Data")
        strStatus = xData.GetElementsByTagName("Status").Item(0).InnerText
        strErrorDesc = xData.GetElementsByTagName("ErrorDesc").Item(0).InnerText

        If Not strStatus = "S" Then
            'Response Failed
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Core Banking - Auto Authorized Fund Transfer For SIP Charges - CASA Account to Investment Account Message Failed. Message From Core Banking: " & strErrorDesc
            Exit Sub
        Else
            parintIntegrationStatus = enuIntegrationStatus.Success
            strRefNo = xData.GetElementsByTagName("RefNo").Item(0).InnerText
            ' Logs under account type "SIP" and the header ID with the SIPCharges stage.
            MaintainCoreBankingOrderIntgLogDtl(strAccountType, lngTransactionNo, enuOrderStage.SIPCharges, clsIntMiddleware.Interface_Name.eAccount_Integration, False, VantageIntegrationInterface.None, intRequestID, strRefNo, False, 0, "", "")
        End If

    End Sub

End Class
