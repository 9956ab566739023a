''' <summary>
''' Checks the settings dialog, where each edit opens a fresh frmSettings, writes a value into its
''' grid by setting name and calls Apply. Apply returns an error message for a refused value and an
''' empty string when it accepts one. Refused values leave the program's MD list as it was. Accepted
''' values reach the globals and the INI file, and a later start from that file reads them back.
''' </summary>
<Collection("Program")>
Public Class SettingsTests

    ''' <summary>
    ''' The caller owns the shown dialog and disposes it through Using.
    ''' </summary>
    Private Function OpenDialog() As ExpSuite.frmSettings
        Dim dlg As New ExpSuite.frmSettings
        dlg.Show()
        Return dlg
    End Function

    Private Sub SetValue(ByVal dlg As ExpSuite.frmSettings, ByVal szName As String, ByVal szValue As String)
        ' The row whose first cell matches the name gets the value in its second cell; First
        ' throws when no row matches, so a misspelled name fails the test.
        dlg.grdValues.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells(0).Value = szName).Cells(1).Value = szValue
    End Sub

    <Fact>
    Public Sub ValuesThatBreakTheirFlagsAreRefused()
        StartProgram(NewIni())
        ' Each case holds the setting name, the entered value and the exact message Apply must
        ' return.
        For Each c As String() In {({"MD", "0.1;abc", "MD: abc is not a number."}),
                                       ({"MD", "1.5", "MD: 1.5 must not exceed 1."}),
                                       ({"SIPI Width", "-6", "SIPI Width: -6 must not be negative."}),
                                       ({"Order", "0.5", "Order: 0.5 must be an integer."}),
                                       ({"Trapezoid Interval", "20", "Trapezoid Interval: 20 must be at least 32."}),
                                       ({"Lower Pulse Period", "500;500", "Lower Pulse Period: 500 is given twice."}),
                                       ({"(Upper) Pulse Period", "0", "(Upper) Pulse Period: 0 must be at least 1."}),
                                       ({"Trapezoid Length", "600;700", "Trapezoid Length: 600;700 is not a number."})}
            ' A new dialog per case keeps a refused value from staying in the grid for the next
            ' case.
            Using dlg As ExpSuite.frmSettings = OpenDialog()
                SetValue(dlg, c(0), c(1))
                Assert.Equal(c(2), dlg.Apply())
            End Using
        Next
        ' Index 3 of the experiment variables still holds the MD list from the start, so no
        ' refused value got through.
        Assert.Equal("0.1;0.3;0.5;0.7;0.9", ExpSuite.gvarExp(3).szValue)
    End Sub

    <Fact>
    Public Sub OkAppliesTheValuesSavesThemAndARestartReadsThemBack()
        Dim szIni As String = NewIni()
        StartProgram(szIni)
        Using dlg As ExpSuite.frmSettings = OpenDialog()
            SetValue(dlg, "MD", "0.2;0.4")
            SetValue(dlg, "Trapezoid Length", "300")
            dlg.cmbExpType.SelectedIndex = 1
            dlg.cmbOutput.SelectedIndex = ExpSuite.STIM.GENMODE.genElectricalNIC
            Assert.Equal("", dlg.Apply())
        End Using
        Assert.Equal({"0.2", "0.4"}, ExpSuite.gMD)
        Assert.Equal(300, ExpSuite.glTrapLength)
        ' Type 1 adds the Lower columns to the item list once Apply returns, before any restart.
        Assert.True(ExpSuite.ItemList.Table.Columns.Contains("Lower SIPI Factor"))
        Assert.Contains("MD=0.2;0.4", File.ReadAllLines(szIni))

        ' With gMD cleared, the values seen after the restart can only come from the INI file.
        ExpSuite.gMD = Nothing
        StartProgram(szIni)
        Assert.Equal({"0.2", "0.4"}, ExpSuite.gMD)
        Assert.Equal(1, ExpSuite.glExpType)
        Assert.Equal(ExpSuite.STIM.GENMODE.genElectricalNIC, ExpSuite.gStimOutput)
        Assert.True(ExpSuite.ItemList.Table.Columns.Contains("Upper Pulse Period"))
    End Sub

End Class
