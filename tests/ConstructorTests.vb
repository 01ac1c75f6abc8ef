' Checks the date that the clsCoreBankingIntegration constructor stores as the day after the last
' end-of-day run, read back from the non-public field datLastEODDatePlusOneDay by reflection.
Imports System.Reflection

Public Class ConstructorTests

    Private Shared Function LastEODDatePlusOneDay(parobjIntegration As clsCoreBankingIntegration) As Date
        Return GetType(clsCoreBankingIntegration).GetField("datLastEODDatePlusOneDay", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(parobjIntegration)
    End Function

    <Fact>
    Public Sub NewReadsTheDayAfterTheLastCompletedEOD()
        ' Only the completed (Y) run of menu 1366 counts: the incomplete 1366 row and the menu 1
        ' row both fall on the 20th, so the expected 11 March shows both are skipped.
        Execute("delete from HIST_ProcessLog; insert into HIST_ProcessLog (MenuID, ProcessDate, Completed) values (1366, @p0, 'Y'), (1366, @p1, 'N'), (1, @p1, 'Y')", New Date(2026, 3, 10), New Date(2026, 3, 20))
        Using objConnection As SqlConnection = OpenConnection()
            Dim objIntegration As New clsCoreBankingIntegration(1, objConnection.CreateCommand())
            Assert.Equal(New Date(2026, 3, 11), LastEODDatePlusOneDay(objIntegration))
        End Using
    End Sub

    <Fact>
    Public Sub NewWithoutACompletedEODTakesToday()
        Execute("delete from HIST_ProcessLog")
        ' A Nothing command is accepted here; with the log emptied, the date falls back to today.
        Dim objIntegration As New clsCoreBankingIntegration(1, Nothing)
        Assert.Equal(Date.Today, LastEODDatePlusOneDay(objIntegration))
    End Sub

End Class
