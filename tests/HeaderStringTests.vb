' Calls the non-public getHeaderString on an instance created without running its constructor, so
' only the two separator fields set here by reflection are in place.
Imports System.Reflection
Imports System.Runtime.CompilerServices

Public Class HeaderStringTests

    <Fact>
    Public Sub HeaderStringJoinsPairsWithTheConstructorSeparators()
        Dim objIntegration As Object = RuntimeHelpers.GetUninitializedObject(GetType(clsCoreBankingIntegration))
        Dim tp As Type = GetType(clsCoreBankingIntegration)
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        tp.GetField("strColumnSeparators", flags).SetValue(objIntegration, "$#$")
        tp.GetField("strRowSeparators", flags).SetValue(objIntegration, "$|$")
        Dim strHeader As String = tp.GetMethod("getHeaderString", flags).Invoke(objIntegration, New Object() {"u1", "m1", "x"})
        ' The three arguments fill AppUserId, MachineId and MachineIP in that order, while 1234
        ' and 5678 are expected as fixed values.
        Assert.Equal("AppUserId$#$u1$|$TxnRefNum$#$1234$|$BranchCode$#$5678$|$MachineId$#$m1$|$MachineIP$#$x", strHeader)
    End Sub

End Class
