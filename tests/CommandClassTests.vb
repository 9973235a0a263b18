Public Class CommandClassTests
    <Fact>
    Public Sub CloneCopiesTheDataArray()
        Dim original As New CommandClass(0)
        original.Data(1, 2) = 7
        Dim copy As CommandClass = original.Clone()
        copy.Data(1, 2) = 9
        Assert.Equal(7, original.Data(1, 2))
    End Sub
End Class
