' Posts a margin-call cash-collateral movement to core banking as one fund-transfer request made
' of several legs. It reads the settlement header and detail rows and, for cash collateral, finds
' the client's Cash Margin bank account. It then builds a debit leg on the investment account and
' a credit leg on the margin account, each converted by its own currency flow. When the two
' converted amounts differ, it adds a base-currency profit/loss leg for the difference. The
' request goes out through the middleware, the XML reply's Status decides the outcome, and RefNo
' is logged against the order. The separators, machine details and next-day date are shared class
' fields that this method reads but never assigns.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Security.Cryptography
Imports System.Math

Imports MWIPWD
Imports IntegraIntegrationLib

Partial Public Class clsCoreBankingIntegration

#Region "AutoAuthorizedDebitEntry For Interest + Loan Repayment (from Credit Facility)"

    ''' <summary>
    ''' Status and message come back ByRef; when the detail is not cash collateral or its
    ''' margin-call amount is zero, nothing is sent and the caller's status is left as it was.
    ''' </summary>
    Private Sub AutoAuthorizedDebitEntryForCashCollateral(ByVal parstrAssetClass As String, ByVal parlngCreditFacilitySettHeaderID As Long, ByVal parlngCreditFacilitySettDetailID As Long, ByVal parstrUserName As String, ByVal parintOrderStage As enuOrderStage, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String)

        Dim dblLoanRepayAmt As Decimal
        Dim dblSettMarginCallAmt As Decimal
        ' Rate from the current leg's account currency to base; recomputed for the credit leg, so
        ' it means different currencies in each leg.
        Dim dblCCYExchRateForMarginCall As Decimal

        ' Taken from the detail row and used only in the debit leg's LCY->FCY and FCY->LCY
        ' formulas.
        Dim dblCCYExchRateForRepay As Decimal

        Dim blnCashCollateral As Boolean

        Dim rsRecordsetAsset As DataTable
        rsRecordsetAsset = Nothing
        Dim blnIBFTMarginCallRequired As Boolean = False
        Dim lngInvCurrencyDecimal As Integer
        Dim lngInvCurrencyCode As Integer
        Dim lngRepayCurrencyCode As Integer
        Dim lngBaseCurrencyCode As Integer
        Dim lngMarginCallCurrencyCode As Integer

        Dim lngCreditFacilitySettAccountCode As Long
        Dim strMarginCallClientUCC As String = String.Empty
        Dim strCreditFacilitySettAccountNo As String
        Dim strCreditFacilitySettAccCurrCode As String
        Dim strReleaseCreditFacilityAccountNo As String
        Dim strReleaseCreditFacilityCurrencyCode As String
        Dim lngOrderNo As Long
        Dim lngTransactionNo As Long
        Dim strAutoAuthDebitEntryOrderNo As String = String.Empty

        Dim strCreditFacilitySettlementDate As String = String.Empty
        Dim strBookingDate As String
        Dim strGenericRMMapCode As String
        Dim strAUTOAUTHDebitEntryTxnCode As String = String.Empty
        Dim strGenericPortCode As String
        Dim strForexRate As String
        Dim strRefNo As String
        Dim strFundTransferFlow As String

        Dim strConvertedSettMarginCallAmt As String

        Dim blnLoanRepayMessageSent As Boolean

        Dim dtCreditFacilitySettlementHeaderDtl As DataTable
        Dim dtCreditFacilitySettlementDetailDtl As DataTable
        Dim lngMarginLoanAccntCurrCode As Integer
        Dim strMarginLoanAccntBankAccNo As String = String.Empty
        Dim strMarginLoanAccntCurrShortName As String = String.Empty
        '----------------------------------------------------------
        Dim strAccountOfficer As String = String.Empty
        Dim strStaffPortFolioCode As String = String.Empty
        Dim strOrderReference As String = String.Empty
        '----------------------------------------------------------
        Dim strRemarks As String
        Dim strDealChannel As String = String.Empty
        Dim blnIsLastRow As Boolean
        Dim strBaseCurrencyShortName As String

        Dim strLoanRepayAmount As String

        ' Running net of the legs: minus the debit amount, plus the credit amount; a non-zero
        ' result becomes the profit/loss leg.
        Dim dblFundBalance As Decimal

        ' Set to 0 before the middleware call, and the same variable is handed to the log
        ' afterwards.
        Dim intRequestID As Integer

        strBookingDate = String.Empty
        strConvertedSettMarginCallAmt = String.Empty
        strLoanRepayAmount = String.Empty
        strRefNo = String.Empty
        strCreditFacilitySettAccountNo = String.Empty
        strReleaseCreditFacilityAccountNo = String.Empty
        strCreditFacilitySettAccCurrCode = String.Empty
        strReleaseCreditFacilityCurrencyCode = String.Empty
        lngInvCurrencyCode = 0
        lngRepayCurrencyCode = 0
        strForexRate = String.Empty
        strGenericPortCode = String.Empty
        strRemarks = String.Empty
        blnIsLastRow = False
        strGenericRMMapCode = String.Empty
        dblLoanRepayAmt = 0
        blnLoanRepayMessageSent = False
        blnCashCollateral = False
        dblSettMarginCallAmt = 0
        lngCreditFacilitySettAccountCode = 0
        lngMarginLoanAccntCurrCode = 0
        dblCCYExchRateForRepay = 0
        lngTransactionNo = 0
        ' Default of two decimals, replaced by GetCurrencyDecimal before any rounding happens.
        lngInvCurrencyDecimal = 2
        strFundTransferFlow = String.Empty
        dblFundBalance = 0
        dblCCYExchRateForMarginCall = 0
        ' Fetched once; the profit/loss leg is always expressed in the base currency.
        lngBaseCurrencyCode = GetBaseCurrencyCode()
        strBaseCurrencyShortName = GetBaseCurrencyShortName()
        lngMarginCallCurrencyCode = 0
        lngOrderNo = 0

#Region "Get Credit Facility Settlement Header Dtl"

        ' Only the first row is read; an empty table ends the call with Failure before any request
        ' is built.
        dtCreditFacilitySettlementHeaderDtl = GetCreditFacilitySettlementHeaderDtl(parlngCreditFacilitySettHeaderID)

        If dtCreditFacilitySettlementHeaderDtl.Rows.Count <= 0 Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Credit facility details not found"
            Exit Sub
        End If

        With dtCreditFacilitySettlementHeaderDtl.Rows(0)

            strMarginCallClientUCC = .Item("ClientUCCCode")
            ' The settlement date comes from the next-day field, not from the header row.
            strCreditFacilitySettlementDate = datLastEODDatePlusOneDay.ToString("yyyyMMdd")
            lngCreditFacilitySettAccountCode = .Item("AccountCode")
            strCreditFacilitySettAccountNo = .Item("INVBankAccountNo")
            strCreditFacilitySettAccCurrCode = .Item("INVCurrencyShortName")
            lngInvCurrencyCode = .Item("INVCurrencyCode")
            lngTransactionNo = .Item("TransactionNo")

            ' The currency of the margin call amount; with cash collateral it is the repay
            ' currency (set below).
            lngMarginCallCurrencyCode = .Item("INVCurrencyCode")
            ' RMMapCode becomes the account officer on the profit/loss leg; OrderNo is the key used
            ' when logging the result.
            strGenericRMMapCode = .Item("RMMapCode")
            lngOrderNo = .Item("OrderNo")

        End With

#End Region

#Region "Get Credit Facility Settlement Detail Info"

        ' Detail row for the header/detail pair; only its first row is used, and an empty table
        ' fails with the same message as the header.
        dtCreditFacilitySettlementDetailDtl = GetCreditFacilitySettlementDetailDtl(parlngCreditFacilitySettHeaderID, parlngCreditFacilitySettDetailID)

        If dtCreditFacilitySettlementDetailDtl.Rows.Count <= 0 Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Credit facility details not found"
            Exit Sub
        End If

        With dtCreditFacilitySettlementDetailDtl.Rows(0)

            strReleaseCreditFacilityAccountNo = .Item("RepayAccountNo")
            strReleaseCreditFacilityCurrencyCode = .Item("RepayCurrencyShortName")
            lngRepayCurrencyCode = .Item("RepayCurrencyCode")
            ' The CashCollateral flag decides whether a margin-call movement exists at all.
            blnCashCollateral = .Item("CashCollateral")
            If blnCashCollateral Then
                dblLoanRepayAmt = .Item("LoanRepayAmt")
                dblSettMarginCallAmt = .Item("SettMarginCallAmt")
                dblCCYExchRateForRepay = .Item("CCYExchRateForRepay")
                lngMarginCallCurrencyCode = lngRepayCurrencyCode

                ' Finds a bank account of type 'Cash Margin' that is linked to this client through
                ' Dtl_CommonBank and held in the repayment currency; Top 1 keeps a single row when
                ' several match.
                strSQLQuery = "Select Top 1 MARBH.[BankCode], MARBH.[BankAccountNo], MARBH.[CurrencyCode], MARCU.[ShortName] " & _
                            " From [dbo].[Hdr_CommonBank] MARBH " & _
                            " Inner Join [dbo].[Dtl_CommonBank] MARBD" & _
                                " On MARBD.[BankCode] = MARBH.[BankCode]" & _
                               " And MARBD.[ClientCode] = " & lngCreditFacilitySettAccountCode & _
                            "  Left Outer Join [dbo].[Hdr_Currency] MARCU" & _
                                " On MARCU.[CurrencyCode] = MARBH.[CurrencyCode] " & _
                            " Where MARBH.[BankAccountType] = 'Cash Margin'" & _
                                " And MARBH.[CurrencyCode] = " & lngRepayCurrencyCode & ""

                rsRecordsetAsset = objDataAccess.GetTableBySQLQuery(strSQLQuery)

                ' Without a margin account no credit leg can be built, so the call fails here and
                ' nothing is sent.
                If rsRecordsetAsset.Rows.Count <= 0 Then

                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "Margin Call Account not found"
                    Exit Sub

                End If

                ' These values replace the repay account for the credit leg further down.
                strMarginLoanAccntBankAccNo = rsRecordsetAsset.Rows(0).Item("BankAccountNo")
                strMarginLoanAccntCurrShortName = rsRecordsetAsset.Rows(0).Item("ShortName")
                lngMarginLoanAccntCurrCode = rsRecordsetAsset.Rows(0).Item("CurrencyCode")

            Else

                ' With the margin-call amount forced to zero, the posting block below is skipped
                ' entirely.
                dblLoanRepayAmt = .Item("TotalSettAmt")
                dblSettMarginCallAmt = 0

            End If

        End With

#End Region

#Region "Maintain Margin Call Account"

        ' Both conditions are required: the flag alone with a zero amount posts nothing.
        If blnCashCollateral And dblSettMarginCallAmt <> 0 Then

            strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)

            ' Order number and transaction code are the same string, e.g. asset class "EQ" with
            ' transaction 1234 gives "EQ1234"; it is also reused in the P/L remarks.
            strAutoAuthDebitEntryOrderNo = parstrAssetClass & lngTransactionNo
            strAUTOAUTHDebitEntryTxnCode = parstrAssetClass & lngTransactionNo
            strBookingDate = datLastEODDatePlusOneDay.ToString("yyyyMMdd")

            ' Header pairs come first; the leg strings are appended after them in debit, credit,
            ' P/L order.
            strRequest = "CustID" & strColumnSeparators & strMarginCallClientUCC & strRowSeparators
            strRequest = strRequest & "Orderno" & strColumnSeparators & strAutoAuthDebitEntryOrderNo & strRowSeparators
            strRequest = strRequest & "settlementdate" & strColumnSeparators & strCreditFacilitySettlementDate & strRowSeparators
            strRequest = strRequest & "TxnCode" & strColumnSeparators & strAUTOAUTHDebitEntryTxnCode & strRowSeparators
            strRequest = strRequest & "BookingDate" & strColumnSeparators & strBookingDate & strRowSeparators

            ' The first flow governs the debit leg on the investment account.
            strFundTransferFlow = GetFundTransferFlow(lngInvCurrencyCode, lngMarginCallCurrencyCode)

            ' Exiting here drops the partly built request; the next call starts strRequest afresh
            ' from the CustID pair.
            If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "MWI/FAW doesn't support one foreign currency to another foreign currency transfer. Auto Authorized Debit Entry for Loan Repayment - Margin Call cannot proceed"
                Exit Sub
            End If

            If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. Auto Authorized Debit Entry for Loan Repayment - Margin Call cannot proceed"
                Exit Sub
            End If

            ' Decimals and rate come from the investment currency because the debit leg is posted
            ' in it.
            lngInvCurrencyDecimal = GetCurrencyDecimal(lngInvCurrencyCode)
            dblCCYExchRateForMarginCall = GetCurrencyConversionRate(lngInvCurrencyCode, lngBaseCurrencyCode)

            ' Same-currency case: the amount is only rounded, and no repay amount or rate is sent.
            If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then

                strConvertedSettMarginCallAmt = Math.Round(dblSettMarginCallAmt, lngInvCurrencyDecimal, MidpointRounding.AwayFromZero)
                strLoanRepayAmount = ""
                strForexRate = ""

            ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then

                ' E.g. amount 1000, repay rate 4, margin rate 3.5: (1000/4)*3.5 = 875.00 debited,
                ' 250.00 sent as the repay amount, and "3.5" as the rate. A zero repay rate raises
                ' a division error here.
                strConvertedSettMarginCallAmt = Math.Round((dblSettMarginCallAmt / dblCCYExchRateForRepay) * dblCCYExchRateForMarginCall, lngInvCurrencyDecimal, MidpointRounding.AwayFromZero)
                strLoanRepayAmount = Math.Round(dblSettMarginCallAmt / dblCCYExchRateForRepay, lngInvCurrencyDecimal, MidpointRounding.AwayFromZero)
                strForexRate = dblCCYExchRateForMarginCall

            ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then

                ' E.g. 1000 at repay rate 4 gives 4000.00; this branch uses the repay rate, not
                ' the margin-call rate.
                strConvertedSettMarginCallAmt = Math.Round(dblSettMarginCallAmt * dblCCYExchRateForRepay, lngInvCurrencyDecimal, MidpointRounding.AwayFromZero)
                strLoanRepayAmount = ""
                strForexRate = ""

            ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then

                ' Sends the base equivalent as the amount and the unconverted rounded amount as
                ' the repay amount, together with the rate.
                strConvertedSettMarginCallAmt = Math.Round(dblSettMarginCallAmt * dblCCYExchRateForMarginCall, lngInvCurrencyDecimal, MidpointRounding.AwayFromZero)
                strLoanRepayAmount = Math.Round(dblSettMarginCallAmt, lngInvCurrencyDecimal, MidpointRounding.AwayFromZero)
                strForexRate = dblCCYExchRateForMarginCall

            End If

            ' Rounded Decimals become strings through implicit conversion, and Decimal.Parse reads
            ' them back in the same culture; the debit counts as negative in the net.
            dblFundBalance = Decimal.Parse(strConvertedSettMarginCallAmt) * -1

            ' Debit leg is marked "Dr" and is not the last row, against the investment bank
            ' account.
            strGenericPortCode = "263"
            strRemarks = "Margin Call Service"
            strOrderReference = ""
            strAccountOfficer = ""
            strStaffPortFolioCode = ""
            strDealChannel = "Dr"
            blnIsLastRow = False

            strRequest = strRequest & GetCrDrRequestStringForFundTransferAPI( _
                                            strCreditFacilitySettAccountNo, _
                                            strCreditFacilitySettAccCurrCode, _
                                            strConvertedSettMarginCallAmt, _
                                            strLoanRepayAmount, _
                                            strForexRate, _
                                            strGenericPortCode, _
                                            strRemarks, _
                                            strOrderReference, _
                                            strAccountOfficer, _
                                            strStaffPortFolioCode, _
                                            strDealChannel, _
                                            blnIsLastRow)

            ' From here the "repay" variables describe the margin account found by the SQL lookup,
            ' not the detail row's repay account.
            lngRepayCurrencyCode = lngMarginLoanAccntCurrCode
            strReleaseCreditFacilityAccountNo = strMarginLoanAccntBankAccNo
            strReleaseCreditFacilityCurrencyCode = strMarginLoanAccntCurrShortName

            ' The second flow compares the margin account currency with the margin call currency
            ' and governs the credit leg.
            strFundTransferFlow = GetFundTransferFlow(lngRepayCurrencyCode, lngMarginCallCurrencyCode)

            If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "MWI/FAW doesn't support one foreign currency to another foreign currency transfer. Auto Authorized Debit Entry for Loan Repayment - Margin Call cannot proceed"
                Exit Sub
            End If

            If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Both Fund Available in Currency and Debit/Credit Bank Currency is not matching with the base currency. Auto Authorized Debit Entry for Loan Repayment - Margin Call cannot proceed"
                Exit Sub
            End If

            ' The credit leg rounds to the margin account currency's decimals and uses its rate to
            ' base.
            lngInvCurrencyDecimal = GetCurrencyDecimal(lngRepayCurrencyCode)

            dblCCYExchRateForMarginCall = GetCurrencyConversionRate(lngRepayCurrencyCode, lngBaseCurrencyCode)

            If strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY Then

                ' Same currency: only rounded.
                strConvertedSettMarginCallAmt = Math.Round(dblSettMarginCallAmt, lngInvCurrencyDecimal, MidpointRounding.AwayFromZero)
                strLoanRepayAmount = ""
                strForexRate = ""

            ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY Then

                ' The amount stays unconverted, and the repay amount is divided by the rate: 1000
                ' at 4 gives 1000.00 and 250.00. A zero rate raises a division error.
                strConvertedSettMarginCallAmt = Math.Round(dblSettMarginCallAmt, lngInvCurrencyDecimal, MidpointRounding.AwayFromZero)
                strLoanRepayAmount = Math.Round(dblSettMarginCallAmt / dblCCYExchRateForMarginCall, lngInvCurrencyDecimal, MidpointRounding.AwayFromZero)
                strForexRate = dblCCYExchRateForMarginCall

            ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY Then

                ' E.g. 1000 at rate 3.5 gives 3500.00 with no repay amount or rate.
                strConvertedSettMarginCallAmt = Math.Round(dblSettMarginCallAmt * dblCCYExchRateForMarginCall, lngInvCurrencyDecimal, MidpointRounding.AwayFromZero)
                strLoanRepayAmount = ""
                strForexRate = ""

            ElseIf strFundTransferFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY Then

                strConvertedSettMarginCallAmt = Math.Round(dblSettMarginCallAmt * dblCCYExchRateForMarginCall, lngInvCurrencyDecimal, MidpointRounding.AwayFromZero)
                strLoanRepayAmount = Math.Round(dblSettMarginCallAmt, lngInvCurrencyDecimal, MidpointRounding.AwayFromZero)
                strForexRate = dblCCYExchRateForMarginCall

            End If

            ' E.g. debit 875.00 and credit 880.00 give a net of +5.00; debit 875.00 and credit
            ' 870.00 give -5.00.
            dblFundBalance = dblFundBalance + Decimal.Parse(strConvertedSettMarginCallAmt)

            strGenericPortCode = "263"
            strRemarks = "Margin Call Service"
            strOrderReference = ""
            strAccountOfficer = ""
            strStaffPortFolioCode = ""
            strDealChannel = "Cr"
            ' When the legs balance exactly, the credit leg is the last row and no P/L
            ' leg follows.
            If Math.Abs(dblFundBalance) = 0 Then
                blnIsLastRow = True
            Else
                blnIsLastRow = False
            End If

            ' Credit leg is marked "Cr" against the margin account in its own currency.
            strRequest = strRequest & GetCrDrRequestStringForFundTransferAPI( _
                                            strReleaseCreditFacilityAccountNo, _
                                            strReleaseCreditFacilityCurrencyCode, _
                                            strConvertedSettMarginCallAmt, _
                                            strLoanRepayAmount, _
                                            strForexRate, _
                                            strGenericPortCode, _
                                            strRemarks, _
                                            strOrderReference, _
                                            strAccountOfficer, _
                                            strStaffPortFolioCode, _
                                            strDealChannel, _
                                            blnIsLastRow)

            ' Any residue from differing conversions is booked as a separate base-currency leg so
            ' that the request balances.
            If Math.Abs(dblFundBalance) > 0 Then

                lngInvCurrencyDecimal = GetCurrencyDecimal(lngBaseCurrencyCode)

                ' Only the size is sent, rounded to base decimals; the direction is carried by the
                ' deal channel below.
                strConvertedSettMarginCallAmt = Math.Round(Math.Abs(dblFundBalance), lngInvCurrencyDecimal, MidpointRounding.AwayFromZero)
                strLoanRepayAmount = ""
                strForexRate = ""
                strGenericPortCode = "263"
                ' Remarks join the client UCC, "-CCY PL-" and the order number built earlier.
                strRemarks = strMarginCallClientUCC & "-CCY PL-" & parstrAssetClass & lngTransactionNo
                strOrderReference = "53004"
                strAccountOfficer = strGenericRMMapCode
                strStaffPortFolioCode = ""

                ' A negative net (debit exceeded credit) gives a "Cr" leg; a positive net gives
                ' "Dr". E.g. -5.00 is sent as 5.00 "Cr".
                If dblFundBalance < 0 Then
                    strDealChannel = "Cr"
                Else
                    strDealChannel = "Dr"
                End If
                ' The P/L leg has no account number and is always the last row.
                blnIsLastRow = True

                strRequest = strRequest & GetCrDrRequestStringForFundTransferAPI( _
                                                                            "", _
                                                                            strBaseCurrencyShortName, _
                                                                            strConvertedSettMarginCallAmt, _
                                                                            strLoanRepayAmount, _
                                                                            strForexRate, _
                                                                            strGenericPortCode, _
                                                                            strRemarks, _
                                                                            strOrderReference, _
                                                                            strAccountOfficer, _
                                                                            strStaffPortFolioCode, _
                                                                            strDealChannel, _
                                                                            blnIsLastRow)

            End If

            intRequestID = 0
            strResponse = ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, _
                                               strRequestHeader, _
                                               strRequest, _
                                               clsIntMiddleware.Interface_Name.Middleware_CBS, _
                                               intRequestID)

            ' An empty or whitespace-only reply is treated as no response and reported as Failure.
            If Trim(strResponse) = "" Then

                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core Banking - Response Not Received"

                Exit Sub

            End If

            ' Clearing the resolver stops LoadXml from fetching external DTDs or entities named in
            ' the reply.
            xResponse.XmlResolver = Nothing
            xResponse.LoadXml(strResponse)
            xData = xResponse.DocumentElement.Item("Data")

            ' Only the first Status and ErrorDesc under the Data element are read.
            strStatus = xData.GetElementsByTagName("Status")(0).InnerText
            strErrorDesc = xData.GetElementsByTagName("ErrorDesc")(0).InnerText

            ' Any status other than "S" is a failure, and the core banking error text is appended
            ' to the message.
            If strStatus <> "S" Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core Banking - Auto Authorized Debit Entry Message Failed. Message From Core Banking: " & strErrorDesc
                Exit Sub
            End If

            ' Success is recorded before RefNo is read.
            parintIntegrationStatus = enuIntegrationStatus.Success

            ' RefNo is the core banking reference that gets stored in the integration log.
            strRefNo = xData.GetElementsByTagName("RefNo")(0).InnerText

            ' The log is keyed on the header's OrderNo and the request ID from the
            ' middleware call.
            MaintainCoreBankingOrderIntgLogDtl(parstrAssetClass, _
                                            lngOrderNo, _
                                            parintOrderStage, _
                                            clsIntMiddleware.Interface_Name.Middleware_CBS, _
                                            False, _
                                            VantageIntegrationInterface.Auto_Authorised_Debit_Entry, _
                                            intRequestID, _
                                            strRefNo, _
                                            False, _
                                            0, _
                                            "", _
                                            "")

        End If
#End Region

    End Sub
#End Region

End Class
