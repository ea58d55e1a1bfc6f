Imports Telbebex.Documents.PrintCenter

''' <summary>
''' Checks the configuration Load builds when no saved file exists.
''' </summary>
Public Class PrintCenterTests

    <Fact>
    Public Sub LoadWithoutSavedFileGivesTheConvertedDefaultConfiguration()
        ' A new database has no saved configuration, so Load starts from the default and converts
        ' it.
        Dim db = NewDatabase()
        Using center As New PrintCenter(db, NewConfiguration(db))
            center.Load()
            Dim config As DataSet = center.ConfigurationDataSet

            ' The converted configuration is stamped with the running assembly's version.
            Assert.Equal(Conversion.AssemblyVersion(), config.Tables("Properties").Rows(0)("Version"))
            Dim sale As DataRow = config.Tables("Document").Select("EntryID = '2'").Single()
            Assert.Equal("SaleClassic.rpt", sale("FilePath"))
            Assert.Equal("0", CStr(sale("Action")))
            Assert.Equal(1, sale.GetChildRows("Document_Printer").Length)
            Dim keys = config.Tables("Entry").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Key"))).ToList()
            ' The default configuration has 38 entries.
            Assert.Equal(38, keys.Count)
            Assert.Contains("InputControl", keys)
            ' Load also writes the configuration file it built.
            Assert.True(IO.File.Exists(center.ConfigFileName))
        End Using
    End Sub

End Class
