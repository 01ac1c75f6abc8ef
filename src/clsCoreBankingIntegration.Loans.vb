' Pushes loan events for leveraged orders to two back ends and records each call.
' LoanDisbursmentInVantage and LoanRepaymentInVantage run a stored procedure on the shared
' SqlCommand with one parameter string, read an output error flag and message, and log in a
' Finally block. The other methods build a name/value request string with the row and column
' separators, send it through ProcessIntegraRequestAndReturnIntegraResponse, and parse the XML
' reply, where a Status of "S" means success. Each method first checks a gate (VantageIntegration
' or APIAvailable) and returns Ignored when it fails. The command, data access object, separators,
' machine fields and xResponse must be set up before any of these run, and calls on one instance
' share the request, response and xData fields.
Imports IntegraIntegrationLib.clsIntMiddleware
Imports System.Xml
Imports CoreBankingIntegrationLib.CommonFunctions
Imports MWIPWD.clsCipher


Partial Public Class clsCoreBankingIntegration

#Region "Private Methods"

    '----------------------------------------------------------------------
    ' Purpose:     This function records a loan disbursement in Vantage
    ' Parameters:  parstrAssetClass: Stores Asset Class
    '              parlngOrderNo: Stores Order Number
    '              parintOrderStage: Stores Order Stage
    '              parstrParameter: Stores the parameter passed to Vantage
    '              parintIntegrationStatus: Integration Status
    '              parstrErrorMessage: If an error occured, this string variable contains erro message
    ' Returns:     
    ' Date:        16 Aug 2010
    '----------------------------------------------------------------------
    Private Sub LoanDisbursmentInVantage(ByVal parstrAssetClass As String, _
                                        ByVal parlngOrderNo As Long, _
                                        ByVal parintOrderStage As enuOrderStage, _
                                        ByVal parstrParameter As String, _
                                        ByRef parintIntegrationStatus As enuIntegrationStatus, _
                                        ByRef parstrErrorMessage As String)

        ' Everything, including the early exit when integration is off, is inside this Try so the
        ' Finally block writes one log row per call; Exit Sub inside a Try still runs Finally.
        Try
            'Loan ID	
            'Settle Date (should be as upfrontloan request date passed earlier(Week day))	 
            'Repayment Date	
            'Interest Rate as upfrontloan request date passed earlier (refer UpfrontLoan Request)	
            'Principle Amount Order Amount	
            'Principle Repay Bank Account (Buy Client Account Number)	
            'Interest Service - Buy Client Account Number	 

            'Int	Upfront Loan ID
            'Dec	Buy Order Amount (Stripped)
            'Dec	Interest Rate (As per Upfront Loan Request Value)
            'Date	Loan Request Date (Settlement Date)
            'Date	Repayment Date(Settlement Date + Buy Client Standard Settlement Days (ctry specific weekend))
            'Varchar(20)	Buy Client Account Number(Check TCA if it exists else MasterAccount )

            If VantageIntegration() = False Then
                ' Ignored tells the caller the step was skipped rather than failed; the Finally
                ' block still logs it.
                parintIntegrationStatus = enuIntegrationStatus.Ignored
                parstrErrorMessage = "Loan disbursment in Vantage not required"
                Exit Sub
            End If

            ' blException is a shared field, so it is reset here; otherwise a True left from an
            ' earlier call would mark this call Failure when the procedure is not run.
            blException = False
            parstrErrorMessage = ""

            ' An empty or Nothing parameter skips the procedure, leaving blException False, so the
            ' call ends as Success with an empty message.
            If String.IsNullOrEmpty(parstrParameter) = False Then

                ' The command object is reused by every procedure call on this instance, so
                ' earlier parameters must be cleared or the procedure would receive extra
                ' arguments.
                objSqlCommand.Parameters.Clear()
                ' A timeout of 0 makes ADO.NET wait without limit for the procedure.
                objSqlCommand.CommandTimeout = 0
                objSqlCommand.CommandType = CommandType.StoredProcedure
                objSqlCommand.CommandText = "Usp_BuyOrderDisbursement_UpdateInVantage"


                ' Output bit the procedure sets when it reports an error; with Direction Output
                ' the initial 0 is not sent.
                Dim paramExceptionResponse As New System.Data.SqlClient.SqlParameter("@Exception", 0)
                paramExceptionResponse.SqlDbType = SqlDbType.Bit
                paramExceptionResponse.Direction = ParameterDirection.Output

                Dim paramExceptionMsg As New System.Data.SqlClient.SqlParameter("@ErrorMsg", "")
                paramExceptionMsg.SqlDbType = SqlDbType.VarChar
                ' A variable-length output parameter needs a size; the empty initial value would
                ' otherwise give it size 0 and execution would fail. Longer messages are cut to
                ' 4000 characters.
                paramExceptionMsg.Size = 4000
                paramExceptionMsg.Direction = ParameterDirection.Output

                objSqlCommand.Parameters.AddWithValue("@Parameter", parstrParameter)
                objSqlCommand.Parameters.Add(paramExceptionResponse)
                objSqlCommand.Parameters.Add(paramExceptionMsg)

                ' Output values are only filled after execution, so both reads below must come
                ' after this call.
                objSqlCommand.ExecuteNonQuery()

                ' If the procedure leaves @Exception NULL, Convert.ToBoolean of DBNull throws
                ' InvalidCastException and the Catch block records Failure.
                blException = Convert.ToBoolean(paramExceptionResponse.Value)
                ' Convert.ToString turns a NULL message into an empty string, so the message then
                ' holds just the prefix.
                parstrErrorMessage = "Message From Vantage - " & Convert.ToString(paramExceptionMsg.Value)

            End If

            ' Status follows only the output flag; message text alone never causes Failure.
            If blException Then
                'Exception occured on Vantage 
                parintIntegrationStatus = enuIntegrationStatus.Failure
            Else
                parintIntegrationStatus = enuIntegrationStatus.Success

            End If

            ' Leaves before the Catch block; Finally still runs and logs.
            Exit Sub

        Catch ex As Exception

            ' Any exception from the call or from reading its outputs becomes Failure and is not
            ' rethrown.
            parintIntegrationStatus = enuIntegrationStatus.Failure
            ' Appends rather than replaces, so text set earlier in the call stays ahead of the
            ' exception message and source.
            parstrErrorMessage = parstrErrorMessage & " : Error Occure in LoanDisbursmentInVantage - " & ex.Message & " : Source " & ex.Source

        Finally

            ' Runs on every exit path, including Ignored. The log text joins parameter and message
            ' with " : ", so parameter "P" and message "M" give "P : M". The core banking methods
            ' instead pass an Interface_Name value and False in the fourth and fifth slots.
            MaintainCoreBankingOrderIntgLogDtl(parstrAssetClass, _
                                             parlngOrderNo, _
                                             parintOrderStage, _
                                             0, _
                                             True, _
                                             VantageIntegrationInterface.LoanDisbursment, _
                                             0, _
                                             "", False, _
                                             0, _
                                             "", (parstrParameter & " : " & parstrErrorMessage))

        End Try

    End Sub

    '----------------------------------------------------------------------
    ' Purpose:     This function creates a repayment in Vantage
    ' Parameters:  parstrAssetClass: Stores Asset Class
    '              parlngOrderNo: Stores Order Number
    '              parintOrderStage: Stores Order Stage
    '              parstrParameter: Stores the parameter passed to Vantage
    '              parintIntegrationStatus: Integration Status
    '              parstrErrorMessage: If an error occured, this string variable contains erro message
    ' Returns:     
    ' Date:        16 Aug 2010
    '----------------------------------------------------------------------
    Private Sub LoanRepaymentInVantage(ByVal parstrAssetClass As String, _
                                      ByVal parlngOrderNo As Long, _
                                      ByVal parintOrderStage As enuOrderStage, _
                                      ByVal parstrParameter As String, _
                                      ByRef parintIntegrationStatus As enuIntegrationStatus, _
                                      ByRef parstrErrorMessage As String)

        ' Same pattern as the disbursement method, but the status is decided inside the parameter
        ' check; the Finally block still logs every call.
        Try

            'Ext	Loan ID
            '	Dec	Value Rebate Amount
            '	Dec	Carry Rebate Amount	

            If VantageIntegration() = False Then
                parintIntegrationStatus = enuIntegrationStatus.Ignored
                parstrErrorMessage = "Loan repayment in Vantage not required"
                Exit Sub
            End If

            ' Reset per call because the field is shared with the disbursement method.
            blException = False
            parstrErrorMessage = ""

            If String.IsNullOrEmpty(parstrParameter) = False Then

                ' Clears parameters left on the shared command by the disbursement procedure or an
                ' earlier repayment call.
                objSqlCommand.Parameters.Clear()
                objSqlCommand.CommandTimeout = 0
                objSqlCommand.CommandType = CommandType.StoredProcedure
                objSqlCommand.CommandText = "Usp_SellOrderRepayment_UpdateInVantage"


                Dim paramExceptionResponse As New System.Data.SqlClient.SqlParameter("@Exception", 0)
                paramExceptionResponse.SqlDbType = SqlDbType.Bit
                paramExceptionResponse.Direction = ParameterDirection.Output

                Dim paramExceptionMsg As New System.Data.SqlClient.SqlParameter("@ErrorMsg", "")
                paramExceptionMsg.SqlDbType = SqlDbType.VarChar
                paramExceptionMsg.Size = 4000
                paramExceptionMsg.Direction = ParameterDirection.Output

                objSqlCommand.Parameters.AddWithValue("@Parameter", parstrParameter)
                objSqlCommand.Parameters.Add(paramExceptionResponse)
                objSqlCommand.Parameters.Add(paramExceptionMsg)

                objSqlCommand.ExecuteNonQuery()

                ' A NULL @Exception throws InvalidCastException here, which the Catch block turns
                ' into Failure.
                blException = Convert.ToBoolean(paramExceptionResponse.Value)
                parstrErrorMessage = "Message From Vantage - " & Convert.ToString(paramExceptionMsg.Value)

                If blException Then
                    'Exception occured on Vantage 
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                Else
                    parintIntegrationStatus = enuIntegrationStatus.Success
                End If

            Else
                ' With an empty parameter no procedure runs and the result is Success, as for
                ' the disbursement.
                parintIntegrationStatus = enuIntegrationStatus.Success
            End If

            Exit Sub

        Catch ex As Exception

            ' Exceptions stop here and reach the caller only through the status and message.
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = parstrErrorMessage & " : Error Occure in LoanRepaymentInVantage - " & ex.Message & " : Source " & ex.Source

        Finally

            ' Logged under the repayment interface value, with parameter and final message joined
            ' by " : ".
            MaintainCoreBankingOrderIntgLogDtl(parstrAssetClass, _
                                             parlngOrderNo, _
                                             parintOrderStage, _
                                             0, _
                                             True, _
                                             VantageIntegrationInterface.LoanRepayment, _
                                             0, _
                                             "", _
                                             False, _
                                             0, _
                                             "", _
                                             (parstrParameter & " : " & parstrErrorMessage))
        End Try

    End Sub

    '----------------------------------------------------------------------
    ' Purpose:     This function creates a loan in Core Banking
    ' Parameters:  parstrAssetClass: Stores Asset Class
    '              parlngOrderNo: Stores Order Number
    '              parstrUserName: Stores User Name
    '              parintOrderStage: Stores Order Stage
    '              pardtOutputFromVantage: Loan details received from Vantage
    '              parstrCoreBankingFlag: Status returned by Core Banking
    '              parstrCoreBankingLoanNo: Loan number returned by Core Banking
    '              parintIntegrationStatus: Integration Status
    '              parstrErrorMessage: If an error occured, this string variable contains erro message
    ' Returns:     
    ' Date:        16 Aug 2010
    '----------------------------------------------------------------------
    Private Sub LoanCreationInCoreBanking(ByVal parstrAssetClass As String, _
                                      ByVal parlngOrderNo As Long, _
                                      ByVal parstrUserName As String, _
                                      ByVal parintOrderStage As enuOrderStage, _
                                      ByVal pardtOutputFromVantage As DataTable, _
                                      ByRef parstrCoreBankingFlag As String, _
                                      ByRef parstrCoreBankingLoanNo As String, _
                                      ByRef parintIntegrationStatus As enuIntegrationStatus, _
                                      ByRef parstrErrorMessage As String)

        ' Starts at 0 and is handed to the request call and then to the log entry.
        Dim lngIntegrationLogId As Integer
        Dim dr As DataRow

        ' Gated on the loan creation API; when unavailable the method returns Ignored without
        ' sending a request or writing a log row.
        If APIAvailable(intIntegrationType, Interface_Name.LoanCreationInCoreBanking) = False Then
            parintIntegrationStatus = enuIntegrationStatus.Ignored
            parstrErrorMessage = "API for Loan Creation In Core Banking does not exists"
            Exit Sub
        End If

        ' The request is built only from row 0, so an empty table is a Failure and any extra rows
        ' are ignored.
        If pardtOutputFromVantage.Rows.Count <= 0 Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Output not received from Vanatge after Loan Creation"
            Exit Sub
        End If

        lngIntegrationLogId = 0

        ' The header uses the machine name and IP fields, which must already be set.
        strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)

        ' DataTable column lookups ignore case by default, so "fixedOrVariable" and "MAXINTRATE"
        ' match columns spelled with other casing; a missing column throws ArgumentException,
        ' which is not caught here.
        dr = pardtOutputFromVantage.Rows(0)

        ' Each pair is name, column separator, value, row separator. With "=" and ";" as
        ' separators the first two lines give "CustID=C1;Currency=USD;". The names on the left are
        ' fixed text and do not always match the column names.
        strRequest = "CustID" & strColumnSeparators & dr("CustID") & strRowSeparators
        strRequest = strRequest & "Currency" & strColumnSeparators & dr("Currency") & strRowSeparators
        strRequest = strRequest & "MwiLoanNo" & strColumnSeparators & dr("MwiLoanNo") & strRowSeparators
        strRequest = strRequest & "PrincipalAmount" & strColumnSeparators & dr("PrincipalAmount") & strRowSeparators
        strRequest = strRequest & "ValueDate" & strColumnSeparators & dr("ValueDate") & strRowSeparators
        strRequest = strRequest & "MaturityDate" & strColumnSeparators & dr("MaturityDate") & strRowSeparators
        strRequest = strRequest & "InterestBasis" & strColumnSeparators & dr("InterestBasis") & strRowSeparators
        strRequest = strRequest & "FixedOrVariable" & strColumnSeparators & dr("fixedOrVariable") & strRowSeparators
        strRequest = strRequest & "DisbursmentAccuntNo" & strColumnSeparators & dr("DisbursmentAccuntNo") & strRowSeparators
        strRequest = strRequest & "PrincipleRepayAccountNo" & strColumnSeparators & dr("PrincipleRepayAccountNo") & strRowSeparators
        strRequest = strRequest & "IntrestServiceNo" & strColumnSeparators & dr("IntrestServiceNo") & strRowSeparators
        strRequest = strRequest & "RepaymentDate" & strColumnSeparators & dr("RepaymentDate") & strRowSeparators
        strRequest = strRequest & "IntRate" & strColumnSeparators & dr("IntRate") & strRowSeparators
        strRequest = strRequest & "InterestKey" & strColumnSeparators & dr("InterestKey") & strRowSeparators
        strRequest = strRequest & "InterestSpread" & strColumnSeparators & dr("InterestSpread") & strRowSeparators
        strRequest = strRequest & "MaxIntRate" & strColumnSeparators & dr("MAXINTRATE") & strRowSeparators
        strRequest = strRequest & "MinIntRate" & strColumnSeparators & dr("MININTRATE") & strRowSeparators
        ' The last pair has no trailing row separator, so the request ends with the officer value,
        ' e.g. "...;MisAcctOfficer=12".
        strRequest = strRequest & "MisAcctOfficer" & strColumnSeparators & dr("MisAcctOfficer")

        strResponse = ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, _
                                                        strRequestHeader, _
                                                        strRequest, _
                                                        Interface_Name.LoanCreationInCoreBanking, _
                                                        lngIntegrationLogId)

        ' A blank or whitespace-only reply counts as not received. This exit and the status exit
        ' below both skip the log call, so only success writes a detail row here.
        If Trim(strResponse) = "" Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Core Banking - Response Not Received"
            Exit Sub
        End If

        ' Malformed XML makes LoadXml throw XmlException, which is not caught here and reaches the
        ' caller.
        xResponse.LoadXml(strResponse)

        ' Takes the first child of the root named Data; the tag lookups below search its
        ' descendants and use the first match.
        xData = xResponse.DocumentElement("Data")

        ' Only the exact text "S" is success; any other value, including lowercase "s", is a
        ' failure with the ErrorDesc text appended.
        If xData.GetElementsByTagName("Status")(0).InnerText <> "S" Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Core Banking - Loan Creation In Core Banking Message Failed. Message From Core Banking: " & xData.GetElementsByTagName("ErrorDesc")(0).InnerText
            Exit Sub

        End If

        parintIntegrationStatus = enuIntegrationStatus.Success


        ' The stored flag is the Status text, so on this path it is always "S".
        parstrCoreBankingFlag = xData.GetElementsByTagName("Status")(0).InnerText
        ' ExtLoanNo is the loan number from the core banking reply; it is returned to the caller
        ' and stored on the order.
        parstrCoreBankingLoanNo = xData.GetElementsByTagName("ExtLoanNo")(0).InnerText

        ' Values are embedded in the statement with single quotes doubled, so asset class O'X
        ' becomes 'O''X' and stays inside its string literal. OrderNo is appended as a bare
        ' number.
        strSQLQuery = "Update [dbo].[TblLeverageOrderDetails] " & _
                        " Set [CoreBankingFlag] = '" & Replace(parstrCoreBankingFlag, "'", "''") & "'," & _
                        " [CoreBankingLoanNo] = '" & Replace(parstrCoreBankingLoanNo, "'", "''") & "' " & _
                        " Where [AssetClass] = '" & Replace(parstrAssetClass, "'", "''") & "'" & _
                        " And [OrderNo] = " & parlngOrderNo

        objDataAccess.ExecuteNonQuery(strSQLQuery)

        ' Reached only after the update succeeds; it logs the request id and the new loan number
        ' against the order and stage.
        MaintainCoreBankingOrderIntgLogDtl(parstrAssetClass, _
                                            parlngOrderNo, _
                                            parintOrderStage, _
                                            Interface_Name.LoanCreationInCoreBanking, _
                                            False, _
                                            0, _
                                            lngIntegrationLogId, _
                                            parstrCoreBankingLoanNo, _
                                            False, _
                                            0, _
                                            "", _
                                            "")

    End Sub

    Private Sub LoanPrincipalIncreaseInCoreBanking(ByVal parstrAssetClass As String, _
                                            ByVal parlngOrderNo As Long, _
                                            ByVal parintOrderStage As enuOrderStage, _
                                            ByVal parstrMWILoanNo As String, _
                                            ByVal parstrCoreBankingLoanNo As String, _
                                            ByVal pardecPrincipleAmount As Decimal, _
                                            ByVal parstrUserName As String, _
                                            ByRef parintIntegrationStatus As enuIntegrationStatus, _
                                            ByRef parstrErrorMessage As String)
        Dim lngIntegrationLogId As Integer
        Dim dt As DataTable
        Dim strWEFDate As String = String.Empty

        ' Gated on the principal increase API; returns Ignored when unavailable.
        If APIAvailable(intIntegrationType, Interface_Name.LoanPrincipleAmountIncrease) = False Then
            parintIntegrationStatus = enuIntegrationStatus.Ignored
            parstrErrorMessage = "API for Loan Principal Increase does not exists"
            Exit Sub
        End If

        lngIntegrationLogId = 0
        dt = Nothing


        ' The effective date comes from the stored order, not from the caller, so the order row
        ' must exist.
        dt = GetOrderDetails(parstrAssetClass, parlngOrderNo)

        ' Exits with Failure before any request is sent or logged.
        If dt.Rows.Count <= 0 Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Order details not found for Increasing Loan Amount in T 24"
            Exit Sub
        End If

        With dt.Rows(0)
            ' Assigning to a Date needs a date value in the column; DBNull throws
            ' InvalidCastException, which is not caught here.
            Dim dtSettlementDate As Date = .Item("SettlementDate")
            ' Gives eight digits with no separators: four-digit year, then zero-padded month and
            ' day.
            strWEFDate = dtSettlementDate.ToString("yyyyMMdd")
        End With


        strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)


        ' The request names the loan by both the core banking number and the order system's own
        ' loan number.
        strRequest = "ExtLoanNo" & strColumnSeparators & parstrCoreBankingLoanNo & strRowSeparators
        strRequest = strRequest & "LoanNo" & strColumnSeparators & parstrMWILoanNo & strRowSeparators
        ' The decimal becomes text in the current culture, e.g. 1500.25 becomes "1500.25" with a
        ' point separator and "1500,25" with a comma.
        strRequest = strRequest & "PrincipleAmount" & strColumnSeparators & pardecPrincipleAmount & strRowSeparators


        ' The effective-date pair ends the request, with no trailing row separator.
        strRequest = strRequest & "WEFDate" & strColumnSeparators & strWEFDate


        strResponse = ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, _
                                                            strRequestHeader, _
                                                            strRequest, _
                                                            Interface_Name.LoanPrincipleAmountIncrease, _
                                                            lngIntegrationLogId)

        If Trim(strResponse) = "" Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Core Banking - Response Not Received"
            Exit Sub
        End If


        xResponse.LoadXml(strResponse)

        xData = xResponse.DocumentElement("Data")

        Dim strCoreBankingFlag As String = String.Empty

        ' Kept in a local because it is both tested and written back to the order row.
        strCoreBankingFlag = xData.GetElementsByTagName("Status")(0).InnerText

        If strCoreBankingFlag <> "S" Then
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Core Banking - Loan Principal Increase Message Failed. Message From Core Banking: " & xData.GetElementsByTagName("ErrorDesc")(0).InnerText
            Exit Sub
        End If

        parintIntegrationStatus = enuIntegrationStatus.Success

        ' Writes back the reply's flag together with the loan number the caller passed in; quotes
        ' are doubled as in loan creation.
        strSQLQuery = "Update [dbo].[TblLeverageOrderDetails] " & _
                " Set [CoreBankingFlag] = '" & Replace(strCoreBankingFlag, "'", "''") & "'," & _
                " [CoreBankingLoanNo] = '" & Replace(parstrCoreBankingLoanNo, "'", "''") & "' " & _
                " Where [AssetClass] = '" & Replace(parstrAssetClass, "'", "''") & "'" & _
                " And [OrderNo] = " & parlngOrderNo

        objDataAccess.ExecuteNonQuery(strSQLQuery)

        ' Logged under the principal-increase interface with the existing core banking loan
        ' number.
        MaintainCoreBankingOrderIntgLogDtl(parstrAssetClass, _
                                            parlngOrderNo, _
                                            parintOrderStage, _
                                            Interface_Name.LoanPrincipleAmountIncrease, _
                                            False, _
                                            0, _
                                            lngIntegrationLogId, _
                                            parstrCoreBankingLoanNo, _
                                            False, _
                                            0, _
                                            "", _
                                            "")

    End Sub

    '----------------------------------------------------------------------
    ' Purpose:     This function creates repayments in Core Banking
    ' Parameters:  parstrAssetClass: Stores Asset Class
    '              parlngOrderNo: Stores Order Number
    '              parintOrderStage: Stores Order Stage
    '              parstrUserName: Stores User Name
    '              parintIntegrationStatus: Integration Status
    '              parstrErrorMessage: If an error occured, this string variable contains erro message
    '              hsLoanRequestDetail: Stores the prepared repayment requests by loan number
    ' Returns:     
    ' Date:        16 Aug 2010
    '----------------------------------------------------------------------
    Private Sub LoanRepaymentInCoreBanking(ByVal parstrAssetClass As String, _
                                      ByVal parlngOrderNo As Long, _
                                      ByVal parintOrderStage As enuOrderStage, _
                                      ByVal parstrUserName As String, _
                                      ByRef parintIntegrationStatus As enuIntegrationStatus, _
                                      ByRef parstrErrorMessage As String, _
                                      ByRef hsLoanRequestDetail As Hashtable)

        ' Shared by all entries and set to 0 only once, before the loop.
        Dim lngIntegrationLogId As Integer
        Dim obj As Object
        Dim strKey As String = ""
        ' The message of the last entry that failed; a failed entry fails the whole batch.
        Dim strFailureMessage As String = ""

        ' Uses the same loan prepayment API as the single-loan overload.
        If APIAvailable(intIntegrationType, Interface_Name.LoanPrepayment) = False Then
            parintIntegrationStatus = enuIntegrationStatus.Ignored
            parstrErrorMessage = "API for Loan Prepayment does not exists"
            Exit Sub
        End If

        lngIntegrationLogId = 0

        ' A Hashtable has no defined enumeration order, so entries go out in no guaranteed order;
        ' an empty table sends nothing and writes no log rows.
        Dim objEnumerator As System.Collections.IDictionaryEnumerator = hsLoanRequestDetail.GetEnumerator

        Do While objEnumerator.MoveNext()
            ' Current is a DictionaryEntry held in an Object, so .Value and .Key below are
            ' resolved at run time.
            obj = objEnumerator.Current

            strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)

            ' Each value is sent unchanged as the full request body, so it must already be in
            ' name/separator/value form, such as the string the other overload returns in offline
            ' mode.
            strRequest = obj.Value
            strKey = obj.Key
            ' Each entry is logged with its own message only.
            parstrErrorMessage = ""

            ' Strips a leading "key", so "key12345" becomes "12345"; a key without the prefix is
            ' used as it is. The stripped key is logged as the loan number.
            If Left(strKey, 3) = "key" Then
                strKey = Mid(strKey, 4)
            End If

            strResponse = ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, _
                                                        strRequestHeader, _
                                                        strRequest, _
                                                        Interface_Name.LoanPrepayment, _
                                                        lngIntegrationLogId)

            ' A failed entry does not stop the loop; the remaining entries are still sent.
            If Trim(strResponse) = "" Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core Banking - Response Not Received"
            Else

                ' Reuses the shared document and Data element, replacing the previous entry's
                ' reply.
                xResponse.LoadXml(strResponse)

                xData = xResponse.DocumentElement("Data")


                If xData.GetElementsByTagName("Status")(0).InnerText <> "S" Then
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "Core Banking - Loan Prepayment Message Failed. Message From Core Banking: " & xData.GetElementsByTagName("ErrorDesc")(0).InnerText
                Else

                    parintIntegrationStatus = enuIntegrationStatus.Success

                End If

            End If

            ' Writes one log row per entry, on success or failure, with the stripped key, True in
            ' the offline slot, and the current message.
            MaintainCoreBankingOrderIntgLogDtl(parstrAssetClass, _
                                               parlngOrderNo, _
                                               parintOrderStage, _
                                               Interface_Name.LoanPrepayment, _
                                               False, _
                                               0, _
                                               lngIntegrationLogId, _
                                               strKey, _
                                               True, _
                                               0, _
                                               "", _
                                               parstrErrorMessage)
            If parintIntegrationStatus = enuIntegrationStatus.Failure Then strFailureMessage = parstrErrorMessage

        Loop

        If strFailureMessage = "" Then
            parintIntegrationStatus = enuIntegrationStatus.Success
        Else
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = strFailureMessage
        End If

    End Sub

    Private Sub LoanRepaymentInCoreBanking(ByVal parstrAssetClass As String, _
                                    ByVal parlngOrderNo As Long, _
                                    ByVal parintOrderStage As enuOrderStage, _
                                    ByVal parstrCoreBankingLoanNo As String, _
                                    ByVal pardecPaymentAmount As Decimal, _
                                    ByVal parstrSettlementType As String, _
                                    ByVal parstrUserName As String, _
                                    ByRef parintIntegrationStatus As enuIntegrationStatus, _
                                    ByRef parstrErrorMessage As String, _
                                    ByVal pblnOffline As Boolean, _
                                    ByRef parstrIntegReqDtl As String)

        ' Starts at 0; in offline mode nothing is sent, so the log receives 0.
        Dim lngIntegrationLogId As Integer
        Dim strPaymentAmount, strTransactionType As String

        If APIAvailable(intIntegrationType, Interface_Name.LoanPrepayment) = False Then
            parintIntegrationStatus = enuIntegrationStatus.Ignored
            parstrErrorMessage = "API for Loan Prepayment does not exists"
            Exit Sub
        End If

        lngIntegrationLogId = 0

        ' The comparison ignores case, so "Full", "FULL" or "full" closes the loan; any other
        ' value, including empty, becomes a partial redemption.
        If LCase(parstrSettlementType) = LCase("Full") Then
            strTransactionType = "CLOSURE" 'if full set to CLOSURE
            strPaymentAmount = ""
        Else
            strTransactionType = "REDEMPTION" 'If partial set to REDEMPTION 
            ' The decimal becomes text in the current culture, e.g. 2500.5 gives "2500.5" where
            ' the separator is a point.
            strPaymentAmount = pardecPaymentAmount
            'passed by user in setteled interface
        End If

        strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)

        strRequest = "ExtLoanNo" & strColumnSeparators & parstrCoreBankingLoanNo & strRowSeparators
        strRequest = strRequest & "PaymentAmount" & strColumnSeparators & strPaymentAmount & strRowSeparators
        strRequest = strRequest & "TransactionType" & strColumnSeparators & strTransactionType & strRowSeparators
        ' The four charge pairs are always empty. With "=" and ";", a full closure of loan L1
        ' reads
        ' "ExtLoanNo=L1;PaymentAmount=;TransactionType=CLOSURE;ChargeCode=;ChargeCurr=;ChargeAmount=;ChargeAccount=".
        strRequest = strRequest & "ChargeCode" & strColumnSeparators & "" & strRowSeparators
        strRequest = strRequest & "ChargeCurr" & strColumnSeparators & "" & strRowSeparators
        strRequest = strRequest & "ChargeAmount" & strColumnSeparators & "" & strRowSeparators
        strRequest = strRequest & "ChargeAccount" & strColumnSeparators & ""

        ' Offline mode returns the built request to the caller without sending it and reports
        ' Success; strings in this form are what the batch overload sends as entry values.
        If pblnOffline Then
            parstrIntegReqDtl = strRequest
            parintIntegrationStatus = enuIntegrationStatus.Success
        Else

            strResponse = ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, _
                                                        strRequestHeader, _
                                                        strRequest, _
                                                        Interface_Name.LoanPrepayment, _
                                                        lngIntegrationLogId)

            ' Unlike the other single-loan methods, failures here do not exit early, so every path
            ' past the API gate reaches the log call.
            If Trim(strResponse) = "" Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core Banking - Response Not Received"
            Else
                xResponse.LoadXml(strResponse)

                xData = xResponse.DocumentElement("Data")


                If xData.GetElementsByTagName("Status")(0).InnerText <> "S" Then
                    parintIntegrationStatus = enuIntegrationStatus.Failure
                    parstrErrorMessage = "Core Banking - Loan Prepayment Message Failed. Message From Core Banking: " & xData.GetElementsByTagName("ErrorDesc")(0).InnerText
                Else

                    parintIntegrationStatus = enuIntegrationStatus.Success

                End If
            End If

        End If

        ' Logs online and offline calls alike, with pblnOffline recorded. The message stays empty
        ' on success unless the caller passed text in, because this method never clears it.
        MaintainCoreBankingOrderIntgLogDtl(parstrAssetClass, _
                                           parlngOrderNo, _
                                           parintOrderStage, _
                                           Interface_Name.LoanPrepayment, _
                                           False, _
                                           0, _
                                           lngIntegrationLogId, _
                                           parstrCoreBankingLoanNo, _
                                           pblnOffline, _
                                           0, _
                                           "", _
                                           parstrErrorMessage)

    End Sub


#End Region


End Class
