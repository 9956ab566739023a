''' <summary>
''' These tests drive the experiment screen through whole runs with a simulated subject. Each test
''' starts the program with two items, shows the screen, and calls OnStartExperiment inside
''' WithTimer, whose first action answers while the experiment loops: it clicks buttons, sends keys,
''' sets gblnCancel or switches the gamepad mode. All tests share the program's global item list and
''' default forms, so the "Program" collection keeps xUnit from running them in parallel with the
''' other classes of that collection.
''' </summary>
<Collection("Program")>
Public Class ExperimentTests

    ''' <summary>
    ''' This is the program's one global item list, not a copy.
    ''' </summary>
    Private ReadOnly lst As ExpSuite.clsItemList = ExpSuite.ItemList

    Private Function Subject() As ExpSuite.frmExp
        ' This is the default instance, the same form the program shows.
        Return ExpSuite.My.MyProject.Forms.frmExp
    End Function

    Private Sub ShowExperimentScreen()
        ExpSuite.Events.OnExpShow(ExpSuite.glExpType, New ExpSuite.RECT With {.Left = 10, .Top = 10, .Width = 600, .Height = 400})
    End Sub

    ''' <summary>The subject: presses Start/Next when shown, else gives the answer when asked.</summary>
    Private Sub Answer(ByVal lAnswer As Integer)
        ' The Start button takes priority. A response button is clicked only once it is enabled,
        ' and otherwise this tick does nothing.
        If Subject().cmdStart.Visible Then
            Subject().cmdStart.PerformClick()
        ElseIf Subject().cmdResponse(lAnswer).Enabled Then
            Subject().cmdResponse(lAnswer).PerformClick()
        End If
    End Sub

    ''' <summary>Two items: order 0, then order 1.</summary>
    Private Sub StartTwoItems()
        StartConnected("(Upper) Pulse Period=500", "Upper SIPI Phase=0", "MD=0.5", "Upper Period=8500")
        ShowExperimentScreen()
    End Sub

    <Fact>
    Public Sub ShowExperimentScreenShowsTheQuestionAndTheAnswers()
        StartProgram(NewIni())
        ShowExperimentScreen()
        Assert.True(Subject().Visible)
        Assert.Equal("War der zweite Ton TIEFER oder HÖHER?", Subject().lblRequest.Text)
        Assert.Equal({"Tiefer", "Höher"}, Subject().cmdResponse.Select(Function(b) b.Text))
        Assert.Equal(ColorTranslator.FromOle(QBColor(12)), Subject().cmdResponse(0).BackColor)
        Assert.Equal(2, Subject().lblMarks.Length)
        ' Init refuses this combination of arguments with a message instead of building the
        ' screen.
        Assert.StartsWith("The experiment needs", Subject().Init(3, 0, 2))
    End Sub

    <Fact>
    Public Sub AnExperimentRecordsTheAnswersAndScoresThem()
        StartTwoItems()
        Dim szResult As String = ""
        ' The subject always answers 0: item 0 (order 0) is correct, and item 1 (order 1) is
        ' wrong, which leaves "Nicht Richtig" as the last feedback.
        WithTimer(Sub() Answer(0), Sub() szResult = ExpSuite.Events.OnStartExperiment(0))
        Assert.Equal("", szResult)
        Assert.Equal({"0", "1", "0", "0"}, {lst.Item(0, "RESPONSE"), lst.Item(0, "CORRECT"), lst.Item(1, "RESPONSE"), lst.Item(1, "CORRECT")})
        Assert.Equal(ExpSuite.clsItemList.Status.FinishedOK, lst.ItemStatus(1, ""))
        Assert.Equal("Nicht Richtig", Subject().lblFeedback.Text)
        Assert.Equal("Experiment finished.", MainWindow().lstStatus.Items.Cast(Of String).Last())
    End Sub

    <Fact>
    Public Sub KeysAnswerAndEscapeCancels()
        StartTwoItems()
        Dim szResult As String = ""
        Dim keyQueue As New Queue(Of Keys)({Keys.Add, Keys.NumPad8, Keys.Escape})
        WithTimer(Sub()
                      ' VB's And binds tighter than Or. So Add is sent only while Start is
                      ' visible, and a response key only once Add has been used; NumPad8 answers 1
                      ' to item 0, and Escape then cancels.
                      If Subject().cmdStart.Visible Or Subject().cmdResponse(0).Enabled And keyQueue.Count < 3 Then
                          Subject().GetType().GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Subject(), {New KeyEventArgs(keyQueue.Dequeue())})
                      End If
                  End Sub, Sub() szResult = ExpSuite.Events.OnStartExperiment(0))
        Assert.Equal("Experiment Canceled", szResult)
        Assert.Equal({"1", "0"}, {lst.Item(0, "RESPONSE"), lst.Item(0, "CORRECT")})
    End Sub

    <Fact>
    Public Sub StopDuringATrialCancelsAndLeavesTheItemProcessing()
        StartTwoItems()
        Dim szResult As String = ""
        WithTimer(Sub()
                      ' Cancelling while the first mark is yellow stops the run in mid-trial,
                      ' before any answer is stored.
                      If Subject().lblMarks(0).BackColor = Color.Yellow Then ExpSuite.gblnCancel = True Else Answer(0)
                  End Sub, Sub() szResult = ExpSuite.Events.OnStartExperiment(0))
        Assert.Equal("Experiment Canceled", szResult)
        Assert.Equal(ExpSuite.clsItemList.Status.Processing, lst.ItemStatus(0, ""))
        Assert.Equal("", lst.Item(0, "RESPONSE"))
    End Sub

    <Fact>
    Public Sub GamepadModeMustBeOffBeforeTheFirstTrial()
        StartTwoItems()
        ' With the mode on, the screen shows a Gamepad message. The timer turns the mode off and
        ' then answers 1 to both items.
        ExpSuite.HUI.glModeEnabled = 1
        Dim szMessage As String = ""
        WithTimer(Sub()
                      If Subject().lblFeedback.Text.StartsWith("Gamepad") Then
                          szMessage = Subject().lblFeedback.Text
                          ExpSuite.HUI.glModeEnabled = 0
                      End If
                      Answer(1)
                  End Sub, Sub() ExpSuite.Events.OnStartExperiment(0))
        Assert.StartsWith("Gamepad MODE bitte deaktivieren!", szMessage)
        Assert.Equal({"1", "1"}, {lst.Item(0, "RESPONSE"), lst.Item(1, "RESPONSE")})
    End Sub

    <Fact>
    Public Sub AnErrorDuringATrialMarksTheItemFailed()
        StartTwoItems()
        ' The output is disconnected after connecting, so the first trial fails and its item is
        ' marked with an error.
        ExpSuite.Output.Disconnect()
        Dim szResult As String = ""
        WithTimer(Sub() Answer(0), Sub() szResult = ExpSuite.Events.OnStartExperiment(0))
        Assert.Equal("Experiment Error: Output not connected.", szResult)
        Assert.Equal(ExpSuite.clsItemList.Status.FinishedError, lst.ItemStatus(0, ""))
    End Sub

End Class
