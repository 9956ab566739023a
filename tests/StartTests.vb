''' <summary>
''' Starts the program from a fresh INI file and checks the item list's column names, in their
''' order, and the texts of the result menu's items.
''' </summary>
<Collection("Program")>
Public Class StartTests

    <Fact>
    Public Sub StartShowsTheItemListColumnsAndTheResultViewMenu()
        StartProgram(NewIni())
        Assert.Equal({"Index", "Pulse Period", "SIPI Width", "MD", "Upper SIPI Phase", "Lower SIPI Phase", "Upper Period", "Lower Period",
                      "SIPI Factor", "Upper SIPI Period", "Lower SIPI Period", "Amp L", "Amp R", "Amp L Roved", "Amp R Roved", "Order",
                      "Response", "Correct", "Description"}, ExpSuite.ItemList.Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' The menu texts are compared in order, so adding or moving an item fails this test.
        Assert.Equal({"Show Average Results", "Show d'-Scores", "Stimulus Calculator"},
                     MainWindow().mnuResult.DropDownItems.Cast(Of ToolStripItem).Select(Function(m) m.Text))
    End Sub

End Class
