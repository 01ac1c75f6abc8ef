' Sends requests to a core banking system through a middleware and turns its XML replies into a
' status and an error message for the caller. Each public method checks that the needed middleware
' interface is available, builds a header with getHeaderString and a delimited body, and sends
' both through ProcessIntegraRequestAndReturnIntegraResponse. It then loads the reply, reads its
' Data element, and treats a Status of "S" as success. The transfer first confirms that core
' banking is enabled for both accounts and that the debit account holds enough funds. Request,
' response and XML state sit in class-level fields, so each call on an instance overwrites what
' the previous call left there.
Option Strict Off
Option Explicit On

Imports IntegraIntegrationLib.clsIntMiddleware
Imports System.Xml
Imports System.Threading

Partial Public Class clsCoreBankingIntegration

#Region "Debit Instruction"
    ''' <summary>
    ''' Every argument is a preformatted string and goes into the body unchanged, so amount and
    ''' date formatting is up to the caller.
    ''' </summary>
    Public Sub DebitInstruction(ByVal parstrCustomerID As String, _
                                ByVal parstrBankAccountNo As String, _
                                ByVal strOrderNo As String, _
                                ByVal strSettlemetDate As String, _
                                ByVal strNarration As String, _
                                ByVal strTxnCode As String, _
                                ByVal parstrTxnCurr As String, _
                                ByVal parstrTxnAmount As String, _
                                ByVal parstrUserName As String, _
                                ByRef parintIntegrationStatus As enuIntegrationStatus, _
                                ByRef parstrErrorMessage As String)
        ' Logs step 1 with the incoming arguments, pairing each label with the value at the
        ' same position.
        LogRequest("DebitInstruction", 1, enuLogType.Parameter_Values, New String() {"parstrCustomerID", "parstrBankAccountNo", "strOrderNo", "strSettlemetDate", "strNarration", "strTxnCode", "parstrTxnCurr", "parstrTxnAmount", "parstrUserName", "parintIntegrationStatus", "parstrErrorMessage"}, New Object() {parstrCustomerID, parstrBankAccountNo, strOrderNo, strSettlemetDate, strNarration, strTxnCode, parstrTxnCurr, parstrTxnAmount, parstrUserName, parintIntegrationStatus, parstrErrorMessage})

        Dim lintRequestID As Integer = 0
        'Type = Dr or Cr
        Dim StrType As String = "Dr"

        ' The debit is sent over the AccountBalanceTransfer interface. If that interface is
        ' unavailable, the debit is Ignored, as the transfer is.
        If APIAvailable(intIntegrationType, IntegraIntegrationLib.clsIntMiddleware.Interface_Name.AccountBalanceTransfer) Then
            LogRequest("DebitInstruction", 2, enuLogType.Condition_Values, New String() {"APIAvailable", "intIntegrationType", "clsIntMiddleware.Interface_Name.AccountBalanceTransfer"}, New Object() {"True", intIntegrationType, IntegraIntegrationLib.clsIntMiddleware.Interface_Name.AccountBalanceTransfer})

            ' The header is rebuilt on every call so that it carries the current user name.
            strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)

            'Request Body
            strRequest = "CustId" & strColumnSeparators & parstrCustomerID & strRowSeparators
            ' For example, CustId 101 and Orderno 55 produce "CustId", column separator,
            ' "101", row separator, "Orderno", column separator, "55", row separator, followed
            ' by the remaining header pairs.
            strRequest = strRequest & "Orderno" & strColumnSeparators & strOrderNo & strRowSeparators
            strRequest = strRequest & "settlementdate" & strColumnSeparators & strSettlemetDate & strRowSeparators
            strRequest = strRequest & "Narration" & strColumnSeparators & strNarration & strRowSeparators
            strRequest = strRequest & "TxnCode" & strColumnSeparators & strTxnCode & strRowSeparators

            '--- Child Rows
            ''---- Below section will add complete row of forline items
            strRequest = strRequest + "<" & "CrDr" & strColumnSeparators
            ' The nested row starts with a literal "<CrDr" and a column separator, then lists
            ' its fields with the child separators instead.
            strRequest = strRequest & "AccountNo" & strChildColumnSeparators & parstrBankAccountNo & strChildRowSeparators
            strRequest = strRequest & "TxnCurr" & strChildColumnSeparators & parstrTxnCurr & strChildRowSeparators
            strRequest = strRequest & "TxnAmount" & strChildColumnSeparators & parstrTxnAmount & strChildRowSeparators
            ' Type is the last child field and takes no trailing separator, which ends the
            ' body.
            strRequest = strRequest & "Type" & strChildColumnSeparators & StrType
            ' lintRequestID goes in as 0 and is logged afterwards with whatever value it then
            ' holds.
            strResponse = ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, strRequestHeader, strRequest, IntegraIntegrationLib.clsIntMiddleware.Interface_Name.AccountBalanceTransfer, lintRequestID)

            ' A blank reply or the text "timeout", in any case and with surrounding spaces
            ' trimmed, counts as no response.
            If Trim(strResponse) = "" Or strResponse.Trim.ToLower = "timeout" Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core Banking - Response Not Received"
                LogRequest("DebitInstruction", 3, enuLogType.Condition_Values, New String() {"parstrUserName", "strRequestHeader", "strRequest", "strResponse", "intRequestID", "parintIntegrationStatus", "parstrErrorMessage"}, New Object() {parstrUserName, strRequestHeader, strRequest, strResponse, lintRequestID, parintIntegrationStatus, parstrErrorMessage})
                Exit Sub
            End If

            ' Step 4 is logged only when a usable reply arrived, before that reply is parsed.
            LogRequest("DebitInstruction", 4, enuLogType.Condition_Values, New String() {"parstrUserName", "strRequestHeader", "strRequest"}, New Object() {parstrUserName, strRequestHeader, strRequest})

            ' A reply that is not well-formed XML makes LoadXml throw, and the exception is
            ' not handled here.
            xResponse.LoadXml(strResponse)
            xData = xResponse.DocumentElement.Item("Data")

            ' Only an exact "S" succeeds. If Status or ErrorDesc is absent, index 0 yields
            ' Nothing and reading InnerText throws.
            If xData.GetElementsByTagName("Status")(0).InnerText <> "S" Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core Banking - Debit Instruction Message Failed. Message From Core Banking: " & xData.GetElementsByTagName("ErrorDesc")(0).InnerText
                Exit Sub
            End If
            parintIntegrationStatus = enuIntegrationStatus.Success
        Else
            parintIntegrationStatus = enuIntegrationStatus.Ignored
            parstrErrorMessage = "API not available for Debit Instruction"
        End If
    End Sub
#End Region
#Region "Account Balance Transfer In Core Banking"
    ''' <summary>
    ''' The asset class, order number and order stage arguments are accepted but not used in the
    ''' body shown.
    ''' </summary>
    Public Sub AccountBalanceTransferInCoreBanking(ByVal parstrAssetClass As String, _
                                                   ByVal parlngOrderNo As Long, _
                                                   ByVal parintOrderStage As enuOrderStage, _
                                                   ByVal parstrCustomerID As String, _
                                                   ByVal parstrDebitBankAccountNo As String, _
                                                   ByVal parstrCreditBankAccountNo As String, _
                                                   ByVal strNarration As String, _
                                                   ByVal pardecDrAmount As Decimal, _
                                                   ByVal parintDrCurrency As Integer, _
                                                   ByVal pardblExchaRate As Decimal, _
                                                   ByVal parstrUserName As String, _
                                                   ByRef parintIntegrationStatus As enuIntegrationStatus, _
                                                   ByRef parstrErrorMessage As String)

        LogRequest("AccountBalanceTransferInCoreBanking", 1, enuLogType.Parameter_Values, New String() {"parstrCustomerID", "parstrDebitBankAccountNo", "parstrCreditBankAccountNo", "strNarration", "pardecDrAmount", "parintDrCurrency", "pardblExchaRate", "parstrUserName", "parintIntegrationStatus", "parstrErrorMessage", "clsIntMiddleware.Interface_Name.AccountBalanceTransfer"}, New Object() {parstrCustomerID, parstrDebitBankAccountNo, parstrCreditBankAccountNo, strNarration, pardecDrAmount, parintDrCurrency, pardblExchaRate, parstrUserName, parintIntegrationStatus, parstrErrorMessage, IntegraIntegrationLib.clsIntMiddleware.Interface_Name.AccountBalanceTransfer})

        ' Unlike the debit, an unavailable API here yields Ignored rather than Success.
        If APIAvailable(intIntegrationType, IntegraIntegrationLib.clsIntMiddleware.Interface_Name.AccountBalanceTransfer) = False Then
            parintIntegrationStatus = enuIntegrationStatus.Ignored
            parstrErrorMessage = "API not available for Account Balance Transfer"
            Exit Sub
        End If

        ' Both accounts are checked, debit first, and the first one not enabled decides the
        ' message.
        If IsCoreBankingIntegrationEnabledForBank(parstrDebitBankAccountNo) = False Then
            parintIntegrationStatus = enuIntegrationStatus.Ignored
            parstrErrorMessage = "Core-Banking not enabled for Debit Bank Account"
            Exit Sub
        End If

        If IsCoreBankingIntegrationEnabledForBank(parstrCreditBankAccountNo) = False Then
            parintIntegrationStatus = enuIntegrationStatus.Ignored
            parstrErrorMessage = "Core-Banking not enabled for Credit Bank Account"
            Exit Sub
        End If


        Dim decAvailableBalance As Decimal
        ' The balance enquiry shares the ByRef status and message, so it can change them
        ' before the funds check runs.
        decAvailableBalance = BalanceEnquiryInTransactionCurency(parstrCustomerID, parstrDebitBankAccountNo, parintDrCurrency, pardblExchaRate, parstrUserName, parintIntegrationStatus, parstrErrorMessage)

        ' The comparison is strict, so a balance equal to the amount passes. For example, a
        ' balance of 500 against a debit of 600 fails with an insufficient-funds message.
        If decAvailableBalance < pardecDrAmount Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "In-sufficient fund in account"
            Exit Sub
        End If

        Dim lintRequestID As Integer = 0
        Dim strReferenceNo As String = String.Empty

        strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)

        ' The builder reports through the shared status. The body that is sent is the
        ' class-level strRequest, which this method never assigns itself, so the body must
        ' already be in that field when the builder returns.
        GetRequestStringForAccountBalanceTransfer(parstrCustomerID, parstrDebitBankAccountNo, parstrCreditBankAccountNo, strNarration, pardecDrAmount, parintDrCurrency, pardblExchaRate, parstrUserName, parintIntegrationStatus, parstrErrorMessage)
        ' When the builder reports anything other than Success, the method returns with the
        ' builder's status and message and sends nothing.
        If parintIntegrationStatus = enuIntegrationStatus.Success Then
            strResponse = ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, strRequestHeader, strRequest, IntegraIntegrationLib.clsIntMiddleware.Interface_Name.AccountBalanceTransfer, lintRequestID)

            ' A blank reply or the text "timeout" counts as no response, as for the debit.
            If Trim(strResponse) = "" Or strResponse.Trim.ToLower = "timeout" Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core Banking - Response Not Received"
                Exit Sub
            End If

            xResponse.LoadXml(strResponse)
            xData = xResponse.DocumentElement.Item("Data")

            ' ErrorDesc is read before Status is tested, so the reply must contain both
            ' elements even when it succeeds.
            strStatus = xData.GetElementsByTagName("Status")(0).InnerText
            strErrorDesc = xData.GetElementsByTagName("ErrorDesc")(0).InnerText

            If strStatus <> "S" Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core Banking - Account Balance Transfer failed. Message From Core Banking: " & strErrorDesc
                Exit Sub

            End If
            parintIntegrationStatus = enuIntegrationStatus.Success
            ' The reference number is read only after a successful status and is kept in a
            ' local variable.
            strReferenceNo = xData.GetElementsByTagName("RefNo")(0).InnerText
        End If
    End Sub

#End Region

#Region "Process Trade Core Banking"
    Public Sub ProcessTradeInCoreBanking(ByVal parstrAssetClass As String, _
                                              ByVal parlngOrderNo As Long, _
                                              ByVal parintOrderStage As enuOrderStage, _
                                              ByVal parstrUserName As String, _
                                              ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String)
        ' All the work is delegated to ProcessTradeInCoreBankingPI with the same arguments,
        ' including the ByRef status and message.
        ProcessTradeInCoreBankingPI(parstrAssetClass, parlngOrderNo, parintOrderStage, parstrUserName, parintIntegrationStatus, parstrErrorMessage)
    End Sub
#End Region

#Region "Get Customer Details"
    ''' <summary>
    ''' On success, parstrResponseXml receives the inner XML of the reply's Data element. When
    ''' the API is unavailable, all three ByRef arguments keep the values the caller passed in.
    ''' </summary>
    Public Sub GetCustomerDetails(ByVal parstrCustomerID As String, _
                                   ByVal parstrUserName As String, _
                                   ByRef parstrResponseXml As String, _
                                   ByRef parintIntegrationStatus As enuIntegrationStatus, _
                                   ByRef parstrErrorMessage As String)

        Dim lintRequestID As Integer
        ' These locals shadow the class-level fields of the same names, so a lookup leaves the
        ' state used by the debit and transfer untouched and uses its own fresh XmlDocument.
        Dim xResponse As New XmlDocument
        Dim strResponse As String
        Dim strRequest As String
        Dim strRequestHeader As String
        Dim xData As XmlElement
        Dim strResponseXml As String

        strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)

        lintRequestID = 0

        LogRequest("GetGetCustomerDetails", 1, enuLogType.Parameter_Values, New String() {"parstrCustomerID", "parstrUserName", "parstrResponseXml", "parintIntegrationStatus", "parstrErrorMessage"}, New Object() {parstrCustomerID, parstrUserName, parstrResponseXml, parintIntegrationStatus, parstrErrorMessage})
        ' The lookup goes over the L3Creatation interface and is logged under the label
        ' "GetGetCustomerDetails".
        If APIAvailable(intIntegrationType, IntegraIntegrationLib.clsIntMiddleware.Interface_Name.L3Creatation) Then

            LogRequest("GetGetCustomerDetails", 2, enuLogType.Condition_Values, New String() {"APIAvailable", "intIntegrationType", "clsIntMiddleware.Interface_Name.L3Creatation"}, New Object() {"True", intIntegrationType, IntegraIntegrationLib.clsIntMiddleware.Interface_Name.L3Creatation})

            strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)

            ' The body is a single pair with no trailing row separator.
            strRequest = "CustID" & strColumnSeparators & parstrCustomerID
            strResponse = ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, strRequestHeader, strRequest, IntegraIntegrationLib.clsIntMiddleware.Interface_Name.L3Creatation, lintRequestID)

            ' This uses the same blank-or-"timeout" rule as the debit instruction.
            If Trim(strResponse) = "" Or strResponse.Trim.ToLower = "timeout" Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core Banking - Response Not Received"

                LogRequest("GetGetCustomerDetails", 3, enuLogType.Condition_Values, New String() {"parstrUserName", "strRequestHeader", "strRequest", "strResponse", "intRequestID", "parintIntegrationStatus", "parstrErrorMessage"}, New Object() {parstrUserName, strRequestHeader, strRequest, strResponse, lintRequestID, parintIntegrationStatus, parstrErrorMessage})
                Exit Sub
            End If

            LogRequest("GetGetCustomerDetails", 4, enuLogType.Condition_Values, New String() {"parstrUserName", "strRequestHeader", "strRequest"}, New Object() {parstrUserName, strRequestHeader, strRequest})


            xResponse.LoadXml(strResponse)
            xData = xResponse.DocumentElement.Item("Data")

            ' Only an exact "S" succeeds; then whatever Data contains is handed back.
            If xData.GetElementsByTagName("Status")(0).InnerText <> "S" Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core Banking - Get Customer Details Message Failed. Message From Core Banking: " & xData.GetElementsByTagName("ErrorDesc")(0).InnerText
                Exit Sub
            End If
            strResponseXml = xData.InnerXml.ToString
            parstrResponseXml = strResponseXml
            parintIntegrationStatus = enuIntegrationStatus.Success
        End If

    End Sub
#End Region

End Class
