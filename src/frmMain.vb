''' <summary>
''' The main window: the item list in a grid that follows the current item, a status log, the
''' progress bar, the output status of both channels, and the menus of every job.
''' </summary>
Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' The SetOutputStatus state is used as an index into this array, so only states 0 to 3 have a
    ''' text; any other state raises an index error.
    ''' </summary>
    Private Shared ReadOnly mszOutputStates() As String = {"disconnected", "connected", "stimulating", "stimulus loaded"}

    ''' <summary>
    ''' The grid is read-only and selects one full row at a time, so the current row's index can
    ''' stand for the item index in grdItems_SelectionChanged.
    ''' </summary>
    Friend WithEvents grdItems As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Friend lstStatus As New ListBox With {.Dock = DockStyle.Bottom, .Height = 120}
    Friend mnuResult As New ToolStripMenuItem("Result View")
    Friend prgBar As New ToolStripProgressBar
    Friend lblOutput() As ToolStripStatusLabel = {New ToolStripStatusLabel, New ToolStripStatusLabel}
    ''' <summary>
    ''' WithEvents lets mItemList_ItemIndexChanged follow the list, and the grid shows this list's
    ''' Table directly.
    ''' </summary>
    Private WithEvents mItemList As clsItemList = ItemList()

    Public Sub New()
        Text = "ExpSuite"
        Size = New Size(1000, 650)
        Dim mnuExp As New ToolStripMenuItem("Experiment")
        mnuExp.DropDownItems.Add("Create Item List", Nothing, AddressOf mnuCreateItemList_Click)
        mnuExp.DropDownItems.Add("Connect", Nothing, AddressOf mnuConnect_Click)
        mnuExp.DropDownItems.Add("Disconnect", Nothing, AddressOf mnuDisconnect_Click)
        mnuExp.DropDownItems.Add("Show Experiment Screen", Nothing, AddressOf mnuExpShow_Click)
        ' Job entries are wrapped by AfterMenu, while Connect, Disconnect and the screen entry run
        ' at once. Stop only sets gblnCancel, and each of the four jobs clears the flag before it
        ' starts, so a Stop pressed between jobs never cancels the next one.
        mnuExp.DropDownItems.Add("Stimulate Selected", Nothing, AfterMenu(AddressOf mnuStimulateSelected_Click))
        mnuExp.DropDownItems.Add("Create All Stimuli", Nothing, AfterMenu(AddressOf mnuCreateAllStimuli_Click))
        mnuExp.DropDownItems.Add("Stimulate All", Nothing, AfterMenu(AddressOf mnuStimulateAll_Click))
        mnuExp.DropDownItems.Add("Start Experiment", Nothing, AfterMenu(AddressOf mnuStartExperiment_Click))
        mnuExp.DropDownItems.Add("Stop", Nothing, Sub() gblnCancel = True)
        Dim mnuFile As New ToolStripMenuItem("File")
        mnuFile.DropDownItems.Add("Settings...", Nothing, AddressOf mnuSettings_Click)
        mnuFile.DropDownItems.Add("Exit", Nothing, Sub() Close())
        Dim mnuMain As New MenuStrip
        mnuMain.Items.AddRange({mnuFile, mnuExp, mnuResult})
        Dim stsBar As New StatusStrip
        stsBar.Items.AddRange({prgBar, lblOutput(0), lblOutput(1)})
        ' WinForms docks from the last control to the first. The menu takes the top, the status
        ' strip the bottom, the log sits above it, and the grid, at index 0, fills what remains.
        Controls.AddRange({grdItems, lstStatus, stsBar, mnuMain})
        MainMenuStrip = mnuMain
        ' Both channels start out showing "disconnected".
        SetOutputStatus(0, 0)
        SetOutputStatus(1, 0)
        grdItems.DataSource = mItemList.Table
    End Sub

    ''' <summary>Builds the Result View menu from a ";" list; entry i calls Result.Execute(i).</summary>
    Public Sub SetResultList(ByVal szList As String)
        mnuResult.DropDownItems.Clear()
        Dim szNames() As String = Split(szList, ";")
        For i As Integer = 0 To UBound(szNames)
            ' A VB For variable is shared by every lambda made in the loop, so each entry captures
            ' its own copy. For "A;B", the entries call Execute(0) and Execute(1).
            Dim lIndex As Integer = i
            mnuResult.DropDownItems.Add(szNames(i), Nothing, Sub() Result.Execute(lIndex))
        Next
    End Sub

    Public Sub SetStatus(ByVal szText As String)
        lstStatus.Items.Add(szText)
        ' Scrolls so that the newest line stays in view.
        lstStatus.TopIndex = lstStatus.Items.Count - 1
    End Sub

    Public Sub SetProgressbar(ByVal dValue As Double)
        ' The value is clamped to the bar's 0 to 100 range after CInt's banker's rounding: 150
        ' gives 100, -3 gives 0, and 42.5 gives 42.
        prgBar.Value = Math.Max(0, Math.Min(100, CInt(dValue)))
    End Sub

    ''' <summary>Shows the state (0 disconnected, 1 connected, 2 stimulating, 3 stimulus loaded) of channel 0 (left) or 1 (right).</summary>
    Public Sub SetOutputStatus(ByVal lChannel As Integer, ByVal lState As Integer)
        lblOutput(lChannel).Text = If(lChannel = 0, "Left: ", "Right: ") & mszOutputStates(lState)
    End Sub

    ''' <summary>Runs a job's handler once the menu has closed, so that the menus (Stop) and the first
    ''' click elsewhere work while the job loops with DoEvents.</summary>
    Private Function AfterMenu(ByVal handler As EventHandler) As EventHandler
        ' BeginInvoke queues the handler, so it runs only after the click returns and the menu has
        ' closed, not inside the menu's own event.
        Return Sub(sender, e) BeginInvoke(handler, sender, e)
    End Function

    Private Sub ShowError(ByVal szError As String)
        ' Len is 0 for both "" and Nothing, so a job or connection that reports no error shows no
        ' box.
        If Len(szError) Then MsgBox(szError, MsgBoxStyle.Critical)
    End Sub

    Private Sub mItemList_ItemIndexChanged() Handles mItemList.ItemIndexChanged
        ' An index past the last row, for example before the list is built, leaves the grid's
        ' selection unchanged.
        If mItemList.ItemIndex < grdItems.Rows.Count Then grdItems.CurrentCell = grdItems.Rows(mItemList.ItemIndex).Cells(0)
    End Sub

    Private Sub grdItems_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles grdItems.SelectionChanged
        ' CurrentRow is Nothing while the grid is empty or being rebound, and then the item index
        ' is left alone.
        If grdItems.CurrentRow IsNot Nothing Then mItemList.ItemIndex = grdItems.CurrentRow.Index
    End Sub

    Private Sub mnuSettings_Click(ByVal sender As Object, ByVal e As EventArgs)
        If frmSettings.ShowDialog(Me) = DialogResult.OK Then
            ' Assigning the same table again would not rebuild the columns, so the binding is
            ' cleared first and the columns follow whatever the settings changed.
            grdItems.DataSource = Nothing
            grdItems.DataSource = mItemList.Table
        End If
    End Sub

    Private Sub mnuCreateItemList_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' OnCreateItemList returns 0 on success, and only then is the item count logged.
        If ExpSuite.Events.OnCreateItemList() = 0 Then SetStatus("Item list created: " & mItemList.ItemCount & " items.")
    End Sub

    Private Sub mnuConnect_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The experiment's connect callback runs before the output connects, and Output.Connect
        ' returns "" or an error text for ShowError.
        ExpSuite.Events.OnConnect()
        ShowError(Output.Connect())
    End Sub

    Private Sub mnuDisconnect_Click(ByVal sender As Object, ByVal e As EventArgs)
        ExpSuite.Events.OnDisconnect()
        Output.Disconnect()
    End Sub

    Private Sub mnuExpShow_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The experiment screen opens 50 pixels right of and below the main window, at a size of
        ' 800 by 500.
        Dim rectPos As New RECT With {.Left = Left + 50, .Top = Top + 50, .Width = 800, .Height = 500}
        ExpSuite.Events.OnExpShow(glExpType, rectPos)
    End Sub

    Private Sub mnuStimulateSelected_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The job starts at the item currently selected in the grid.
        Dim lRow As Integer = mItemList.ItemIndex
        Dim lTO As Integer
        gblnCancel = False
        ShowError(ExpSuite.Events.OnStimulateSelected(lRow, lTO, "", ""))
    End Sub

    Private Sub mnuCreateAllStimuli_Click(ByVal sender As Object, ByVal e As EventArgs)
        gblnCancel = False
        ExpSuite.Events.OnCreateAllStimuli()
    End Sub

    Private Sub mnuStimulateAll_Click(ByVal sender As Object, ByVal e As EventArgs)
        gblnCancel = False
        ExpSuite.Events.OnStimulateAll()
    End Sub

    Private Sub mnuStartExperiment_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim lRow As Integer = mItemList.ItemIndex
        gblnCancel = False
        ' The result is "" on success or a message such as "Experiment Canceled", which ShowError
        ' then shows.
        ShowError(ExpSuite.Events.OnStartExperiment(lRow))
    End Sub

End Class
