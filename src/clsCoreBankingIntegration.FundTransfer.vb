' Sends one fund transfer order to core banking and reports the outcome through the ByRef status
' and message arguments. ProcessFundTransfer runs a fixed chain of steps: API check, order lookup,
' bank check, exchange rate, balance check, request building, middleware call and XML reply
' parsing. Each failing step sets both outputs and leaves at once, so later steps run only when
' every earlier one passed. The class fields strRequestHeader, strRequest, strResponse, xResponse
' and xData are overwritten on each call. The separator fields must be set before the call because
' they shape the request text.
Imports System.Xml
Imports IntegraIntegrationLib
Partial Public Class clsCoreBankingIntegration

''' <summary>
''' Results come back only through parintIntegrationStatus and parstrErrorMessage. DataOutput may be
''' Nothing, and when given it receives the converted credit amount for modes other than FT.
''' </summary>
Public Sub ProcessFundTransfer(ByVal parstrBatchID As String, ByVal parstrUserName As String, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String, ByVal DataOutput As Dictionary(Of String, String))
        Dim dtTransactionDetails As New DataTable
        Dim intFromAmtRoundOff As Integer
        Dim intToAmtRoundOff As Integer
        Dim lngFromCurrID As Long
        Dim lngToCurrID As Long
        Dim strChargeCode As String
        Dim strChargeAmount As String = String.Empty 'BUG_20110203_043
        Dim intIsChargeApplicable As Integer
        ' Handed to the middleware call and written to the log with the request.
        Dim intRequestID As Integer = 0
        ' Stays 0 when both currencies match, and that 0 is still passed on to the balance
        ' enquiry.
        Dim decExchangeRate As Decimal
        Dim strCustID, strFromAccNo, strToAccNo, strFromCurrID, strToCurrID, strFromAmt, strToAmt As String
        Dim strNarration1, strNarration2, strNarration3, strNarration4 As String
        Dim strTransactionCode, strTransactionRefNo, strTransactionValueDate, strOrderNo As String
        Dim strFundTransferType As String
        Dim xmnHeader As XmlNode

        strCustID = ""
        strFromAccNo = ""
        strToAccNo = ""
        strFromCurrID = ""
        strToCurrID = ""
        strFromAmt = ""
        strToAmt = ""
        strTransactionCode = ""
        strOrderNo = ""
        strTransactionValueDate = ""
        strNarration1 = ""
        strNarration2 = ""
        strNarration3 = ""
        strNarration4 = ""
        strTransactionRefNo = ""
        xmnHeader = Nothing
        decExchangeRate = 0
        lngFromCurrID = 0
        lngToCurrID = 0
        intIsChargeApplicable = 0
        strChargeCode = 0
        strChargeAmount = ""
        strFundTransferType = ""

        ' Logs the entry arguments before any check, so rejected calls are also traced.
        LogRequest("ProcessFundTransfer", 1, enuLogType.Entry, New String() {"parstrBatchID", "parstrUserName", "parintIntegrationStatus", "parstrErrorMessage"}, New Object() {parstrBatchID, parstrUserName, parintIntegrationStatus, parstrErrorMessage})

        If APIAvailable(Me.intIntegrationType, clsIntMiddleware.Interface_Name.FundTransfer) Then

            ' Loads the order of type "TRF" for the batch. Only the first returned row is read
            ' below.
            dtTransactionDetails = GetOrderDetails("TRF", parstrBatchID)

            If Not dtTransactionDetails Is Nothing AndAlso dtTransactionDetails.Rows.Count > 0 Then

                strCustID = dtTransactionDetails.Rows(0)("CustID").ToString()
                strFromAccNo = dtTransactionDetails.Rows(0)("FromAccountNo").ToString()
                strToAccNo = dtTransactionDetails.Rows(0)("ToAccountNo").ToString()
                strFromCurrID = dtTransactionDetails.Rows(0)("FromCurrency").ToString()
                strToCurrID = dtTransactionDetails.Rows(0)("ToCurrency").ToString()
                ' The decimal-place counts arrive as text and are converted implicitly to Integer
                ' for the Math.Round calls.
                intFromAmtRoundOff = dtTransactionDetails.Rows(0)("FromHcCurrencyDecimal").ToString()
                intToAmtRoundOff = dtTransactionDetails.Rows(0)("ToHcCurrencyDecimal").ToString()
                strFromAmt = dtTransactionDetails.Rows(0)("FromAmount").ToString()
                ' Rounds half away from zero and stores the result back as text. For example,
                ' 100.125 with 2 decimals becomes 100.13.
                strFromAmt = Math.Round(Convert.ToDecimal(strFromAmt), intFromAmtRoundOff, MidpointRounding.AwayFromZero)
                strToAmt = dtTransactionDetails.Rows(0)("ToAmount").ToString()
                strToAmt = Math.Round(Convert.ToDecimal(strToAmt), intToAmtRoundOff, MidpointRounding.AwayFromZero)
                strTransactionCode = dtTransactionDetails.Rows(0)("TrxnCode").ToString()
                strOrderNo = dtTransactionDetails.Rows(0)("OrderNo").ToString()
                strTransactionValueDate = dtTransactionDetails.Rows(0)("SettlementDate").ToString()
                strNarration1 = dtTransactionDetails.Rows(0)("Narration1").ToString()
                strNarration2 = dtTransactionDetails.Rows(0)("Narration2").ToString()
                strNarration3 = dtTransactionDetails.Rows(0)("Narration3").ToString()
                strNarration4 = dtTransactionDetails.Rows(0)("Narration4").ToString()
                lngFromCurrID = dtTransactionDetails.Rows(0)("DebitCurrencyCode").ToString()
                lngToCurrID = dtTransactionDetails.Rows(0)("CreditCurrencyCode").ToString()
                intIsChargeApplicable = dtTransactionDetails.Rows(0)("IsChargesApplicable").ToString()
                strChargeCode = dtTransactionDetails.Rows(0)("ChargesIncomeAccount").ToString()
                strChargeAmount = dtTransactionDetails.Rows(0)("ChargesAmount").ToString()
                ' The charge amount is rounded with the debit currency's decimals, not the credit
                ' currency's.
                strChargeAmount = Math.Round(Convert.ToDecimal(strChargeAmount), intFromAmtRoundOff, MidpointRounding.AwayFromZero)
                strFundTransferType = dtTransactionDetails.Rows(0)("ModeofInstruction").ToString()
                LogRequest("ProcessFundTransfer", 2, enuLogType.Information, New String() {"APIAvailable", "intIntegrationType", "clsIntMiddleware.Interface_Name.FundTransfer"}, New Object() {"True", intIntegrationType, clsIntMiddleware.Interface_Name.FundTransfer})

                ' Runs before any rate or balance call, so orders for a bank without core banking
                ' never reach the middleware.
                If Not IsCoreBankingIntegrationEnabledForBank(strFromAccNo) Then
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "Core-Banking not enabled for Debit Bank Account"
                    Exit Sub
                End If

                ' Compares the currency codes as plain strings, so only an exact textual match
                ' skips conversion.
                If strFromCurrID <> strToCurrID Then
                    ' The status and message are passed along, so this call may already write to
                    ' them.
                    decExchangeRate = CurrencyRate(strFromCurrID, strToCurrID, "S", "", "", parstrUserName, parintIntegrationStatus, parstrErrorMessage)

                    ' A rate of zero or below is treated as having no rate.
                    If decExchangeRate <= 0 Then
                        parintIntegrationStatus = enuIntegrationStatus.Failure
                        parstrErrorMessage = "Exchange rate not available in Core-Banking"
                        Exit Sub
                    End If

                    ' Only mode "SW" converts the credit amount, and other modes keep ToAmount
                    ' from the order. For example, 100 at rate 3.75 with 2 decimals becomes
                    ' 375.00.
                    If strFundTransferType = "SW" Then
                        strToAmt = Math.Round((Convert.ToDecimal(strToAmt) * decExchangeRate), intToAmtRoundOff, MidpointRounding.AwayFromZero)
                    End If

                End If
                Dim decFundsBalance As Decimal
                ' Asks for the balance in the transaction currency, using the rate found above,
                ' which is 0 when both currencies match.
                decFundsBalance = BalanceEnquiryInTransactionCurency(strCustID, strFromAccNo, lngFromCurrID, decExchangeRate, parstrUserName, parintIntegrationStatus, parstrErrorMessage)
                ' A balance exactly equal to the rounded debit amount is enough to continue.
                If decFundsBalance < strFromAmt Then
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "In-sufficient fund in account"
                    Exit Sub
                End If

                ' The mode is trimmed and upper-cased before comparing. Dictionary.Add throws if
                ' DataOutput already holds the key NOSTRO_AMOUNT.
                If DataOutput IsNot Nothing AndAlso strFundTransferType.Trim().ToUpper() <> "FT" Then
                    DataOutput.Add("NOSTRO_AMOUNT", strToAmt)
                End If
                'MODIFICATION HISTORY
                '------------------------------------------------------------------------------------
                'ID             DATE             REASON
                'BUG_20120408_001   08-APR-2012     Frame the Request based on the Grid item not transaction table columns
                '------------------------------------------------------------------------------------

                'New code begin

                'Request
                strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)

                ' Each field is written as a tag, the column separator, the value and the row
                ' separator, in the fixed order that follows.
                strRequest = "CustID" & strColumnSeparators & strCustID & strRowSeparators
                strRequest = strRequest & "FromAccountNo" & strColumnSeparators & strFromAccNo & strRowSeparators
                strRequest = strRequest & "ToAccountNo" & strColumnSeparators & strToAccNo & strRowSeparators
                strRequest = strRequest & "FromCurrency" & strColumnSeparators & strFromCurrID & strRowSeparators
                strRequest = strRequest & "ToCurrency" & strColumnSeparators & strToCurrID & strRowSeparators
                strRequest = strRequest & "FromAmount" & strColumnSeparators & strFromAmt & strRowSeparators
                strRequest = strRequest & "ToAmount" & strColumnSeparators & strToAmt & strRowSeparators
                strRequest = strRequest & "TxnCode" & strColumnSeparators & strTransactionCode & strRowSeparators

                strRequest = strRequest & "Orderno" & strColumnSeparators & strOrderNo & strRowSeparators
                strRequest = strRequest & "settlementdate" & strColumnSeparators & strTransactionValueDate & strRowSeparators
                strRequest = strRequest & "Narration1" & strColumnSeparators & strNarration1 & strRowSeparators
                strRequest = strRequest & "Narration2" & strColumnSeparators & strNarration2 & strRowSeparators
                strRequest = strRequest & "Narration3" & strColumnSeparators & strNarration3 & strRowSeparators
                strRequest = strRequest & "Narration4" & strColumnSeparators & strNarration4 & strRowSeparators
                ' The integer flag is turned into text by the concatenation, for example
                ' "IsChargesApplicable|1".
                strRequest = strRequest & "IsChargesApplicable" & strColumnSeparators & intIsChargeApplicable & strRowSeparators
                strRequest = strRequest & "ChargesAmount" & strColumnSeparators & strChargeAmount & strRowSeparators
                ' The last pair has no trailing row separator.
                strRequest = strRequest & "ChargesIncomeAccount" & strColumnSeparators & strChargeCode


                ' Sends the header and body under the FundTransfer interface, and the reply comes
                ' back as raw text.
                strResponse = ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, strRequestHeader, strRequest, clsIntMiddleware.Interface_Name.FundTransfer, intRequestID)


                'New code end

                If Trim(strResponse) = "" Or strResponse.Trim.ToLower = "timeout" Then
                    ' An empty reply, or the word "timeout" in any letter case, counts as no
                    ' reply. The full request and response are logged before leaving.
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "Core Banking - Response Not Received"
                    LogRequest("ProcessFundTransfer", 3, enuLogType.Information, New String() {"parstrUserName", "strRequestHeader", "strRequest", "strResponse", "intRequestID", "parintIntegrationStatus", "parstrErrorMessage"}, New Object() {parstrUserName, strRequestHeader, strRequest, strResponse, intRequestID, parintIntegrationStatus, parstrErrorMessage})
                    Exit Sub
                End If

                ' Logs only the request side once a non-empty reply exists.
                LogRequest("ProcessFundTransfer", 4, enuLogType.Information, New String() {"parstrUserName", "strRequestHeader", "strRequest"}, New Object() {parstrUserName, strRequestHeader, strRequest})
                ' LoadXml throws XmlException on text that is not well-formed XML, and that
                ' exception reaches the caller.
                xResponse.LoadXml(strResponse)
                ' Takes the first child element named Data under the root.
                xData = xResponse.DocumentElement("Data")
                ' The absolute path only matches when the root element is
                ' INT_Response_SetFundTransfer. Any other root, or a missing Status, is reported
                ' as no response.
                xmnHeader = xResponse.SelectSingleNode("/INT_Response_SetFundTransfer/Data/Status")
                If Not xmnHeader Is Nothing Then
                    ' Only the exact status "S" means success. Any other value fails, and the core
                    ' banking ErrorDesc text is appended to the message.
                    If xData.GetElementsByTagName("Status")(0).InnerText <> "S" Then

                        parintIntegrationStatus = enuIntegrationStatus.Failure
                        parstrErrorMessage = "Core Banking - Fund Transfer Message Failed. Message From Core Banking: " & xData.GetElementsByTagName("ErrorDesc")(0).InnerText
                    Else
                        ' The message is set to "Success" so callers always receive a non-empty
                        ' message.
                        parintIntegrationStatus = enuIntegrationStatus.Success
                        parstrErrorMessage = "Success"
                    End If
                Else
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "Core Banking - Response not received"
                End If
            Else
                ' Reached when the lookup returned Nothing or a table with no rows.
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Unable to Proceed CoreBanking.Transaction Details are not available"
            End If
        Else
            ' No lookup or middleware call happens when the interface is unavailable for this
            ' integration type.
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "API not available for Fund Transfer"
        End If
    End Sub

End Class
