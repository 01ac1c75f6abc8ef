' Builds key/value request strings for a core-banking system and keeps a per-order log of
' core-banking requests so failed work can be rolled back. A balance transfer becomes a debit leg
' and a credit leg, plus a profit-and-loss leg when the two converted amounts differ. All legs are
' appended to the shared strRequest field, with strColumnSeparators between a key and its value
' and strRowSeparators between pairs. Security holding valuations are read from the database and
' sent to the core system; on success they are logged and inserted into a valuation table.
' RollbackProcedureTopLayer must run before a business call because it rolls back any pending
' request for the order and sets gdCbRequestID. RollbackProcedureBottomLayer runs after that call
' and uses the same ID to roll back or mark the outcome.
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Math
Imports System.Xml
Imports Microsoft.VisualBasic
Imports IntegraIntegrationLib.clsIntMiddleware
Imports MWIPWD.clsIPWDComm

Partial Public Class clsCoreBankingIntegration

    ''' <summary>
    ''' Builds the fund-transfer request into strRequest for moving pardecDrAmount from the debit
    ''' account to the credit account, with currency conversion per leg. The ByRef status and
    ''' message are set only when it stops early with Ignored or Failure; when all legs are built
    ''' they keep the caller's values.
    ''' </summary>
    Private Sub GetRequestStringForAccountBalanceTransfer(parstrCustomerID As String,
    parstrDebitBankAccountNo As String, parstrCreditBankAccountNo As String,
    parstrNarration As String, pardecDrAmount As Decimal,
    parintDrCurrency As Integer, pardecExchaRate As Decimal, parstrUserName As String,
    ByRef parintIntegrationStatus As clsCoreBankingIntegration.enuIntegrationStatus, ByRef parstrErrorMessage As String)

        Dim rsetDebitBank As DataTable = Nothing
        Dim rsetCreditBank As DataTable = Nothing
        Dim intBaseCcyCode As Integer
        Dim intDrBankCcyCode, intCrBankCcyCode As Integer
        Dim intDrCurrencyCode As Integer
        Dim intCurrencyDecimal As Integer
        Dim strBaseCcyShortName As String
        Dim strDrBankShortName, strCrBankShortName As String
        Dim decFundsAvailRate, decNetPLAmt As Decimal
        Dim strCustomerID As String = parstrCustomerID
        Dim strDebitBankAccountCode, strCreditBankAccountCode, strFundTransferFlow As String
        Dim strTxnAmt, strTxnAmtFCY, strExchangeRate, strTransactionCode As String
        Dim strNarration, strPLCategory, strAccountOfficer, strProductCategory As String
        Dim strType As String
        Dim strOrderNo As String
        Dim lngPLReferenceNo As Long
        Dim blnIsLastRow As Boolean
        Dim decFundAmountTransfer As Decimal
        Dim decExchangeRate As Decimal

        strTxnAmt = ""
        strTxnAmtFCY = ""
        strDebitBankAccountCode = ""
        strCreditBankAccountCode = ""
        strDrBankShortName = ""
        strCrBankShortName = ""
        intDrBankCcyCode = 0
        intCrBankCcyCode = 0
        strExchangeRate = ""
        strTransactionCode = ""
        strNarration = ""
        strPLCategory = ""
        strAccountOfficer = ""
        strProductCategory = ""
        strType = ""
        blnIsLastRow = False
        strOrderNo = ""
        decFundAmountTransfer = 0
        decExchangeRate = 0
        lngPLReferenceNo = 0
        ' Default of two decimals; replaced by GetCurrencyDecimal for each leg's currency before
        ' any rounding.
        intCurrencyDecimal = 2
        strFundTransferFlow = ""
        decNetPLAmt = 0
        decFundsAvailRate = 0
        ' The base currency is read once up front; it is the target of every conversion-rate
        ' lookup and the currency of the P&L leg.
        intBaseCcyCode = GetBaseCurrencyCode()
        strBaseCcyShortName = GetBaseCurrencyShortName()
        intDrCurrencyCode = 0

        ' A zero amount counts as nothing to do and is reported as Ignored rather than Failure;
        ' negative amounts are not stopped here.
        If Val(pardecDrAmount) = 0 Then
            parintIntegrationStatus = enuIntegrationStatus.Ignored
            parstrErrorMessage = "Transfer amount is zero hence balance transfer is not required"
            Exit Sub
        End If
        decFundAmountTransfer = pardecDrAmount

        decExchangeRate = pardecExchaRate
        strDebitBankAccountCode = parstrDebitBankAccountNo

        strCreditBankAccountCode = parstrCreditBankAccountNo

        ''Get From acct Details
        rsetDebitBank = GetBankDetailsByAccountCode(parstrDebitBankAccountNo)
        ' Both banks are looked up before the integration-enabled checks, so an unknown account
        ' reports Failure even where integration is disabled for it.
        rsetCreditBank = GetBankDetailsByAccountCode(parstrCreditBankAccountNo)

        If rsetDebitBank.Rows.Count > 0 Then
            strDrBankShortName = rsetDebitBank.Rows(0)("shortname").ToString()
            ' The currency code is read as text and converted implicitly to Integer, so the column
            ' must hold a numeric value.
            intDrBankCcyCode = (rsetDebitBank.Rows(0)("currencycode").ToString())
        Else
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Debit Bank details not found"
            Exit Sub
        End If

        If rsetCreditBank.Rows.Count > 0 Then
            strCrBankShortName = rsetCreditBank.Rows(0)("shortname").ToString()
            intCrBankCcyCode = (rsetCreditBank.Rows(0)("currencycode").ToString())
        Else
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Credit Bank details not found"
            Exit Sub
        End If

        ' Each leg's flow is chosen by comparing this transfer currency with that leg's bank
        ' currency.
        intDrCurrencyCode = parintDrCurrency

        ''Checking CoreBanking Integration Enabled For The Debit And Credit Bank Accounts
        If Not IsCoreBankingIntegrationEnabledForBank(strDebitBankAccountCode) Then
            parintIntegrationStatus = enuIntegrationStatus.Ignored
            parstrErrorMessage = "Core-Banking not enabled for Debit Bank Account"
            Exit Sub
        End If
        If Not IsCoreBankingIntegrationEnabledForBank(strCreditBankAccountCode) Then
            parintIntegrationStatus = enuIntegrationStatus.Ignored
            parstrErrorMessage = "Core-Banking not enabled for Credit Bank Account"
            Exit Sub
        End If

        ''From Here For Common Part For All Main Style Integration
        strRequest = "CustID" + strColumnSeparators + strCustomerID + strRowSeparators
        strRequest += "Orderno" + strColumnSeparators + "" + strRowSeparators
        strRequest += "settlementdate" & strColumnSeparators & Today.Date & strRowSeparators
        strRequest += "TxnCode" + strColumnSeparators + "" + strRowSeparators
        strRequest += "BookingDate" & strColumnSeparators & Today.Date & strRowSeparators

        ''FROM ACCT
        strFundTransferFlow = GetFundTransferFlow(intDrBankCcyCode, intDrCurrencyCode)
        If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "MWI/FAW doesn't support one foreign currency to another foreign currency transfer. Auto Authorized Debit Entry for Balance Transfer cannot proceed"
            Exit Sub
        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. Auto Authorized Debit Entry for Balance Transfer cannot proceed"
            Exit Sub
        End If

        ' Rounding uses the debit bank currency's decimals and the rate from that currency to
        ' base; the LCY->LCY branch fetches this rate but does not apply it.
        intCurrencyDecimal = GetCurrencyDecimal(intDrBankCcyCode)
        decFundsAvailRate = GetCurrencyConversionRate(intDrBankCcyCode, intBaseCcyCode)

        ' Amount formulas per flow, all rounded half away from zero, so 12.345 becomes 12.35. For
        ' FCY->LCY, 100 units at rate 3.675 with 2 decimals give Amount 367.5, with no FCY amount
        ' or rate. For LCY->FCY, 1000 at rate 4 gives Amount 1000, FCY amount 250 and conversion
        ' rate 4.
        If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then
            strTxnAmt = Math.Round(decFundAmountTransfer, intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strTxnAmtFCY = ""
            strExchangeRate = ""
        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then
            strTxnAmt = Math.Round(decFundAmountTransfer, intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strTxnAmtFCY = Math.Round((decFundAmountTransfer / decFundsAvailRate), intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strExchangeRate = decFundsAvailRate
        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then
            strTxnAmt = Math.Round((decFundAmountTransfer * decFundsAvailRate), intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strTxnAmtFCY = ""
            strExchangeRate = ""
        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then
            strTxnAmt = Math.Round((decFundAmountTransfer * decFundsAvailRate), intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strTxnAmtFCY = Math.Round(decFundAmountTransfer, intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strExchangeRate = decFundsAvailRate
        End If

        ' The running P&L figure starts as the negated debit Amount and the credit Amount is added
        ' later, so a zero result means the two legs balance.
        decNetPLAmt = (Decimal.Parse(strTxnAmt) * (-1))

        '' For Debit Bank
        strTransactionCode = "263"
        strNarration = "TRF FROM ACCT"
        strPLCategory = ""
        strAccountOfficer = ""
        strProductCategory = ""
        strType = "Dr"
        blnIsLastRow = False

        strRequest = strRequest + GetCrDrRequestStringForFundTransferAPI(strDebitBankAccountCode, strDrBankShortName, strTxnAmt, strTxnAmtFCY, strExchangeRate, strTransactionCode, strNarration, strPLCategory, strAccountOfficer, strProductCategory, strType, blnIsLastRow)

        ''To ACCT
        strFundTransferFlow = GetFundTransferFlow(intCrBankCcyCode, intDrCurrencyCode)
        If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "MWI/FAW doesn't support one foreign currency to another foreign currency transfer. Auto Authorized Debit Entry for Balance Transfer cannot proceed"
            Exit Sub
        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. Auto Authorized Debit Entry for Balance Transfer cannot proceed"
            Exit Sub
        End If

        intCurrencyDecimal = GetCurrencyDecimal(intCrBankCcyCode)
        ' The rate is fetched again for the credit bank currency and replaces the debit-side rate.
        decFundsAvailRate = GetCurrencyConversionRate(intCrBankCcyCode, intBaseCcyCode)

        ' Unlike the debit leg, the LCY->FCY branch here also uses pardecExchaRate, and FCY->LCY
        ' uses it alone. Example for LCY->FCY with 1000, pardecExchaRate 4 and a credit-currency
        ' rate of 4.1: FCY amount is 1000 / 4 = 250 and Amount is 250 × 4.1 = 1025.
        If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then
            strTxnAmt = Math.Round(decFundAmountTransfer, intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strTxnAmtFCY = ""
            strExchangeRate = ""
        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then
            strTxnAmt = Math.Round(((decFundAmountTransfer / decExchangeRate) * decFundsAvailRate), intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strTxnAmtFCY = Math.Round(decFundAmountTransfer / decExchangeRate, intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strExchangeRate = decFundsAvailRate
        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then
            strTxnAmt = Math.Round((decFundAmountTransfer * decExchangeRate), intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strTxnAmtFCY = ""
            strExchangeRate = ""
        ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then
            strTxnAmt = Math.Round((decFundAmountTransfer * decFundsAvailRate), intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strTxnAmtFCY = Math.Round(decFundAmountTransfer, intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strExchangeRate = decFundsAvailRate
        End If

        ' Net P&L is the credit Amount minus the debit Amount. A debit Amount of 1000 and the
        ' credit Amount 1025 from the example give 25.
        decNetPLAmt = (decNetPLAmt + Decimal.Parse(strTxnAmt))

        strTransactionCode = "263"
        strNarration = "TRF TO ACCT"
        strPLCategory = ""
        strAccountOfficer = ""
        strProductCategory = ""
        strType = "Cr"
        ' The credit leg is the last row only when the legs balance exactly; otherwise a P&L leg
        ' is appended below.
        If (Math.Abs(decNetPLAmt) = 0) Then
            blnIsLastRow = True
        Else
            blnIsLastRow = False
        End If

        strRequest = strRequest + GetCrDrRequestStringForFundTransferAPI(strCreditBankAccountCode, strCrBankShortName, strTxnAmt, strTxnAmtFCY, strExchangeRate, strTransactionCode, strNarration, strPLCategory, strAccountOfficer, strProductCategory, strType, blnIsLastRow)

        ''for P&L account
        If Math.Abs(decNetPLAmt) > 0 Then

            intCurrencyDecimal = GetCurrencyDecimal(intBaseCcyCode)
            strTxnAmt = Math.Round(Math.Abs(decNetPLAmt), intCurrencyDecimal, MidpointRounding.AwayFromZero)
            strTxnAmtFCY = ""
            strExchangeRate = ""
            strTransactionCode = "263"

            ' Narration is the customer ID, "-CCY PL-" and lngPLReferenceNo, e.g. "C100-CCY PL-0"
            ' with its initial value of 0.
            strNarration = strCustomerID & "-CCY PL-" & lngPLReferenceNo
            strPLCategory = "53004"

            strAccountOfficer = strOrderNo
            strProductCategory = ""
            ' A negative net (debit Amount larger) posts P&L as Cr and a positive net posts it as
            ' Dr; the net 25 from the example gives a Dr leg of 25.
            If decNetPLAmt < 0 Then
                strType = "Cr"
            Else
                strType = "Dr"
            End If
            blnIsLastRow = True

            strRequest = strRequest + GetCrDrRequestStringForFundTransferAPI("", strBaseCcyShortName, strTxnAmt, strTxnAmtFCY, strExchangeRate, strTransactionCode, strNarration, strPLCategory, strAccountOfficer, strProductCategory, strType, blnIsLastRow)
        End If

    End Sub



    ''' <summary>
    ''' Sends one holding valuation for an order to core banking and, on success, logs the request
    ''' and stores the valuation locally. Results come back through the two ByRef parameters; on
    ''' success the message keeps the value the caller passed in.
    ''' </summary>
    Private Sub SecurityHoldingsValuationUpdateOnline(ByVal parstrAssetClass As String, parlngOrderNo As Long,
    ByVal parintOrderStage As enuOrderStage, ByVal parstrTransactionType As String, ByVal pardatValuationDate As Date,
    ByVal parstrUserName As String, ByRef parintIntegrationStatus As enuIntegrationStatus,
    ByRef parstrErrorMessage As String)

        ' When the integration type does not offer this API, the call is Ignored before any
        ' database work.
        If Not APIAvailable(intIntegrationType, Interface_Name.CoreBkngSecHoldingsValuationOnlineInterfaceName) Then
            ''API NOT AVAILABLE SO IGNORE
            parintIntegrationStatus = enuIntegrationStatus.Ignored
            parstrErrorMessage = "API for Security Holdings Valuation Update does not exists"
            Exit Sub
        End If

        Dim rsetData As DataTable = Nothing
        Dim strCustomerID As String
        Dim strReqRefNumber As String = String.Empty
        Dim decValuAmt As Decimal
        Dim intCbRequestID As Integer
        Dim strExternRefID As String = String.Empty

        strCustomerID = String.Empty
        decValuAmt = 0
        intCbRequestID = 0

        ' The reference is the asset class followed by the order number, e.g. "EQ" and 1045 give
        ' "EQ1045".
        strReqRefNumber = parstrAssetClass & parlngOrderNo

        ' This first call asks for CCY-wise data, and the same procedure is called again later
        ' with 'SEC'. Single quotes in the asset class are doubled, and the date goes in as
        ' yyyyMMdd, which the server reads alike under any date format.
        strSQLQuery = "Exec [dbo].[usp_GetDataForSecHoldingValuation_ALLETO] @HoldValUpdSourceID = 2, @ValuationDate = '" & pardatValuationDate.ToString("yyyyMMdd") & "', @SECOrCCYWise = 'CCY', @AssetClass = '" & Replace(parstrAssetClass, "'", "''") & "', @OrderNo = " & parlngOrderNo & ""
        rsetData = objDataAccess.GetTableBySQLQuery(strSQLQuery)

        ' Only the first row of the CCY-wise result is read below.
        If rsetData.Rows.Count <= 0 Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Security Holdings Valuation Update details not found"
            Exit Sub
        End If

        strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)

        With rsetData.Rows(0)
            strCustomerID = .Item("Holder1_CustomerID")
            ' Up to four holders are joined with "@#@", skipping blank ones: holders C1, blank,
            ' C3, blank give "C1@#@C3".
            If Trim(.Item("Holder2_CustomerID")) <> "" Then strCustomerID = strCustomerID & "@#@" & .Item("Holder2_CustomerID")
            If Trim(.Item("Holder3_CustomerID")) <> "" Then strCustomerID = strCustomerID & "@#@" & .Item("Holder3_CustomerID")
            If Trim(.Item("Holder4_CustomerID")) <> "" Then strCustomerID = strCustomerID & "@#@" & .Item("Holder4_CustomerID")
            decValuAmt = .Item("ValueAmtCurr")

            strRequest = "AccountNo" + strColumnSeparators + strCustomerID + strRowSeparators
            strRequest = strRequest & "Currency" & strColumnSeparators & .Item("SecurityCCYShortName") & strRowSeparators

            ' For base-currency securities AmountFCY is sent empty; otherwise the same currency
            ' amount goes into both Amount and AmountFCY.
            If .Item("CurrencyCode") = GetBaseCurrencyCode() Then
                strRequest += "Amount" & strColumnSeparators & decValuAmt & strRowSeparators
                strRequest += "AmountFCY" + strColumnSeparators + "" + strRowSeparators
            Else
                strRequest += "Amount" & strColumnSeparators & decValuAmt & strRowSeparators
                strRequest += "AmountFCY" & strColumnSeparators & decValuAmt & strRowSeparators
            End If

            strRequest = strRequest & "TransactionCode" & strColumnSeparators & .Item("TxnCode") & strRowSeparators
            ' RefNo is the last pair and gets no trailing row separator.
            strRequest += "RefNo" + strColumnSeparators + strReqRefNumber

        End With

        ' intCbRequestID is passed in as 0 and later handed to the log entry.
        strResponse = ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, strRequestHeader, strRequest, Interface_Name.CoreBkngSecHoldingsValuationOnlineInterfaceName, intCbRequestID)

        ' An empty reply counts as Failure; no log entry or valuation row is written here in that
        ' case.
        If Trim(strResponse) = "" Then
            ''We Didn't Receive Response From Vantage, But Validation Happened in Vantage.
            '' Marking As Failure Always If No Response from Vantage
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Core Banking - Response Not Received"
            Exit Sub
        End If

        xResponse.LoadXml(strResponse)
        xData = xResponse.DocumentElement.Item("Data")

        ' Status "S" in the Data element marks success; any other value fails with the reply's
        ' ErrorDesc text appended to the message.
        If xData.GetElementsByTagName("Status").Item(0).InnerText <> "S" Then
            ''error in processing
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Core Banking - Security Holdings Valuation Update In Core Banking Message Failed. Message From Core Banking: " + xData.GetElementsByTagName("ErrorDesc").Item(0).InnerText
            Exit Sub
        Else
            parintIntegrationStatus = enuIntegrationStatus.Success
            ' ExtLoanNo from the reply becomes the external reference written to both the log and
            ' the valuation row.
            strExternRefID = xData.GetElementsByTagName("ExtLoanNo").Item(0).InnerText
            'Maintain Log Details
            MaintainCoreBankingOrderIntgLogDtl(parstrAssetClass, parlngOrderNo, parintOrderStage, Interface_Name.CoreBkngSecHoldingsValuationOnlineInterfaceName, _
            False, VantageIntegrationInterface.SecHoldingsValuationUpdateOnline, intCbRequestID, strExternRefID, False, 0, "", "")
        End If

        ''Maintaining in our table tblSecHoldingValuation_ALLETO
        strSQLQuery = "Exec [dbo].[usp_GetDataForSecHoldingValuation_ALLETO] @HoldValUpdSourceID = 2, @ValuationDate = '" & pardatValuationDate.ToString("yyyyMMdd") & "', @SECOrCCYWise = 'SEC', @AssetClass = '" & Replace(parstrAssetClass, "'", "''") & "', @OrderNo = " & parlngOrderNo & ""
        ' Reached only after success. The SEC-wise query's first row is inserted with source 2 and
        ' the external reference as the response ID. Client, currency, amount and security code
        ' values go in unquoted, so they must be numeric.
        rsetData = objDataAccess.GetTableBySQLQuery(strSQLQuery)
        With rsetData.Rows(0)
            strSQLQuery = "Insert Into [dbo].[tblSecHoldingValuation_ALLETO] ([shvSource], [shvDate], [shvJHClient1], [shvJHClient2], [shvJHClient3], " + _
            " [shvCurrencyCode], [shvValuationAmt], [shvAssetClass], [shvOrderNo], [shvResponseID], [shvSecurityCode], [shvJHClient4]) " + _
            " Values (2, '" & pardatValuationDate.ToString("yyyyMMdd") & "', " & .Item("JH1ClientCode") & ", " & .Item("JH2ClientCode") & ", " & _
            " " & .Item("JH3ClientCode") & ", " & .Item("CurrencyCode") & ", " & .Item("ValueAmtCurr") & ", " & _
            " '" & Replace(parstrAssetClass, "'", "''") & "', " & parlngOrderNo & ", '" & Replace(strExternRefID, "'", "''") & "', " & .Item("SecurityCode") & ", " & .Item("JH4ClientCode") & ")"
            objDataAccess.ExecuteNonQuery(strSQLQuery)
        End With

    End Sub
#Region " Rollback Procedures "


    ''' <summary>
    ''' Runs before a new core-banking call for an order. It rolls back any request still pending
    ''' for that order, then opens a new log header for the call about to be made. Status and
    ''' message change only when that rollback fails; otherwise the caller's values stay.
    ''' </summary>
    Private Sub RollbackProcedureTopLayer(ByVal parstrAssetClass As String, ByVal parlngOrderNo As Long, _
 parstrUserName As String, parintOrderStage As enuOrderStage, ByRef parintIntegrationStatus As enuIntegrationStatus, _
  ByRef parstrErrorMessage As String)


        Dim rsetData As DataTable
        Dim booRollBackStatus As enuIntegrationStatus = enuIntegrationStatus.Success
        Dim strErrorMessage As String = String.Empty

        rsetData = Nothing


        ''we are taking only one request id even though there can be multiple request.
        ''assuming that all request belongs to same order and deal slip and they must not be
        ''processed simultaneously
        strSQLQuery = "Select [RequestID] From [dbo].[Hdr_CoreBankingOrderIntgLog] WITH (NOLOCK)" & _
        " Where [AssetClass] = '" & Replace(parstrAssetClass, "'", "''") & "'" & _
        " And [OrderNo] = " & parlngOrderNo & " And [ReqStatusID] = 0"
        ' Log headers with ReqStatusID 0 are the pending ones; they are read without locks through
        ' the log access object.
        rsetData = objDataAccess_Log.GetTableBySQLQuery(strSQLQuery)

        ' Only the first pending row is rolled back, as the comments above explain.
        If rsetData.Rows.Count > 0 Then
            With rsetData.Rows(0)

                ''as per my theory we won't be getting more than one request id
                ''as it might cosume rollback log id and also mark previous deal as success.
                ''which is incorrect as we go for next transaction only if previous one want successfull
                ''in both core banking as well as ibs.
                ''anyhow even if we get more than one then response of core banking should take care.
                ''its unwanted processing. rollback will be expected to be failure.

                RollBackInCoreBanking(Convert.ToString(.Item("RequestID")), parstrAssetClass, parlngOrderNo, parstrUserName, booRollBackStatus, strErrorMessage)

                ' On rollback failure the method returns before a new request ID is made, so
                ' gdCbRequestID keeps its previous value and no new header is written. On success
                ' the old header is set to status 2.
                If booRollBackStatus = enuIntegrationStatus.Failure Then
                    ''mark failure and return
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "System failed to rollback the previous uncommitted Core Banking transaction : " & strErrorMessage
                    Exit Sub
                Else
                    ''this part may or may not be needed
                    MaintainCoreBankingOrderIntgLogHdr(parstrAssetClass, parlngOrderNo, Convert.ToString(.Item("RequestID")), parintOrderStage, 2)
                End If
            End With
        End If

        ''we are assuming that from this level every call would be new intgration hence its success and failure
        ''shouldn't be riddered with previous transaction's rollback status

        ''generating a new request id so that logging of business intgration should get seperation from
        ''rollback intgration

        gdCbRequestID = System.Guid.NewGuid

        ''maintaining new logging of request id
        MaintainCoreBankingOrderIntgLogHdr(parstrAssetClass, parlngOrderNo, Convert.ToString(gdCbRequestID), parintOrderStage, 0)


    End Sub

    ''' <summary>
    ''' Runs after the business call with that call's result in parintIntegrationStatus. A Failure
    ''' triggers a core-banking rollback of gdCbRequestID; any other result marks that request as
    ''' done in core banking. It relies on RollbackProcedureTopLayer having set gdCbRequestID for
    ''' the same order.
    ''' </summary>
    Private Sub RollbackProcedureBottomLayer(ByVal parstrAssetClass As String, ByVal parlngOrderNo As Long, _
 parstrUserName As String, parintOrderStage As enuOrderStage, ByRef parintIntegrationStatus As enuIntegrationStatus, _
 ByRef parstrErrorMessage As String)


        Dim booRollBackStatus As enuIntegrationStatus = enuIntegrationStatus.Success
        Dim strErrorMessage As String = String.Empty


        ' Only Failure counts here; Ignored and Success both take the else branch and are marked
        ' with status 1.
        If parintIntegrationStatus = enuIntegrationStatus.Failure Then

            strErrorMessage = ""
            booRollBackStatus = enuIntegrationStatus.Success

            ''rolling back core banking transaction
            RollBackInCoreBanking(Convert.ToString(gdCbRequestID), parstrAssetClass, parlngOrderNo, parstrUserName, booRollBackStatus, strErrorMessage)
            ' If the rollback also fails, the business error message is replaced by the rollback
            ' message and the header keeps its status. Otherwise the header is set to 2, the same
            ' code the top layer writes after a rollback.
            If booRollBackStatus = enuIntegrationStatus.Failure Then
                ''mark failure and return
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "System failed to rollback Core Banking transaction : " & strErrorMessage
                Exit Sub
            Else
                ''mark rollback status to be successful
                MaintainCoreBankingOrderIntgLogHdr(parstrAssetClass, parlngOrderNo, Convert.ToString(gdCbRequestID), parintOrderStage, 2)
            End If
        Else

            ''in case success we need to update that core banking is successfull but ibs failed
            ''we will be updating log request status to core banking success which will take care
            ''that for the same balance transfer core banking transaction is not initiatated
            ''in case this error is not reported but generated and the users initiates the
            ''same balance transfer in iss
            ''hence results in two transfer in core banking
            MaintainCoreBankingOrderIntgLogHdr(parstrAssetClass, parlngOrderNo, Convert.ToString(gdCbRequestID), parintOrderStage, 1)

        End If

    End Sub

#End Region

    ''' <summary>
    ''' Runs the rollback update procedure with positional arguments: log ID, request ID, quoted
    ''' response reference and rollback status, in that order. Returns True once the procedure runs.
    ''' Any exception is logged against the log ID and False is returned instead of rethrowing, so
    ''' callers must check the result.
    ''' </summary>
    Private Function UpdateCoreBankingRequestForRollback(ByVal parlngLogID As Long, _
        ByVal parstrResponseAPIRefNo As String, ByVal parintRollbackStatus As Integer, ByVal parlngRequestID As Long) As Boolean


        Try
            strSQLQuery = "UspUpdateCoreBankingRequestForRollback " & _
            parlngLogID & ", " & parlngRequestID & _
            ", '" & Replace(parstrResponseAPIRefNo, "'", "''") & "', " & _
            parintRollbackStatus & ""


            ' Goes through the log access object, the same one the rollback lookups read from.
            objDataAccess_Log.ExecuteNonQuery(strSQLQuery)
            Return True


        Catch ex As Exception
            LogRequest("UspUpdateCoreBankingRequestForRollback", CInt(parlngLogID), enuLogType.ErrorMessage, New String() {"ErrorMessage"}, New Object() {ex.Message})
            Return False
        End Try

    End Function

End Class
