' Turns one payment batch into a charge-message request for the core banking system and reports
' the outcome only through two ByRef parameters. ProcessMessageGeneration checks that the
' middleware interface is available and reads the batch's order details. When the debit and credit
' currencies differ, it requires a positive exchange rate and, for mode SW, rescales the paying
' amount. It then flattens the fields into a name/value string using the class's column and row
' separators, sends it with a header built from the user, machine name and IP, and judges the XML
' reply by its Status element. Request, response and parsed XML live in class-level fields, and
' progress is logged at numbered steps 1 to 4.
#Region " Imports "

Imports System.Xml
Imports IntegraIntegrationLib

#End Region

Partial Public Class clsCoreBankingIntegration

#Region "Set Charge Message Generation"

    ''' <summary>
    ''' Status and error text are assigned only on the paths that reach the exchange-rate check or
    ''' the core call; if the interface is unavailable or the batch has no order rows, neither is
    ''' touched, and callers see whatever values they passed in.
    ''' </summary>
    Public Sub ProcessMessageGeneration(ByVal parstrBatchID As String, ByVal parstrUserName As String, _
                                         ByRef parintIntegrationStatus As enuIntegrationStatus, _
                                         ByRef parstrErrorMessage As String)

        Dim dataTable As New DataTable
        Dim intRequestID As Integer
        Dim xResponseNode As XmlNode = Nothing

        ' Starts at 0 before it is handed to the middleware call, and is included in the step 3
        ' log when no reply comes back.
        intRequestID = 0

        ' Step 1 records the arguments as received, before any status has been set.
        LogRequest("ProcessMessageGeneration", 1, enuLogType.FunctionCall, _
                    New String() {"parstrBatchID", "parstrUserName", _
                                    "parintIntegrationStatus", "parstrErrorMessage"}, _
                    New Object() {parstrBatchID, parstrUserName, _
                                                       parintIntegrationStatus, parstrErrorMessage})

        Dim outstrSenderReference As String = ""
        Dim outstrBranch As String = ""
        Dim outstrDebitAcNumber As String = ""
        Dim outstrRmtType As String = ""
        Dim outstrPayingCurrency As String = ""
        Dim outstrPayingAmount As String = ""
        Dim outstrOurChargeCur As String = ""
        Dim outstrOurCharges As String = ""
        Dim outstrOtherBankChargeCur As String = ""
        Dim outstrOtherBankCharges As String = ""
        Dim outstrValueDate As String = ""
        Dim outstrPayBkSwiftCode As String = ""
        Dim outstrCorrBkSwiftCode As String = ""
        Dim outstrBenName As String = ""
        Dim outstrBenAddr1 As String = ""
        Dim outstrBenAddr2 As String = ""
        Dim outstrBenAddr3 As String = ""
        Dim outstrBenAcNum As String = ""
        Dim outstrAcInstSwiftCode As String = ""
        Dim outstrAcInstName As String = ""
        Dim outstrAcInstAddr1 As String = ""
        Dim outstrAcInstAddr2 As String = ""
        Dim outstrAcInstAddr3 As String = ""
        Dim outstrAcInstClrgSys As String = ""
        Dim outstrAcInstClrgCode As String = ""
        Dim outstrThruThirdparty As String = ""
        Dim outstrIntermediaryBkSwiftCode As String = ""
        Dim outstrIntermediaryBkAcNum As String = ""
        Dim outstrIntermediaryBkName As String = ""
        Dim outstrIntermediaryBkAddr1 As String = ""
        Dim outstrIntermediaryBkAddr2 As String = ""
        Dim outstrIntermediaryBkAddr3 As String = ""
        Dim outstrIntermediaryBkClrgSystem As String = ""
        Dim outstrIntermediaryBkClrgCode As String = ""
        Dim outstrCustName As String = ""
        Dim outstrCustNum As String = ""
        Dim outstrCustAddress1 As String = ""
        Dim outstrCustAddress2 As String = ""
        Dim outstrCustAddress3 As String = ""
        Dim outstrSdrToRcrInfo1 As String = ""
        Dim outstrSdrToRcrInfo2 As String = ""
        Dim outstrSdrToRcrInfo3 As String = ""
        Dim outstrSdrToRcrInfo4 As String = ""
        Dim outstrSdrToRcrInfo5 As String = ""
        Dim outstrSdrToRcrInfo6 As String = ""
        Dim outstrPaymentDetails1 As String = ""
        Dim outstrPaymentDetails2 As String = ""
        Dim outstrPaymentDetails3 As String = ""
        Dim outstrPaymentDetails4 As String = ""
        Dim outstrTxnTime As String = ""
        Dim outstrHostId As String = ""
        Dim outstrNonNostroFlag As String = ""
        Dim outstrChrgBenOrOurs As String = ""
        Dim outstrNostroHostRef As String = ""
        Dim outstrAddInfo As String = ""
        Dim outstrPurposeCode As String = ""
        Dim outstrModeOfInstruction As String = ""
        Dim outstrDebitCurrency As String = ""
        Dim outstrCreditCurrency As String = ""
        ' Stays 0 when the two currencies match, in which case no rate is fetched and the amount
        ' is sent unchanged.
        Dim decExchRate As Decimal = 0

        ' Everything below, including the order lookup, runs only if the middleware reports this
        ' interface as available for the configured integration type.
        If APIAvailable( _
        intIntegrationType, clsIntMiddleware.Interface_Name.ChargeMessageGeneration) = True Then

            LogRequest("ProcessMessageGeneration", 2, enuLogType.Normal, _
                        New String() {"APIAvailable", "intIntegrationType", _
                        "clsIntMiddleware.Interface_Name.ChargeMessageGeneration"}, _
                        New Object() {"True", intIntegrationType, _
                        clsIntMiddleware.Interface_Name.ChargeMessageGeneration})

            ' The batch ID must convert to Long; a non-numeric value throws InvalidCastException
            ' here, before anything is sent to the core system.
            dataTable = GetOrderDetails("MSGGEN", CLng(parstrBatchID))

            ' A null table and an empty table both skip all remaining work, leaving the status
            ' parameters unassigned.
            If Not dataTable Is Nothing Then
                If dataTable.Rows.Count > 0 Then

                    ' The header is built once per call from the user and the machine identity,
                    ' and is sent alongside the body.
                    strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)

                    ' Only the first row is read, and any further rows are ignored; DBNull columns
                    ' become empty strings through ToString, so missing values are sent as empty
                    ' fields rather than failing.
                    outstrSenderReference = dataTable.Rows(0).Item("SenderReference").ToString
                    ' Branch is never taken from the order details and always goes out empty.
                    outstrBranch = ""
                    outstrDebitAcNumber = dataTable.Rows(0).Item("DebitAcNumber").ToString
                    outstrRmtType = dataTable.Rows(0).Item("RmtType").ToString
                    outstrPayingCurrency = dataTable.Rows(0).Item("PayingCurrency").ToString
                    outstrPayingAmount = dataTable.Rows(0).Item("PayingAmount").ToString
                    outstrOurChargeCur = dataTable.Rows(0).Item("OurChargeCur").ToString
                    outstrOurCharges = dataTable.Rows(0).Item("OurCharges").ToString
                    outstrOtherBankChargeCur = dataTable.Rows(0).Item("OtherBankChargeCur").ToString
                    outstrOtherBankCharges = dataTable.Rows(0).Item("OtherBankCharges").ToString
                    outstrValueDate = dataTable.Rows(0).Item("ValueDate").ToString
                    outstrPayBkSwiftCode = dataTable.Rows(0).Item("PayBkSwiftCode").ToString
                    outstrCorrBkSwiftCode = dataTable.Rows(0).Item("CorrBkSwiftCode").ToString
                    outstrBenName = dataTable.Rows(0).Item("BenName").ToString
                    outstrBenAddr1 = dataTable.Rows(0).Item("BenAddr1").ToString
                    outstrBenAddr2 = dataTable.Rows(0).Item("BenAddr2").ToString
                    outstrBenAddr3 = dataTable.Rows(0).Item("BenAddr3").ToString
                    outstrBenAcNum = dataTable.Rows(0).Item("BenAcNum").ToString
                    outstrAcInstSwiftCode = dataTable.Rows(0).Item("AcInstSwiftCode").ToString
                    outstrAcInstName = dataTable.Rows(0).Item("AcInstName").ToString
                    outstrAcInstAddr1 = dataTable.Rows(0).Item("AcInstAddr1").ToString
                    outstrAcInstAddr2 = dataTable.Rows(0).Item("AcInstAddr2").ToString
                    outstrAcInstAddr3 = dataTable.Rows(0).Item("AcInstAddr3").ToString
                    outstrAcInstClrgSys = dataTable.Rows(0).Item("AcInstClrgSys").ToString
                    outstrAcInstClrgCode = dataTable.Rows(0).Item("AcInstClrgCode").ToString
                    outstrThruThirdparty = dataTable.Rows(0).Item("ThruThirdparty").ToString
                    outstrIntermediaryBkSwiftCode = dataTable.Rows(0).Item("IntermediaryBkSwiftCode").ToString
                    outstrIntermediaryBkAcNum = dataTable.Rows(0).Item("IntermediaryBkAcNum").ToString
                    outstrIntermediaryBkName = dataTable.Rows(0).Item("IntermediaryBkName").ToString
                    outstrIntermediaryBkAddr1 = dataTable.Rows(0).Item("IntermediaryBkAddr1").ToString
                    outstrIntermediaryBkAddr2 = dataTable.Rows(0).Item("IntermediaryBkAddr2").ToString
                    outstrIntermediaryBkAddr3 = dataTable.Rows(0).Item("IntermediaryBkAddr3").ToString
                    outstrIntermediaryBkClrgSystem = dataTable.Rows(0).Item("IntermediaryBkClrgSystem").ToString
                    outstrIntermediaryBkClrgCode = dataTable.Rows(0).Item("IntermediaryBkClrgCode").ToString
                    outstrCustName = dataTable.Rows(0).Item("CustName").ToString
                    outstrCustNum = dataTable.Rows(0).Item("CustNum").ToString
                    outstrCustAddress1 = dataTable.Rows(0).Item("CustAddress1").ToString
                    outstrCustAddress2 = dataTable.Rows(0).Item("CustAddress2").ToString
                    outstrCustAddress3 = dataTable.Rows(0).Item("CustAddress3").ToString
                    outstrSdrToRcrInfo1 = dataTable.Rows(0).Item("SdrToRcrInfo1").ToString
                    outstrSdrToRcrInfo2 = dataTable.Rows(0).Item("SdrToRcrInfo2").ToString
                    outstrSdrToRcrInfo3 = dataTable.Rows(0).Item("SdrToRcrInfo3").ToString
                    outstrSdrToRcrInfo4 = dataTable.Rows(0).Item("SdrToRcrInfo4").ToString
                    outstrSdrToRcrInfo5 = dataTable.Rows(0).Item("SdrToRcrInfo5").ToString
                    outstrSdrToRcrInfo6 = dataTable.Rows(0).Item("SdrToRcrInfo6").ToString
                    outstrPaymentDetails1 = dataTable.Rows(0).Item("PaymentDetails1").ToString
                    outstrPaymentDetails2 = dataTable.Rows(0).Item("PaymentDetails2").ToString
                    outstrPaymentDetails3 = dataTable.Rows(0).Item("PaymentDetails3").ToString
                    outstrPaymentDetails4 = dataTable.Rows(0).Item("PaymentDetails4").ToString
                    outstrTxnTime = dataTable.Rows(0).Item("TxnTime").ToString
                    outstrHostId = dataTable.Rows(0).Item("HostId").ToString
                    outstrNonNostroFlag = dataTable.Rows(0).Item("NonNostroFlag").ToString
                    outstrChrgBenOrOurs = dataTable.Rows(0).Item("ChrgBenOrOurs").ToString
                    outstrNostroHostRef = dataTable.Rows(0).Item("NostroHostRef").ToString
                    outstrAddInfo = dataTable.Rows(0).Item("AddInfo").ToString
                    outstrPurposeCode = dataTable.Rows(0).Item("PurposeCode").ToString
                    outstrModeOfInstruction = dataTable.Rows(0).Item("ModeOfInstruction").ToString
                    outstrDebitCurrency = dataTable.Rows(0).Item("DebitCurrency").ToString
                    outstrCreditCurrency = dataTable.Rows(0).Item("CreditCurrency").ToString


                    If outstrDebitCurrency <> outstrCreditCurrency Then
                        ' Asks the core system for the rate between the debit and credit
                        ' currencies; the status and error parameters are passed along, but any
                        ' failure is decided by the rate value checked below.
                        decExchRate = CurrencyRate(outstrDebitCurrency, outstrCreditCurrency, "S", _
                        "", "", parstrUserName, parintIntegrationStatus, parstrErrorMessage)

                        ' A zero or negative rate ends the call as a failure before any request
                        ' text is built or sent; this early return is not logged.
                        If decExchRate <= 0 Then
                            parintIntegrationStatus = enuIntegrationStatus.Failure
                            parstrErrorMessage = "Exchange rate not available in Core-Banking"
                            Return
                        Else
                            ' Only SW instructions have their amount converted; other modes still
                            ' need a positive rate to proceed, but send the amount as read.
                            If outstrModeOfInstruction = "SW" Then
                                ' The amount must parse as a decimal or Convert.ToDecimal throws.
                                ' Example: 10 times a rate of 0.12345 gives 1.2345, which
                                ' AwayFromZero rounds to 1.235, whereas default banker's rounding
                                ' would give 1.234. ToString uses the current culture's decimal
                                ' separator.
                                outstrPayingAmount = Math.Round(Convert.ToDecimal(outstrPayingAmount) * decExchRate, 3, MidpointRounding.AwayFromZero).ToString
                            End If
                        End If
                    End If

                    ' Each pair is name, column separator, value, row separator. With "=" and ";"
                    ' as separators, the text would start
                    ' "SenderReference=ABC;Branch=;DebitAcNumber=...".
                    strRequest += "SenderReference" & strColumnSeparators & outstrSenderReference & strRowSeparators
                    strRequest += "Branch" & strColumnSeparators & outstrBranch & strRowSeparators
                    strRequest += "DebitAcNumber" & strColumnSeparators & outstrDebitAcNumber & strRowSeparators
                    strRequest += "RmtType" & strColumnSeparators & outstrRmtType & strRowSeparators
                    strRequest += "PayingCurrency" & strColumnSeparators & outstrPayingCurrency & strRowSeparators
                    strRequest += "PayingAmount" & strColumnSeparators & outstrPayingAmount & strRowSeparators
                    strRequest += "OurChargeCur" & strColumnSeparators & outstrOurChargeCur & strRowSeparators
                    strRequest += "OurCharges" & strColumnSeparators & outstrOurCharges & strRowSeparators
                    strRequest += "OtherBankChargeCur" & strColumnSeparators & outstrOtherBankChargeCur & strRowSeparators
                    strRequest += "OtherBankCharges" & strColumnSeparators & outstrOtherBankCharges & strRowSeparators
                    strRequest += "ValueDate" & strColumnSeparators & outstrValueDate & strRowSeparators
                    strRequest += "PayBkSwiftCode" & strColumnSeparators & outstrPayBkSwiftCode & strRowSeparators
                    strRequest += "CorrBkSwiftCode" & strColumnSeparators & outstrCorrBkSwiftCode & strRowSeparators
                    strRequest += "BenName" & strColumnSeparators & outstrBenName & strRowSeparators
                    strRequest += "BenAddr1" & strColumnSeparators & outstrBenAddr1 & strRowSeparators
                    strRequest += "BenAddr2" & strColumnSeparators & outstrBenAddr2 & strRowSeparators
                    strRequest += "BenAddr3" & strColumnSeparators & outstrBenAddr3 & strRowSeparators
                    strRequest += "BenAcNum" & strColumnSeparators & outstrBenAcNum & strRowSeparators
                    strRequest += "AcInstSwiftCode" & strColumnSeparators & outstrAcInstSwiftCode & strRowSeparators
                    strRequest += "AcInstName" & strColumnSeparators & outstrAcInstName & strRowSeparators
                    strRequest += "AcInstAddr1" & strColumnSeparators & outstrAcInstAddr1 & strRowSeparators
                    strRequest += "AcInstAddr2" & strColumnSeparators & outstrAcInstAddr2 & strRowSeparators
                    strRequest += "AcInstAddr3" & strColumnSeparators & outstrAcInstAddr3 & strRowSeparators
                    strRequest += "AcInstClrgSys" & strColumnSeparators & outstrAcInstClrgSys & strRowSeparators
                    strRequest += "AcInstClrgCode" & strColumnSeparators & outstrAcInstClrgCode & strRowSeparators
                    strRequest += "ThruThirdparty" & strColumnSeparators & outstrThruThirdparty & strRowSeparators
                    strRequest += "IntermediaryBkSwiftCode" & strColumnSeparators & outstrIntermediaryBkSwiftCode & strRowSeparators
                    strRequest += "IntermediaryBkAcNum" & strColumnSeparators & outstrIntermediaryBkAcNum & strRowSeparators
                    strRequest += "IntermediaryBkName" & strColumnSeparators & outstrIntermediaryBkName & strRowSeparators
                    strRequest += "IntermediaryBkAddr1" & strColumnSeparators & outstrIntermediaryBkAddr1 & strRowSeparators
                    strRequest += "IntermediaryBkAddr2" & strColumnSeparators & outstrIntermediaryBkAddr2 & strRowSeparators
                    strRequest += "IntermediaryBkAddr3" & strColumnSeparators & outstrIntermediaryBkAddr3 & strRowSeparators
                    strRequest += "IntermediaryBkClrgSystem" & strColumnSeparators & outstrIntermediaryBkClrgSystem & strRowSeparators
                    strRequest += "IntermediaryBkClrgCode" & strColumnSeparators & outstrIntermediaryBkClrgCode & strRowSeparators
                    strRequest += "CustName" & strColumnSeparators & outstrCustName & strRowSeparators
                    strRequest += "CustNum" & strColumnSeparators & outstrCustNum & strRowSeparators
                    strRequest += "CustAddress1" & strColumnSeparators & outstrCustAddress1 & strRowSeparators
                    strRequest += "CustAddress2" & strColumnSeparators & outstrCustAddress2 & strRowSeparators
                    strRequest += "CustAddress3" & strColumnSeparators & outstrCustAddress3 & strRowSeparators
                    strRequest += "SdrToRcrInfo1" & strColumnSeparators & outstrSdrToRcrInfo1 & strRowSeparators
                    strRequest += "SdrToRcrInfo2" & strColumnSeparators & outstrSdrToRcrInfo2 & strRowSeparators
                    strRequest += "SdrToRcrInfo3" & strColumnSeparators & outstrSdrToRcrInfo3 & strRowSeparators
                    strRequest += "SdrToRcrInfo4" & strColumnSeparators & outstrSdrToRcrInfo4 & strRowSeparators
                    strRequest += "SdrToRcrInfo5" & strColumnSeparators & outstrSdrToRcrInfo5 & strRowSeparators
                    strRequest += "SdrToRcrInfo6" & strColumnSeparators & outstrSdrToRcrInfo6 & strRowSeparators
                    strRequest += "PaymentDetails1" & strColumnSeparators & outstrPaymentDetails1 & strRowSeparators
                    strRequest += "PaymentDetails2" & strColumnSeparators & outstrPaymentDetails2 & strRowSeparators
                    strRequest += "PaymentDetails3" & strColumnSeparators & outstrPaymentDetails3 & strRowSeparators
                    strRequest += "PaymentDetails4" & strColumnSeparators & outstrPaymentDetails4 & strRowSeparators
                    strRequest += "TxnTime" & strColumnSeparators & outstrTxnTime & strRowSeparators
                    strRequest += "HostId" & strColumnSeparators & outstrHostId & strRowSeparators
                    strRequest += "NonNostroFlag" & strColumnSeparators & outstrNonNostroFlag & strRowSeparators
                    strRequest += "ChrgBenOrOurs" & strColumnSeparators & outstrChrgBenOrOurs & strRowSeparators
                    strRequest += "NostroHostRef" & strColumnSeparators & outstrNostroHostRef & strRowSeparators
                    strRequest += "AddInfo" & strColumnSeparators & outstrAddInfo & strRowSeparators
                    ' The final pair has no trailing row separator, so the text ends directly with
                    ' the purpose code value.
                    strRequest += "PurposeCode" & strColumnSeparators & outstrPurposeCode

                    ' Sends header and body to the charge-message interface and returns the raw
                    ' reply as a string.
                    strResponse = _
                    ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, _
                    strRequestHeader, strRequest, clsIntMiddleware.Interface_Name.ChargeMessageGeneration, intRequestID)

                    ' A blank or whitespace-only reply, or the word timeout in any letter case, is
                    ' treated as no response: the call fails and step 3 logs the full request and
                    ' reply.
                    If Trim(strResponse) = "" Or strResponse.Trim().ToLower() = "timeout" Then
                        parintIntegrationStatus = enuIntegrationStatus.Failure
                        parstrErrorMessage = "Core Banking - Response Not Received"

                        LogRequest("ProcessMessageGeneration", 3, enuLogType.Normal, _
                                    New String() {"parstrUserName", "strRequestHeader", _
                                                  "strRequest", "strResponse", "intRequestID", _
                                                  "parintIntegrationStatus", "parstrErrorMessage"}, _
                                    New Object() {parstrUserName, strRequestHeader, _
                                                  strRequest, strResponse, intRequestID, _
                                                  parintIntegrationStatus, parstrErrorMessage})

                        ' Leaves before LoadXml, so a timeout text is never parsed as XML.
                        Exit Sub

                    End If

                    ' Step 4 is logged only once a usable reply has arrived, and records the
                    ' request but not the response.
                    LogRequest("ProcessMessageGeneration", 4, enuLogType.Normal, _
                                New String() {"parstrUserName", "strRequestHeader", "strRequest"}, _
                                New Object() {parstrUserName, strRequestHeader, strRequest})


                    ' A reply that is not well-formed XML makes LoadXml throw XmlException, which
                    ' this method does not catch.
                    xResponse.LoadXml(strResponse)

                    ' Item("Data") returns the first child element of the root named Data, or
                    ' Nothing if there is none.
                    xData = xResponse.DocumentElement.Item("Data")
                    ' This path matches only when the root element is
                    ' INT_Response_SetChargeMessageGeneration; any other root name or a missing
                    ' Status gives Nothing and falls to the failure branch below.
                    xResponseNode = xResponse.SelectSingleNode("/INT_Response_SetChargeMessageGeneration/Data/Status")
                    If Not xResponseNode Is Nothing Then
                        ' Success needs the first Status under Data to be exactly "S", compared
                        ' case-sensitively, so "s" or "F" fails. The failure message then carries
                        ' the text of the first ErrorDesc element.
                        If xData.GetElementsByTagName("Status").Item(0).InnerText <> "S" Then
                            parintIntegrationStatus = enuIntegrationStatus.Failure
                            parstrErrorMessage = "Core Banking - Message Generation Failed. Message From Core Banking: " & xData.GetElementsByTagName("ErrorDesc").Item(0).InnerText
                            Exit Sub
                        Else
                            parintIntegrationStatus = enuIntegrationStatus.Success
                            parstrErrorMessage = "Success"
                            Exit Sub
                        End If
                    Else
                        ' A reply that parses but lacks the expected Status node is reported as a
                        ' failure, in the same way as a reply that never arrived.
                        parintIntegrationStatus = enuIntegrationStatus.Failure
                        parstrErrorMessage = "Core Banking - Response not received"

                    End If

                End If

            End If

        End If
    End Sub

#End Region

End Class
