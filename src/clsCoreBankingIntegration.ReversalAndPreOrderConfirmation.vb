' Reverses core banking transactions and runs the ordered chain of steps that a purchase order
' goes through before confirmation. CoreBankingReverseAPI sends one transaction reference, parses
' the XML reply and records the returned reference against the original log entry.
' PreOrderConfirmation runs a sequence of helper calls: debit entry, fund release, authorisation,
' then the loan steps. Each step stops the chain as soon as the ByRef status reads Failure. The
' request, response, XML and SQL fields are instance state that each call overwrites, so two calls
' on one instance must not overlap.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Data.SqlClient
Imports MWIPWD
Imports System.Math
Imports System.Data.Common
Partial Public Class clsCoreBankingIntegration


    ''' <summary>
    ''' Reports its outcome only through parintIntegrationStatus and parstrErrorMessage. On a Status
    ''' of "S", it passes the TransactionId from the reply to UpdateCoreBankingRequestForRollback,
    ''' together with pintLogID, step 1 and lngLogID as the request call leaves it.
    ''' </summary>
    Private Sub CoreBankingReverseAPI(ByVal parintInterfaceID As IntegraIntegrationLib.clsIntMiddleware.Interface_Name, ByVal pstrInterface_Name As String, ByVal pintLogID As Integer, ByVal pstrResponseAPIRefNo As String, ByVal parstrUserName As String, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String)
        Dim lngLogID As Integer = 0
        Dim strCoreBankingRefNo As String
        Try
            ''-----------Preparation of Request string 
            strRequestHeader = getHeaderString(parstrUserName, strMachineName, strMachineIP)         '----------Get header information string 
            strRequest = "TransactionId" & strColumnSeparators & pstrResponseAPIRefNo

            strResponse = ProcessIntegraRequestAndReturnIntegraResponse(parstrUserName, strRequestHeader, strRequest, _
            parintInterfaceID, lngLogID)
            LogRequest(parintInterfaceID.ToString(), 1, enuLogType.Request, New String() {"parstrUserName", "strRequestHeader", "strRequest"}, _
                       New Object() {parstrUserName, strRequestHeader, strRequest})
            ' An empty or whitespace-only reply is failed here, before LoadXml is ever given text
            ' that cannot be parsed.
            If Trim(strResponse) = "" Then
                parintIntegrationStatus = enuIntegrationStatus.Failure
                parstrErrorMessage = "Core Banking - Response Not Received"
                Exit Sub
            End If

            ''-----------ReSet Response XML

            xResponse.LoadXml(strResponse)
            ' Status, TransactionId and ErrorDesc are all read by tag name under this Data
            ' element, and only the first match of each is used.
            xData = xResponse.DocumentElement.Item("Data")


            ' Only the exact value "S" counts as success. Any other value, including a lowercase
            ' "s", falls to the failure branch.
            If xData.GetElementsByTagName("Status").Item(0).InnerText = "S" Then
                strCoreBankingRefNo = xData.GetElementsByTagName("TransactionId").Item(0).InnerText
                parintIntegrationStatus = enuIntegrationStatus.Success
                parstrErrorMessage = ""
                ' Links the reversal's own reference to the log entry of the transaction being
                ' reversed.
                UpdateCoreBankingRequestForRollback(pintLogID, strCoreBankingRefNo, 1, lngLogID)
            Else
                parintIntegrationStatus = enuIntegrationStatus.Failure
                ' The message combines the interface name with the reply's ErrorDesc, so the
                ' caller can tell which reversal failed.
                parstrErrorMessage = "Core Banking - " & pstrInterface_Name & " Failed. Message From Core Banking: " & xData.GetElementsByTagName("ErrorDesc").Item(0).InnerText
            End If

        Catch ex As Exception
            ' Status and message are assigned before the exception is rethrown, so a caller that
            ' catches it still finds Failure in its ByRef arguments.
            parintIntegrationStatus = enuIntegrationStatus.Failure
            parstrErrorMessage = "Core Banking - " & pstrInterface_Name & " Failed. " & ex.Message
            Throw ex
        End Try
    End Sub

    '-------Integration between Vantage And CoreBanking is done here

    Private Sub PreOrderConfirmation(ByVal parstrAssetClass As String, ByVal parlngOrderNo As Long, _
    ByVal parstrTransactionType As String, ByVal parblIsChildOrder As Boolean, _
    ByVal parlngParentOrderNo As Long, ByVal parblIsExchangeBasedOrder As Boolean, _
    ByVal parstrUserName As String, ByVal parintOrderStage As enuOrderStage, _
    ByVal parblIsConfirmedOrder As Boolean, ByRef parintIntegrationStatus As enuIntegrationStatus, ByRef parstrErrorMessage As String)

        ' Works only on purchases. For any other transaction type the method returns without
        ' touching the ByRef status or message, so they keep whatever the caller passed in.
        Dim dtVantageParameters As DataTable = Nothing
        Dim dtOutputFromVantage As DataTable = Nothing
        Dim dtParentLoan As DataTable = Nothing
        Dim lngCreditAppNo As Long
        Dim strSanctionNo As String
        Dim strCoreBankingFlag As String
        Dim strCoreBankingLoanNo As String
        Dim strParameter As String = String.Empty
        Dim strUnauthorizedDebitEntryTransactionId As String

        ' These start empty or zero because they are passed on to later steps. A sanction number
        ' that is still empty after loan creation is filled from the parent order further down.
        strSanctionNo = String.Empty
        strCoreBankingFlag = String.Empty
        strCoreBankingLoanNo = String.Empty
        strUnauthorizedDebitEntryTransactionId = String.Empty
        lngCreditAppNo = 0

        If parstrTransactionType.ToUpper() = "PURCHASE" Then
            ' At OrderConfirmation, MA and non-exchange MF orders go straight to disbursement.
            ' Every other case takes the full chain below. For example, an exchange-based MF order
            ' at confirmation, or an MA order at OrderApply, both take the full chain.
            If parintOrderStage = enuOrderStage.OrderConfirmation And ((parstrAssetClass = "MA") Or (parstrAssetClass = "MF" And Not parblIsExchangeBasedOrder)) Then
                'Online Interface with Vantage

                dtVantageParameters = FetchParameterForIntegrationWithVantage(parstrAssetClass, 0, parstrUserName, parlngOrderNo, parblIsConfirmedOrder)
                ' With no parameter row, nothing is called and the status is left untouched.
                If dtVantageParameters.Rows.Count > 0 Then
                    strParameter = dtVantageParameters.Rows(0)("Parameter")

                    ' A blank parameter is failed here rather than being passed to the
                    ' disbursement call.
                    If String.IsNullOrEmpty(strParameter) Then
                        parintIntegrationStatus = enuIntegrationStatus.Failure
                        parstrErrorMessage = "Incorrect parameter for Loan Disbursment In Vantage"
                        Exit Sub
                    End If
                    LoanDisbursmentInVantage(parstrAssetClass, parlngOrderNo, parintOrderStage, strParameter, parintIntegrationStatus, parstrErrorMessage)
                End If
            Else
                ' strUnauthorizedDebitEntryTransactionId is filled by this call and handed to
                ' AuthorizeUnathorizedDebitEntry, which ties the entry to its authorisation. The fund
                ' release runs between the two.
                UnathorizedDebitEntry(parstrAssetClass, parlngOrderNo, parstrUserName, parintOrderStage, _
                parintIntegrationStatus, parstrErrorMessage, strUnauthorizedDebitEntryTransactionId)
                If parintIntegrationStatus = enuIntegrationStatus.Failure Then
                    Exit Sub
                End If


                ReleaseFund(parstrAssetClass, parlngOrderNo, parstrUserName, parintOrderStage, parintIntegrationStatus, parstrErrorMessage)
                If parintIntegrationStatus = enuIntegrationStatus.Failure Then
                    Exit Sub
                End If
                AuthorizeUnathorizedDebitEntry(parstrAssetClass, parlngOrderNo, parintOrderStage, _
                 strUnauthorizedDebitEntryTransactionId, parstrUserName, parintIntegrationStatus, parstrErrorMessage)
                If parintIntegrationStatus = enuIntegrationStatus.Failure Then
                    Exit Sub
                End If

                ' Parameters are fetched again after the debit steps. This time CreditAppNo is
                ' read as well, for loan creation.
                dtVantageParameters = FetchParameterForIntegrationWithVantage(parstrAssetClass, 0, parstrUserName, parlngOrderNo, parblIsConfirmedOrder)
                If dtVantageParameters.Rows.Count > 0 Then
                    With dtVantageParameters.Rows(0)
                        strParameter = .Item("Parameter")
                        lngCreditAppNo = .Item("CreditAppNo")

                        If String.IsNullOrEmpty(strParameter) Then
                            parintIntegrationStatus = enuIntegrationStatus.Failure
                            parstrErrorMessage = "Incorrect parameter for Loan Creation In Vantage"
                            Exit Sub
                        End If
                        ' dtOutputFromVantage is still Nothing before this call. The branches below read
                        ' its first row for the core banking loan and the principal amount.
                        LoanCreationInVantage(parstrAssetClass, parlngOrderNo, parintOrderStage, lngCreditAppNo, strParameter, _
                         strSanctionNo, dtOutputFromVantage, parintIntegrationStatus, parstrErrorMessage)
                        If parintIntegrationStatus = enuIntegrationStatus.Failure Then
                            Exit Sub
                        End If

                        ' At confirmation, a parent DB order or an exchange-based MF order creates
                        ' a loan in core banking. A child DB order instead increases its parent's
                        ' loan. All other classes go on to disbursement with no core banking loan
                        ' step.
                        If parintOrderStage = enuOrderStage.OrderConfirmation Then
                            '-----------Preparation of SOAP request for Loan Creation  at both Vantage Banking and 'Core Banking System
                            If (parstrAssetClass = "DB" And parblIsChildOrder = False) Or (parstrAssetClass = "MF" And parblIsExchangeBasedOrder) Then
                                LoanCreationInCoreBanking(parstrAssetClass, parlngOrderNo, parstrUserName, _
                                parintOrderStage, dtOutputFromVantage, strCoreBankingFlag, strCoreBankingLoanNo, _
                                parintIntegrationStatus, parstrErrorMessage)
                                If parintIntegrationStatus = enuIntegrationStatus.Failure Then
                                    Exit Sub
                                End If
                            ElseIf parstrAssetClass = "DB" And parblIsChildOrder = True Then

                                ' IsNull turns missing values into empty strings, so the CType
                                ' conversions below never see DBNull. Only the parent's DB row is
                                ' looked up.
                                strSQLQuery = "Select IsNull([LoanAccountNo], '') As [LoanAccountNo], " & _
                                    "IsNull([CoreBankingLoanNo], '') As [CoreBankingLoanNo] " & _
                                    " From [dbo].[TblLeverageOrderDetails] " & _
                                    "Where [AssetClass] = 'DB' And [OrderNo] = " & parlngParentOrderNo

                                dtParentLoan = objDataAccess.GetTableBySQLQuery(strSQLQuery)
                                ' A child order cannot go further without its parent's loan
                                ' record.
                                If dtParentLoan.Rows.Count <= 0 Then
                                    parintIntegrationStatus = enuIntegrationStatus.Failure
                                    parstrErrorMessage = "Parent order details not found"
                                    Exit Sub
                                End If

                                ' A sanction number set by loan creation is kept. Only when it is
                                ' empty does the parent's LoanAccountNo replace it.
                                If String.IsNullOrEmpty(strSanctionNo) Then
                                    strSanctionNo = CType(dtParentLoan.Rows(0)("LoanAccountNo"), String)
                                End If

                                ' The child always uses the parent's core banking loan number. The
                                ' principal increase then adds the PrincipalAmount from the first
                                ' row of dtOutputFromVantage to that loan.
                                strCoreBankingLoanNo = CType(dtParentLoan.Rows(0)("CoreBankingLoanNo"), String)

                                'Call Perform Loan Principal Increase in Core Banking System for Child Order
                                LoanPrincipalIncreaseInCoreBanking(parstrAssetClass, parlngOrderNo, parintOrderStage, _
                                strSanctionNo, strCoreBankingLoanNo, CType(dtOutputFromVantage.Rows(0)("PrincipalAmount"), Decimal), _
                                parstrUserName, parintIntegrationStatus, parstrErrorMessage)
                                If parintIntegrationStatus = enuIntegrationStatus.Failure Then
                                    Exit Sub
                                End If
                            End If

                            'Loan Disbursment Interface(If not Done )
                            dtVantageParameters = FetchParameterForIntegrationWithVantage(parstrAssetClass, 0, parstrUserName, parlngOrderNo, parblIsConfirmedOrder)
                            ' This is the third fetch, so disbursement uses parameters read after
                            ' the loan steps. It runs only when a row comes back, and a blank
                            ' parameter fails as before.
                            If dtVantageParameters.Rows.Count > 0 Then
                                strParameter = dtVantageParameters.Rows(0)("Parameter")

                                If String.IsNullOrEmpty(strParameter) Then
                                    parintIntegrationStatus = enuIntegrationStatus.Failure
                                    parstrErrorMessage = "Incorrect parameter for Loan Disbursment In Vantage"
                                    Exit Sub
                                End If
                                LoanDisbursmentInVantage(parstrAssetClass, parlngOrderNo, parintOrderStage, strParameter, parintIntegrationStatus, parstrErrorMessage)
                                If parintIntegrationStatus = enuIntegrationStatus.Failure Then
                                    Exit Sub
                                End If
                            End If
                        ElseIf parintOrderStage = enuOrderStage.OrderApply Then
                            ' At OrderApply, only MA and non-exchange MF orders create the core
                            ' banking loan. Its status is left as the final result, because no
                            ' step follows it.
                            If (parstrAssetClass = "MA") Or (parstrAssetClass = "MF" And Not parblIsExchangeBasedOrder) Then
                                LoanCreationInCoreBanking(parstrAssetClass, parlngOrderNo, parstrUserName, _
                                parintOrderStage, dtOutputFromVantage, strCoreBankingFlag, strCoreBankingLoanNo, _
                                parintIntegrationStatus, parstrErrorMessage)
                            End If
                        End If

                    End With
                End If
            End If
        End If
    End Sub
End Class
