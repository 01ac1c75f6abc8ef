' Stand-in for the Integra middleware client library, which can't be had here. It keeps the
' members the core banking integration library calls and hands each request to the core banking
' stand-in (clsCoreBankingStandIn in this folder).
Public Class clsIntMiddleware

    ' Interface ids as the library sends them and logs them (InterfaceID columns); several names
    ' stand for the same interface.
    Public Enum Interface_Name
        AccountBalance = 1
        FXRate = 2
        FundTransfer = 3
        FundTransferAPI = 3
        AccountBalanceTransfer = 4
        AccountHold = 5
        AccountUnHold = 6
        L3Creatation = 7
        eAccount_Integration = 8
        CoreBanking = 9
        Middleware_CBS = 10
        ChargeMessageGeneration = 11
        LoanCreationInCoreBanking = 12
        LoanCreationInT24 = 12
        LoanPrincipleAmountIncrease = 14
        LoanPrincipalIncrease = 14
        LoanPrepayment = 15
        Interface_FB_Fund_Block = 20
        Interface_FB_Fund_Block_Amend = 21
        SecurityHoldingsUpdateOnline = 22
        CoreBkngSecHoldingsValuationOnlineInterfaceName = 22
        Interface_FB_Fund_Unblock = 23
        CBMakeAuthorizedDebitEntry = 24
        UnauthorizedDebitEntry = 25
        CBUnauthorizedDebitEntry = 25
        AuthorizeTheDebitEntry = 26
        CBAuthorizeUnauthorizedEntry = 26
        CustomerDebitTaxAccountReverse = 27
        IncomeAccountCreditReverse = 28
        GSTIncomeAccountCreditReverse = 29
        TaxAccountCreditReverse = 30
        SIPIncomeAccountManualCreditReverse = 32
        SIPIncomeAccountCreditReverse = 33
        CustomerSIPFrequencyChangeReverse = 35
        CustomerSIPTopupReverse = 36
        CurrencyRateReverse = 37
        BalanceEnquiryReverse = 38
        UnauthorizedDebitEntryDelete = 39
    End Enum

    Private strConnectionString As String
    Private intRequestID As Integer

    Public Sub New(ByVal parstrConnectionString As String)
        strConnectionString = parstrConnectionString
    End Sub

    ' Records the request in cbs.request, has the core banking stand-in answer it, records the
    ' reply and returns the request id (0 when the request could not be recorded).
    Public Function ProcessIntgReq(ByVal parintIntegrationType As Integer, ByVal parstrUserName As String, ByVal parstrMachineName As String, _
        ByVal parstrRequestHeader As String, ByVal parstrRequest As String, ByVal parintInterfaceName As Interface_Name) As Integer
        Using objConnection As New SqlConnection(strConnectionString)
            objConnection.Open()
            Using objCommand As New SqlCommand("Insert Into cbs.request (InterfaceID, UserName, MachineName, Header, Request) Values (@Interface, @User, @Machine, @Header, @Request) Returning RequestID", objConnection)
                objCommand.Parameters.AddWithValue("@Interface", CInt(parintInterfaceName))
                objCommand.Parameters.AddWithValue("@User", parstrUserName)
                objCommand.Parameters.AddWithValue("@Machine", parstrMachineName)
                objCommand.Parameters.AddWithValue("@Header", parstrRequestHeader)
                objCommand.Parameters.AddWithValue("@Request", parstrRequest)
                intRequestID = CInt(objCommand.ExecuteScalar())
            End Using
            Using objCommand As New SqlCommand("Update cbs.request Set Response = @Response Where RequestID = @RequestID", objConnection)
                objCommand.Parameters.AddWithValue("@Response", New clsCoreBankingStandIn(objConnection).Process(parintInterfaceName, parstrRequest))
                objCommand.Parameters.AddWithValue("@RequestID", intRequestID)
                objCommand.ExecuteNonQuery()
            End Using
        End Using
        Return intRequestID
    End Function

    ' The reply recorded for the last request.
    Public Function GetRequestResponse(ByVal parintResponseType As Integer) As String
        Using objConnection As New SqlConnection(strConnectionString), objCommand As New SqlCommand("Select Response From cbs.request Where RequestID = @RequestID", objConnection)
            objConnection.Open()
            objCommand.Parameters.AddWithValue("@RequestID", intRequestID)
            Return Convert.ToString(objCommand.ExecuteScalar())
        End Using
    End Function

End Class
