' Reads a bank account's free balance and currency, fetches an exchange rate, logs order
' authorisation status and stores fund-block references on orders. GetBankBalance and
' GetCurrencyRate build a key/value request from the separator fields and pass it, with a header,
' to ProcessIntegraRequestAndReturnIntegraResponse. That method submits the request through
' clsIntMiddleware and returns the response text, which the caller loads into xResponse and xData.
' The request, response, SQL and XML fields are overwritten on every call, so calls on one
' instance must not overlap. xResponse and objDataAccess are not assigned here and must be set
' before any method runs.
Option Strict Off
Option Explicit On
Imports System.Xml
Imports System.IO
Imports IntegraIntegrationLib

Partial Public Class clsCoreBankingIntegration

#Region " Private Methods"

    ''' <summary>
    ''' A new middleware object is created for each call. The request ID comes back through
    ''' parintRequestID, and 0 means no request was registered, so an empty string is returned;
    ''' callers treat that as "Response Not Received". Log codes 34 and 35 tell the two outcomes
    ''' apart.
    ''' </summary>
    Private Function ProcessIntegraRequestAndReturnIntegraResponse(ByVal parstrUserName As String, ByVal parstrRequestHeader As String, ByVal parstrRequest As String, ByVal parintInterfaceName As clsIntMiddleware.Interface_Name, ByRef parintRequestID As Integer) As String

        Dim objIntMiddleware As clsIntMiddleware

        objIntMiddleware = New clsIntMiddleware(strConnString)

        parintRequestID = objIntMiddleware.ProcessIntgReq(Me.intIntegrationType, parstrUserName, Me.strMachineName, parstrRequestHeader, parstrRequest, parintInterfaceName)

        If parintRequestID = 0 Then
            strResponse = ""
            LogRequest("ProcessIntegraRequestAndReturnIntegraResponse", 34, enuLogType.Information, New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", "blIsExchangeBasedOrder", "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, New Object() {"MF", "", "", "", True, parstrUserName, "", "", ""})
        Else
            ' The response is fetched only when a nonzero request ID shows the request was
            ' registered.
            strResponse = objIntMiddleware.GetRequestResponse(1)
            LogRequest("ProcessIntegraRequestAndReturnIntegraResponse", 35, enuLogType.Information, New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", "blIsExchangeBasedOrder", "parstrUserName", "parintOrderStage", "parintIntegrationStatus", "parstrErrorMessage"}, New Object() {"MF", "", "", "", True, parstrUserName, "", "", ""})

        End If

        Return strResponse

    End Function


    ''' <summary>
    ''' Results come back only through the ByRef parameters. The middleware is used when the
    ''' AccountBalance API is available and the bank is enabled; otherwise a stored procedure is
    ''' used. On an early failure exit, the balance and currency code keep their incoming values and
    ''' only the status and message are set.
    ''' </summary>
    Private Sub GetBankBalance(ByVal parstrCustomerID As String, ByVal parstrBankAccountNo As String, ByVal parstrUserName As String, ByRef pardecBankBalance As Decimal, ByRef parintAccountCurrencyCode As Integer, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String)

        Dim intRequestID As Integer
        Dim strCurrency As String
        Dim dsTemp As DataSet
        Dim dtblTemp As DataTable

        LogRequest("GetBankBalance", 1, enuLogType.Debug, New String() {"parstrCustomerID", "parstrBankAccountNo", "parstrUserName", "pardecBankBalance", "parintAccountCurrencyCode", "parintIntegrationStatus", "parstrErrorMessage"}, New Object() {parstrCustomerID, parstrBankAccountNo, parstrUserName, pardecBankBalance, parintAccountCurrencyCode, parintIntegrationStatus, parstrErrorMessage})

        strCurrency = String.Empty
        intRequestID = 0

        ' VB's And evaluates both sides, so the bank check runs even when the API is unavailable.
        ' Hyphens become dots for that check, so "12-345" is tested as "12.345".
        If (APIAvailable(Me.intIntegrationType, clsIntMiddleware.Interface_Name.AccountBalance) And IsCoreBankingIntegrationEnabledForBank(Replace(parstrBankAccountNo, "-", "."))) Then

            LogRequest("GetBankBalance", 2, enuLogType.Information, New String() {"APIAvailable", "intIntegrationType", "clsIntMiddleware.Interface_Name.AccountBalance"}, New Object() {"True", intIntegrationType, clsIntMiddleware.Interface_Name.AccountBalance})

            strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)

            ' For customer 77 and account 12-345, the request is CustId, column separator, 77, row
            ' separator, AccountNo, column separator, 12-345.
            strRequest = "CustId" & strColumnSeparators & parstrCustomerID & strRowSeparators
            strRequest = strRequest & "AccountNo" & strColumnSeparators & parstrBankAccountNo

            strResponse = ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, strRequestHeader, strRequest, clsIntMiddleware.Interface_Name.AccountBalance, intRequestID)

            ' A blank response, or "timeout" in any case with surrounding spaces, is treated as no
            ' reply.
            If (Trim(strResponse) = "" Or strResponse.Trim.ToLower = "timeout") Then

                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core Banking - Response Not Received"

                LogRequest("GetBankBalance", 3, enuLogType.Information, New String() {"parstrUserName", "strRequestHeader", "strRequest", "strResponse", "intRequestID", "parintIntegrationStatus", "parstrErrorMessage"}, New Object() {parstrUserName, strRequestHeader, strRequest, strResponse, intRequestID, parintIntegrationStatus, parstrErrorMessage})

                Exit Sub

            End If

            LogRequest("GetBankBalance", 4, enuLogType.Information, New String() {"parstrUserName", "strRequestHeader", "strRequest"}, New Object() {parstrUserName, strRequestHeader, strRequest})

            ' LoadXml throws on text that is not XML, and xData is Nothing when the root has no
            ' Data child.
            xResponse.LoadXml(strResponse)
            xData = xResponse.DocumentElement.Item("Data")

            If Me.intIntegrationType = 10 Then

                ' For this integration type, the response is written to AccountBalance.XML in the
                ' CoreBankingLog folder and read back into a DataSet. The balance comes from the
                ' "balance" column of the first row of the first table. strCurrency stays empty,
                ' so the currency falls back to Hdr_CommonBank.
                File.WriteAllText(System.Configuration.ConfigurationSettings.AppSettings("CoreBankingLog") & "/AccountBalance.XML", strResponse)
                dsTemp = New DataSet
                dsTemp.ReadXml(System.Configuration.ConfigurationSettings.AppSettings("CoreBankingLog") & "/AccountBalance.XML")

                pardecBankBalance = dsTemp.Tables(0).Rows(0).Item("balance")

            Else

                ' Only a Status of exactly "S" counts as success; anything else reports the core
                ' banking ErrorDesc text.
                If (xData.GetElementsByTagName("Status")(0).InnerText <> "S") Then

                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "Core Banking - Get Account Balance Message Failed. Message From Core Banking: " & xData.GetElementsByTagName("ErrorDesc")(0).InnerText

                    Exit Sub

                Else

                    ' Even with Status "S", an account whose AccountUsable is not "Y" is reported
                    ' as closed.
                    If (xData.GetElementsByTagName("AccountUsable")(0).InnerText <> "Y") Then

                        parintIntegrationStatus = enuIntegrationStatus.Failure
                        parstrErrorMessage = "Core Banking - Account Closed"

                        Exit Sub

                    End If

                    ' CDec throws if FreeBalance is not numeric under the current culture.
                    pardecBankBalance = CDec(xData.GetElementsByTagName("FreeBalance")(0).InnerText)
                    strCurrency = xData.GetElementsByTagName("Currency")(0).InnerText

                End If

            End If

        Else

            ' Fallback path: single quotes in the account number are doubled so the value stays
            ' inside one SQL string literal.
            strSQLQuery = "Exec [dbo].[uspGetBalanceFromIntegra]  @BankAccountNo = '" & Replace(parstrBankAccountNo, "'", "''") & "'"
            dtblTemp = objDataAccess.GetTableBySQLQuery(strSQLQuery)

            ' With no rows, the balance is left unchanged and strCurrency stays empty.
            If (dtblTemp.Rows.Count > 0) Then

                pardecBankBalance = dtblTemp.Rows(0).Item("BalanceAmount")
                strCurrency = dtblTemp.Rows(0).Item("CurrencyCode")

            End If

        End If

        ' A currency short name from either source is mapped to its numeric CurrencyCode. Without
        ' one, the code stored for the bank account in Hdr_CommonBank is used.
        If (Trim(strCurrency) <> "") Then

            strSQLQuery = "Select CurrencyCode From Hdr_Currency Where ShortName = '" & Replace(strCurrency, "'", "''") & "'"
            parintAccountCurrencyCode = objDataAccess.ExecuteScalar(strSQLQuery)

        Else

            strSQLQuery = "Select CurrencyCode From Hdr_CommonBank Where BankAccountNo = '" & Replace(parstrBankAccountNo, "'", "''") & "'"
            parintAccountCurrencyCode = objDataAccess.ExecuteScalar(strSQLQuery)

        End If

        ' Reached on every path that did not exit early, including a fallback that returned no
        ' rows.
        parintIntegrationStatus = enuIntegrationStatus.Success

    End Sub

    ''' <summary>
    ''' Same request and response pattern as GetBankBalance, using the FXRate interface. When that
    ''' API is unavailable nothing is assigned, so the rate, status and message keep the caller's
    ''' values. Param1 and Param2 are sent as given.
    ''' </summary>
    Private Sub GetCurrencyRate(ByVal parstrFromCurrency As String, ByVal parstrTocurrency As String, ByVal parStrTranType As String, ByVal parstrParam1 As String, ByVal parstrParam2 As String, ByVal parstrUserName As String, ByRef pardecExchangeRate As Decimal, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String)
        Dim intRequestID As Integer
        Dim xResponseNode As XmlNode

        LogRequest("GetCurrencyRate", 1, enuLogType.Debug, New String() {"parstrFromCurrency", "parstrTocurrency", "parstrUserName", "pardecBankBalance", "parintAccountCurrencyCode", "parintIntegrationStatus", "parstrErrorMessage"}, New Object() {parstrFromCurrency, parstrTocurrency, parstrUserName, parintIntegrationStatus, parstrErrorMessage})

        intRequestID = 0
        xResponseNode = Nothing

        If (APIAvailable(Me.intIntegrationType, clsIntMiddleware.Interface_Name.FXRate)) Then

            LogRequest("GetCurrencyRate", 2, enuLogType.Information, New String() {"APIAvailable", "intIntegrationType", "clsIntMiddleware.Interface_Name.AccountBalance"}, New Object() {"True", intIntegrationType, clsIntMiddleware.Interface_Name.FXRate})

            strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)

            strRequest = "FromCurrency" & strColumnSeparators & parstrFromCurrency & strRowSeparators
            strRequest = strRequest & "ToCurrency" & strColumnSeparators & parstrTocurrency & strRowSeparators
            strRequest = strRequest & "TransactionType" & strColumnSeparators & parStrTranType & strRowSeparators
            strRequest = strRequest & "Param1" & strColumnSeparators & parstrParam1 & strRowSeparators
            strRequest = strRequest & "Param2" & strColumnSeparators & parstrParam2

            strResponse = ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, strRequestHeader, strRequest, clsIntMiddleware.Interface_Name.FXRate, intRequestID)

            If (Trim(strResponse) = "" Or strResponse.Trim.ToLower = "timeout") Then

                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core Banking - Response Not Received"

                LogRequest("GetCurrencyRate", 3, enuLogType.Information, New String() {"parstrUserName", "strRequestHeader", "strRequest", "strResponse", "intRequestID", "parintIntegrationStatus", "parstrErrorMessage"}, New Object() {parstrUserName, strRequestHeader, strRequest, strResponse, intRequestID, parintIntegrationStatus, parstrErrorMessage})

                Exit Sub

            End If

            LogRequest("GetCurrencyRate", 4, enuLogType.Information, New String() {"parstrUserName", "strRequestHeader", "strRequest"}, New Object() {parstrUserName, strRequestHeader, strRequest})

            xResponse.LoadXml(strResponse)
            xData = xResponse.DocumentElement.Item("Data")

            ' The absolute path requires the root to be INT_Response_GetCurrencyRate; a missing
            ' Status node is reported as no response.
            xResponseNode = xResponse.SelectSingleNode("/INT_Response_GetCurrencyRate/Data/Status")

            If (Not xResponseNode Is Nothing) Then

                If (xData.GetElementsByTagName("Status").Item(0).InnerText <> "S") Then

                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = xData.GetElementsByTagName("ErrorDesc").Item(0).InnerText

                    ' Assigning Nothing to a Decimal sets the rate to 0.
                    pardecExchangeRate = Nothing

                    Exit Sub

                Else

                    parintIntegrationStatus = enuIntegrationStatus.Success
                    pardecExchangeRate = CDec(xData.GetElementsByTagName("Rate").Item(0).InnerText)

                End If

            Else

                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core Banking - Response not received"

            End If

        End If

    End Sub

    ''' <summary>
    ''' Passes the order's authorisation result to usp_UpdateOrderAuthStatusLog. Text values have
    ''' quotes doubled, and the order number and auth type are written as numbers.
    ''' </summary>
    Private Sub UpdateAuthStatusLog(ByVal fsAsset As String, ByVal fiAuthTypeID As Integer, ByVal fiOrderNo As Long, ByVal fsAuthStatus As String, ByVal fsAuthorizedBy As String, ByVal fsAuthRemarks As String)

        strSQLQuery = "Exec [dbo].[usp_UpdateOrderAuthStatusLog] @AssetClass = '" & Replace(fsAsset, "'", "''") & "', @OrderNo = " & fiOrderNo & ",  @AuthTypeID = " & fiAuthTypeID & ", @AuthStatus = '" & Replace(fsAuthStatus, "'", "''") & "', @AuthorizedBy = '" & Replace(fsAuthorizedBy, "'", "''") & "', @AuthRemarks = '" & Replace(fsAuthRemarks, "'", "''") & "'"

        objDataAccess.ExecuteNonQuery(strSQLQuery)

    End Sub

    ''' <summary>
    ''' The asset class picks the table. DB and MA store the reference in OMTPOCSeqNo, while MF, EQ
    ''' and TRE use FundBlockRefNo. TRE matches Dtl_Bill on subtranno instead of OrderNo.
    ''' </summary>
    Private Sub UpdateBlockRefNoInMWI(ByVal parstrAssetClass As String, ByVal parlngOrderNo As Long, ByVal parstrBlockRefNo As String, ByVal pardecAmountBlocked As Decimal)

        If parstrAssetClass = "DB" Then
            strSQLQuery = "Update [dbo].[Hdr_BondGSecOrder]  Set [OMTPOCSeqNo] = '" & Replace(parstrBlockRefNo, "'", "''") & "',  [AmountBlocked] = " & pardecAmountBlocked & "  Where [OrderNo] = " & parlngOrderNo
        ElseIf parstrAssetClass = "MF" Then
            strSQLQuery = "Update [dbo].[Hdr_MFOrder]  Set [FundBlockRefNo] = '" & Replace(parstrBlockRefNo, "'", "''") & "',  [AmountBlocked] = " & pardecAmountBlocked & "  Where [OrderNo] = " & parlngOrderNo
        ElseIf parstrAssetClass = "MA" Then
            strSQLQuery = "Update [dbo].[Hdr_OtherOrder]  Set [OMTPOCSeqNo] = '" & Replace(parstrBlockRefNo, "'", "''") & "',  [AmountBlocked] = " & pardecAmountBlocked & "  Where [OrderNo] = " & parlngOrderNo
        ElseIf parstrAssetClass = "EQ" Then
            strSQLQuery = "Update [dbo].[Hdr_equityOrder]  Set [FundBlockRefNo] = '" & Replace(parstrBlockRefNo, "'", "''") & "',  [AmountBlocked] = " & pardecAmountBlocked & "  Where [OrderNo] = " & parlngOrderNo
        ElseIf parstrAssetClass = "TRE" Then
            strSQLQuery = "Update [dbo].[Dtl_Bill]  Set [FundBlockRefNo] = '" & Replace(parstrBlockRefNo, "'", "''") & "',  [AmountBlocked] = " & pardecAmountBlocked & "  Where [subtranno] = " & parlngOrderNo
        End If

        objDataAccess.ExecuteNonQuery(strSQLQuery)

    End Sub

#End Region

End Class
