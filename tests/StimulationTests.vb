''' <summary>
''' Drives the program's stimulation jobs through its event handlers and checks their effects:
''' status lines, progress bar, files written and returned messages. Most tests first start the
''' program, build the item list and connect the output. Stimulus files are read back as lines of
''' numbers, time first and amplitude second, and the checks use that layout. Cancelling and
''' menu-started jobs rely on Windows Forms timers and message processing. Those timers tick only
''' while the job itself pumps messages.
''' </summary>
<Collection("Program")>
Public Class StimulationTests

    Private ReadOnly lst As ExpSuite.clsItemList = ExpSuite.ItemList

    Private Function StatusLines() As String()
        Return MainWindow().lstStatus.Items.Cast(Of String).ToArray()
    End Function

    Private Function Pulses(ByVal szFile As String) As Double()()
        ' Each line is split at spaces and each field becomes a Double through Val; p(0) is the
        ' pulse time in microseconds and p(1) the amplitude.
        Return File.ReadAllLines(szFile).Select(Function(l) l.Split(" "c).Select(Function(v) Val(v)).ToArray()).ToArray()
    End Function

    <Fact>
    Public Sub StimulateSelectedPlaysBothPairsInTheItemsOrder()
        StartConnected()
        Dim lTO As Integer
        Dim szLeft As String = "", szRight As String = ""
        For Each lRow As Integer In {0, 1}
            MainWindow().lstStatus.Items.Clear()
            Assert.Equal("", ExpSuite.Events.OnStimulateSelected(lRow, lTO, szLeft, szRight))
            ' The first four characters, such as Ltar, show which pair and channel each status
            ' line reports.
            Dim szLines() As String = StatusLines().Where(Function(l) l.Contains("tar: ") Or l.Contains("ref: ")).Select(Function(l) Left(l, 4)).ToArray()
            ' Row 0 plays the target first and row 1 the reference first.
            Assert.Equal(If(lRow = 0, {"Ltar", "Rtar", "Lref", "Rref"}, {"Lref", "Rref", "Ltar", "Rtar"}), szLines)
        Next
        Assert.Equal(40, lTO)
        Assert.True(File.Exists(szLeft))
        Assert.Equal("Left: connected", MainWindow().lblOutput(0).Text)
    End Sub

    <Fact>
    Public Sub WithoutConnectStimulateSelectedReportsAnError()
        StartProgram(NewIni())
        ExpSuite.Events.OnCreateItemList()
        ' With no connect, the job's message is the output's error prefixed by the job name.
        Assert.Equal("Stimulate Selected Item: Output not connected.", ExpSuite.Events.OnStimulateSelected(0, 0, "", ""))
        Assert.False(ExpSuite.gblnOutputStable)
    End Sub

    <Fact>
    Public Sub CreateAllStimuliWritesTheFilesOfEveryItem()
        StartConnected()
        ExpSuite.Events.OnCreateAllStimuli()
        Dim szDir As String = Path.Combine(Path.GetDirectoryName(ExpSuite.gszINIFile), "Stimuli")
        Assert.Equal(320, Directory.GetFiles(szDir).Length)
        Assert.Equal(100, MainWindow().prgBar.Value)
        Assert.Equal("All stimuli created.", StatusLines().Last())
    End Sub

    <Fact>
    Public Sub StimulateAllRunsEveryItemAndStopEndsIt()
        ' These settings leave a list of two items, as asserted next.
        StartConnected("(Upper) Pulse Period=500", "Upper SIPI Phase=0", "MD=0.5", "Upper Period=8500")
        Assert.Equal(2, lst.ItemCount)
        ExpSuite.Events.OnStimulateAll()
        Assert.Equal("All items stimulated.", StatusLines().Last())
        Assert.Equal(100, MainWindow().prgBar.Value)

        MainWindow().SetProgressbar(0)
        ' The inner timer sets gblnCancel every 20 ms while the job runs. The outer one collects
        ' and closes message boxes every 50 ms. One box must appear, and the bar reset just before
        ' must stay at 0.
        Dim szTexts As List(Of String) = CloseMessageBoxes(Sub() WithTimer(Sub() ExpSuite.gblnCancel = True, AddressOf ExpSuite.Events.OnStimulateAll))
        Assert.Equal({"Stimulation canceled"}, szTexts)
        Assert.Equal(0, MainWindow().prgBar.Value)
    End Sub

    <Fact>
    Public Sub AJobFromTheMenuStartsOnlyOnceTheMenuHasClosed()
        StartConnected("(Upper) Pulse Period=500", "Upper SIPI Phase=0", "MD=0.5", "Upper Period=8500")
        MainWindow().Show()
        MainWindow().lstStatus.Items.Clear()
        ' Items(1) is taken as the menu that holds Stimulate All.
        Dim mnuExp As ToolStripMenuItem = MainWindow().MainMenuStrip.Items(1)
        mnuExp.DropDownItems.Cast(Of ToolStripItem).Single(Function(m) m.Text = "Stimulate All").PerformClick()
        ' PerformClick only queues the job, so nothing has run yet.
        Assert.Empty(StatusLines())
        ' Processing the pending messages lets the queued job start and finish.
        Application.DoEvents()
        Assert.Equal("All items stimulated.", StatusLines().Last())
    End Sub

    <Fact>
    Public Sub StimuliFollowTheItemsColumns()
        ' Type 1: the target (Lower columns) has a pulse every 400 us, the reference every 500 us.
        StartProgram(NewIni("ExpType=1", "(Upper) Pulse Period=500", "Lower Pulse Period=400", "SIPI Width=0;6", "Upper SIPI Phase=0;90", "Lower SIPI Phase=90;90",
                            "MD=0.5", "Upper Period=8500", "Lower Period=8000", "(Upper) SIPI Factor=2", "Lower SIPI Factor=1", "Order=0", "OffsetL=100"))
        ExpSuite.Events.OnCreateItemList()
        Dim szTarL As String = "", szTarR As String = "", szRefL As String = "", szRefR As String = ""
        Assert.Equal("", ExpSuite.CreateStimSequence(0, szTarL, szTarR, szRefL, szRefR, -1, -200, -200))
        ' With a trapezoid length of 40 ms, pulses every 400 us give 40000 / 400 = 100, and every
        ' 500 us give 80.
        Assert.Equal(100, Pulses(szTarR).Length)
        Assert.Equal(80, Pulses(szRefR).Length)
        Assert.Equal({0, 500, 1000}, Pulses(szRefR).Take(3).Select(Function(p) p(0)))
        ' OffsetL=100 delays each left pulse by 100 us relative to the right.
        Assert.Equal({100, 600, 1100}, Pulses(szRefL).Take(3).Select(Function(p) p(0)))
        ' Ramp of 10 ms: amplitude 0 at the start, at most 64 (no roving in the acoustic mode).
        Assert.Equal(0, Pulses(szRefR)(0)(1))
        Assert.InRange(Pulses(szRefR).Max(Function(p) p(1)), 40, 64)
        ' The roved amplitudes are written within their columns' limits (0 to 10).
        Assert.Equal({"17000", "8000", "10", "10"}, {"UPPER SIPI PERIOD", "LOWER SIPI PERIOD", "AMP L ROVED", "AMP R ROVED"}.Select(Function(c) lst.Item(0, c)))

        ' SIPI width 6 %: one extra pulse 24 us after a carrier pulse at 90 deg of every 8000 us (at 2000, 10000, ...).
        Assert.Equal("", ExpSuite.CreateStimSequence(1, szTarL, szTarR, szRefL, szRefR, -1, -200, -200))
        ' Times off the 400 us grid are the SIPI pulses, at 6 % of 400 = 24 us after the carrier
        ' pulse at 2000 us, a quarter of 8000.
        Dim sipi() As Double = Pulses(szTarR).Select(Function(p) p(0)).Where(Function(t) t Mod 400 <> 0).ToArray()
        ' Repeating every 8000 us within 40000 gives five extras. For the reference, 90 deg of
        ' 8500 is 2125, so the period of 17000 gives 2125, 19125 and 36125, hence 80 + 3.
        Assert.Equal({2024, 10024, 18024, 26024, 34024}, sipi)
        ' The reference: SIPI period 8500 * 2 at 90 deg of 8500 us gives 3 extra pulses.
        Assert.Equal(83, Pulses(szRefR).Length)
    End Sub

    <Fact>
    Public Sub OutputReportsMissingAndBadFilesAndTheTimeout()
        StartConnected()
        Dim szDir As String = Path.GetDirectoryName(ExpSuite.gszINIFile)
        Dim szGood As String = Path.Combine(szDir, "good.txt"), szBad As String = Path.Combine(szDir, "bad.txt")
        ' The second pulse at 500000 us keeps the stimulation running past the 50 ms wait, so the
        ' wait ends in a timeout.
        File.WriteAllLines(szGood, {"0 10", "500000 10"})
        File.WriteAllLines(szBad, {"0 10", "500 ten"})
        ' The path is joined with "/" exactly as passed, so the message must repeat it unchanged.
        Assert.Equal("Stimulation file not found: " & szDir & "/none.txt", ExpSuite.Output.LoadStimulationFile(szGood, szDir & "/none.txt", 0, 0))
        Assert.Equal("Malformed stimulation file " & szBad & ", line 2", ExpSuite.Output.LoadStimulationFile(szGood, szBad, 0, 0))
        Assert.Equal("", ExpSuite.Output.LoadStimulationFile(szGood, szGood, 0, 0))
        Assert.Equal("", ExpSuite.Output.StartStimulation())
        Assert.Equal("Stimulation timeout (50 ms).", ExpSuite.Output.WaitForReady(50, 0))
        ExpSuite.Output.Disconnect()
        ' After Disconnect, starting is refused with the not-connected message.
        Assert.Equal("Output not connected.", ExpSuite.Output.StartStimulation())
    End Sub

End Class
