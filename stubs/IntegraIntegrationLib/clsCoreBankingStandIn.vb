' Stand-in for the bank's core banking system behind the middleware, which can't be had here.
' It reads a request string ("name$#$value$|$...", child rows "<Group$#$name$##$value$||$..."),
' acts on the ledger kept in the stand-in database (schema cbs: account, hold, entry, rate,
' customer, loan, charge, valuation) and answers in the XML the library parses: Data with Status ("S" or "F"), RefNo,
' ErrorDesc and the values asked for.
Public Class clsCoreBankingStandIn

    ' Reply root names that the library checks (INT_Response_ and this name).
    Private Shared ReadOnly objRootNames As New Dictionary(Of clsIntMiddleware.Interface_Name, String) From {
        {clsIntMiddleware.Interface_Name.FXRate, "GetCurrencyRate"},
        {clsIntMiddleware.Interface_Name.FundTransfer, "SetFundTransfer"},
        {clsIntMiddleware.Interface_Name.ChargeMessageGeneration, "SetChargeMessageGeneration"}}

    Private ReadOnly objConnection As SqlConnection
    Private objTransaction As SqlTransaction

    Public Sub New(ByVal parobjConnection As SqlConnection)
        objConnection = parobjConnection
    End Sub

    ' Name/value pairs of the request; each child group becomes a list of pairs under its name.
    Public Shared Function ParseRequest(ByVal parstrRequest As String, ByRef parobjChildren As List(Of Dictionary(Of String, String))) As Dictionary(Of String, String)
        Dim objFields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        parobjChildren = New List(Of Dictionary(Of String, String))
        For Each strRow As String In Split(parstrRequest, "$|$")
            Dim strPair As String() = Split(strRow, "$#$", 2)
            If strPair.Length < 2 Then Continue For
            If strPair(0).StartsWith("<") Then
                Dim objChild As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each strChildRow As String In Split(strPair(1), "$||$")
                    Dim strChildPair As String() = Split(strChildRow, "$##$", 2)
                    If strChildPair.Length = 2 Then objChild(strChildPair(0).Trim()) = strChildPair(1).Trim()
                Next
                parobjChildren.Add(objChild)
            Else
                objFields(strPair(0).Trim()) = strPair(1).Trim()
            End If
        Next
        Return objFields
    End Function

    ' Acts on the request and returns the reply XML; a refused request rolls its changes back.
    Public Function Process(ByVal parintInterface As clsIntMiddleware.Interface_Name, ByVal parstrRequest As String) As String
        Dim objChildren As List(Of Dictionary(Of String, String)) = Nothing
        Dim objFields As Dictionary(Of String, String) = ParseRequest(parstrRequest, objChildren)
        Dim objData As New XElement("Data")
        objTransaction = objConnection.BeginTransaction()
        Try
            Dim strRefNo As String = Act(parintInterface, objFields, objChildren, objData)
            objData.Add(New XElement("RefNo", strRefNo), New XElement("TransactionId", strRefNo))
            objData.AddFirst(New XElement("Status", "S"))
            objData.Add(New XElement("ErrorDesc", ""))
            objTransaction.Commit()
        Catch ex As CoreBankingRefusal
            objTransaction.Rollback()
            objData = New XElement("Data", New XElement("Status", "F"), New XElement("RefNo", ""), New XElement("ErrorDesc", ex.Message))
        End Try
        Dim strRoot As String = [Enum].GetName(GetType(clsIntMiddleware.Interface_Name), parintInterface)
        If objRootNames.ContainsKey(parintInterface) Then strRoot = objRootNames(parintInterface)
        Return New XElement("INT_Response_" & strRoot, objData).ToString()
    End Function

    Private Function Act(ByVal parintInterface As clsIntMiddleware.Interface_Name, ByVal parobjFields As Dictionary(Of String, String), ByVal parobjChildren As List(Of Dictionary(Of String, String)), ByVal parobjData As XElement) As String
        Select Case parintInterface
            Case clsIntMiddleware.Interface_Name.AccountBalance
                Dim objAccount As DataRow = Account(Field(parobjFields, "AccountNo"))
                If Field(parobjFields, "CustId") <> "" AndAlso Field(parobjFields, "CustId") <> objAccount("CustomerID").ToString() Then Throw New CoreBankingRefusal("Account does not belong to the customer")
                parobjData.Add(New XElement("AccountUsable", objAccount("Usable")), New XElement("FreeBalance", FreeBalance(objAccount("AccountNo"))), New XElement("Currency", objAccount("Currency")))
                Return ""
            Case clsIntMiddleware.Interface_Name.FXRate
                Dim objRate As Object = Query("Select Case When @p0 = @p1 Then 1 Else Coalesce((Select Rate From cbs.rate Where FromCurrency = @p0 And ToCurrency = @p1), (Select 1 / Rate From cbs.rate Where FromCurrency = @p1 And ToCurrency = @p0)) End", Field(parobjFields, "FromCurrency"), Field(parobjFields, "ToCurrency")).Rows(0)(0)
                If IsDBNull(objRate) Then Throw New CoreBankingRefusal("No rate from " & Field(parobjFields, "FromCurrency") & " to " & Field(parobjFields, "ToCurrency"))
                parobjData.Add(New XElement("Rate", objRate))
                Return ""
            Case clsIntMiddleware.Interface_Name.L3Creatation
                Dim objCustomer As DataTable = Query("Select * From cbs.customer Where CustomerID = @p0", Field(parobjFields, "CustID"))
                If objCustomer.Rows.Count = 0 Then Throw New CoreBankingRefusal("Customer not found")
                For Each objColumn As DataColumn In objCustomer.Columns
                    parobjData.Add(New XElement(objColumn.ColumnName, objCustomer.Rows(0)(objColumn)))
                Next
                Return ""
            Case clsIntMiddleware.Interface_Name.AccountHold, clsIntMiddleware.Interface_Name.Interface_FB_Fund_Block
                Dim decAmount As Decimal = Amount(Field(parobjFields, "Amount"))
                Dim objAccount As DataRow = Account(Field(parobjFields, "AccountNo"))
                If FreeBalance(objAccount("AccountNo")) < decAmount Then Throw New CoreBankingRefusal("Insufficient balance")
                Return Query("Insert Into cbs.hold (AccountNo, Amount) Values (@p0, @p1) Returning RefNo", objAccount("AccountNo"), decAmount).Rows(0)(0).ToString()
            Case clsIntMiddleware.Interface_Name.Interface_FB_Fund_Block_Amend
                Dim decAmount As Decimal = Amount(Field(parobjFields, "Amount"))
                Dim objHold As DataTable = Query("Select Amount From cbs.hold Where RefNo::text = @p0 And AccountNo = @p1 And Released = 0", Field(parobjFields, "TransactionId"), Field(parobjFields, "AccountNo"))
                If objHold.Rows.Count = 0 Then Throw New CoreBankingRefusal("Hold not found")
                If FreeBalance(Field(parobjFields, "AccountNo")) + CDec(objHold.Rows(0)(0)) < decAmount Then Throw New CoreBankingRefusal("Insufficient balance")
                Query("Update cbs.hold Set Amount = @p0 Where RefNo::text = @p1", decAmount, Field(parobjFields, "TransactionId"))
                Return Field(parobjFields, "TransactionId")
            Case clsIntMiddleware.Interface_Name.AccountUnHold, clsIntMiddleware.Interface_Name.Interface_FB_Fund_Unblock
                If Query("Update cbs.hold Set Released = 1 Where RefNo::text = @p0 And AccountNo = @p1 And Released = 0 Returning RefNo", Field(parobjFields, "RefNo"), Field(parobjFields, "AccountNo")).Rows.Count = 0 Then Throw New CoreBankingRefusal("Hold not found")
                Return Field(parobjFields, "RefNo")
            Case clsIntMiddleware.Interface_Name.ChargeMessageGeneration
                Account(Field(parobjFields, "DebitAcNumber"))
                Return Query("Insert Into cbs.charge (SenderReference, DebitAcNumber, PayingCurrency, PayingAmount, OurChargeCur, OurCharges, Request) Values (@p0, @p1, @p2, @p3, @p4, @p5, @p6) Returning RefNo::text", Field(parobjFields, "SenderReference"), Field(parobjFields, "DebitAcNumber"), Field(parobjFields, "PayingCurrency"), Amount(Field(parobjFields, "PayingAmount")), Field(parobjFields, "OurChargeCur"), Field(parobjFields, "OurCharges"), String.Join("$|$", parobjFields.Select(Function(p) p.Key & "$#$" & p.Value))).Rows(0)(0)
            Case clsIntMiddleware.Interface_Name.SecurityHoldingsUpdateOnline
                ' Stores the valuation of the holders' securities (customers joined by "@#@").
                For Each strCustomerID As String In Split(Field(parobjFields, "AccountNo"), "@#@")
                    If Query("Select 1 From cbs.account Where CustomerID = @p0", strCustomerID).Rows.Count = 0 Then Throw New CoreBankingRefusal("Customer " & strCustomerID & " not found")
                Next
                Dim strValuationNo As String = Query("Insert Into cbs.valuation (CustomerIDs, Currency, Amount, TransactionCode, OrderRefNo) Values (@p0, @p1, @p2, @p3, @p4) Returning RefNo::text", Field(parobjFields, "AccountNo"), Field(parobjFields, "Currency"), Amount(Field(parobjFields, "Amount")), Field(parobjFields, "TransactionCode"), Field(parobjFields, "RefNo")).Rows(0)(0)
                parobjData.Add(New XElement("ExtLoanNo", strValuationNo))
                Return strValuationNo
            Case clsIntMiddleware.Interface_Name.LoanCreationInCoreBanking
                ' A loan pays its principal into the disbursement account.
                Dim decPrincipal As Decimal = Amount(Field(parobjFields, "PrincipalAmount"))
                Dim strLoanNo As String = Query("Insert Into cbs.loan (CustomerID, Currency, MwiLoanNo, Principal, Outstanding, DisbursementAccountNo, RepayAccountNo) Values (@p0, @p1, @p2, @p3, @p3, @p4, @p5) Returning LoanNo::text", Field(parobjFields, "CustID"), Field(parobjFields, "Currency"), Field(parobjFields, "MwiLoanNo"), decPrincipal, Field(parobjFields, "DisbursmentAccuntNo"), Field(parobjFields, "PrincipleRepayAccountNo")).Rows(0)(0)
                Post(CLng(strLoanNo), parintInterface, Field(parobjFields, "DisbursmentAccuntNo"), decPrincipal, True)
                parobjData.Add(New XElement("ExtLoanNo", strLoanNo))
                Return strLoanNo
            Case clsIntMiddleware.Interface_Name.LoanPrincipalIncrease, clsIntMiddleware.Interface_Name.LoanPrepayment
                Dim objLoan As DataTable = Query("Select LoanNo, Outstanding, DisbursementAccountNo, RepayAccountNo From cbs.loan Where LoanNo::text = @p0", Field(parobjFields, "ExtLoanNo"))
                If objLoan.Rows.Count = 0 Then Throw New CoreBankingRefusal("Loan " & Field(parobjFields, "ExtLoanNo") & " not found")
                Dim decAmount As Decimal
                If parintInterface = clsIntMiddleware.Interface_Name.LoanPrincipalIncrease Then
                    decAmount = Amount(Field(parobjFields, "PrincipleAmount"))
                    Post(objLoan.Rows(0)("LoanNo"), parintInterface, objLoan.Rows(0)("DisbursementAccountNo"), decAmount, True)
                Else
                    ' A closure, or a payment without an amount, repays all that is outstanding.
                    decAmount = If(Field(parobjFields, "PaymentAmount") = "" OrElse Field(parobjFields, "TransactionType").ToUpper() = "CLOSURE", CDec(objLoan.Rows(0)("Outstanding")), Amount(Field(parobjFields, "PaymentAmount")))
                    If decAmount > CDec(objLoan.Rows(0)("Outstanding")) Then Throw New CoreBankingRefusal("Payment exceeds the outstanding principal")
                    Post(objLoan.Rows(0)("LoanNo"), parintInterface, objLoan.Rows(0)("RepayAccountNo"), -decAmount, True)
                    decAmount = -decAmount
                End If
                Query("Update cbs.loan Set Principal = Principal + Greatest(@p0, 0), Outstanding = Outstanding + @p0 Where LoanNo = @p1", decAmount, objLoan.Rows(0)("LoanNo"))
                parobjData.Add(New XElement("ExtLoanNo", objLoan.Rows(0)("LoanNo")))
                Return objLoan.Rows(0)("LoanNo").ToString()
        End Select
        Dim lngRefNo As Long = CLng(Query("Select nextval('cbs.entry_refno')").Rows(0)(0))
        Select Case parintInterface
            Case clsIntMiddleware.Interface_Name.AuthorizeTheDebitEntry
                ' Authorizing applies the unauthorized entries of the transaction to the balances.
                Dim objPending As DataTable = Query("Delete From cbs.entry Where RefNo::text = @p0 And Authorized = 0 Returning InterfaceID, AccountNo, Amount", Field(parobjFields, "TransactionId"))
                If objPending.Rows.Count = 0 Then Throw New CoreBankingRefusal("Unauthorized entry not found")
                For Each objEntry As DataRow In objPending.Rows
                    Post(CLng(Field(parobjFields, "TransactionId")), objEntry("InterfaceID"), Convert.ToString(objEntry("AccountNo")), objEntry("Amount"), True)
                Next
                Return Field(parobjFields, "TransactionId")
            Case clsIntMiddleware.Interface_Name.CurrencyRateReverse, clsIntMiddleware.Interface_Name.BalanceEnquiryReverse
                Return Field(parobjFields, "TransactionId")
            Case clsIntMiddleware.Interface_Name.CustomerDebitTaxAccountReverse To clsIntMiddleware.Interface_Name.UnauthorizedDebitEntryDelete
                ' A reversal deletes unauthorized entries and posts the opposite of authorized ones.
                Dim objEntries As DataTable = Query("Delete From cbs.entry Where RefNo::text = @p0 And Authorized = 0 Returning RefNo", Field(parobjFields, "TransactionId"))
                For Each objEntry As DataRow In Query("Select AccountNo, Amount From cbs.entry Where RefNo::text = @p0 And Authorized = 1", Field(parobjFields, "TransactionId")).Rows
                    Post(lngRefNo, parintInterface, Convert.ToString(objEntry("AccountNo")), -CDec(objEntry("Amount")), True)
                    objEntries.Rows.Add(lngRefNo)
                Next
                If objEntries.Rows.Count = 0 Then Throw New CoreBankingRefusal("Transaction not found")
                Return lngRefNo.ToString()
        End Select
        ' Postings: a transfer between two accounts, or child rows each debiting or crediting one;
        ' an unauthorized debit entry waits for its authorization to move the balances.
        Dim blnAuthorized As Boolean = parintInterface <> clsIntMiddleware.Interface_Name.UnauthorizedDebitEntry
        If parobjFields.ContainsKey("FromAccountNo") Then
            Post(lngRefNo, parintInterface, Field(parobjFields, "FromAccountNo"), -Amount(Field(parobjFields, "FromAmount")), blnAuthorized)
            Post(lngRefNo, parintInterface, Field(parobjFields, "ToAccountNo"), Amount(Field(parobjFields, "ToAmount")), blnAuthorized)
            If Field(parobjFields, "IsChargesApplicable") = "1" Then
                Post(lngRefNo, parintInterface, Field(parobjFields, "FromAccountNo"), -Amount(Field(parobjFields, "ChargesAmount")), blnAuthorized)
                Post(lngRefNo, parintInterface, Field(parobjFields, "ChargesIncomeAccount"), Amount(Field(parobjFields, "ChargesAmount")), blnAuthorized)
            End If
        ElseIf parobjChildren.Count > 0 Then
            For Each objChild As Dictionary(Of String, String) In parobjChildren
                Post(lngRefNo, parintInterface, Field(objChild, "AccountNo"), If(Field(objChild, "Type").ToUpper() = "CR", 1, -1) * Amount(Field(objChild, "TxnAmount")), blnAuthorized)
            Next
        Else
            Throw New CoreBankingRefusal("Request not understood")
        End If
        Return lngRefNo.ToString()
    End Function

    ' Moves an amount into (positive) or out of (negative) an account, keeping the free balance;
    ' an unauthorized entry is checked and recorded without moving it. A row without an account
    ' posts to the bank's own profit and loss, outside the ledger.
    Private Sub Post(ByVal parlngRefNo As Long, ByVal parintInterface As Integer, ByVal parstrAccountNo As String, ByVal pardecAmount As Decimal, ByVal parblnAuthorized As Boolean)
        If parstrAccountNo <> "" Then
            Account(parstrAccountNo)
            If pardecAmount < 0 AndAlso FreeBalance(parstrAccountNo) < -pardecAmount Then Throw New CoreBankingRefusal("Insufficient balance in account " & parstrAccountNo)
            If parblnAuthorized Then Query("Update cbs.account Set Balance = Balance + @p0 Where AccountNo = @p1", pardecAmount, parstrAccountNo)
        End If
        Query("Insert Into cbs.entry (RefNo, InterfaceID, AccountNo, Amount, Authorized) Values (@p0, @p1, NullIf(@p2, ''), @p3, @p4)", parlngRefNo, parintInterface, parstrAccountNo, pardecAmount, If(parblnAuthorized, 1, 0))
    End Sub

    Private Function Account(ByVal parstrAccountNo As String) As DataRow
        Dim objAccount As DataTable = Query("Select * From cbs.account Where AccountNo = @p0", parstrAccountNo)
        If objAccount.Rows.Count = 0 Then Throw New CoreBankingRefusal("Account " & parstrAccountNo & " not found")
        Return objAccount.Rows(0)
    End Function

    Private Function FreeBalance(ByVal parstrAccountNo As String) As Decimal
        Return CDec(Query("Select a.Balance - Coalesce((Select Sum(h.Amount) From cbs.hold h Where h.AccountNo = a.AccountNo And h.Released = 0), 0) From cbs.account a Where a.AccountNo = @p0", parstrAccountNo).Rows(0)(0))
    End Function

    Private Shared Function Field(ByVal parobjFields As Dictionary(Of String, String), ByVal parstrName As String) As String
        Return If(parobjFields.ContainsKey(parstrName), parobjFields(parstrName), "")
    End Function

    Private Shared Function Amount(ByVal parstrAmount As String) As Decimal
        Dim decAmount As Decimal
        If Not Decimal.TryParse(parstrAmount, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, decAmount) OrElse decAmount <= 0 Then Throw New CoreBankingRefusal("Invalid amount " & parstrAmount)
        Return decAmount
    End Function

    Private Function Query(ByVal parstrSql As String, ByVal ParamArray parobjValues As Object()) As DataTable
        Using objCommand As New SqlCommand(parstrSql, objConnection, objTransaction)
            For intIndex As Integer = 0 To parobjValues.Length - 1
                objCommand.Parameters.AddWithValue("@p" & intIndex, parobjValues(intIndex))
            Next
            Dim objTable As New DataTable()
            Using objReader As SqlDataReader = objCommand.ExecuteReader()
                objTable.Load(objReader)
            End Using
            Return objTable
        End Using
    End Function

    ' A request the core banking system refuses; its message becomes the reply's ErrorDesc.
    Private Class CoreBankingRefusal
        Inherits Exception
        Public Sub New(ByVal parstrMessage As String)
            MyBase.New(parstrMessage)
        End Sub
    End Class

End Class
