Imports System.Globalization

''' <summary>
''' The settings dialog: experiment type, output mode and the values of the experiment's
''' constants and variables. It calls the experiment's callbacks when it is opened, when a value
''' changes and, on OK, when the type has changed and to apply the values; OK saves the INI file.
''' </summary>
Public Class frmSettings
    Inherits Form

    ''' <summary>
    ''' The callbacks are Shared, so they outlive any one instance of the dialog and can be used by
    ''' the Shared ApplySettings. Each one must be set before ApplySettings, OnLoad or Apply calls
    ''' it.
    ''' </summary>
    Private Shared mOnSet, mOnLoad, mOnChange, mOnExpType As Action

    Friend cmbExpType As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Top}
    Friend cmbOutput As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Top}
    ''' <summary>
    ''' Rows hold Name, Value and Unit, with only the Value column editable. Rows are matched to
    ''' settings by index in Apply.
    ''' </summary>
    Friend WithEvents grdValues As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Friend WithEvents cmdOK As New Button With {.Text = "OK", .Dock = DockStyle.Bottom}
    Friend cmdCancel As New Button With {.Text = "Cancel", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = "Settings"
        Size = New Size(700, 650)
        grdValues.Columns.Add("Name", "Name")
        grdValues.Columns.Add("Value", "Value")
        grdValues.Columns.Add("Unit", "Unit")
        grdValues.Columns(0).ReadOnly = True
        grdValues.Columns(2).ReadOnly = True
        ' Docking runs from the last control to the first. So the buttons stack at the bottom,
        ' each label sits above its combo, and the grid fills the rest.
        Controls.AddRange({grdValues, cmbOutput, New Label With {.Text = "Output", .Dock = DockStyle.Top},
                           cmbExpType, New Label With {.Text = "Experiment type", .Dock = DockStyle.Top}, cmdOK, cmdCancel})
        CancelButton = cmdCancel
    End Sub

    Public Sub SetOnSetCallback(ByVal cb As Action)
        mOnSet = cb
    End Sub

    Public Sub SetOnLoadCallback(ByVal cb As Action)
        mOnLoad = cb
    End Sub

    Public Sub SetOnChangeCallback(ByVal cb As Action)
        mOnChange = cb
    End Sub

    Public Sub SetOnExpTypeCallback(ByVal cb As Action)
        mOnExpType = cb
    End Sub

    ''' <summary>Applies the loaded settings at start, without the dialog.</summary>
    Public Shared Sub ApplySettings()
        ' The type callback runs before the set callback, in the same order Apply uses.
        mOnExpType()
        mOnSet()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        cmbExpType.Items.Clear()
        cmbExpType.Items.AddRange(gszExpTypeNames)
        ' glExpType is used as an index into gszExpTypeNames, so it must lie within that list.
        cmbExpType.SelectedIndex = glExpType
        cmbOutput.Items.Clear()
        cmbOutput.Items.AddRange([Enum].GetNames(GetType(STIM.GENMODE)))
        ' The combo's index is stored as the GENMODE value, so the names' order is taken to match
        ' the enum's values from 0.
        cmbOutput.SelectedIndex = gStimOutput
        grdValues.Rows.Clear()
        ' The constants come first and the variables follow, which is the layout Apply relies on
        ' when it splits rows at gconstExp.Length.
        For Each v As ExpVariable In gconstExp.Concat(gvarExp)
            Dim lRow As Integer = grdValues.Rows.Add(v.szName, v.szValue, v.szUnit)
            grdValues.Rows(lRow).Cells(0).ToolTipText = v.szDescription
        Next
        ' The load callback runs only after the grid has been filled.
        mOnLoad()
    End Sub

    Private Sub grdValues_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles grdValues.CellValueChanged
        ' A row index of -1 means a header change, which is not a value.
        If e.RowIndex >= 0 Then mOnChange()
    End Sub

    ''' <summary>Checks every value against its flags; if all pass, applies and saves them.
    ''' Returns "" or the message that refuses a value.</summary>
    Public Function Apply() As String
        Dim lConst As Integer = gconstExp.Length
        Dim szValues(grdValues.Rows.Count - 1) As String
        For i As Integer = 0 To UBound(szValues)
            ' Appending "" turns an empty cell (Nothing) into "".
            szValues(i) = Trim(grdValues.Rows(i).Cells(1).Value & "")
            ' Rows below lConst are constants, each checked as a single value. The remaining rows
            ' are variables, checked as ";" lists.
            Dim szError As String = If(i < lConst, CheckValue(gconstExp(i), szValues(i), False), CheckValue(gvarExp(i - lConst), szValues(i), True))
            ' Every row is checked before any is written, so one refused value leaves all settings
            ' as they were.
            If Len(szError) Then Return szError
        Next
        For i As Integer = 0 To UBound(szValues)
            If i < lConst Then gconstExp(i).szValue = szValues(i) Else gvarExp(i - lConst).szValue = szValues(i)
        Next
        gStimOutput = cmbOutput.SelectedIndex
        ' The type callback fires only when the type actually changed, while mOnSet and the INI
        ' save follow on every successful Apply.
        If glExpType <> cmbExpType.SelectedIndex Then
            glExpType = cmbExpType.SelectedIndex
            mOnExpType()
        End If
        mOnSet()
        INISettings.Save()
        Return ""
    End Function

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        Dim szError As String = Apply()
        If Len(szError) Then
            MsgBox(szError, MsgBoxStyle.Critical, "Settings")
        Else
            ' Setting DialogResult closes the dialog. On an error the dialog stays open with the
            ' values the user entered.
            DialogResult = DialogResult.OK
        End If
    End Sub

    ''' <summary>Checks a value (a ";" list for a variable) against the flags of v.</summary>
    Private Function CheckValue(ByVal v As ExpVariable, ByVal szValue As String, ByVal blnList As Boolean) As String
        Dim dSeen As New List(Of Double)
        Dim dValue As Double
        ' An empty variable list is accepted. An empty constant still goes on to the numeric
        ' check.
        If blnList And szValue = "" Then Return ""
        ' A value without the numeric flag is accepted as it is.
        If Not v.Flags.HasFlag(VariableFlags.vfNumeric) Then Return ""
        For Each szPart As String In If(blnList, Split(szValue, ";"), {szValue})
            Dim szError As String = CheckNumber(Trim(szPart), v.Flags.HasFlag(VariableFlags.vfPositive), v.Flags.HasFlag(VariableFlags.vfInteger),
                v.Flags.HasFlag(VariableFlags.vfMin), v.dMin, v.Flags.HasFlag(VariableFlags.vfMax), v.dMax)
            If szError = "" Then
                dValue = Double.Parse(szPart, CultureInfo.InvariantCulture)
                If v.Flags.HasFlag(VariableFlags.vfNonZero) And dValue = 0 Then szError = "must not be 0"
                ' dSeen holds every value parsed so far, so "1;2;1" with the unique flag is
                ' refused at the third part.
                If v.Flags.HasFlag(VariableFlags.vfUnique) And dSeen.Contains(dValue) Then szError = "is given twice"
                dSeen.Add(dValue)
            End If
            ' The message names the setting and the part, for example "Level: 0 must not be 0.".
            If Len(szError) Then Return v.szName & ": " & Trim(szPart) & " " & szError & "."
        Next
        Return ""
    End Function

End Class
