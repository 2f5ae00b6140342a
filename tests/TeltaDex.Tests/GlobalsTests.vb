Imports TeltaDex.Common

Public Class GlobalsTests

    <Fact>
    Public Sub KeysOfOneNameGrowAndNamesAreIndependent()
        ' GetKeys keeps a separate counter for each name and returns the next value on each call.
        ' A call on TestKeyB in between does not advance TestKeyA, so TestKeyA's next key is
        ' exactly one more.
        Dim first As Integer = Globals.GetKeys("TestKeyA", "")
        Dim second As Integer = Globals.GetKeys("TestKeyA", "")
        Assert.True(second > first)
        Dim other As Integer = Globals.GetKeys("TestKeyB", "")
        Assert.Equal(second + 1, Globals.GetKeys("TestKeyA", ""))
        Assert.Equal(other + 1, Globals.GetKeys("TestKeyB", ""))
    End Sub

End Class
