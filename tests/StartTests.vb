Public Class StartTests

    <Fact>
    Public Sub StartShowsTheItemListColumnsAndTheResultViewMenu()
        StartProgram()
        Assert.Equal({"Index", "Pulse Period", "SIPI Width", "MD", "Upper SIPI Phase", "Lower SIPI Phase", "Upper Period", "Lower Period",
                      "SIPI Factor", "Upper SIPI Period", "Lower SIPI Period", "Amp L", "Amp R", "Amp L Roved", "Amp R Roved", "Order",
                      "Response", "Correct", "Description"}, ExpSuite.ItemList.Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({"Show Average Results", "Show d'-Scores", "Stimulus Calculator"},
                     ExpSuite.My.MyProject.Forms.frmMain.mnuResult.DropDownItems.Cast(Of ToolStripItem).Select(Function(m) m.Text))
    End Sub

    <Fact>
    Public Sub MsgBoxProbe()
        StartProgram("ExpType=0")
        ExpSuite.gvarExp(3).szValue = ""
        ExpSuite.EventsSettings.OnSet()
        Dim r As Integer
        Dim texts = CloseMessageBoxes(Sub() r = ExpSuite.Events.OnCreateItemList())
        Assert.Equal(1, r)
        Assert.Contains("No Modulation Depth specified", texts(0))
    End Sub

End Class
