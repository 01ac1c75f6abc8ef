' Builds the request text for a core banking posting when a credit facility settlement is booked,
' with one method for loan repayments and one for balance transfers. Both methods follow the same
' path. They load the settlement rows, check the currency flow of each leg, append header lines,
' then a debit leg, a credit leg and, when the two legs differ in base-currency value, a currency
' profit-and-loss leg. The text is accumulated in the shared strRequest field, using the shared
' separator fields and datLastEODDatePlusOneDay, so these must be set before either method runs.
' Any failure is reported through the ByRef status and message, and the method returns at once.
Option Strict Off
Option Explicit On

Partial Public Class clsCoreBankingIntegration

#Region "Loan Repayment Related Functions"

    ''' <summary>
    ''' Builds the repayment request for one settlement detail row. The debit leg comes from the
    ''' investment (INV) bank account and the credit leg goes to the repayment account. The
    ''' base-currency values of the two legs are netted into decCreditCardAmtInSettCurrency,
    ''' which decides whether a P&amp;L leg is added. A nonzero parlngOrderNo passed by the
    ''' caller is kept; only 0 is replaced from the header row.
    ''' </summary>
    Private Sub GetRequestStringForLoanRepayment(ByVal parstrAssetClass As String, ByVal parlngCreditFacilitySettHeaderID As Long, ByVal parlngCreditFacilitySettDetailID As Long, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String, ByRef parstrRequest As String, ByRef parlngOrderNo As Long)

        Dim datSourceTable As DataTable = Nothing
        Dim datMarginCollateralAccountDetail As DataTable = Nothing
        Dim blnStatus As Boolean = False
        Dim blnIsLastRow As Boolean
        Dim blnIsCashCollateralUsedInSettlement As Boolean
        Dim blnTreatAsChequeDeposit As Boolean
        Dim decLoanRepayAmt As Decimal
        Dim decSettMarginCallAmt As Decimal
        Dim decFundBalance As Decimal
        Dim decRepayCurrencyExchangeRate As Decimal
        Dim decCurrencyExchangeRate As Decimal
        Dim lngCustomerAccountCode As Long
        Dim INVCurrencyCode As Integer
        Dim BaseCurrencyCode As Integer
        Dim RepayCurrencyCode As Integer
        Dim DebitCurrencyCode As Integer
        Dim MarginCallCurrencyCode As Integer
        Dim decINVCurrencyRoundingDecimal As Integer
        Dim lngTransactionNo As Long
        Dim strINVBankAccountNo As String
        Dim strINVCurrencyShortName As String
        Dim strRepayAccountNo As String
        Dim strRepayCurrencyShortName As String
        Dim stringOrderNo As String = String.Empty
        Dim strOrderNo1 As String = String.Empty
        Dim stringBaseCurrencyShortName As String
        Dim stringValueDate As String
        Dim stringSettlementDate As String = String.Empty
        Dim stringClientUCCCode As String = String.Empty
        Dim stringValue As String
        Dim stringValue1 As String
        Dim stringCasa_Glcode As String
        Dim stringBranchCode As String
        Dim stringChequeNo As String
        Dim stringNarration As String
        Dim stringFundTransferFlow As String
        Dim stringAuthFlag As String
        Dim strMarginCallAccountNo As String
        Dim strMarginCallCurrencyShortName As String
        Dim strMappingCode As String
        Dim stringCrDrSeq As String
        Dim stringCurrencyIsoCode As String
        Dim strExchangeRate As String

        stringValueDate = String.Empty
        stringValue = String.Empty
        stringValue1 = String.Empty
        stringAuthFlag = String.Empty
        strINVBankAccountNo = String.Empty
        strRepayAccountNo = String.Empty
        strINVCurrencyShortName = String.Empty
        strRepayCurrencyShortName = String.Empty
        INVCurrencyCode = 0
        RepayCurrencyCode = 0
        strExchangeRate = String.Empty
        stringCasa_Glcode = String.Empty
        stringNarration = String.Empty
        stringBranchCode = String.Empty
        stringChequeNo = String.Empty
        stringCurrencyIsoCode = String.Empty
        stringCrDrSeq = String.Empty
        blnIsLastRow = False
        strMappingCode = String.Empty
        decLoanRepayAmt = 0
        blnTreatAsChequeDeposit = False
        blnIsCashCollateralUsedInSettlement = False
        decSettMarginCallAmt = 0
        lngCustomerAccountCode = 0
        strMarginCallAccountNo = String.Empty
        strMarginCallCurrencyShortName = String.Empty
        MarginCallCurrencyCode = 0
        decRepayCurrencyExchangeRate = 0
        lngTransactionNo = 0
        decINVCurrencyRoundingDecimal = 2
        stringFundTransferFlow = String.Empty
        decFundBalance = 0
        decCurrencyExchangeRate = 0

        REM Get Currency details from Base Currency Country
        BaseCurrencyCode = GetBaseCurrencyCode()
        ' The base currency is the reference for every flow check and for the P&L leg, which
        ' is always posted in this currency and rounded to its decimals.
        stringBaseCurrencyShortName = GetBaseCurrencyShortName()

        DebitCurrencyCode = 0
        ' The header row supplies the client, the INV account and the transaction number. An
        ' empty result ends the method with Failure before any request text is written.
        datSourceTable = GetCreditFacilitySettlementHeaderDtl(parlngCreditFacilitySettHeaderID)
        If datSourceTable.Rows.Count <= 0 Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Credit facility details not found"
            Return
        End If

        ' With Option Strict Off, each Item value is converted implicitly to the variable's
        ' type, so a DBNull in any of these columns raises an InvalidCastException instead of
        ' returning a status.
        With datSourceTable.Rows(0)
            stringClientUCCCode = .Item("ClientUCCCode")
            stringSettlementDate = datLastEODDatePlusOneDay.ToString("yyyyMMdd")
            lngCustomerAccountCode = .Item("AccountCode")
            strINVBankAccountNo = .Item("INVBankAccountNo")
            strINVCurrencyShortName = .Item("INVCurrencyShortName")
            INVCurrencyCode = .Item("INVCurrencyCode")
            lngTransactionNo = .Item("TransactionNo")
            ' The currency the repaid amount is in: the INV currency, or with cash collateral
            ' the repay currency (set below). Both flow checks compare against it.
            DebitCurrencyCode = .Item("INVCurrencyCode")
            strMappingCode = .Item("RMMapCode")
            ' Only a zero order number is filled from the header, so a value supplied by the
            ' caller takes precedence.
            If parlngOrderNo = 0 Then
                parlngOrderNo = .Item("OrderNo")
            End If
        End With

        datSourceTable = GetCreditFacilitySettlementDetailDtl(parlngCreditFacilitySettHeaderID, parlngCreditFacilitySettDetailID)
        If datSourceTable.Rows.Count <= 0 Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Credit facility details not found"
            Return
        End If

        With datSourceTable.Rows(0)
            strRepayAccountNo = .Item("RepayAccountNo")
            strRepayCurrencyShortName = .Item("RepayCurrencyShortName")
            RepayCurrencyCode = .Item("RepayCurrencyCode")
            ' With cash collateral, the repay amount, margin call amount and repay exchange
            ' rate come from separate columns, and a cash margin account in the repay currency
            ' must exist. Without it, the whole TotalSettAmt is repaid and the repay exchange
            ' rate stays 0.
            blnIsCashCollateralUsedInSettlement = .Item("CashCollateral")
            If blnIsCashCollateralUsedInSettlement = True Then
                decLoanRepayAmt = .Item("LoanRepayAmt")
                decSettMarginCallAmt = .Item("SettMarginCallAmt")
                decRepayCurrencyExchangeRate = .Item("CCYExchRateForRepay")
                DebitCurrencyCode = RepayCurrencyCode
                REM for fetching for Repay Currency
                strSQLQuery = "Select Top 1 MARBH.[BankCode], MARBH.[BankAccountNo], MARBH.[CurrencyCode], MARCU.[ShortName] " & _
                              " From [dbo].[Hdr_CommonBank] MARBH " & _
                              " Inner Join [dbo].[Dtl_CommonBank] MARBD On MARBD.[BankCode] = MARBH.[BankCode] And MARBD.[ClientCode] = " & CStr(lngCustomerAccountCode) & _
                              "  Left Outer Join [dbo].[Hdr_Currency] MARCU On MARCU.[CurrencyCode] = MARBH.[CurrencyCode] " & _
                              " Where MARBH.[BankAccountType] = 'Cash Margin' And MARBH.[CurrencyCode] = " & CStr(RepayCurrencyCode) & ""
                ' Finds a 'Cash Margin' bank account linked to this client whose currency
                ' equals the repay currency. If no such account exists, the request is
                ' abandoned with "Margin Call Account not found".
                datMarginCollateralAccountDetail = objDataAccess.GetTableBySQLQuery(strSQLQuery)
                If datMarginCollateralAccountDetail.Rows.Count <= 0 Then
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "Margin Call Account not found"
                    Return
                End If
                strMarginCallAccountNo = datMarginCollateralAccountDetail.Rows(0).Item("BankAccountNo")
                strMarginCallCurrencyShortName = datMarginCollateralAccountDetail.Rows(0).Item("ShortName")
                MarginCallCurrencyCode = datMarginCollateralAccountDetail.Rows(0).Item("CurrencyCode")
            Else
                ' Without cash collateral, no margin call amount is involved, and the full
                ' settlement total becomes the repayment amount.
                decLoanRepayAmt = .Item("TotalSettAmt")
                decSettMarginCallAmt = 0
            End If

            REM As part of Request Generation Process ValueDate & Settlement date has to in the same date
            REM made the settlement date same as value date as all transactions goes in one voucher only
            stringOrderNo = (parstrAssetClass & CStr(lngTransactionNo))
            ' Both Orderno and TxnCode carry the asset class followed by the transaction
            ' number; for example, asset class "AC" with transaction 501 gives "AC501".
            strOrderNo1 = (parstrAssetClass & CStr(lngTransactionNo))
            stringValueDate = datLastEODDatePlusOneDay.ToString("yyyyMMdd")
            ' The header block is always written in this order: CustID, Orderno,
            ' settlementdate, TxnCode, BookingDate. The leg lines follow it.
            strRequest = "CustID" & strColumnSeparators & stringClientUCCCode & strRowSeparators

            strRequest += "Orderno" & strColumnSeparators & stringOrderNo & strRowSeparators
            strRequest += "settlementdate" & strColumnSeparators & stringSettlementDate & strRowSeparators
            strRequest += "TxnCode" & strColumnSeparators & strOrderNo1 & strRowSeparators
            strRequest += "BookingDate" & strColumnSeparators & stringValueDate & strRowSeparators

            REM Preparation for Debit Request
            stringFundTransferFlow = GetFundTransferFlow(INVCurrencyCode, DebitCurrencyCode)
            ' Flows outside the four convertible ones stop the method here, after the header
            ' lines have already been appended to strRequest.
            If stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "MWI/FAW doesn't support one foreign currency to another foreign currency transfer. Auto Authorized Debit Entry for Loan Repayment cannot proceed"
                Return
            ElseIf stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. Auto Authorized Debit Entry for Loan Repayment cannot proceed"
                Return
            End If
            ' The rounding precision and the conversion rate to base currency are taken from
            ' the currency of the leg being built, and both are looked up again for the credit
            ' leg.
            decINVCurrencyRoundingDecimal = GetCurrencyDecimal(INVCurrencyCode)
            decCurrencyExchangeRate = GetCurrencyConversionRate(INVCurrencyCode, BaseCurrencyCode)
            ' stringValue is the leg amount and stringValue1 the converted amount, left empty
            ' where no conversion applies. Because Option Strict is Off, the Decimal results
            ' of Math.Round are stored as text. AwayFromZero rounds a midpoint upward in size,
            ' so 1000.005 at 2 decimals becomes 1000.01.
            If stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then
                stringValue = Math.Round(decLoanRepayAmt, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                stringValue1 = ""
                strExchangeRate = ""
            ElseIf stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then
                ' This branch relies on decRepayCurrencyExchangeRate, which is loaded only on
                ' the cash-collateral path. With amount 1000, repay rate 2 and base rate 2.1,
                ' stringValue is 1050.00 and stringValue1 is 500.00.
                stringValue = Math.Round(decLoanRepayAmt / decRepayCurrencyExchangeRate * decCurrencyExchangeRate, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                stringValue1 = Math.Round(decLoanRepayAmt / decRepayCurrencyExchangeRate, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                strExchangeRate = decCurrencyExchangeRate
            ElseIf stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then
                ' The amount is converted with the repay rate, not the base rate; for example,
                ' 100 at a repay rate of 1.5 gives 150.00.
                stringValue = Math.Round(decLoanRepayAmt * decRepayCurrencyExchangeRate, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                stringValue1 = ""
                strExchangeRate = ""
            ElseIf stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then
                ' The amount is converted to base at the INV currency rate; for example, 100
                ' at 1.25 gives 125.00, and 100.00 is kept as the converted figure.
                stringValue = Math.Round(decLoanRepayAmt * decCurrencyExchangeRate, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                stringValue1 = Math.Round(decLoanRepayAmt, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                strExchangeRate = decCurrencyExchangeRate
            End If

            ' The debit's base-currency value is negated and stored so that adding the credit
            ' value later leaves only the difference; for example, a debit of 1000.01 is
            ' stored as -1000.01.
            decFundBalance = Decimal.Parse(stringValue) * -1

            ' The GL code "263" and empty branch, cheque and ISO fields are fixed for
            ' customer-account legs; only the P&L leg fills the branch and cheque slots.
            stringCasa_Glcode = "263"
            stringNarration = "TRF TO CUST ACCT"
            stringBranchCode = ""
            stringChequeNo = ""
            stringCurrencyIsoCode = ""
            stringCrDrSeq = "Dr"

            ' The final argument is True only for the last entry appended to the request. The
            ' debit leg is never last, so it always passes False.
            blnIsLastRow = False
            strRequest += GetCrDrRequestStringForFundTransferAPI(strINVBankAccountNo, strINVCurrencyShortName, _
                         stringValue, stringValue1, strExchangeRate, stringCasa_Glcode, stringNarration, stringBranchCode, _
                         stringChequeNo, stringCurrencyIsoCode, stringCrDrSeq, blnIsLastRow)
            REM Narration based on it what may be the FT flow (FCY->LCY etc.)
            stringFundTransferFlow = GetFundTransferFlow(RepayCurrencyCode, DebitCurrencyCode)
            ' The credit leg is checked separately, with the repay currency against the same
            ' currency, so a valid debit flow does not guarantee a valid credit flow.
            If stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "MWI/FAW doesn't support one foreign currency to another foreign currency transfer. Auto Authorized Debit Entry for Loan Repayment cannot proceed"
                Return
            ElseIf stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. Auto Authorized Debit Entry for Loan Repayment cannot proceed"
                Return
            End If
            decINVCurrencyRoundingDecimal = GetCurrencyDecimal(RepayCurrencyCode)
            ' From here on the credit leg uses the standard base rate for the repay currency,
            ' whereas the debit leg's LCY->FCY and FCY->LCY branches use the repay rate.
            decCurrencyExchangeRate = GetCurrencyConversionRate(RepayCurrencyCode, BaseCurrencyCode)
            If stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then
                stringValue = Math.Round(decLoanRepayAmt, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                stringValue1 = ""
                strExchangeRate = ""
            ElseIf stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then
                ' In this branch the posted amount is the repay amount unconverted; the
                ' converted figure is amount divided by rate, so 1000 at 2.5 gives 400.00.
                stringValue = Math.Round(decLoanRepayAmt, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                stringValue1 = Math.Round(decLoanRepayAmt / decCurrencyExchangeRate, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                strExchangeRate = decCurrencyExchangeRate
            ElseIf stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then
                ' For example, 100 at a rate of 1.48 gives 148.00; this base value is what
                ' gets netted against the debit.
                stringValue = Math.Round(decLoanRepayAmt * decCurrencyExchangeRate, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                stringValue1 = ""
                strExchangeRate = ""
            ElseIf stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then
                stringValue = Math.Round(decLoanRepayAmt * decCurrencyExchangeRate, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                stringValue1 = Math.Round(decLoanRepayAmt, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                strExchangeRate = decCurrencyExchangeRate
            End If
            ' The net is credit minus debit in base terms. For example, a debit of 1000.00 and
            ' a credit of 998.50 leave -1.50, which becomes a 1.50 P&L leg.
            decFundBalance = decFundBalance + Decimal.Parse(stringValue)

            REM Preparation for Credit Request
            stringCasa_Glcode = "263"
            stringNarration = "TRF FRM INV ACCT"
            stringBranchCode = ""
            stringChequeNo = ""
            stringCurrencyIsoCode = ""
            stringCrDrSeq = "Cr"
            ' When the net is exactly zero, no P&L leg will follow, so the credit leg becomes
            ' the last entry and takes the True flag.
            If Math.Abs(decFundBalance) = 0 Then
                blnIsLastRow = True
            Else
                blnIsLastRow = False
            End If

            ' The credit leg is posted to the repayment account in the repay currency, with
            ' the amounts computed for that currency.
            strRequest += GetCrDrRequestStringForFundTransferAPI(strRepayAccountNo, strRepayCurrencyShortName, _
                          stringValue, stringValue1, strExchangeRate, stringCasa_Glcode, stringNarration, stringBranchCode, _
                          stringChequeNo, stringCurrencyIsoCode, stringCrDrSeq, blnIsLastRow)

            REM Currency PL booking
            If Math.Abs(decFundBalance) > 0 Then
                ' The P&L difference is expressed in base currency, so it is rounded to the
                ' base currency's decimals rather than those of either leg.
                decINVCurrencyRoundingDecimal = GetCurrencyDecimal(BaseCurrencyCode)
                ' Only the magnitude is sent; the side is carried by stringCrDrSeq. For
                ' example, -1.50 is sent as 1.50.
                stringValue = Math.Round(Math.Abs(decFundBalance), decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                stringValue1 = ""
                strExchangeRate = ""
                stringCasa_Glcode = "263"
                ' The narration joins the client code, the "-CCY PL-" tag and the order
                ' number; for example, client C001 and order AC501 give "C001-CCY PL-AC501".
                stringNarration = stringClientUCCCode & "-CCY PL-" & (parstrAssetClass & CStr(lngTransactionNo))
                stringBranchCode = "53004"
                ' The P&L leg has no account number and sends branch "53004", with the RM
                ' mapping code travelling in the cheque-number slot.
                stringChequeNo = strMappingCode
                stringCurrencyIsoCode = ""
                ' A negative net means the debit's base value exceeded the credit's, so the
                ' P&L leg is a credit; a positive net makes it a debit.
                If decFundBalance < 0 Then
                    stringCrDrSeq = "Cr"
                Else
                    stringCrDrSeq = "Dr"
                End If

                ' The P&L leg is always the last entry when present, so it always passes True.
                blnIsLastRow = True
                strRequest += GetCrDrRequestStringForFundTransferAPI("", stringBaseCurrencyShortName, _
                                 stringValue, stringValue1, strExchangeRate, stringCasa_Glcode, stringNarration, stringBranchCode, _
                                 stringChequeNo, stringCurrencyIsoCode, stringCrDrSeq, blnIsLastRow)
            End If
        End With

    End Sub

#End Region

#Region "Balance Transfer Related Functions"

    ''' <summary>
    ''' Builds the request that moves TransferAmt from the INV bank account (debit) to the
    ''' source-of-funds (SOF) bank account (credit). It uses the same header, flow and P&amp;L
    ''' logic as the repayment builder but reads all data from the header row. It differs in
    ''' skipping zero amounts and requiring core banking on both accounts. Here the special
    ''' transfer rate is applied on the credit leg rather than the debit leg.
    ''' </summary>
    Private Sub GetRequestStringForBalanceTransfer(ByVal parstrAssetClass As String, ByVal parlngCreditFacilitySettHeaderID As Long, ByVal parlngCreditFacilitySettDetailID As Long, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String, ByRef parstrRequest As String, ByRef parlngOrderNo As Long)

        Dim datSourceTable As DataTable = Nothing
        Dim blnStatus As Boolean = False
        Dim blnIsLastRow As Boolean
        Dim blnTreatAsChequeDeposit As Boolean
        Dim decTransferAmt As Decimal
        Dim decCurrencyExchangeRate As Decimal
        Dim decExchRateForTransfer As Decimal
        Dim decFundBalance As Decimal
        Dim INVCurrencyCode As Integer
        Dim SOFCurrencyCode As Integer
        Dim DebitCurrencyCode As Integer
        Dim BaseCurrencyCode As Integer
        Dim decINVCurrencyRoundingDecimal As Integer
        Dim lngTransactionNo As Long
        Dim strINVBankAccountNo As String
        Dim strINVCurrencyShortName As String
        Dim strSOFBankAccountNo As String
        Dim strSOFCurrencyShortName As String
        Dim stringOrderNo As String = String.Empty
        Dim strOrderNo As String = String.Empty
        Dim stringBaseCurrencyShortName As String
        Dim stringValueDate As String
        Dim stringSettlementDate As String = String.Empty
        Dim stringClientUCCCode As String = String.Empty
        Dim stringValue As String
        Dim stringValue1 As String
        Dim stringCasa_Glcode As String
        Dim stringBranchCode As String
        Dim stringChequeNo As String
        Dim stringNarration As String
        Dim stringFundTransferFlow As String
        Dim stringAuthFlag As String
        Dim strMappingCode As String
        Dim stringCrDrSeq As String
        Dim stringCurrencyIsoCode As String
        Dim strExchangeRate As String

        stringValueDate = String.Empty
        stringValue = String.Empty
        stringValue1 = String.Empty
        stringAuthFlag = String.Empty
        strINVBankAccountNo = String.Empty
        strSOFBankAccountNo = String.Empty
        strINVCurrencyShortName = String.Empty
        strSOFCurrencyShortName = String.Empty
        INVCurrencyCode = 0
        SOFCurrencyCode = 0
        strExchangeRate = String.Empty
        stringCasa_Glcode = String.Empty
        stringNarration = String.Empty
        stringBranchCode = String.Empty
        stringChequeNo = String.Empty
        stringCurrencyIsoCode = String.Empty
        stringCrDrSeq = String.Empty
        blnIsLastRow = False
        strMappingCode = String.Empty
        decTransferAmt = 0
        blnTreatAsChequeDeposit = False
        decExchRateForTransfer = 0
        lngTransactionNo = 0
        decINVCurrencyRoundingDecimal = 2
        stringFundTransferFlow = String.Empty
        decFundBalance = 0
        decCurrencyExchangeRate = 0

        REM Get Currency details from Base Currency Country
        BaseCurrencyCode = GetBaseCurrencyCode()
        ' The base currency decides the flow labels and is the currency of any P&L leg.
        stringBaseCurrencyShortName = GetBaseCurrencyShortName()

        DebitCurrencyCode = 0
        ' Unlike the repayment builder, this method never reads the detail row, so
        ' parlngCreditFacilitySettDetailID does not affect the request.
        datSourceTable = GetCreditFacilitySettlementHeaderDtl(parlngCreditFacilitySettHeaderID)
        If datSourceTable.Rows.Count <= 0 Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Credit facility details not found"
            Return
        End If

        ' A zero transfer amount is reported as Ignored rather than Failure, and no request
        ' text is written. Val reads the leading numeric part, so a value such as "0.00" also
        ' counts as zero.
        If Val(datSourceTable.Rows(0).Item("TransferAmt")) = 0 Then
            parintIntegrationStatus = enuIntegrationStatus.Ignored
            parstrErrorMessage = "Transfer amount is zero hence balance transfer is not required"
            Return
        End If

        ' Both accounts, both currencies, the amount and the transfer rate all come from this
        ' one header row, and each column is converted implicitly as in the repayment path.
        With datSourceTable.Rows(0)
            stringClientUCCCode = .Item("ClientUCCCode")
            stringSettlementDate = datLastEODDatePlusOneDay.ToString("yyyyMMdd")
            decTransferAmt = .Item("TransferAmt")
            decExchRateForTransfer = .Item("CCYExchRateForTransfer")
            strINVBankAccountNo = .Item("INVBankAccountNo")
            strSOFBankAccountNo = .Item("SOFBankAccountNo")
            strINVCurrencyShortName = .Item("INVCurrencyShortName")
            strSOFCurrencyShortName = .Item("SOFCurrencyShortName")
            INVCurrencyCode = .Item("INVCurrencyCode")
            SOFCurrencyCode = .Item("SOFCurrencyCode")
            lngTransactionNo = .Item("TransactionNo")
            REM DEBIT CURRENCY CODE
            DebitCurrencyCode = .Item("INVCurrencyCode")
            strMappingCode = .Item("RMMapCode")
            ' A caller-supplied nonzero order number is kept; only 0 is replaced.
            If parlngOrderNo = 0 Then
                parlngOrderNo = .Item("OrderNo")
            End If

            REM Verifying Core-Banking integration is available for Debit & Credit Bank Accounts
            If IsCoreBankingIntegrationEnabledForBank(strINVBankAccountNo) = False Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core-Banking not enabled for Debit Bank Account"
                Return
            End If

            ' Both accounts must pass the core banking check before any header text is
            ' written, so a disabled bank fails with no new request content.
            If IsCoreBankingIntegrationEnabledForBank(strSOFBankAccountNo) = False Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core-Banking not enabled for Credit Bank Account"
                Return
            End If

            ' Orderno and TxnCode carry the same value, for example "AC501" for asset class
            ' "AC" and transaction 501.
            stringOrderNo = (parstrAssetClass & CStr(lngTransactionNo))
            strOrderNo = (parstrAssetClass & CStr(lngTransactionNo))

            REM As part of Request Generation Process ValueDate & Settlement date has to in the same date
            REM made the settlement date same as value date as all transactions goes in one voucher only
            stringValueDate = datLastEODDatePlusOneDay.ToString("yyyyMMdd")
            ' This assignment starts a fresh request, discarding text left in strRequest by
            ' any earlier build.
            strRequest = "CustID" & strColumnSeparators & stringClientUCCCode & strRowSeparators

            strRequest += "Orderno" & strColumnSeparators & stringOrderNo & strRowSeparators
            strRequest += "settlementdate" & strColumnSeparators & stringSettlementDate & strRowSeparators
            strRequest += "TxnCode" & strColumnSeparators & strOrderNo & strRowSeparators
            strRequest += "BookingDate" & strColumnSeparators & stringValueDate & strRowSeparators

            REM Preparation for Debit Request
            stringFundTransferFlow = GetFundTransferFlow(INVCurrencyCode, DebitCurrencyCode)
            ' The debit flow again compares the INV currency with itself, since
            ' DebitCurrencyCode was taken from the same column.
            If stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "MWI/FAW doesn't support one foreign currency to another foreign currency transfer. Auto Authorized Debit Entry for Balance Transfer cannot proceed"
                Return
            ElseIf stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. Auto Authorized Debit Entry for Balance Transfer cannot proceed"
                Return
            End If
            ' Precision and base rate are taken from the INV currency for the debit leg.
            decINVCurrencyRoundingDecimal = GetCurrencyDecimal(INVCurrencyCode)
            decCurrencyExchangeRate = GetCurrencyConversionRate(INVCurrencyCode, BaseCurrencyCode)
            ' On the debit leg every branch uses the standard base rate;
            ' decExchRateForTransfer is not used until the credit leg.
            If stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then
                stringValue = Math.Round(decTransferAmt, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                stringValue1 = ""
                strExchangeRate = ""
            ElseIf stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then
                stringValue = Math.Round(decTransferAmt, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                ' For example, 1000 at a rate of 2.5 posts 1000.00 with a converted figure of
                ' 400.00.
                stringValue1 = Math.Round(decTransferAmt / decCurrencyExchangeRate, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                strExchangeRate = decCurrencyExchangeRate
            ElseIf stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then
                ' For example, 100 at 1.48 gives 148.00 in base currency.
                stringValue = Math.Round(decTransferAmt * decCurrencyExchangeRate, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                stringValue1 = ""
                strExchangeRate = ""
            ElseIf stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then
                stringValue = Math.Round(decTransferAmt * decCurrencyExchangeRate, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                stringValue1 = Math.Round(decTransferAmt, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                strExchangeRate = decCurrencyExchangeRate
            End If

            ' The debit's base value is stored negated, so the credit value added later leaves
            ' the difference; 1000.00 is stored as -1000.00.
            decFundBalance = Decimal.Parse(stringValue) * -1

            stringCasa_Glcode = "263"
            stringNarration = "TRF TO CUST ACCT"
            stringBranchCode = ""
            stringChequeNo = ""
            stringCurrencyIsoCode = ""
            stringCrDrSeq = "Dr"

            ' The debit leg is never the last entry, so it always passes False.
            blnIsLastRow = False
            strRequest += GetCrDrRequestStringForFundTransferAPI(strINVBankAccountNo, strINVCurrencyShortName, _
                         stringValue, stringValue1, strExchangeRate, stringCasa_Glcode, stringNarration, stringBranchCode, _
                         stringChequeNo, stringCurrencyIsoCode, stringCrDrSeq, blnIsLastRow)

            REM Narration based on it what may be the FT flow (FCY->LCY etc.)
            stringFundTransferFlow = GetFundTransferFlow(SOFCurrencyCode, DebitCurrencyCode)
            ' The SOF currency is checked against the INV currency; a failure here returns
            ' after the header and debit lines have already been appended.
            If stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "MWI/FAW doesn't support one foreign currency to another foreign currency transfer. Auto Authorized Debit Entry for Balance Transfer cannot proceed"
                Return
            ElseIf stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. Auto Authorized Debit Entry for Balance Transfer cannot proceed"
                Return
            End If
            ' The credit leg switches to the SOF currency's precision and base rate.
            decINVCurrencyRoundingDecimal = GetCurrencyDecimal(SOFCurrencyCode)
            decCurrencyExchangeRate = GetCurrencyConversionRate(SOFCurrencyCode, BaseCurrencyCode)
            If stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then
                stringValue = Math.Round(decTransferAmt, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                stringValue1 = ""
                strExchangeRate = ""
            ElseIf stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then
                ' This uses the settlement's own transfer rate. With amount 1000, transfer
                ' rate 2 and base rate 2.1, stringValue is 1050.00 and stringValue1 is 500.00.
                stringValue = Math.Round(decTransferAmt / decExchRateForTransfer * decCurrencyExchangeRate, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                stringValue1 = Math.Round(decTransferAmt / decExchRateForTransfer, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                strExchangeRate = decCurrencyExchangeRate
            ElseIf stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then
                ' The transfer rate, not the base rate, converts to base here; 100 at a
                ' transfer rate of 1.5 gives 150.00.
                stringValue = Math.Round(decTransferAmt * decExchRateForTransfer, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                stringValue1 = ""
                strExchangeRate = ""
            ElseIf stringFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then
                stringValue = Math.Round(decTransferAmt * decCurrencyExchangeRate, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                stringValue1 = Math.Round(decTransferAmt, decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                strExchangeRate = decCurrencyExchangeRate
            End If
            ' The net is credit minus debit in base terms. For example, a debit of 1000.00 and
            ' a credit of 1050.00 give +50.00.
            decFundBalance = decFundBalance + Decimal.Parse(stringValue)

            REM Preparation for Credit Request
            stringCasa_Glcode = "263"
            stringNarration = "TRF FRM INV ACCT"
            stringBranchCode = ""
            stringChequeNo = ""
            stringCurrencyIsoCode = ""
            stringCrDrSeq = "Cr"
            ' With no difference, the credit leg is the last entry and takes the True flag;
            ' otherwise the P&L leg follows it.
            If Math.Abs(decFundBalance) = 0 Then
                blnIsLastRow = True
            Else
                blnIsLastRow = False
            End If

            ' The credit leg is posted to the SOF bank account in the SOF currency.
            strRequest += GetCrDrRequestStringForFundTransferAPI(strSOFBankAccountNo, strSOFCurrencyShortName, _
                             stringValue, stringValue1, strExchangeRate, stringCasa_Glcode, stringNarration, stringBranchCode, _
                             stringChequeNo, stringCurrencyIsoCode, stringCrDrSeq, blnIsLastRow)

            REM Currency PL booking for credit side
            If Math.Abs(decFundBalance) > 0 Then
                ' The difference is rounded to the base currency's decimals, and only its
                ' magnitude is sent.
                decINVCurrencyRoundingDecimal = GetCurrencyDecimal(BaseCurrencyCode)
                stringValue = Math.Round(Math.Abs(decFundBalance), decINVCurrencyRoundingDecimal, MidpointRounding.AwayFromZero)
                stringValue1 = ""
                strExchangeRate = ""
                stringCasa_Glcode = "263"
                stringNarration = stringClientUCCCode & "-CCY PL-" & (parstrAssetClass & CStr(lngTransactionNo))
                stringBranchCode = "53004"
                stringChequeNo = strMappingCode
                stringCurrencyIsoCode = ""
                ' A negative net produces a credit P&L leg and a positive one a debit; for
                ' example, +50.00 is posted as a debit of 50.00.
                If decFundBalance < 0 Then
                    stringCrDrSeq = "Cr"
                Else
                    stringCrDrSeq = "Dr"
                End If

                ' When present, the P&L leg is always the final entry of the request, so it
                ' always passes True.
                blnIsLastRow = True
                strRequest += GetCrDrRequestStringForFundTransferAPI("", stringBaseCurrencyShortName, _
                                 stringValue, stringValue1, strExchangeRate, stringCasa_Glcode, stringNarration, stringBranchCode, _
                                 stringChequeNo, stringCurrencyIsoCode, stringCrDrSeq, blnIsLastRow)
            End If
        End With

    End Sub

#End Region

End Class
