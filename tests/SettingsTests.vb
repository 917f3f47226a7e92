Imports Xunit

Public Class SettingsTests

    ''' <summary>
    ''' SetOptions writes one of two value sets that differ in every field except UseLocalIP, which
    ''' is False in both. A test passes only if each field is really restored by Load rather than
    ''' left over in memory.
    ''' </summary>
    Private Shared Sub SetOptions(Flag As Boolean)
        clsSettings.UseLocalIP = False
        clsSettings.UseHttpJolie = Flag
        clsSettings.IpAddress = If(Flag, "127.0.0.1", "127.0.0.2")
        clsSettings.PortNum = If(Flag, 41500, 41600)
        clsSettings.IgnoreTV = Flag
        clsSettings.IgnoreSameParent = Flag
        clsSettings.NoParents = Flag
        clsSettings.MaxYearDiff = If(Flag, 1, 0)
        clsSettings.ColumnOrder = If(Flag, {"Title", "ID"}, {"ID"})
        clsSettings.ExportPath = If(Flag, "collection.xml", String.Empty)
        clsSettings.SelectedColumns = If(Flag, New List(Of String) From {"Title", "ID"}, New List(Of String))
    End Sub

    <Fact>
    Public Sub SaveThenLoadKeepsOptionsAndHiddenColumns()
        ' The True set is saved, then overwritten in memory by the False set. Load therefore has
        ' to bring back every True value from storage.
        SetOptions(True)
        clsSettings.Save()
        SetOptions(False)
        clsSettings.Load()

        Assert.False(clsSettings.UseLocalIP)
        Assert.True(clsSettings.UseHttpJolie)
        Assert.Equal("127.0.0.1", clsSettings.IpAddress)
        Assert.Equal(41500, clsSettings.PortNum)
        Assert.True(clsSettings.IgnoreTV)
        Assert.True(clsSettings.IgnoreSameParent)
        Assert.True(clsSettings.NoParents)
        Assert.Equal(1, clsSettings.MaxYearDiff)
        ' ColumnOrder must come back in the order it was saved, unlike SelectedColumns below.
        Assert.Equal({"Title", "ID"}, clsSettings.ColumnOrder)
        Assert.Equal("collection.xml", clsSettings.ExportPath)
        ' Columns come back in ColumnNames order, and the others stay hidden.
        Assert.Equal({"ID", "Title"}, clsSettings.SelectedColumns)
    End Sub

End Class
