' Test helper: connection to the SQL Server stand-in (App.config) and parameterized setup SQL.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module StandInDatabase

    Public Function OpenConnection() As SqlConnection
        Dim objConnection As New SqlConnection(Configuration.ConfigurationManager.ConnectionStrings("DbConnectionStringMain").ConnectionString)
        objConnection.Open()
        Return objConnection
    End Function

    ' Runs SQL whose values @p0, @p1, ... are given in order; returns the first value it selects.
    Public Function Execute(parstrSql As String, ParamArray parobjValues As Object()) As Object
        Using objConnection As SqlConnection = OpenConnection(), objCommand As New SqlCommand(parstrSql, objConnection)
            For intIndex As Integer = 0 To parobjValues.Length - 1
                objCommand.Parameters.AddWithValue("@p" & intIndex, parobjValues(intIndex))
            Next
            Return objCommand.ExecuteScalar()
        End Using
    End Function

    ' Ledger: account 1001 of customer C1 in USD (the base currency), 2002 of C2 in EUR, 3003 of
    ' a bank not enabled for core banking, 4004 of C1 in USD and 5005 of the bank's settlement,
    ' empty; EUR to USD at 1.1. MF order 5001 buys for 300 from account 1001 through investment
    ' account 4004, settled to 5005. Logs and orders start empty.
    Public Sub SeedLedger()
        Execute("delete from cbs.entry; delete from cbs.hold; delete from cbs.loan; delete from cbs.charge; delete from Dtl_CreditFacilitySett; delete from Hdr_CreditFacilitySett; delete from cbs.valuation; delete from tblSecHoldingValuation_ALLETO; delete from Hdr_FundTransfer; delete from Hdr_ChargeMessage; delete from TblSIPCalendar; delete from Dtl_CouponMaturitySett; delete from Hdr_WealthManagerBookLedger; delete from VantageLoan; delete from TblLeverageOrderDetails; delete from Hdr_Parameter; delete from cbs.account; delete from cbs.rate; delete from cbs.customer; delete from cbs.request;" &
            "delete from Hdr_CommonBank; delete from Dtl_CommonBank; delete from HIST_ProcessLog; delete from CurrencyRate; delete from Hdr_MFOrder; delete from Dtl_Bill; delete from Hdr_BondGSecOrder; delete from Dtl_OrderAuthStatusLog; delete from TblOrderBankAccount; delete from Hdr_CoreBankingOrderIntgLog; delete from Dtl_CoreBankingOrderIntgLog; delete from Hdr_Currency; delete from Hdr_User; delete from hdrMiddlewareInterface;" &
            "insert into Hdr_Currency values (1, 'USD', 2), (2, 'EUR', 2), (3, 'JPY', 0);" &
            "insert into Hdr_User values ('admin', 1);" &
            "insert into Hdr_CommonBank values (10, 'Bank', '1001', 1, 1), (10, 'Bank', '2002', 2, 1), (10, 'Bank', '3003', 1, 0), (10, 'Bank', '9009', 1, 1), (10, 'Bank', '4004', 1, 1), (10, 'Bank', '5005', 1, 1);" &
            "insert into hdrMiddlewareInterface values (1, '1', 1), (1, '2', 1), (1, '3', 1), (1, '4', 1), (1, '8', 1), (1, '11', 1), (1, '15', 1), (1, '7', 1), (1, '20', 1), (1, '21', 1), (1, '23', 1), (1, '24', 1), (1, '25', 1), (1, '26', 1);" &
            "insert into cbs.account values ('1001', 'C1', 'USD', 1000.50), ('2002', 'C2', 'EUR', 200), ('3003', 'C3', 'USD', 300), ('4004', 'C1', 'USD', 0), ('5005', 'BANK', 'USD', 0);" &
            "insert into cbs.rate values ('EUR', 'USD', 1.1); insert into CurrencyRate values (2, 1, '2026-01-01', 1.1);" &
            "insert into cbs.customer values ('C1', 'First Customer', '1 Main Street', 'c1@example.com', '555-0101');" &
            "insert into TblOrderBankAccount values (1, 1);" &
            "insert into Hdr_MFOrder (OrderNo, AccountCode, ClientUCCCode, TransactionType, SOFBankAccountNo, INVBankAccountNo, SETBankAccountNo, OrderEquityPortionAmt, TransactionEquityPortionAmt, TransactionAmt, SettlementDate) values (5001, 1, 'C1', 'Purchase', '1001', '4004', '5005', 300, 300, 300, '2026-12-28')")
    End Sub

End Module

' Tests of the jobs: seeded rows, and the integration object on a command of the caller's
' connection, as the back office creates it.
Public MustInherit Class StandInTest

    Protected ReadOnly objConnection As SqlConnection
    Protected ReadOnly objIntegration As clsCoreBankingIntegration
    Protected intStatus As clsCoreBankingIntegration.enuIntegrationStatus
    Protected strError As String = ""

    Protected Sub New()
        SeedLedger()
        objConnection = OpenConnection()
        objIntegration = New clsCoreBankingIntegration(1, objConnection.CreateCommand())
    End Sub

End Class
