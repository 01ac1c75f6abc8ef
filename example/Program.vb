' The back office's part: opens a connection to the database of App.config, creates the core
' banking integration on a command of it, runs the job named on the command line with the values
' given there, and prints the status, error message and result that come back.
Module Program

    ''' <summary>
    ''' Reads the job name from the first argument and the job's values from the arguments after it,
    ''' in the order the usage text shows.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("usage: Example <job> <values...>  (jobs: BalanceEnquiry CustomerID AccountNo | CurrencyRate From To [TranType] | BalanceEnquiryInTransactionCurency CustomerID AccountNo CurrencyCode Rate | IsBalanceAvailable CustomerID AccountNo Amount CurrencyCode Rate | GetCustomerDetails CustomerID | ProcessOrderInCoreBanking AssetClass OrderNo Stage | ProcessTradeInCoreBanking AssetClass OrderNo Stage | RollBackInCoreBanking RequestID AssetClass OrderNo | DebitInstruction CustomerID AccountNo OrderNo SettlementDate Narration TxnCode Currency Amount | AccountBalanceTransferInCoreBanking AssetClass OrderNo Stage CustomerID DebitAccountNo CreditAccountNo Narration Amount CurrencyCode Rate | ProcessFundTransfer BatchID | ProcessMessageGeneration BatchID | ProcessSIPCharges SIPCalendarID | ProcessCorporateActionSettlement AssetClass CAType TransactionNo ReceiptAmount)")
            Return 1
        End If
        ' The Using block closes the connection on every Return inside it, including the early
        ' Return for an unknown job.
        Using objConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DbConnectionStringMain").ConnectionString)
            objConnection.Open()
            ' Integration id 1: integration on (0 would answer every job with Success at once).
            Dim objIntegration As New clsCoreBankingIntegration(1, objConnection.CreateCommand())
            ' Starts as Success, member 0 of enuIntegrationStatus, and is handed to the chosen job
            ' together with the error text.
            Dim intStatus As clsCoreBankingIntegration.enuIntegrationStatus
            Dim strError As String = ""
            Dim objResult As Object = Nothing
            ' The operating system account running the program is passed to every job as its user
            ' name.
            Dim strUser As String = Environment.UserName
            ' Lower-casing lets the job name match in any case, so "BALANCEENQUIRY" and
            ' "BalanceEnquiry" both reach the first Case.
            Select Case args(0).ToLower()
                Case "balanceenquiry"
                    objResult = objIntegration.BalanceEnquiry(args(1), args(2), strUser, intStatus, strError)
                Case "currencyrate"
                    ' TranType is optional. "CurrencyRate USD EUR" has only three arguments, so an
                    ' empty string takes its place, and the next two arguments are always passed
                    ' empty.
                    objResult = objIntegration.CurrencyRate(args(1), args(2), If(args.Length > 3, args(3), ""), "", "", strUser, intStatus, strError)
                Case "balanceenquiryintransactioncurency"
                    ' Decimals are parsed with the invariant culture, so a rate is written with a
                    ' dot, such as 3.75, whatever the machine's locale; the currency code goes
                    ' through CInt.
                    objResult = objIntegration.BalanceEnquiryInTransactionCurency(args(1), args(2), CInt(args(3)), Decimal.Parse(args(4), CultureInfo.InvariantCulture), strUser, intStatus, strError)
                Case "isbalanceavailable"
                    objResult = objIntegration.IsBalanceAvailable(args(1), args(2), Decimal.Parse(args(3), CultureInfo.InvariantCulture), CInt(args(4)), Decimal.Parse(args(5), CultureInfo.InvariantCulture), strUser, intStatus, strError)
                Case "getcustomerdetails"
                    Dim strXml As String = ""
                    ' Customer details come back through the string argument rather than a return
                    ' value, and are copied to objResult so that the XML is printed.
                    objIntegration.GetCustomerDetails(args(1), strUser, strXml, intStatus, strError)
                    objResult = strXml
                Case "processorderincorebanking"
                    ' Enum.Parse ignores case and accepts either a stage's name or its number, so
                    ' "orderconfirmation" and "7" both give OrderConfirmation.
                    objIntegration.ProcessOrderInCoreBanking(args(1), CLng(args(2)), [Enum].Parse(GetType(clsCoreBankingIntegration.enuOrderStage), args(3), True), 0, 0, strUser, intStatus, strError)
                Case "processtradeincorebanking"
                    objIntegration.ProcessTradeInCoreBanking(args(1), CLng(args(2)), [Enum].Parse(GetType(clsCoreBankingIntegration.enuOrderStage), args(3), True), strUser, intStatus, strError)
                Case "rollbackincorebanking"
                    objIntegration.RollBackInCoreBanking(args(1), args(2), CLng(args(3)), strUser, intStatus, strError)
                Case "debitinstruction"
                    objIntegration.DebitInstruction(args(1), args(2), args(3), args(4), args(5), args(6), args(7), args(8), strUser, intStatus, strError)
                Case "accountbalancetransferincorebanking"
                    objIntegration.AccountBalanceTransferInCoreBanking(args(1), CLng(args(2)), [Enum].Parse(GetType(clsCoreBankingIntegration.enuOrderStage), args(3), True), args(4), args(5), args(6), args(7), Decimal.Parse(args(8), CultureInfo.InvariantCulture), CInt(args(9)), Decimal.Parse(args(10), CultureInfo.InvariantCulture), strUser, intStatus, strError)
                Case "processfundtransfer"
                    objIntegration.ProcessFundTransfer(args(1), strUser, intStatus, strError, Nothing)
                Case "processmessagegeneration"
                    objIntegration.ProcessMessageGeneration(args(1), strUser, intStatus, strError)
                Case "processsipcharges"
                    objIntegration.ProcessSIPCharges(CLng(args(1)), strUser, intStatus, strError)
                Case "processcorporateactionsettlement"
                    objIntegration.ProcessCorporateActionSettlement(args(1), args(2), CLng(args(3)), Decimal.Parse(args(4), CultureInfo.InvariantCulture), strUser, intStatus, strError)
                Case Else
                    ' An unknown job prints no status or result and exits with 1, like the usage
                    ' message.
                    Console.WriteLine("unknown job " & args(0))
                    Return 1
            End Select
            Console.WriteLine("Status: " & intStatus.ToString())
            Console.WriteLine("Error: " & strError)
            ' A job that sets no result leaves objResult as Nothing, which Convert.ToString prints
            ' as an empty string; numeric results are printed with a dot.
            Console.WriteLine("Result: " & Convert.ToString(objResult, CultureInfo.InvariantCulture))
            ' Only Failure gives exit code 2; Ignored exits with 0 like Success, and 1 is kept for
            ' the usage errors above.
            Return If(intStatus = clsCoreBankingIntegration.enuIntegrationStatus.Failure, 2, 0)
        End Using
    End Function

End Module
