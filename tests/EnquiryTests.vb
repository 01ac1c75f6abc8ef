' Checks balance, currency rate, balance-availability and customer enquiries of
' clsCoreBankingIntegration. The expected figures follow from the seeded balances, such as 1000.5
' on 1001 and 200 on the EUR account 2002, and from the EUR to USD rate of 1.1.
Imports System.IO

' Enquiry jobs through clsCoreBankingIntegration on the stand-ins (rows of SeedLedger).
Public Class EnquiryTests
    Inherits StandInTest

    <Fact>
    Public Sub BalanceEnquiryReturnsTheLedgerBalanceLessHolds()
        Execute("insert into cbs.hold (AccountNo, Amount) values ('1001', 100)")
        ' The log length is taken before the call, so the later check proves only that this
        ' enquiry appended to the file; a file that does not exist yet counts as length 0.
        Dim lngLogLength As Long = If(File.Exists("./corebankinglog.txt"), New FileInfo("./corebankinglog.txt").Length, 0)
        ' The hold of 100 is subtracted from the ledger balance: 1000.5 less 100 gives 900.5.
        Assert.Equal(900.5D, objIntegration.BalanceEnquiry("C1", "1001", "admin", intStatus, strError))
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Success, intStatus)
        ' The request joins name and value with $#$ and pairs with $|$, the same separators
        ' HeaderStringTests sets.
        Assert.Contains("CustId$#$C1$|$AccountNo$#$1001", CStr(Execute("select Request from cbs.request where InterfaceID = 1")))
        Assert.True(New FileInfo("./corebankinglog.txt").Length > lngLogLength)
    End Sub

    <Fact>
    Public Sub BalanceEnquiryOfAnAccountTheLedgerLacksFails()
        ' An unknown account yields 0, and the ledger's message follows the fixed balance-message
        ' prefix.
        Assert.Equal(0D, objIntegration.BalanceEnquiry("C9", "9009", "admin", intStatus, strError))
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Failure, intStatus)
        Assert.Equal("Core Banking - Get Account Balance Message Failed. Message From Core Banking: Account 9009 not found", strError)
    End Sub

    <Fact>
    Public Sub BalanceEnquiryWithoutCoreBankingReadsTheBalanceProcedure()
        ' Account 3003's bank is not enabled for core banking; with the API off, 1001 neither.
        Execute("update hdrMiddlewareInterface set IsActive = 0 where Interfaceid = '1'; update cbs.account set Balance = 50 where AccountNo = '1001'")
        Assert.Equal(300D, objIntegration.BalanceEnquiry("C3", "3003", "admin", intStatus, strError))
        Assert.Equal(50D, objIntegration.BalanceEnquiry("C1", "1001", "admin", intStatus, strError))
        ' Neither enquiry reached the core-banking API, so no request row was written.
        Assert.Equal(0, CInt(Execute("select count(*) from cbs.request")))
    End Sub

    <Fact>
    Public Sub CurrencyRateComesFromTheLedgerEitherWay()
        Assert.Equal(1.1D, objIntegration.CurrencyRate("EUR", "USD", "", "", "", "admin", intStatus, strError))
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Success, intStatus)
        ' The reverse rate is not compared exactly: times 0.55 and rounded to 4 places it must
        ' give 0.5, which holds only for values near 0.909, the inverse of 1.1.
        Assert.Equal(0.5D, Math.Round(objIntegration.CurrencyRate("USD", "EUR", "", "", "", "admin", intStatus, strError) * 0.55D, 4))
    End Sub

    <Fact>
    Public Sub CurrencyRateOfAnUnknownCurrencyFails()
        objIntegration.CurrencyRate("EUR", "XYZ", "", "", "", "admin", intStatus, strError)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Failure, intStatus)
        Assert.Equal("No rate from EUR to XYZ", strError)
    End Sub

    <Fact>
    Public Sub BalanceEnquiryInTransactionCurencyAppliesTheRateOnlyAcrossCurrencies()
        ' Currency 1 is not the account's own, so 200 times 1.1 gives 220; currency 2 is the
        ' account's currency, so the 200 comes back unconverted.
        Assert.Equal(220D, objIntegration.BalanceEnquiryInTransactionCurency("C2", "2002", 1, 1.1D, "admin", intStatus, strError))
        Assert.Equal(200D, objIntegration.BalanceEnquiryInTransactionCurency("C2", "2002", 2, 1.1D, "admin", intStatus, strError))
    End Sub

    <Fact>
    Public Sub IsBalanceAvailableComparesTheAmountWithTheBalance()
        ' The comparison is inclusive: an amount equal to the 1000.5 balance passes and one cent
        ' more fails.
        Assert.True(objIntegration.IsBalanceAvailable("C1", "1001", 1000.5D, 1, 1D, "admin", intStatus, strError))
        Assert.False(objIntegration.IsBalanceAvailable("C1", "1001", 1000.51D, 1, 1D, "admin", intStatus, strError))
        Assert.Equal("Insufficient Balance", strError)
    End Sub

    <Fact>
    Public Sub IsBalanceAvailableConvertsAForeignBalanceRoundedToTheTransactionCurrency()
        ' 200 EUR at 1.23456 is 246.912, rounded to USD's 2 decimals 246.91.
        Assert.True(objIntegration.IsBalanceAvailable("C2", "2002", 246.91D, 1, 1.23456D, "admin", intStatus, strError))
        ' The unrounded 246.912 would just fit, so this failure shows the comparison uses the
        ' rounded 246.91.
        Assert.False(objIntegration.IsBalanceAvailable("C2", "2002", 246.912D, 1, 1.23456D, "admin", intStatus, strError))
    End Sub

    <Fact>
    Public Sub IsBalanceAvailableRefusesOneForeignCurrencyToAnother()
        ' Currency 3 is neither the transaction base currency nor the account's currency, so the
        ' check is refused before any balance comparison.
        Assert.False(objIntegration.IsBalanceAvailable("C2", "2002", 1D, 3, 1D, "admin", intStatus, strError))
        Assert.StartsWith("MWI/FAW doesn't support one foreign currency", strError)
    End Sub

    <Fact>
    Public Sub GetCustomerDetailsReturnsTheCustomerData()
        Dim strXml As String = ""
        ' strXml receives the customer data as XML with lower-case element names.
        objIntegration.GetCustomerDetails("C1", "admin", strXml, intStatus, strError)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Success, intStatus)
        Assert.Contains("<customername>First Customer</customername>", strXml)
        ' An unknown customer fails, with the ledger's text at the end of the message.
        objIntegration.GetCustomerDetails("C9", "admin", strXml, intStatus, strError)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Failure, intStatus)
        Assert.EndsWith("Message From Core Banking: Customer not found", strError)
    End Sub

End Class
