''' <summary>
''' The subject's window: the request text, one response button per answer, one mark per
''' interval, a Start/Next button, feedback and progress. Buttons and keys both answer:
''' answers 0 to afc-1, Start 256, Next 257, Escape 258.
''' </summary>
Public Class frmExp
    Inherits Form

    ''' <summary>
    ''' Init accepts a flags value but does not read it.
    ''' </summary>
    Public Enum EXPFLAGS
        None = 0
    End Enum

    Friend lblRequest As New Label With {.Dock = DockStyle.Top, .Height = 80, .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font(FontFamily.GenericSansSerif, 18)}
    Friend pnlMarks As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 70}
    Friend pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 90}
    Friend lblFeedback As New Label With {.Dock = DockStyle.Top, .Height = 80, .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font(FontFamily.GenericSansSerif, 18)}
    Friend WithEvents cmdStart As New Button With {.Dock = DockStyle.Top, .Visible = False, .Height = 50, .Font = New Font(FontFamily.GenericSansSerif, 14)}
    Friend prgProgress As New ProgressBar With {.Dock = DockStyle.Bottom}
    Friend lblProgress As New Label With {.Dock = DockStyle.Bottom}
    ''' <summary>
    ''' Both arrays start empty, so the loops over them do nothing until Init has run.
    ''' </summary>
    Friend cmdResponse() As Button = {}
    Friend lblMarks() As Label = {}
    ''' <summary>
    ''' The position of a key code in this array is the answer code it gives.
    ''' </summary>
    Private mlKeys() As Integer = {}
    Private mlStartKey, mlNextKey As Integer
    ''' <summary>
    ''' This is the pending code written by clicks and keys and taken by GetResponse; -1 means none.
    ''' </summary>
    Private mlResponse As Integer = -1
    ''' <summary>
    ''' This is 256 or 257 depending on which screen set up the Start button last, so one button
    ''' yields both codes.
    ''' </summary>
    Private mlStartCode As Integer
    ''' <summary>
    ''' This flag gates keyboard answers in the same way that Enabled gates clicks on the buttons.
    ''' </summary>
    Private mblnResponse As Boolean

    Public Sub New()
        Text = "Experiment"
        ' With KeyPreview the form sees every key in OnKeyDown before the focused control does.
        KeyPreview = True
        ' Docking lays out the last-added control first, so this reversed order puts the request
        ' at the top, followed by the marks, the buttons, the feedback and Start.
        Controls.AddRange({lblProgress, prgProgress, cmdStart, lblFeedback, pnlButtons, pnlMarks, lblRequest})
    End Sub

    ''' <summary>Makes lAFC response buttons and lIFC interval marks. Returns "" or an error.</summary>
    Public Function Init(ByVal lMode As Integer, ByVal lAFC As Integer, ByVal lIFC As Integer, Optional ByVal lFlags As EXPFLAGS = EXPFLAGS.None) As String
        ' Without this check, ReDim with -1 would make empty arrays and leave the screen without
        ' answers or marks.
        If lAFC < 1 Or lIFC < 1 Then Return "The experiment needs at least one response and one interval (responses: " & lAFC & ", intervals: " & lIFC & ")."
        pnlButtons.Controls.Clear()
        pnlMarks.Controls.Clear()
        ReDim cmdResponse(lAFC - 1)
        For i As Integer = 0 To lAFC - 1
            cmdResponse(i) = New Button With {.Size = New Size(200, 80), .Tag = i, .Font = lblFeedback.Font, .Enabled = False}
            ' The Tag holds the button index, so a click stores that answer number as the pending
            ' code.
            AddHandler cmdResponse(i).Click, Sub(sender As Object, e As EventArgs) mlResponse = sender.Tag
        Next
        ReDim lblMarks(lIFC - 1)
        For i As Integer = 0 To lIFC - 1
            lblMarks(i) = New Label With {.Size = New Size(200, 60), .Text = CStr(i + 1), .TextAlign = ContentAlignment.MiddleCenter, .BorderStyle = BorderStyle.FixedSingle, .Font = lblFeedback.Font}
        Next
        pnlButtons.Controls.AddRange(cmdResponse)
        pnlMarks.Controls.AddRange(lblMarks)
        ' This drops any code left from earlier, so the first GetResponse call does not see a
        ' stale answer.
        mlResponse = -1
        Return ""
    End Function

    Public Sub SetResponseNames(ByVal szNames() As String, Optional ByVal a As Object = Nothing, Optional ByVal b As Object = Nothing, Optional ByVal c As Object = Nothing)
        ' The loop stops at the shorter of the two lists; extra names or buttons are left as they
        ' are.
        For i As Integer = 0 To Math.Min(UBound(szNames), UBound(cmdResponse))
            cmdResponse(i).Text = szNames(i)
        Next
    End Sub

    ''' <summary>Colours the response buttons with QBColor numbers.</summary>
    Public Sub SetResponseButtons(ByVal lColours() As Integer, Optional ByVal a As Integer = 0, Optional ByVal b As Integer = 0)
        For i As Integer = 0 To Math.Min(UBound(lColours), UBound(cmdResponse))
            ' QBColor gives an OLE colour value for numbers 0 to 15, which FromOle converts.
            cmdResponse(i).BackColor = ColorTranslator.FromOle(QBColor(lColours(i)))
        Next
    End Sub

    ''' <summary>Key codes of the answers, of Start and of Next.</summary>
    Public Sub SetResponseKeys(ByVal lKeys() As Integer, ByVal lStartKey As Integer, ByVal lNextKey As Integer)
        mlKeys = lKeys
        mlStartKey = lStartKey
        mlNextKey = lNextKey
    End Sub

    Public Sub SetRequestText(ByVal szText As String, ByVal colText As Color)
        lblRequest.Text = szText
        ' An empty colour falls back to the system text colour.
        lblRequest.ForeColor = If(colText.IsEmpty, SystemColors.ControlText, colText)
    End Sub

    Public Sub SetSize(ByVal lLeft As Integer, ByVal lWidth As Integer, ByVal lTop As Integer, ByVal lHeight As Integer)
        ' SetBounds takes left, top, width and height, while this method takes left, width, top
        ' and height.
        SetBounds(lLeft, lTop, lWidth, lHeight)
    End Sub

    Public Sub SetProgress(ByVal lValue As Integer, ByVal szText As String)
        ' The value is clamped to the bar's default range of 0 to 100, since values outside it are
        ' not accepted.
        prgProgress.Value = Math.Max(0, Math.Min(100, lValue))
        lblProgress.Text = szText
    End Sub

    Public Sub ShowBlankScreen(ByVal blnOnTop As Boolean)
        TopMost = blnOnTop
        ' Only the content controls are hidden; the progress bar and its label stay visible.
        SetScreenVisible(False)
    End Sub

    ''' <summary>Shows the request, the buttons and Start (256) with an optional message.</summary>
    Public Sub ShowStartScreen(Optional ByVal szMessage As String = "")
        ' This must come first, because ShowNextScreen sets the Next text and code, which the
        ' following lines overwrite.
        ShowNextScreen(szMessage, SystemColors.ControlText)
        cmdStart.Text = "Start"
        mlStartCode = 256
    End Sub

    ''' <summary>Shows the interval marks; lInterval is highlighted (256: none).</summary>
    Public Sub ShowStimScreen(ByVal lInterval As Integer, Optional ByVal lReserved As Integer = 0)
        ' The request and the response buttons keep their visibility from the previous screen.
        cmdStart.Visible = False
        lblFeedback.Visible = False
        pnlMarks.Visible = True
        For i As Integer = 0 To UBound(lblMarks)
            ' An index outside the marks, such as 256, highlights none of them.
            lblMarks(i).BackColor = If(i = lInterval, Color.Yellow, SystemColors.Control)
        Next
    End Sub

    ''' <summary>Shows a feedback text and Next (257).</summary>
    Public Sub ShowNextScreen(ByVal szText As String, ByVal colText As Color)
        SetScreenVisible(True)
        lblFeedback.Text = szText
        lblFeedback.ForeColor = colText
        cmdStart.Text = "Weiter"
        mlStartCode = 257
        cmdStart.Focus()
    End Sub

    Private Sub SetScreenVisible(ByVal blnVisible As Boolean)
        For Each ctl As Control In {lblRequest, pnlMarks, pnlButtons, lblFeedback, cmdStart}
            ctl.Visible = blnVisible
        Next
    End Sub

    Public Sub EnableResponse(Optional ByVal blnReserved As Boolean = False)
        SetResponse(True)
    End Sub

    Public Sub DisableResponse()
        SetResponse(False)
    End Sub

    Private Sub SetResponse(ByVal blnOn As Boolean)
        mblnResponse = blnOn
        For Each cmd As Button In cmdResponse
            cmd.Enabled = blnOn
        Next
    End Sub

    ''' <summary>The pending response code, or -1; the code is taken.</summary>
    Public Sub GetResponse(ByRef lCode As Integer, Optional ByRef dtTime As Date = Nothing)
        lCode = mlResponse
        ' Reading the code clears it, so each answer is reported once; dtTime is never set.
        mlResponse = -1
    End Sub

    Private Sub cmdStart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdStart.Click
        mlResponse = mlStartCode
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        ' IndexOf returns -1 for a key that is not an answer key.
        Dim lAnswer As Integer = Array.IndexOf(mlKeys, CInt(e.KeyCode))
        ' Escape comes first and gives 258 even while answers are disabled.
        If e.KeyCode = Keys.Escape Then
            mlResponse = 258
        ElseIf mblnResponse And lAnswer >= 0 And lAnswer <= UBound(cmdResponse) Then
            mlResponse = lAnswer
        ElseIf cmdStart.Visible And e.KeyCode = If(mlStartCode = 256, mlStartKey, mlNextKey) Then
            cmdStart.PerformClick()
        Else
            ' Other keys are left unhandled so that the focused control still receives them.
            Return
        End If
        e.Handled = True
    End Sub

End Class
