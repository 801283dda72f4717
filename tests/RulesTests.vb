''' <summary>The rules of ModThis that the jobs rest on.</summary>
Public Class RulesTests

    <Fact>
    Public Sub Settings_RoundTrip_AndAnEqualValueIsNotWrittenAgain()
        ' NewPlace points the profile folder at a fresh temp folder, so the settings file starts
        ' out absent and each run reads only what this test saves.
        Dim sFile As String = Path.Combine(NewPlace(), "profile", "Dorvera.tbl")
        ' A key that was never saved reads back as an empty string rather than failing.
        Assert.Equal("", GetQFSettings("TaxBrowser"))
        Assert.True(SaveQFSettings("TaxBrowser", "C:\bravaLix"))
        Assert.True(SaveQFSettings("IETYPE", "msedge", 1))
        Assert.Equal("C:\bravaLix", GetQFSettings("TaxBrowser"))
        Assert.Equal("msedge", GetQFSettings("IETYPE"))
        Assert.Equal("", GetQFSettings("Path4Received"))
        ' A blank key is refused: the save returns False.
        Assert.False(SaveQFSettings(" ", "x"))

        ' Backdating the file shows whether the next save rewrites it: an equal value leaves the
        ' time alone, a changed value moves it.
        File.SetLastWriteTime(sFile, #1/1/2020#)
        SaveQFSettings("TaxBrowser", "C:\bravaLix")
        Assert.Equal(#1/1/2020#, File.GetLastWriteTime(sFile))
        SaveQFSettings("TaxBrowser", "D:\bravaLix")
        Assert.NotEqual(#1/1/2020#, File.GetLastWriteTime(sFile))
        Assert.Equal("D:\bravaLix", GetQFSettings("TaxBrowser"))
    End Sub

    <Fact>
    Public Sub MakeMyTable_TypesByLetter_AndTheKeyCountsTheIdColumn()
        ' The empty name between A and B is dropped, and the key index 2 counts the added QID at
        ' 0, so it lands on B, not C.
        Dim dt As DataTable = MakeMyTable("T", 2, "A,,B,C,D,E", "@#.D5", False, True, ",")
        Assert.Equal({"QID", "A", "B", "C", "D", "E"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({GetType(Integer), GetType(String), GetType(Double), GetType(Date), GetType(Boolean), GetType(String)},
                     dt.Columns.Cast(Of DataColumn).Select(Function(c) c.DataType))
        Assert.Equal("B", dt.PrimaryKey(0).ColumnName)

        ' With no id column the key index 0 is Item, and the single type letter still types both
        ' columns as Double.
        dt = MakeMyTable("T", 0, "Item,F1", ".", False, False, ",")
        Assert.Equal({GetType(Double), GetType(Double)}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.DataType))
        Assert.Equal("Item", dt.PrimaryKey(0).ColumnName)

        ' An auto-increment LID goes in front of the named columns and takes key index 0.
        dt = MakeMyTable("T", 0, "QID,CNAME", "#@", True, True, ",")
        Assert.Equal({"LID", "QID", "CNAME"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.True(dt.Columns("LID").AutoIncrement)
        Assert.Equal("LID", dt.PrimaryKey(0).ColumnName)
    End Sub

    <Fact>
    Public Sub TaxRegion_FromTheSellersId()
        GetTaxRegion("914401001234567890")
        Assert.Equal("44", ModThis.sRegID)
        GetTaxRegion("914403001234567890")
        Assert.Equal("4403", ModThis.sRegID)
        ' An id too short to read leaves the last region in place.
        GetTaxRegion("9144")
        Assert.Equal("4403", ModThis.sRegID)
        GetTaxRegion("124403001234567890")
        Assert.Equal("", ModThis.sRegID)
    End Sub

    <Fact>
    Public Sub FilesLocation_IsTheSavedFolder_ElseTheReceivedFolder()
        Dim sSaved As String = Path.Combine(NewPlace(), "mine")
        Directory.CreateDirectory(sSaved)
        SaveQFSettings("Path4Received", sSaved, 2)
        Assert.Equal(1S, GetFilesLocation())
        Assert.Equal(sSaved, ModThis.sPath4db)

        ' Once the saved folder is gone, the lookup falls back to the Received folder and saves it
        ' as the new setting.
        Directory.Delete(sSaved)
        ModThis.sPath4db = ""
        Assert.Equal(1S, GetFilesLocation())
        Assert.Equal("C:\XML365\Received\", ModThis.sPath4db)
        Assert.Equal("C:\XML365\Received\", GetQFSettings("Path4Received"))
    End Sub
End Class
