' Batch jobs through clsCoreBankingIntegration on the stand-ins (rows of SeedLedger).
Public Class BatchTests
    Inherits StandInTest

    Private Shared Function Balance(parstrAccountNo As String) As Decimal
        Return CDec(Execute("select Balance from cbs.account where AccountNo = @p0", parstrAccountNo))
    End Function

    <Fact>
    Public Sub ProcessFundTransferMovesTheBatchAmountAndItsCharges()
        Execute("insert into Hdr_FundTransfer values (9001, 'C1', '1001', '4004', 250, 250, '263', 'ORD1', '20261224', 'N1', '', '', '', 1, '', 5, 'FT')")
        objIntegration.ProcessFundTransfer("9001", "admin", intStatus, strError, Nothing)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Success, intStatus)
        Assert.Equal(745.5D, Balance("1001"))
        Assert.Equal(250D, Balance("4004"))
    End Sub

    <Fact>
    Public Sub ProcessFundTransferOfAnEmptyBatchOrBeyondTheBalanceFails()
        objIntegration.ProcessFundTransfer("9001", "admin", intStatus, strError, Nothing)
        Assert.Equal("Unable to Proceed CoreBanking.Transaction Details are not available", strError)
        Execute("insert into Hdr_FundTransfer values (9001, 'C1', '1001', '4004', 2000, 2000, '263', 'ORD1', '20261224', '', '', '', '', 0, '', 0, 'FT')")
        objIntegration.ProcessFundTransfer("9001", "admin", intStatus, strError, Nothing)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Failure, intStatus)
        Assert.Equal("In-sufficient fund in account", strError)
        Assert.Equal(1000.5D, Balance("1001"))
    End Sub

    <Fact>
    Public Sub ProcessMessageGenerationRecordsTheChargeMessage()
        Execute("insert into Hdr_ChargeMessage (BatchID, SenderReference, DebitAcNumber, PayingCurrency, PayingAmount, OurChargeCur, OurCharges, DebitCurrency, CreditCurrency, ModeOfInstruction) values (9002, 'SR1', '1001', 'USD', 100, 'USD', 2, 'USD', 'USD', 'SW'), (9003, 'SR2', '9009', 'USD', 100, 'USD', 2, 'USD', 'USD', 'SW')")
        objIntegration.ProcessMessageGeneration("9002", "admin", intStatus, strError)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Success, intStatus)
        Assert.Equal(100D, CDec(Execute("select PayingAmount from cbs.charge where SenderReference = 'SR1' and DebitAcNumber = '1001'")))
        objIntegration.ProcessMessageGeneration("9003", "admin", intStatus, strError)
        Assert.Equal("Core Banking - Message Generation Failed. Message From Core Banking: Account 9009 not found", strError)
    End Sub

End Class
