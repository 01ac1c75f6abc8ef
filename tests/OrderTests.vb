' Order jobs through clsCoreBankingIntegration on the stand-ins (rows of SeedLedger).
Public Class OrderTests
    Inherits StandInTest

    ''' <summary>
    ''' Runs MF order 5001 at the given stage; the first zero stands where the settlement tests pass
    ''' header ID 31, and the status and error land in the shared intStatus and strError.
    ''' </summary>
    Private Sub Process(parintStage As clsCoreBankingIntegration.enuOrderStage)
        objIntegration.ProcessOrderInCoreBanking("MF", 5001, parintStage, 0, 0, "admin", intStatus, strError)
    End Sub

    ''' <summary>
    ''' Gives the amount of the unreleased hold on 1001, or Nothing when there is none, which the
    ''' Assert.Null checks rely on.
    ''' </summary>
    Private Shared Function ActiveHold() As Object
        Return Execute("select Amount from cbs.hold where AccountNo = '1001' and Released = 0")
    End Function

    <Fact>
    Public Sub PlaceOrderBlocksTheOrderAmountAndLogsIt()
        ' Placing the order blocks its 300 on source account 1001.
        Process(clsCoreBankingIntegration.enuOrderStage.PlaceOrder)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Success, intStatus)
        Assert.Equal(300D, CDec(ActiveHold()))
        ' The hold's reference, read as text, must come back both as the order's FundBlockRefNo
        ' and as the response reference logged for interface 20 at stage 1.
        Dim strRefNo As String = Execute("select RefNo::text from cbs.hold")
        Assert.Equal(strRefNo, CStr(Execute("select FundBlockRefNo from Hdr_MFOrder where OrderNo = 5001 and AmountBlocked = 300")))
        Assert.Equal(strRefNo, CStr(Execute("select ResponseAPIRefNo from Dtl_CoreBankingOrderIntgLog where InterfaceID = 20 and OrderStageID = 1")))
        ' ReqStatusID 1 marks the request as successful; a failed block gives 2.
        Assert.Equal(1, CInt(Execute("select ReqStatusID from Hdr_CoreBankingOrderIntgLog where OrderNo = 5001")))
    End Sub

    <Fact>
    Public Sub OrderUpdatesFollowTheCallersTransaction()
        Using objTransaction As SqlTransaction = objConnection.BeginTransaction()
            Dim objCommand As SqlCommand = objConnection.CreateCommand()
            objCommand.Transaction = objTransaction
            ' This instance runs on a command enlisted in the open transaction, so its writes to
            ' Hdr_MFOrder are part of that transaction.
            Dim objIntegrationInTransaction As New clsCoreBankingIntegration(1, objCommand)
            objIntegrationInTransaction.ProcessOrderInCoreBanking("MF", 5001, clsCoreBankingIntegration.enuOrderStage.PlaceOrder, 0, 0, "admin", intStatus, strError)
            Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Success, intStatus)
            objTransaction.Rollback()
        End Using
        ' The order update is undone with the caller's transaction; the ledger and the log are not.
        Assert.Equal(DBNull.Value, Execute("select FundBlockRefNo from Hdr_MFOrder where OrderNo = 5001"))
        Assert.Equal(300D, CDec(ActiveHold()))
        Assert.Equal(1, CInt(Execute("select count(*) from Dtl_CoreBankingOrderIntgLog where InterfaceID = 20")))
    End Sub

    <Fact>
    Public Sub PlaceOrderBeyondTheBalanceFailsAndMarksTheRequestRolledBack()
        ' 5000 is above the 1000.5 balance of 1001, so the ledger refuses the block.
        Execute("update Hdr_MFOrder set OrderEquityPortionAmt = 5000")
        Process(clsCoreBankingIntegration.enuOrderStage.PlaceOrder)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Failure, intStatus)
        Assert.Equal("Core Banking - Fund Block Message Failed. Message From Core Banking: Insufficient balance", strError)
        Assert.Null(ActiveHold())
        ' ReqStatusID 2 marks the request as rolled back.
        Assert.Equal(2, CInt(Execute("select ReqStatusID from Hdr_CoreBankingOrderIntgLog where OrderNo = 5001")))
    End Sub

    <Fact>
    Public Sub PlacingAgainAmendsTheBlock()
        Process(clsCoreBankingIntegration.enuOrderStage.PlaceOrder)
        ' The amount rises from 300 to 450 before authorization blocks again.
        Execute("update Hdr_MFOrder set OrderEquityPortionAmt = 450")
        Process(clsCoreBankingIntegration.enuOrderStage.OrderAuthorization)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Success, intStatus)
        Assert.Equal(450D, CDec(ActiveHold()))
        ' Exactly one hold row remains, now for 450, so the first block was changed rather than
        ' joined by a second one.
        Assert.Equal(1, CInt(Execute("select count(*) from cbs.hold")))
    End Sub

    <Fact>
    Public Sub ReplacingABlockStopsWhenItsReleaseFails()
        ' With interface 21 removed and the order pointing at reference 999, the release step of
        ' the replacement fails.
        Execute("delete from hdrMiddlewareInterface where Interfaceid = '21'")
        Process(clsCoreBankingIntegration.enuOrderStage.PlaceOrder)
        Execute("update Hdr_MFOrder set FundBlockRefNo = '999'")
        Process(clsCoreBankingIntegration.enuOrderStage.OrderAuthorization)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Failure, intStatus)
        ' The failure stops the replacement: no second hold is added and 999 stays on the order.
        Assert.Equal(1, CInt(Execute("select count(*) from cbs.hold")))
        Assert.Equal("999", CStr(Execute("select FundBlockRefNo from Hdr_MFOrder where OrderNo = 5001")))
    End Sub

    <Fact>
    Public Sub FundBlockIsSkippedForRedemptionsAndUnauthorizedOrders()
        ' A pending (P) authorization row means authorization needs no fund block, so the call is
        ' Ignored with no hold made.
        Execute("insert into Dtl_OrderAuthStatusLog (AssetClass, OrderNo, AuthTypeID, AuthStatus) values ('MF', 5001, 1, 'P')")
        Process(clsCoreBankingIntegration.enuOrderStage.OrderAuthorization)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Ignored, intStatus)
        Assert.Equal("Fund block not required at this stage", strError)
        Execute("update Hdr_MFOrder set TransactionType = 'Redemption'")
        ' A redemption is ignored even at PlaceOrder, since a sale blocks nothing on the source
        ' account.
        Process(clsCoreBankingIntegration.enuOrderStage.PlaceOrder)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Ignored, intStatus)
        Assert.Null(ActiveHold())
    End Sub

    <Fact>
    Public Sub OrderCancelReleasesTheBlock()
        Process(clsCoreBankingIntegration.enuOrderStage.PlaceOrder)
        Process(clsCoreBankingIntegration.enuOrderStage.OrderCancel)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Success, intStatus)
        Assert.Null(ActiveHold())
        ' Cancel clears FundBlockRefNo to an empty string, not to null, and logs exactly one call
        ' of interface 23.
        Assert.Equal("", CStr(Execute("select FundBlockRefNo from Hdr_MFOrder where OrderNo = 5001")))
        Assert.Equal(1, CInt(Execute("select count(*) from Dtl_CoreBankingOrderIntgLog where InterfaceID = 23")))
    End Sub

    <Fact>
    Public Sub OrderCancelWithoutABlockIsIgnoredAndWithAnUnknownBlockFails()
        ' With no block reference on the order, cancel is Ignored before the ledger is asked.
        Process(clsCoreBankingIntegration.enuOrderStage.OrderCancel)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Ignored, intStatus)
        Assert.Equal("Account is not blocked. Release of fund not required", strError)
        Execute("update Hdr_MFOrder set FundBlockRefNo = '999'")
        ' Reject follows the same release path as cancel, so the reference 999 unknown to the
        ' ledger returns its hold-not-found text.
        Process(clsCoreBankingIntegration.enuOrderStage.OrderReject)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Failure, intStatus)
        Assert.Equal("Core Banking - Release Fund Message Failed. Message From Core Banking: Hold not found", strError)
    End Sub

    <Fact>
    Public Sub OrderConfirmationDebitsTheBlockedFundsAndSettlesThem()
        ' The order becomes exchange-based with security 42, and a row for interface 22 is added.
        Execute("update Hdr_MFOrder set IsExchangeBasedOrder = 1, SecurityCode = 42; insert into hdrMiddlewareInterface values (1, '22', 1)")
        Process(clsCoreBankingIntegration.enuOrderStage.PlaceOrder)
        Process(clsCoreBankingIntegration.enuOrderStage.OrderConfirmation)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Success, intStatus)
        ' The valuation reference that the ledger created for C1 at 300 must be stored as the
        ' order's valuation response ID.
        Assert.Equal(CStr(Execute("select RefNo::text from cbs.valuation where CustomerIDs = 'C1' and Amount = 300")), CStr(Execute("select shvResponseID from tblSecHoldingValuation_ALLETO where shvOrderNo = 5001 and shvSecurityCode = 42")))
        Assert.Null(ActiveHold())
        ' The 300 hold is released and debited: 1001 goes from 1000.5 to 700.5, 4004 passes the
        ' amount on and ends at 0, and settlement account 5005 ends at 300.
        Assert.Equal(700.5D, CDec(Execute("select Balance from cbs.account where AccountNo = '1001'")))
        Assert.Equal(0D, CDec(Execute("select Balance from cbs.account where AccountNo = '4004'")))
        Assert.Equal(300D, CDec(Execute("select Balance from cbs.account where AccountNo = '5005'")))
        ' The confirmation stage's log rows (OrderStageID 7) must be interfaces 22 to 26, each
        ' exactly once, as string_agg would show any repeats.
        Assert.Equal("22,23,24,25,26", CStr(Execute("select string_agg(InterfaceID::text, ',' order by InterfaceID) from Dtl_CoreBankingOrderIntgLog where OrderStageID = 7")))
    End Sub

    <Fact>
    Public Sub ConfirmationIntoAForeignInvestmentAccountCreditsTheSettlementAccountBesideTheBalancingLeg()
        ' INV 2002 in EUR: the debit is 330 in base, the settlement credit 300, a balancing leg 30.
        Execute("update Hdr_MFOrder set IsExchangeBasedOrder = 1, INVBankAccountNo = '2002'")
        Process(clsCoreBankingIntegration.enuOrderStage.PlaceOrder)
        Process(clsCoreBankingIntegration.enuOrderStage.OrderConfirmation)
        Assert.Equal(300D, CDec(Execute("select Balance from cbs.account where AccountNo = '5005'")))
        ' The balancing leg is the entry with no account number under interface 24: 330 less the
        ' 300 settlement credit.
        Assert.Equal(30D, CDec(Execute("select Amount from cbs.entry where AccountNo is null and InterfaceID = 24")))
    End Sub

    <Fact>
    Public Sub ValuationDateIsKeptUnderADayFirstCulture()
        ' A completed end-of-day run on 27 December makes 28 December the next date; the instance
        ' is built after the insert, because the constructor reads the log.
        Execute("update Hdr_MFOrder set IsExchangeBasedOrder = 1; insert into hdrMiddlewareInterface values (1, '22', 1); insert into HIST_ProcessLog values (1366, '2026-12-27', 'Y')")
        Dim objCulture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        ' Under en-GB, 28 December 2026 reads as 28/12/2026; a month-first text would not parse
        ' back to that date, so the assert shows the valuation date survives the integration's
        ' date handling.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            Dim objIntegrationAfterEOD As New clsCoreBankingIntegration(1, objConnection.CreateCommand())
            objIntegrationAfterEOD.ProcessOrderInCoreBanking("MF", 5001, clsCoreBankingIntegration.enuOrderStage.PlaceOrder, 0, 0, "admin", intStatus, strError)
            objIntegrationAfterEOD.ProcessOrderInCoreBanking("MF", 5001, clsCoreBankingIntegration.enuOrderStage.OrderConfirmation, 0, 0, "admin", intStatus, strError)
        Finally
            ' Restoring in Finally keeps the day-first culture from leaking into later tests on
            ' the thread even when a call throws.
            Globalization.CultureInfo.CurrentCulture = objCulture
        End Try
        Assert.Equal(New Date(2026, 12, 28), CDate(Execute("select shvDate from tblSecHoldingValuation_ALLETO where shvOrderNo = 5001")))
    End Sub

    <Fact>
    Public Sub CashCollateralRepaymentInAForeignRepayCurrencyDebitsItsBaseValue()
        ' 100 EUR repaid and 50 EUR margin call at 1.1 take 110 and 55 from the USD INV account.
        Execute("update cbs.account set Balance = 500 where AccountNo = '4004';" &
            "insert into Hdr_CommonBank values (11, 'Margin', '6006', 2, 1, 'Cash Margin'); insert into Dtl_CommonBank values (11, 1);" &
            "insert into cbs.account values ('6006', 'C1', 'EUR', 0);" &
            "insert into Hdr_CreditFacilitySett (HeaderID, AssetClass, OrderNo, TransactionNo, AccountCode, ClientUCCCode, INVBankAccountNo, SOFBankAccountNo, ProceedType, ReceiptDate) values (31, 'MF', 5001, 5001, 1, 'C1', '4004', '1001', 'Sale', '2026-12-24');" &
            "insert into Dtl_CreditFacilitySett (DetailID, HeaderID, CoreBankingLoanNo, CashCollateral, LoanRepayAmt, TotalSettAmt, SettMarginCallAmt, SettlementType, RepayAccountNo, LoanMaturitydate, LoanType, CCYExchRateForRepay) values (32, 31, '900', 1, 100, 150, 50, 'Full', '2002', '2027-12-28', 'Margin', 1.1)")
        ' Header 31 is passed as the settlement header ID; its cash-collateral detail repays in
        ' EUR account 2002 at a rate of 1.1.
        objIntegration.ProcessOrderInCoreBanking("MF", 5001, clsCoreBankingIntegration.enuOrderStage.RedemptionProceedsSettlement, 31, 0, "admin", intStatus, strError)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Success, intStatus)
        ' 500 less 110 and less 55 leaves 335 on 4004.
        Assert.Equal(335D, CDec(Execute("select Balance from cbs.account where AccountNo = '4004'")))
    End Sub

    <Fact>
    Public Sub RedemptionProceedsSettlementFailsWhenOneLoanRepaymentFails()
        Execute("update cbs.account set Balance = 500 where AccountNo = '4004';" &
            "insert into cbs.loan (LoanNo, CustomerID, Currency, Principal, Outstanding, DisbursementAccountNo, RepayAccountNo) values (900, 'C1', 'USD', 200, 200, '4004', '1001');" &
            "insert into Hdr_CreditFacilitySett (HeaderID, AssetClass, OrderNo, TransactionNo, AccountCode, ClientUCCCode, INVBankAccountNo, SOFBankAccountNo, ProceedType, ReceiptDate) values (31, 'MF', 5001, 5001, 1, 'C1', '4004', '1001', 'Sale', '2026-12-24');" &
            "insert into Dtl_CreditFacilitySett (DetailID, HeaderID, CoreBankingLoanNo, LoanRepayAmt, TotalSettAmt, SettlementType, RepayAccountNo, LoanMaturitydate, LoanType) values (32, 31, '900', 200, 200, 'Full', '1001', '2027-12-28', 'Leverage'), (33, 31, '999', 50, 50, 'Full', '1001', '2027-12-28', 'Leverage')")
        ' Loan 900 exists in the ledger and is repaid 200, while loan 999 does not exist.
        objIntegration.ProcessOrderInCoreBanking("MF", 5001, clsCoreBankingIntegration.enuOrderStage.RedemptionProceedsSettlement, 31, 0, "admin", intStatus, strError)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Failure, intStatus)
        Assert.Equal("Core Banking - Loan Prepayment Message Failed. Message From Core Banking: Loan 999 not found", strError)
        ' The failed second repayment fails the whole settlement, yet loan 900's repayment stays
        ' done: its outstanding is 0.
        Assert.Equal(0D, CDec(Execute("select Outstanding from cbs.loan where LoanNo = 900")))
    End Sub

    <Fact>
    Public Sub RedemptionConfirmationPaysAClientWithoutCreditToItsAccount()
        ' A redemption pays out of settlement account 5005, reset here to 1000.
        Execute("update Hdr_MFOrder set TransactionType = 'Redemption'; update cbs.account set Balance = 1000 where AccountNo = '5005'")
        Process(clsCoreBankingIntegration.enuOrderStage.OrderConfirmation)
        ' With no leverage row the 300 goes straight to source account 1001, from 1000.5 to
        ' 1300.5, and 4004 stays at 0.
        Assert.Equal(700D, CDec(Execute("select Balance from cbs.account where AccountNo = '5005'")))
        Assert.Equal(0D, CDec(Execute("select Balance from cbs.account where AccountNo = '4004'")))
        Assert.Equal(1300.5D, CDec(Execute("select Balance from cbs.account where AccountNo = '1001'")))
        ' 5005 is reset, and a leverage row for account code 1 is enough to mark credit, although
        ' it names asset class DB order 1.
        Execute("update cbs.account set Balance = 1000 where AccountNo = '5005'; insert into TblLeverageOrderDetails (AssetClass, OrderNo, AccountCode, LoanAccountNo) values ('DB', 1, 1, 'L1')")
        Process(clsCoreBankingIntegration.enuOrderStage.OrderConfirmation)
        ' With credit the same confirmation keeps the 300 on investment account 4004.
        Assert.Equal(300D, CDec(Execute("select Balance from cbs.account where AccountNo = '4004'")))
    End Sub

    <Fact>
    Public Sub LeverageOrderApplyCreatesTheLoanAndSettlesTheWholeOrder()
        ' Adds the parameter row, interface 12, and a leverage application of 200 at 5 maturing in
        ' 2027, and raises the order amount to 500.
        Execute("insert into Hdr_Parameter values ('FAW_VantageIntegration_Order_0028', 'DEVFA', '1');" &
            "insert into hdrMiddlewareInterface values (1, '12', 1);" &
            "insert into TblLeverageOrderDetails (AssetClass, OrderNo, CreditApplicationNo, LoanAmount, IntRate, MaturityDate) values ('MF', 5001, 77, 200, 5, '2027-12-28');" &
            "update Hdr_MFOrder set OrderAmt = 500")
        Process(clsCoreBankingIntegration.enuOrderStage.OrderApply)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Success, intStatus)
        ' 1001 pays its 300 portion and the new loan the other 200, so 5005 receives the whole
        ' 500.
        Assert.Equal(700.5D, CDec(Execute("select Balance from cbs.account where AccountNo = '1001'")))
        Assert.Equal(500D, CDec(Execute("select Balance from cbs.account where AccountNo = '5005'")))
        ' The Vantage loan with principal 200 must have its number stored as LoanAccountNo, and
        ' the ledger loan with 200 outstanding as CoreBankingLoanNo.
        Dim strMwiLoanNo As String = Execute("select MwiLoanNo::text from VantageLoan where OrderNo = 5001 and PrincipalAmount = 200")
        Assert.Equal(strMwiLoanNo, CStr(Execute("select LoanAccountNo from TblLeverageOrderDetails")))
        Assert.Equal(CStr(Execute("select LoanNo::text from cbs.loan where Outstanding = 200")), CStr(Execute("select CoreBankingLoanNo from TblLeverageOrderDetails")))
        Process(clsCoreBankingIntegration.enuOrderStage.OrderConfirmation)
        ' Confirmation afterwards marks the Vantage loan as disbursed.
        Assert.Equal(1, CInt(Execute("select Disbursed from VantageLoan")))
    End Sub

    <Fact>
    Public Sub RedemptionProceedsSettlementRepaysTheLoanInCoreBankingAndVantage()
        Execute("update cbs.account set Balance = 500 where AccountNo = '4004';" &
            "insert into cbs.loan (LoanNo, CustomerID, Currency, Principal, Outstanding, DisbursementAccountNo, RepayAccountNo) values (900, 'C1', 'USD', 200, 200, '4004', '1001');" &
            "insert into Hdr_CreditFacilitySett (HeaderID, AssetClass, OrderNo, TransactionNo, AccountCode, ClientUCCCode, INVBankAccountNo, SOFBankAccountNo, ProceedType, ReceiptDate) values (31, 'MF', 5001, 5001, 1, 'C1', '4004', '1001', 'Sale', '2026-12-24');" &
            "insert into Dtl_CreditFacilitySett (DetailID, HeaderID, CoreBankingLoanNo, LoanRepayAmt, TotalSettAmt, SettlementType, RepayAccountNo, LoanMaturitydate, LoanType) values (32, 31, '900', 200, 200, 'Full', '1001', '2027-12-28', 'Leverage');" &
            "insert into Hdr_Parameter values ('FAW_VantageIntegration_Order_0028', 'DEVFA', '1');" &
            "insert into TblLeverageOrderDetails (AssetClass, OrderNo, AccountCode, LoanAmount) values ('MF', 5001, 1, 200);" &
            "insert into VantageLoan (AssetClass, OrderNo, PrincipalAmount, Disbursed) values ('MF', 5001, 200, 1)")
        ' The detail names 1001 as repay account, yet the 200 is expected to come from the 500 on
        ' 4004, leaving 300.
        objIntegration.ProcessOrderInCoreBanking("MF", 5001, clsCoreBankingIntegration.enuOrderStage.RedemptionProceedsSettlement, 31, 0, "admin", intStatus, strError)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Success, intStatus)
        Assert.Equal(300D, CDec(Execute("select Balance from cbs.account where AccountNo = '4004'")))
        ' 1001 keeps 1000.5, ledger loan 900 is fully repaid, and the Vantage loan is marked
        ' repaid.
        Assert.Equal(1000.5D, CDec(Execute("select Balance from cbs.account where AccountNo = '1001'")))
        Assert.Equal(0D, CDec(Execute("select Outstanding from cbs.loan where LoanNo = 900")))
        Assert.Equal(1, CInt(Execute("select Repaid from VantageLoan where OrderNo = 5001")))
    End Sub

    <Fact>
    Public Sub ProcessTradeInCoreBankingBlocksAndReleasesABillAllocation()
        ' A purchase bill of 120 is blocked on 1001 at bulk allocation, and the hold's reference
        ' is written back to the bill.
        Execute("insert into Dtl_Bill (SubTranNo, AccountCode, ClientUCCCode, TransactionType, SOFBankAccountNo, INVBankAccountNo, OrderEquityPortionAmt) values (6001, 1, 'C1', 'Purchase', '1001', '4004', 120)")
        objIntegration.ProcessTradeInCoreBanking("TRE", 6001, clsCoreBankingIntegration.enuOrderStage.BulkOrderAllocation, "admin", intStatus, strError)
        Assert.Equal(120D, CDec(ActiveHold()))
        Assert.Equal(CStr(Execute("select RefNo::text from cbs.hold")), CStr(Execute("select FundBlockRefNo from Dtl_Bill where SubTranNo = 6001")))
        ' Cancelling the allocation releases the hold, and a trade pool change then blocks the 120
        ' again.
        objIntegration.ProcessTradeInCoreBanking("TRE", 6001, clsCoreBankingIntegration.enuOrderStage.BulkOrderAllocationCancel, "admin", intStatus, strError)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Success, intStatus)
        Assert.Null(ActiveHold())
        objIntegration.ProcessTradeInCoreBanking("TRE", 6001, clsCoreBankingIntegration.enuOrderStage.ChangeTradePool, "admin", intStatus, strError)
        Assert.Equal(120D, CDec(ActiveHold()))
        ' A settlement date is set before auto cash settlement.
        Execute("update Dtl_Bill set SettlementDate = '2026-12-28'")
        objIntegration.ProcessTradeInCoreBanking("TRE", 6001, clsCoreBankingIntegration.enuOrderStage.AutoCashSettlement, "admin", intStatus, strError)
        ' Auto cash settlement releases the block; its balance transfer accepts only the
        ' confirmation and apply stages, so it ends in that message.
        Assert.Null(ActiveHold())
        Assert.Equal("Auto-Authorized Debit Entry not required at mentioned order stage", strError)
        ' PlaceOrder is not a trade stage, so the call is refused at once.
        objIntegration.ProcessTradeInCoreBanking("TRE", 6001, clsCoreBankingIntegration.enuOrderStage.PlaceOrder, "admin", intStatus, strError)
        Assert.Equal("Invalid Trade Stage", strError)
    End Sub

    <Fact>
    Public Sub AFailedConfirmationDeletesItsUnauthorizedDebitEntry()
        ' The order becomes exchange-based, so confirmation posts a debit entry, and a reference
        ' unknown to the ledger then makes the release fail.
        Execute("update Hdr_MFOrder set IsExchangeBasedOrder = 1")
        Process(clsCoreBankingIntegration.enuOrderStage.PlaceOrder)
        Execute("update Hdr_MFOrder set FundBlockRefNo = '999'")
        Process(clsCoreBankingIntegration.enuOrderStage.OrderConfirmation)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Failure, intStatus)
        Assert.Equal("Core Banking - Release Fund Message Failed. Message From Core Banking: Hold not found", strError)
        ' No unauthorized entry remains, the interface 25 log row is marked rolled back, and 1001
        ' keeps 1000.5.
        Assert.Equal(0, CInt(Execute("select count(*) from cbs.entry where Authorized = 0")))
        Assert.Equal(1, CInt(Execute("select RollbackStatus from Dtl_CoreBankingOrderIntgLog where InterfaceID = 25")))
        Assert.Equal(1000.5D, CDec(Execute("select Balance from cbs.account where AccountNo = '1001'")))
    End Sub

    <Fact>
    Public Sub LeverageChildOrderConfirmationIncreasesTheParentLoan()
        Execute("insert into Hdr_Parameter values ('FAW_VantageIntegration_Order_0028', 'DEVFA', '1');" &
            "insert into hdrMiddlewareInterface values (1, '14', 1);" &
            "insert into cbs.loan (LoanNo, CustomerID, Currency, Principal, Outstanding, DisbursementAccountNo, RepayAccountNo) values (901, 'C1', 'USD', 200, 200, '4004', '1001');" &
            "insert into Hdr_BondGSecOrder (OrderNo, AccountCode, ClientUCCCode, TransactionType, IsChildOrder, ParentOrderNo, SOFBankAccountNo, INVBankAccountNo, SETBankAccountNo, OrderEquityPortionAmt, TransactionEquityPortionAmt, TransactionAmt, SettlementDate) values (5101, 1, 'C1', 'Purchase', 1, 5100, '1001', '4004', '5005', 100, 100, 150, '2026-12-28');" &
            "insert into TblLeverageOrderDetails (AssetClass, OrderNo, AccountCode, CreditApplicationNo, LoanAmount, LoanAccountNo, CoreBankingLoanNo) values ('DB', 5100, 1, 77, 200, 'M1', '901'), ('DB', 5101, 1, 77, 50, null, null)")
        ' Child order 5101 of parent 5100 asks 50 of leverage on top of its 100 equity, and the
        ' parent already holds ledger loan 901 with 200 outstanding.
        objIntegration.ProcessOrderInCoreBanking("DB", 5101, clsCoreBankingIntegration.enuOrderStage.OrderConfirmation, 0, 0, "admin", intStatus, strError)
        ' The child's 50 is added to the parent loan: 200 plus 50 gives 250.
        Assert.Equal(250D, CDec(Execute("select Outstanding from cbs.loan where LoanNo = 901")))
        ' 5005 receives the full transaction amount of 150, the 100 equity plus the 50 loan, and
        ' the child gets its own disbursed Vantage row.
        Assert.Equal(150D, CDec(Execute("select Balance from cbs.account where AccountNo = '5005'")))
        Assert.Equal(1, CInt(Execute("select Disbursed from VantageLoan where OrderNo = 5101")))
    End Sub

    <Fact>
    Public Sub RollBackInCoreBankingReleasesAPlacedBlock()
        Process(clsCoreBankingIntegration.enuOrderStage.PlaceOrder)
        ' Rollback takes the request ID logged for the placed order.
        Dim strRequestID As String = Execute("select RequestID from Hdr_CoreBankingOrderIntgLog where OrderNo = 5001")
        objIntegration.RollBackInCoreBanking(strRequestID, "MF", 5001, "admin", intStatus, strError)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Success, intStatus)
        Assert.Null(ActiveHold())
        ' Releasing the block marks interface 20's log row with RollbackStatus 1.
        Assert.Equal(1, CInt(Execute("select RollbackStatus from Dtl_CoreBankingOrderIntgLog where InterfaceID = 20")))
    End Sub

End Class
