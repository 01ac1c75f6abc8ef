' Provides the database lookups, integration-log writes and text-file logging used when an order
' is passed to core banking. The constructor runs first and sets up shared state: the machine
' name, the header separators, the connection string, the next working date after the last end of
' day, and the SqlCommand that objDataAccess runs on. Every lookup method writes its SQL text into
' the shared strSQLQuery field and runs it through objDataAccess, either as a scalar or as a
' DataTable. The two Maintain methods write integration-log rows through objDataAccess_Log
' instead. GetFundTransferFlow and MaintainCoreBankingOrderIntgLogDtl also call LogRequest, which
' appends a block of text to a log file.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Xml
Imports IntegraIntegrationLib.clsIntMiddleware


' This Class Performs All Corebanking Integration Related Functionality

Partial Public Class clsCoreBankingIntegration

#Region " Global Declaration "

    ''' <summary>
    ''' Command that objDataAccess runs on; the constructor sets it to either the caller's
    ''' command or one supplied by clsDataAccess.
    ''' </summary>
    Private objSqlCommand As SqlCommand
    ''' <summary>
    ''' Command given to objDataAccess_Log; nothing in the constructor replaces it, so log
    ''' writes do not go through the caller's command.
    ''' </summary>
    Private objSqlCommand_Log As SqlCommand
    Private objDataAccess As clsDataAccess
    Private objDataAccess_Log As clsDataAccess
    ''' <summary>
    ''' Labels returned by GetFundTransferFlow. The left side of each arrow describes the
    ''' fund-available currency and the right side the debit/credit currency, each judged
    ''' against the base currency code.
    ''' </summary>
    Private Const CONST_STR_FUND_TRF_FLOW_LCY_LCY As String = "LCY->LCY"
    Private Const CONST_STR_FUND_TRF_FLOW_FCY_FCY As String = "FCY->FCY"
    Private Const CONST_STR_FUND_TRF_FLOW_LCY_FCY As String = "LCY->FCY"
    Private Const CONST_STR_FUND_TRF_FLOW_FCY_LCY As String = "FCY->LCY"
    Private Const CONST_STR_FUND_TRF_FLOW_OFCY_AFCY As String = "OFCY->AFCY"
    Private Const CONST_STR_FUND_TRF_FLOW_UNMATCH As String = "UNMATCH"

    ''' <summary>
    ''' Set once in the constructor from the host name.
    ''' </summary>
    Private strMachineName As String
    Private strMachineIP As String

    Private strRequest As String
    Private strResponse As String
    ''' <summary>
    ''' Shared scratch buffer: each query method overwrites it just before running it, so it
    ''' only ever holds the most recent statement.
    ''' </summary>
    Private strSQLQuery As String
    Private blException As Boolean
    Private xResponse As XmlDocument
    Private strRequestHeader As String
    Private strStatus As String
    Private strErrorDesc As String
    Private xData As XmlElement
    Private intIntegrationType As Integer
    ''' <summary>
    ''' Separators placed between names, values and pairs by getHeaderString; the child forms
    ''' double the middle character.
    ''' </summary>
    Private strRowSeparators As String
    Private strColumnSeparators As String
    Private strChildRowSeparators As String
    Private strChildColumnSeparators As String
    ''' <summary>
    ''' Filled from the "DbConnectionStringMain" setting while the constructor runs.
    ''' </summary>
    Private strConnString As String

    ' Guid to Uniquely Identify Each Request
    Private gdCbRequestID As Guid

    ' Fetch Last EOD Date+1
    Private datLastEODDatePlusOneDay As Date
#End Region

#Region " Constructor "

    ''' <summary>
    ''' The order of steps matters. The first objDataAccess is built before any caller command
    ''' is considered, so the connection-string read and the end-of-day lookup both go through
    ''' it. Only afterwards is objSqlCommand chosen, and objDataAccess is rebuilt around the
    ''' caller's command when one is supplied. parintIntegrationID is only stored in
    ''' intIntegrationType.
    ''' </summary>
    Public Sub New( _
        ByVal parintIntegrationID As Integer, _
        ByVal parobjSqlCommand As SqlCommand)

        '------------------------------------------------------
        'Returns: Nothing
        'Date: 15-Oct-2013
        '------------------------------------------------------

        objDataAccess = New clsDataAccess(objSqlCommand)
        ' This instance is never rebuilt below, so MaintainCoreBankingOrderIntgLogHdr and
        ' MaintainCoreBankingOrderIntgLogDtl keep using it whatever command the caller passes
        ' in.
        objDataAccess_Log = New clsDataAccess(objSqlCommand_Log)

        ' Dns.GetHostName returns the local computer's host name, not a fully qualified domain
        ' name.
        strMachineName = Dns.GetHostName
        strMachineIP = "ssds"
        strRequest = String.Empty
        strResponse = String.Empty
        strSQLQuery = String.Empty
        blException = False
        xResponse = New XmlDocument
        strRequestHeader = ""
        strStatus = String.Empty
        strErrorDesc = String.Empty
        ' With these values, a row break in a header string is "$|$" and a name/value break is
        ' "$#$".
        strRowSeparators = "$|$"
        strColumnSeparators = "$#$"
        strChildRowSeparators = "$||$"
        strChildColumnSeparators = "$##$"
        ' Runs on the first objDataAccess, before parobjSqlCommand is examined.
        strConnString = objDataAccess.GetConnectionString("DbConnectionStringMain")

        ' Fetch Last EOD Date+1
        datLastEODDatePlusOneDay = GetLastEODDatePlusOneDay()

        ' The entry points read it back, and 0 means core banking integration is off.
        intIntegrationType = parintIntegrationID

        ' A caller-supplied command replaces the default, so later lookups run on that command
        ' and anything already tied to it.
        If (Not IsNothing(parobjSqlCommand)) Then
            objSqlCommand = parobjSqlCommand
            '--------------------------
            objDataAccess = New clsDataAccess(objSqlCommand)
            '--------------------------
        Else
            ' With no caller command, the command object comes from clsDataAccess itself.
            objSqlCommand = objDataAccess.GetCommandObject()
        End If
    End Sub

#End Region

#Region " Function IsCoreBankingIntegrationEnabledForBank "

    ' IsCoreBankingIntegrationEnabledForBank
    Private Function IsCoreBankingIntegrationEnabledForBank(ByVal parstrBankAccountNo As String) As Boolean

        '--------------------------------------------------------------------------------------------------------------------
        'Purpose: Defines If The Core Banking Integration Is To Be Enabled For The Selected Bank Account Or Not
        'Returns: Boolean
        'Date:  14-Oct-2011
        '--------------------------------------------------------------------------------------------------------------------

        strSQLQuery = "Select IsNull([IsCorebankingIntg], 0) " & _
            "From [dbo].[Hdr_CommonBank] " & _
            "Where [BankAccountNo] = '" & Replace(parstrBankAccountNo, "'", "''") & "'"

        ' Single quotes in the account number are doubled so the value stays inside the SQL
        ' string literal. A null flag is turned into 0 in SQL and then converts to False.
        Return CBool(objDataAccess.ExecuteScalar(strSQLQuery))

    End Function

#End Region

#Region " Function GetLastEODDatePlusOneDay "

    ' GetLastEODDatePlusOneDay
    Private Function GetLastEODDatePlusOneDay() As Date

        '---------------------------------------------------------------
        'Purpose: To Fetch Last EOD Date+1
        'Create: 29-Jul-2010
        '---------------------------------------------------------------

        strSQLQuery = "Select IsNull(((Select Max([ProcessDate]) From [HIST_ProcessLog] " & _
            "Where [MenuID] = 1366 And [Completed] = 'Y') + 1), " & _
            "Cast(Convert(Varchar(10), GetDate(), 101) As DateTime)) As [LastEODDatePlusOneDay]"
        ' SQL Server adds one day when 1 is added to a datetime, so a last completed
        ' ProcessDate of midnight gives midnight of the following day. When no completed row
        ' exists for that MenuID, Convert style 101 cuts GetDate to the date and the Cast
        ' turns it back into a midnight datetime.
        Return CDate(objDataAccess.ExecuteScalar(strSQLQuery))

    End Function

#End Region

#Region " Function GetCurrencyConversionRate "

    ' GetCurrencyConversionRate
    Private Function GetCurrencyConversionRate( _
        ByVal parintFromCurrencyCode As Integer, _
        ByVal parintToCurrencyCode As Integer) As Decimal

        '--------------------------------------------------------------------
        'Purpose: I/P Params - From & To Currency Code
        '         O/P - From Currency = 1 Rate Of To Currency
        'Created: 05-Oct-2011
        '--------------------------------------------------------------------

        ' The codes are passed in reverse order, with the To code first and the From code
        ' second. The date is today's date written as yyyy-MMM-dd with English month
        ' abbreviations, whatever the current culture.
        strSQLQuery = "Select dbo.uspgetcurrencyrate(" & parintToCurrencyCode & ", " & _
            parintFromCurrencyCode & ", '" & Now.Date.ToString("yyyy-MMM-dd", Globalization.CultureInfo.InvariantCulture) & "')"

        ' The scalar result is turned into Decimal with CDec.
        Return CDec(objDataAccess.ExecuteScalar(strSQLQuery))

    End Function

#End Region

#Region " Function GetFundTransferFlow "

    ''' <summary>
    ''' Compares both codes with the base currency from GetBaseCurrencyCode. With base 1: Dr 1
    ''' and Fund 1 gives LCY-&gt;LCY; Dr 2 and Fund 2 gives FCY-&gt;FCY; Dr 2 and Fund 3 gives
    ''' OFCY-&gt;AFCY; Dr 2 and Fund 1 gives LCY-&gt;FCY; Dr 1 and Fund 2 gives FCY-&gt;LCY.
    ''' </summary>
    Private Function GetFundTransferFlow( _
        ByVal parintDrCrCurrencyCode As Integer, _
        ByVal parintFundAvailableInCurrencyCode As Integer) As String

        '---------------------------------------------------------------
        'Purpose: Defines The Currency Flow Of A Fund Transfer
        'Returns: String
        '---------------------------------------------------------------

        Dim intBaseCurrencyCode As Integer = 0
        Dim strLCYFCYFlow As String = String.Empty

        intBaseCurrencyCode = GetBaseCurrencyCode()

        ' The step-number argument carries the base currency code, so it appears on the "Step
        ' Number" line of the log file. The name and value arrays are the same fixed
        ' placeholders in every call in this method.
        LogRequest("GetFundTransferFlow intBaseCurrencyCode", intBaseCurrencyCode, enuLogType.Parameter, _
            New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", _
                "blIsExchangeBasedOrder", "parstrUserName", "parintOrderStage", "parintIntegrationStatus", _
                "parstrErrorMessage"}, _
            New Object() {"MF", "", "", "", True, "", "", "", ""})

        ' Both codes equal the base currency, so neither side is foreign.
        If intBaseCurrencyCode = parintDrCrCurrencyCode And intBaseCurrencyCode = parintFundAvailableInCurrencyCode Then
            strLCYFCYFlow = CONST_STR_FUND_TRF_FLOW_LCY_LCY

            LogRequest("GetFundTransferFlow parintDrCrCurrencyCode", parintDrCrCurrencyCode, enuLogType.Parameter, _
                New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", _
                    "blIsExchangeBasedOrder", "parstrUserName", "parintOrderStage", "parintIntegrationStatus", _
                    "parstrErrorMessage"}, _
                New Object() {"MF", "", "", "", True, "", "", "", ""})
        ElseIf Not (intBaseCurrencyCode = parintDrCrCurrencyCode) And Not (intBaseCurrencyCode = parintFundAvailableInCurrencyCode) Then
            ' Both codes are foreign here; what remains is whether they are the same foreign
            ' currency or two different ones.
            If parintDrCrCurrencyCode = parintFundAvailableInCurrencyCode Then
                strLCYFCYFlow = CONST_STR_FUND_TRF_FLOW_FCY_FCY
            Else
                strLCYFCYFlow = CONST_STR_FUND_TRF_FLOW_OFCY_AFCY
            End If

            ' Logs the debit/credit currency code through the step-number slot.
            LogRequest("GetFundTransferFlow parintDrCrCurrencyCode", parintDrCrCurrencyCode, enuLogType.Parameter, _
                New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", _
                    "blIsExchangeBasedOrder", "parstrUserName", "parintOrderStage", "parintIntegrationStatus", _
                    "parstrErrorMessage"}, _
                New Object() {"MF", "", "", "", True, "", "", "", ""})
        Else
            ' This branch is reached when exactly one of the two codes equals the base
            ' currency; the checks below decide which one it is.
            If intBaseCurrencyCode = parintFundAvailableInCurrencyCode And Not (parintFundAvailableInCurrencyCode = parintDrCrCurrencyCode) Then
                strLCYFCYFlow = CONST_STR_FUND_TRF_FLOW_LCY_FCY
            ElseIf intBaseCurrencyCode = parintDrCrCurrencyCode And Not (parintDrCrCurrencyCode = parintFundAvailableInCurrencyCode) Then
                ' The debit/credit side is the base currency and the fund-available side is
                ' foreign.
                strLCYFCYFlow = CONST_STR_FUND_TRF_FLOW_FCY_LCY
            Else
                strLCYFCYFlow = CONST_STR_FUND_TRF_FLOW_UNMATCH
            End If

            ' Logs the fund-available currency code through the step-number slot.
            LogRequest("GetFundTransferFlow parintFundAvailableInCurrencyCode", parintFundAvailableInCurrencyCode, enuLogType.Parameter, _
                New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", _
                    "blIsExchangeBasedOrder", "parstrUserName", "parintOrderStage", "parintIntegrationStatus", _
                    "parstrErrorMessage"}, _
                New Object() {"MF", "", "", "", True, "", "", "", ""})
        End If

        ' Writes step 20 with the placeholder values; the chosen label itself does not appear
        ' in the file.
        LogRequest("GetFundTransferFlow strLCYFCYFlow", 20, enuLogType.Parameter, _
            New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", _
                "blIsExchangeBasedOrder", "parstrUserName", "parintOrderStage", "parintIntegrationStatus", _
                "parstrErrorMessage"}, _
            New Object() {"MF", "", "", "", True, "", "", "", ""})

        Return strLCYFCYFlow

    End Function

#End Region

#Region " Function GetCoreBankingOrderIntgLog "

    ''' <summary>
    ''' Runs usp_GetCoreBankingOrderIntgLog. The asset class is quoted with doubled single
    ''' quotes, and the Long order number is written into the text as a bare number.
    ''' </summary>
    Private Function GetCoreBankingOrderIntgLog( _
        ByVal parstrAssetClass As String, _
        ByVal parlngOrderNo As Long) As DataTable

        '--------------------------------------------------------------------------------------------------------------------------------
        'Purpose: Fetch Corebanking Order Integration log Related To An Order
        'Return Type: datatable( [OrderStageID], [ResponseDateTime], [APICallStatusName], [APICallStatusShortName], [[ResponseIntgRefNo]], 
        '                        [ResponseAPIRefNo], [IsLinkRollbackAPICall], [RollbackStatus], [RollbackStatusName], 
        '                        [RollbackStatusShortName], [RollbackDateTime], [RollbackIntgRefNo], [RollbackAPIRefNo], [RollbackOrderNo], 
        '                        [RollbackDataCreateDate], [RollbackDataModifyDate], [RollbackDataCreateBy], [RollbackDataModifyBy], [GroupOrder],                                   [InterfaceID], [ResponseAPICallDate],[InterfaceName], [APIRefNo])
        'Created:  06-Aug-2013
        '--------------------------------------------------------------------------------------------------------------------------------

        strSQLQuery = "Exec [dbo].[usp_GetCoreBankingOrderIntgLog] @AssetClass = '" & Replace(parstrAssetClass, "'", "''") & _
            "', @OrderNo = " & parlngOrderNo

        ' Returns the procedure's result set as supplied by clsDataAccess.GetTableBySQLQuery.
        Return (objDataAccess.GetTableBySQLQuery(strSQLQuery))

    End Function

#End Region

#Region " Function GetOrderDetails "

    ''' <summary>
    ''' Runs usp_GetOrderDetails with the same argument handling as GetCoreBankingOrderIntgLog.
    ''' </summary>
    Private Function GetOrderDetails( _
        ByVal parstrAssetClass As String, _
        ByVal parlngOrderNo As Long) As DataTable

        '----------------------------------------------------------------------
        'Purpose: Fetch Additional Corebanking Integration Info
        'Return Type: datatable(  )                        
        'Created: 11-Sep-2013
        '----------------------------------------------------------------------

        strSQLQuery = "Exec [dbo].[usp_GetOrderDetails] @AssetClass = '" & Replace(parstrAssetClass, "'", "''") & _
            "', @OrderNo = " & parlngOrderNo

        Return (objDataAccess.GetTableBySQLQuery(strSQLQuery))

    End Function

#End Region

#Region " Function IsClientWithNoCreditFacility "

    ''' <summary>
    ''' The batch declares a bit variable, runs the procedure with that variable as an Output
    ''' parameter, and then Selects it, so the scalar call receives the output value. When no
    ''' order is given, an empty asset class and order number 0 are sent.
    ''' </summary>
    Private Function IsClientWithNoCreditFacility( _
        ByVal parlngAccountCode As Long, _
        Optional ByVal parstrRedOrdAssetClass As String = "", _
        Optional ByVal parlngRedOrdOrderNo As Long = 0) As Boolean

        '----------------------------------------------------------------------
        'Purpose: Checks Whether The Client Has No Credit Facility
        'Returns: Boolean
        '----------------------------------------------------------------------

        strSQLQuery = "Declare @IsClientWithNoCredFac Bit  " & _
            "Exec [dbo].[usp_CheckClientWithNoCreditFacility] @AccountCode = " & parlngAccountCode & _
            ", @IsClientWithNoCredFac = @IsClientWithNoCredFac Output,  @RedOrdAssetClass = '" & _
            Replace(parstrRedOrdAssetClass, "'", "''") & _
            "', @RedOrdOrderNo = " & parlngRedOrdOrderNo & _
            "  Select @IsClientWithNoCredFac As IsClientWithNoCredFac"

        ' CBool turns the selected bit into the Boolean result.
        Return CBool(objDataAccess.ExecuteScalar(strSQLQuery))

    End Function

#End Region

#Region " Function GetCreditFacilitySettlementHeaderDtl "

    ''' <summary>
    ''' Runs usp_CreditFacilityDetail with OutputType HEADER, filtering only by header ID; every
    ''' other argument is fixed at 0 or an empty string.
    ''' </summary>
    Private Function GetCreditFacilitySettlementHeaderDtl(ByVal parlngCreditFacilitySettHeaderID As Long) As DataTable

        '----------------------------------------------------------------------
        'Purpose: Fetch Credit Facility Settlement Header Details
        'Return Type: datatable
        '----------------------------------------------------------------------

        strSQLQuery = "Exec [dbo].[usp_CreditFacilityDetail] @OutputType = 'HEADER', @HeaderID = " & _
            parlngCreditFacilitySettHeaderID & _
            ",  @DetailID = 0, @AssetClass = '', @ProceedType = '', @SecurityCode = 0, @AccountCode = 0, " & _
            " @TransactionNo = 0, @IXNERIALoanNo = '', @UserID = ''"

        Return objDataAccess.GetTableBySQLQuery(strSQLQuery)

    End Function

#End Region

#Region " Function GetCreditFacilitySettlementDetailDtl "

    ''' <summary>
    ''' Same procedure as the header lookup, but with OutputType DETAIL and with both the header
    ''' ID and the detail ID supplied.
    ''' </summary>
    Private Function GetCreditFacilitySettlementDetailDtl( _
        ByVal parlngCreditFacilitySettHeaderID As Long, _
        ByVal parlngCreditFacilitySettDetailID As Long) As DataTable

        '----------------------------------------------------------------------
        'Purpose: Fetch Credit Facility Settlement Detail Details
        'Return Type: datatable
        '----------------------------------------------------------------------

        strSQLQuery = "Exec [dbo].[usp_CreditFacilityDetail] @OutputType = 'DETAIL', @HeaderID = " & _
            parlngCreditFacilitySettHeaderID & _
            ",  @DetailID = " & parlngCreditFacilitySettDetailID & _
            ", @AssetClass = '', @ProceedType = '',  @SecurityCode = 0, @AccountCode = 0, " & _
            " @TransactionNo = 0, @IXNERIALoanNo = '', @UserID = ''"

        Return objDataAccess.GetTableBySQLQuery(strSQLQuery)

    End Function

#End Region

#Region " Function VantageIntegration "

    ''' <summary>
    ''' Reads the value of a fixed parameter code through ufn_GetParaValueByParaCode.
    ''' </summary>
    Private Function VantageIntegration() As Boolean

        '----------------------------------------------------------------------
        'Purpose: Checks Whether The Vantage Integration Is Enabled
        'Returns: Boolean
        '----------------------------------------------------------------------

        strSQLQuery = "Select dbo.ufn_GetParaValueByParaCode('FAW_VantageIntegration_Order_0028', 'DEVFA')"

        ' CBool accepts Boolean, numeric, or text such as "True" or "1"; any other value
        ' raises InvalidCastException.
        Return CBool(objDataAccess.ExecuteScalar(strSQLQuery))

    End Function

#End Region

#Region " Function APIAvailable "

    ''' <summary>
    ''' Looks up the interface by name with Interface_Type fixed at 1; parintIntegrationType
    ''' does not take part in the query.
    ''' </summary>
    Private Function APIAvailable( _
        ByVal parintIntegrationType As Integer, _
        ByVal parstrAPIName As String) As Boolean

        '----------------------------------------------------------------------
        'Purpose: Checks Whether The Middleware Interface Is Active
        'Returns: Boolean
        '----------------------------------------------------------------------

        strSQLQuery = "Select isnull([IsActive],0) From [dbo].[hdrMiddlewareInterface] " & _
            "Where [Interface_Type] = 1 and [Interfaceid] = '" & Replace(parstrAPIName, "'", "''") & "'"

        ' A null IsActive is treated as 0 and returns False.
        Return CBool(objDataAccess.ExecuteScalar(strSQLQuery))

    End Function

#End Region

#Region " Sub MaintainCoreBankingOrderIntgLogHdr "

    ''' <summary>
    ''' Sends the header row to Usp_MaintainCoreBankingOrderIntgLogHdr through
    ''' objDataAccess_Log. The enuOrderStage value is written as its underlying number, and the
    ''' request ID is quoted with doubled single quotes.
    ''' </summary>
    Private Sub MaintainCoreBankingOrderIntgLogHdr( _
        ByVal parstrAssetClass As String, _
        ByVal parlngOrderNo As Long, _
        ByVal parstrRequestID As String, _
        ByVal parintOrderStage As enuOrderStage, _
        ByVal parintReqStatusID As Integer)

        '---------------------------------------------------------
        'Purpose: To Insert/ Update Corebanking Order Integration Log Hdr
        'Create: 29-Jul-2010
        'Modify: 21-Oct-2014; Added Parameter [RequestID] & 
        '                     [parstrRequestID] For Populate
        '                     [RequestID] Into The Table
        '                     [Dtl_CoreBankingOrderIntgLog]                          
        '---------------------------------------------------------

        strSQLQuery = "Exec [dbo].[Usp_MaintainCoreBankingOrderIntgLogHdr] " & _
            "@AssetClass = '" & Replace(parstrAssetClass, "'", "''") & _
            "', @OrderNo = " & parlngOrderNo & _
            ",  @OrderStageID = " & parintOrderStage & _
            ", @RequestID = '" & Replace(parstrRequestID, "'", "''") & _
            "', @ReqStatusID = " & parintReqStatusID & _
            ""
        ' Runs on the log data-access object, not objDataAccess.
        objDataAccess_Log.ExecuteNonQuery(strSQLQuery)

    End Sub

#End Region

#Region " Sub MaintainCoreBankingOrderIntgLogDtl "

    ''' <summary>
    ''' Maps the interface to a name and an application name, fetches the next sequence number
    ''' for the order, and inserts one detail row, logging steps 31 and 32 to the file around
    ''' the insert. The four core-banking interface checks come before the integration flag, so
    ''' those IDs keep their names even when the flag is True. Interfaces tested after the flag
    ''' are only named when it is False. When nothing matches, both names are inserted as empty
    ''' strings.
    ''' </summary>
    Private Sub MaintainCoreBankingOrderIntgLogDtl( _
        ByVal parstrAssetClass As String, _
        ByVal parlngOrderNo As Long, _
        ByVal parintOrderStage As enuOrderStage, _
        ByVal parintInterfaceID As Interface_Name, _
        ByVal parblIsVantageIntegration As Boolean, _
        ByVal parintVantageIntegrationInterfaceNo As _
        VantageIntegrationInterface, _
        ByVal parlngResponseIntgRefNo As Long, _
        ByVal parstrResponseAPIRefNo As String, _
        ByVal parblIsRollback As Boolean, _
        ByVal parlngRollbackIntgRefNo As Long, _
        ByVal parstrRollbackAPIRefNo As String, _
        ByVal parxmlVantageParameterXML As String)

        '-----------------------------------------------------------------------------------------
        'Purpose: To Insert Corebanking Order Integration Log Dtl
        'Create: 29-Jul-2010
        'Modify: 04-Aug-2013; Added New Fields Within The Table [Dtl_CoreBankingOrderIntgLog]
        '                     Like - [InterfaceID], [InterfaceName],
        '                     [ResponseIntgRefNo],
        '                     [ResponseAPIRefNo], [RollbackStatus],
        '                     [RollbackDateTime], [RollbackIntgRefNo]
        '                     [RollbackAPIRefNo]
        '        20-Oct-2014; Added New Parameter [parxmlVantageParameterXML] For Populate
        '                     Data Within The Table [Dtl_CoreBankingOrderIntgLog] Like - [VantageParameterXML]
        '-----------------------------------------------------------------------------------------

        Dim intSeqNo As Integer = 0
        ' Stays empty unless one of the branches below assigns it.
        Dim strApplicationName As String = String.Empty
        Dim strInterfaceName As String = String.Empty

        ' InterfaceID
        If parintInterfaceID = Interface_Name.UnauthorizedDebitEntry Then
            strInterfaceName = "UnauthorizedDebitEntry"
            strApplicationName = "Core Banking"
        ElseIf parintInterfaceID = Interface_Name.AccountUnHold Then
            strInterfaceName = "AccountUnHold"
            strApplicationName = "Core Banking"
        ElseIf parintInterfaceID = Interface_Name.AccountHold Then
            strInterfaceName = "AccountHold"
            strApplicationName = "Core Banking"
        ElseIf parintInterfaceID = Interface_Name.AuthorizeTheDebitEntry Then
            strInterfaceName = "AuthorizeTheDebitEntry"
            strApplicationName = "Core Banking"
        ElseIf parblIsVantageIntegration Then
            ' Check For Vantage Integration
            If parintVantageIntegrationInterfaceNo = _
                VantageIntegrationInterface.LoanCreation Then
                strInterfaceName = "LoanCreationInVantage"
            ElseIf parintVantageIntegrationInterfaceNo = _
                VantageIntegrationInterface.LoanDisbursment Then
                strInterfaceName = "LoanDisbursmentInVantage"
            ElseIf parintVantageIntegrationInterfaceNo = _
                VantageIntegrationInterface.LoanRepayment Then
                strInterfaceName = "LoanRepaymentInVantage"
            ElseIf parintVantageIntegrationInterfaceNo = _
                VantageIntegrationInterface.VantageIntegrationParameter Then
                strInterfaceName = "VantageIntegrationParameter"
            End If
            ' The application name is set whenever the flag is True, even if none of the
            ' sub-interface values matched.
            strApplicationName = "Vantage"
            ' Check For Vantage Integration
        ElseIf parintInterfaceID = Interface_Name.LoanCreationInT24 Or _
            parintInterfaceID = Interface_Name.LoanPrincipalIncrease Then
            ' Check T24 API
            If parintInterfaceID = Interface_Name.LoanCreationInT24 Then
                strInterfaceName = "LoanCreationInT24"
            ElseIf parintInterfaceID = Interface_Name.LoanPrincipalIncrease Then
                strInterfaceName = "LoanPrincipalIncrease"
            End If
            strApplicationName = "Core Banking"
        ElseIf parintInterfaceID = Interface_Name.AccountBalanceTransfer Then
            strInterfaceName = "AccountBalanceTransfer"
            strApplicationName = "Core Banking"
        ElseIf parintInterfaceID = Interface_Name.LoanPrepayment Then
            strInterfaceName = "LoanPrepayment"
            strApplicationName = "Core Banking"
        ElseIf parintInterfaceID = Interface_Name.SecurityHoldingsUpdateOnline Then
            strInterfaceName = "SecurityHoldingsUpdateOnline"
            strApplicationName = "Core Banking"
        End If
        ' InterfaceID

        ' Fetch New SeqNo
        strSQLQuery = "Select (IsNull(Max(IsNull(SequenceNo, 0)), 0) + 1) As [MaxSequenceNo] " & _
            "From [dbo].[Dtl_CoreBankingOrderIntgLog]  " & _
            "Where [AssetClass] = '" & Replace(parstrAssetClass, "'", "''") & _
            "' And [OrderNo] = " & parlngOrderNo & ""
        ' Counts per asset class and order number: existing sequence numbers 1, 2 and 3 give
        ' 4, and an order with no rows gives 1.
        intSeqNo = CInt(objDataAccess_Log.ExecuteScalar(strSQLQuery))
        ' Fetch New SeqNo

        LogRequest("MaintainCoreBankingOrderIntgLogDtl", 31, enuLogType.Parameter, _
            New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", _
                "blIsExchangeBasedOrder", "parstrUserName", "parintOrderStage", "parintIntegrationStatus", _
                "parstrErrorMessage"}, _
            New Object() {parstrAssetClass, parlngOrderNo, "", "", True, "", parintOrderStage, "", ""})

        ' Insert Common Info
        strSQLQuery = "Insert Into [dbo].[Dtl_CoreBankingOrderIntgLog] " & _
            "([AssetClass], [OrderNo], [OrderStageID], [ApplicationName], " & _
            " [InterfaceID], [InterfaceName], [SequenceNo], [ResponseDateTime], " & _
            "[ResponseIntgRefNo], [ResponseAPIRefNo], " & _
            " [RollbackStatus], [RollbackDateTime], [RollbackIntgRefNo], [RollbackAPIRefNo], [RequestID], [VantageParameterXML]) " & _
            " Values ('" & Replace(parstrAssetClass, "'", "''") & _
            "', " & parlngOrderNo & _
            ", " & parintOrderStage & _
            ", '" & strApplicationName & "',  " & parintInterfaceID & _
            ", '" & strInterfaceName & "', " & intSeqNo & _
            ", GetDate(), " & parlngResponseIntgRefNo & _
            ",  '" & Replace(parstrResponseAPIRefNo, "'", "''") & _
            "', 0, Null, Null, Null,'" & gdCbRequestID.ToString() & "', '" & _
            Replace(parxmlVantageParameterXML, "'", "''") & "')"
        ' The insert runs through objDataAccess_Log.
        objDataAccess_Log.ExecuteNonQuery(strSQLQuery)
        ' Insert Common Info

        LogRequest("MaintainCoreBankingOrderIntgLogDtl", 32, enuLogType.Parameter, _
            New String() {"parstrAssetClass", "parlngOrderNo", "strTransactionType", "blIsChildOrder", _
                "blIsExchangeBasedOrder", "parstrUserName", "parintOrderStage", "parintIntegrationStatus", _
                "parstrErrorMessage"}, _
            New Object() {parstrAssetClass, parlngOrderNo, "", "", True, "", parintOrderStage, "", ""})

    End Sub

#End Region

#Region " Function FetchParameterForIntegrationWithVantage "

    ''' <summary>
    ''' Runs usp_GetParameterForIntegrationWithVantage. The Boolean confirmed flag is written
    ''' into the SQL text as True or False, and the Long arguments as bare numbers.
    ''' </summary>
    Private Function FetchParameterForIntegrationWithVantage( _
        ByVal parstrAssetClass As String, _
        ByVal parlngDetailID As Long, _
        ByVal parstrUserID As String, _
        ByVal parlngOrderNo As Long, _
        ByVal parblIsConfirmedOrder As Boolean) As DataTable

        '---------------------------
        'Purpose: Fetch Parameters
        'Create: 5-Aug-2011
        '---------------------------

        strSQLQuery = "Exec [dbo].[usp_GetParameterForIntegrationWithVantage] @AssetClass = '" & _
            Replace(parstrAssetClass, "'", "''") & "', @DetailID = " & parlngDetailID & ", @UserID = '" & _
            Replace(parstrUserID, "'", "''") & _
            "', @OrderNo = " & parlngOrderNo & ", @IsConfirmedOrder = " & parblIsConfirmedOrder & ""

        ' Returns the procedure's result set as supplied by clsDataAccess.GetTableBySQLQuery.
        Return objDataAccess.GetTableBySQLQuery(strSQLQuery)


    End Function

#End Region

#Region " Function GetCurrencyDecimal "

    'GetCurrencyDecimal
    Private Function GetCurrencyDecimal(ByVal parintCurrencyCode As Integer) As Integer

        '------------------------------------
        'Purpose:Fetch Currency Decimal Value
        'Created:24-Oct-2010
        '------------------------------------

        Dim intCurrencyDecimal As Integer = 2
        ' A null hccurrencydecimal becomes 2 inside the query.
        strSQLQuery = "Select IsNull([hccurrencydecimal], 2) As [hccurrencydecimal] From [dbo].[Hdr_Currency] " & _
            "Where [CurrencyCode] = " & parintCurrencyCode

        ' The default of 2 set above is replaced by whatever the query returns.
        intCurrencyDecimal = CInt(objDataAccess.ExecuteScalar(strSQLQuery))
        Return intCurrencyDecimal
    End Function

#End Region

#Region " Function GetBaseCurrencyCode "

    ''' <summary>
    ''' The query has no filter, so the base currency comes from whatever the scalar call
    ''' returns for Hdr_User. A null value becomes 0.
    ''' </summary>
    Private Function GetBaseCurrencyCode() As Integer

        '-----------------------------------------------
        'Purpose: Fetch Base Currency Code From Hdr_User
        'Created:18-Oct-2010
        '-----------------------------------------------

        strSQLQuery = "Select IsNull([BaseCurrency], 0) As [BaseCurrency] From Hdr_User"
        ' GetFundTransferFlow depends on this value to classify every currency code.
        Return CInt(objDataAccess.ExecuteScalar(strSQLQuery))

    End Function

#End Region

#Region " Function GetBaseCurrencyShortName "

    ''' <summary>
    ''' The subquery applies the same null-to-0 rule as GetBaseCurrencyCode, so both methods
    ''' resolve to the same currency.
    ''' </summary>
    Private Function GetBaseCurrencyShortName() As String

        '-----------------------------------------------
        'Purpose: Fetch Base Currency ShortName
        'Created:04-Aug-2010
        '-----------------------------------------------

        strSQLQuery = "Select [ShortName] From Hdr_Currency " & _
            "Where [CurrencyCode] In (Select IsNull([BaseCurrency], 0) As [BaseCurrency] From Hdr_User)"
        ' CStr turns the returned ShortName into a String.
        Return CStr(objDataAccess.ExecuteScalar(strSQLQuery))

    End Function

#End Region

#Region " Sub LogRequest "

    ''' <summary>
    ''' Appends one block to a text file: a separator line, the current time, the function name,
    ''' the step number, then one line for each name/value pair, then a closing separator. The
    ''' file is opened and closed on every call.
    ''' </summary>
    Private Sub LogRequest( _
        ByVal parstrFunctionName As String, _
        ByVal parintStepNumber As Integer, _
        ByVal parenuLogType As enuLogType, _
        ByVal strParamNameArray() As String, _
        ByVal ParamArray objParamValueArray() As Object)

        '----------------------------------------------------------------------------------------------
        'Purpose: Sub Creates Log File For Core Banking
        'Date:  20-Jul-2010
        '----------------------------------------------------------------------------------------------

        Dim strCbReqLogPath As String
        Dim objSW As StreamWriter
        Dim intCount As Integer

        ' The setting is joined directly to the file name, so it needs a trailing path
        ' separator: "C:\Logs\" gives "C:\Logs\corebankinglog.txt".
        strCbReqLogPath = ConfigurationSettings.AppSettings("CoreBankingLog") & "corebankinglog.txt"

        ' Check To See If The Log File Exists On The Path Or Not
        If Not (File.Exists(strCbReqLogPath)) Then
            ' If The File Does Not Exist Create It
            File.Create(strCbReqLogPath).Close()
        End If

        ' Closing the handle returned by File.Create first means the file is not still held
        ' open when AppendText opens it.
        objSW = File.AppendText(strCbReqLogPath)

        objSW.WriteLine("===================================================")
        objSW.WriteLine("DateTime: " & Now())
        objSW.WriteLine("Function Name: " & parstrFunctionName)
        objSW.WriteLine("Step Number: " & parintStepNumber)
        objSW.WriteLine("Log Details:")

        ' When the two arrays differ in length, no detail lines are written, but the header
        ' lines and the closing separator still are.
        If strParamNameArray.Length = objParamValueArray.Length Then
            For intCount = 0 To strParamNameArray.Length - 1
                ' The log type only chooses the line label; the values are written the same
                ' way in both cases.
                If parenuLogType = clsCoreBankingIntegration.enuLogType.Parameter Then
                    objSW.WriteLine(("Param Name / Param Value: " & strParamNameArray(intCount) & " / ") & objParamValueArray(intCount))
                Else
                    objSW.WriteLine(("Return Variable Name / Return Variable Value: " & strParamNameArray(intCount) & " / ") & objParamValueArray(intCount))
                End If
            Next
        End If

        objSW.WriteLine("===================================================")

        ' Flush and Close write the block to disk and release the file before the next call
        ' reopens it.
        objSW.Flush()
        objSW.Close()
        objSW.Dispose()
        objSW = Nothing

    End Sub

#End Region

#Region " Function GetHeaderString "

    ''' <summary>
    ''' The strMachineIP parameter has the same name as the field and hides it, so the caller's
    ''' value is the one used here.
    ''' </summary>
    Private Function getHeaderString( _
        ByVal strUserId As String, _
        ByVal strMachineId As String, _
        ByVal strMachineIP As String) As String
        '---------------------------------------------------------------------------
        'Purpose: Returns header String with the help of User Id, MachineId, 
        '         MachineIP
        'Created: 06-APR-09; 12-Mar-2010
        '---------------------------------------------------------------------------

        Dim strReturnValue As String

        ' Each name and value is joined by the column separator, and the pairs are joined by
        ' the row separator, with none after the last pair. For example, user u1, machine m1
        ' and IP x give
        ' "AppUserId$#$u1$|$TxnRefNum$#$1234$|$BranchCode$#$5678$|$MachineId$#$m1$|$MachineIP$#$x".
        strReturnValue = "AppUserId" & strColumnSeparators & strUserId & strRowSeparators
        ' TxnRefNum and BranchCode are fixed literals, not taken from any parameter.
        strReturnValue = strReturnValue & "TxnRefNum" & strColumnSeparators & "1234" & strRowSeparators
        strReturnValue = strReturnValue & "BranchCode" & strColumnSeparators & "5678" & strRowSeparators
        strReturnValue = strReturnValue & "MachineId" & strColumnSeparators & strMachineId & strRowSeparators
        strReturnValue = strReturnValue & "MachineIP" & strColumnSeparators & strMachineIP

        Return strReturnValue
    End Function

#End Region

#Region " Function GetBankDetailsByAccountCode "

    ' GetBankDetailsByAccountCode

    Private Function GetBankDetailsByAccountCode(ByVal parBankAccountCode As String) As DataTable

        ' --------------------------------------------------------------
        'Purpose: Function returns details for a Bank
        'Created: 07-APR-09; 03-Aug-2011
        '--------------------------------------------------------------

        strSQLQuery = "select [BankCode], [BankName], [BankAccountNo], CB.[currencycode] , HC.[ShortName] , " & _
            "HC.[isocode] " & _
            " From [dbo].[Hdr_CommonBank] CB " & _
            " left outer join [Hdr_Currency] HC on CB.currencycode = HC.CurrencyCode " & _
            "Where [BankAccountNo] = '" & Replace(parBankAccountCode, "'", "''") & "'"

        ' Only the first table of the returned DataSet is used.
        Return objDataAccess.GetDataSetBySQLQuery(strSQLQuery).Tables(0)

    End Function

#End Region

End Class
