' Transfer jobs through clsCoreBankingIntegration on the stand-ins (rows of SeedLedger).
Public Class TransferTests
    Inherits StandInTest

    ''' <summary>
    ''' Reads a balance as customer C1 for whichever account is given, overwriting intStatus and
    ''' strError, so each test checks the status of its own call before calling this.
    ''' </summary>
    Private Function Balance(parstrAccountNo As String) As Decimal
        Return objIntegration.BalanceEnquiry("C1", parstrAccountNo, "admin", intStatus, strError)
    End Function

    <Fact>
    Public Sub DebitInstructionDebitsTheAccount()
        ' The seeded 1000.50 less 100.25 leaves 900.25.
        objIntegration.DebitInstruction("C1", "1001", "5001", "2026-12-24", "Fees", "263", "USD", "100.25", "admin", intStatus, strError)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Success, intStatus)
        Assert.Equal(900.25D, Balance("1001"))
    End Sub

    <Fact>
    Public Sub DebitInstructionOfAnAccountTheLedgerLacksFails()
        ' Account 9009 has an enabled bank row but no cbs.account row, so the failure text carries
        ' the core banking reply.
        objIntegration.DebitInstruction("C9", "9009", "5001", "2026-12-24", "Fees", "263", "USD", "10", "admin", intStatus, strError)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Failure, intStatus)
        Assert.Equal("Core Banking - Debit Instruction Message Failed. Message From Core Banking: Account 9009 not found", strError)
    End Sub

    <Fact>
    Public Sub DebitInstructionWithoutTheTransferInterfaceIsIgnored()
        ' With interface '4' inactive, the debit is reported as Ignored rather than failing, and
        ' the seeded 1000.50 stays untouched.
        Execute("update hdrMiddlewareInterface set IsActive = 0 where Interfaceid = '4'")
        objIntegration.DebitInstruction("C1", "1001", "5001", "2026-12-24", "Fees", "263", "USD", "100.25", "admin", intStatus, strError)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Ignored, intStatus)
        Assert.Equal(1000.5D, Balance("1001"))
    End Sub

    <Fact>
    Public Sub AccountBalanceTransferMovesTheAmount()
        ' 1000.50 − 400.50 = 600 stays in 1001, and 4004 goes from 0 to 400.50.
        objIntegration.AccountBalanceTransferInCoreBanking("MF", 5001, clsCoreBankingIntegration.enuOrderStage.OrderConfirmation, "C1", "1001", "4004", "Transfer", 400.5D, 1, 1D, "admin", intStatus, strError)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Success, intStatus)
        Assert.Equal(600D, Balance("1001"))
        Assert.Equal(400.5D, Balance("4004"))
    End Sub

    <Fact>
    Public Sub AccountBalanceTransferChecksFundsAndEnabledBanks()
        ' 1000.51 exceeds the balance by one cent, enough to fail the funds check.
        objIntegration.AccountBalanceTransferInCoreBanking("MF", 5001, clsCoreBankingIntegration.enuOrderStage.OrderConfirmation, "C1", "1001", "4004", "Transfer", 1000.51D, 1, 1D, "admin", intStatus, strError)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Failure, intStatus)
        Assert.Equal("In-sufficient fund in account", strError)
        ' The bank row of 3003 is seeded with its enabled flag at 0, which yields Ignored rather
        ' than Failure.
        objIntegration.AccountBalanceTransferInCoreBanking("MF", 5001, clsCoreBankingIntegration.enuOrderStage.OrderConfirmation, "C1", "1001", "3003", "Transfer", 1D, 1, 1D, "admin", intStatus, strError)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Ignored, intStatus)
        Assert.Equal("Core-Banking not enabled for Credit Bank Account", strError)
        ' Neither refused transfer changed the debit account.
        Assert.Equal(1000.5D, Balance("1001"))
    End Sub

End Class
