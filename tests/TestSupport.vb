' Shared set-up of the tests: the program's start sequence on an INI file, and the closing of
' the message boxes that a job shows.
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The collection of all test classes: its fixture disposes the windows at the end of the run.</summary>
<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of OpenWindows)
End Class

''' <summary>Disposes the windows that are still open, and the main and subject's windows, while the
''' display is still there; Mono's finalizers would fail on them once its X11 driver is gone.</summary>
Public Class OpenWindows
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each frm As Form In Application.OpenForms.Cast(Of Form).ToArray()
            frm.Dispose()
        Next
        ExpSuite.My.MyProject.Forms.frmMain = Nothing
        ExpSuite.My.MyProject.Forms.frmExp = Nothing
    End Sub
End Class

Module TestSupport

    ''' <summary>Writes an INI file with short stimuli and trials plus the given lines, in a fresh folder.</summary>
    Public Function NewIni(ParamArray szLines() As String) As String
        Dim szDir As String = Path.Combine(Path.GetTempPath(), "ExpSuiteTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(szDir)
        Dim szIni As String = Path.Combine(szDir, "ExpSuite.ini")
        File.WriteAllLines(szIni, {"PreStimBreak=10", "PreStimVisu=10", "InterStimBreak=10", "PostStimVisu=10",
                                   "Trapezoid Length=40", "Ramp On Duration=10", "Ramp Off Duration=10"}.Concat(szLines))
        Return szIni
    End Function

    ''' <summary>The start sequence of the program (Sub Main without the message loop).</summary>
    Public Sub StartProgram(ByVal szIni As String)
        ExpSuite.gblnCancel = False
        ExpSuite.HUI.glModeEnabled = 0
        ExpSuite.Output.Disconnect()
        ExpSuite.Events.OnLoad()
        ExpSuite.INISettings.Load(szIni)
        ExpSuite.frmSettings.ApplySettings()
    End Sub

    ''' <summary>Starts the program with the lines, creates the item list and connects the output.</summary>
    Public Sub StartConnected(ParamArray szLines() As String)
        StartProgram(NewIni(szLines))
        Assert.Equal(0, ExpSuite.Events.OnCreateItemList())
        ExpSuite.Events.OnConnect()
        Assert.Equal("", ExpSuite.Output.Connect())
    End Sub

    Public Function MainWindow() As ExpSuite.frmMain
        Return ExpSuite.My.MyProject.Forms.frmMain
    End Function

    ''' <summary>Runs the job while closing every message box it shows; returns their texts.</summary>
    Public Function CloseMessageBoxes(ByVal job As Action) As List(Of String)
        Dim szTexts As New List(Of String)
        Using tmr As New Timer With {.Interval = 50}
            AddHandler tmr.Tick, Sub()
                                     For Each frm As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                         Dim fld As FieldInfo = frm.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                         If fld Is Nothing Then Continue For
                                         szTexts.Add(fld.GetValue(frm))
                                         frm.Close()
                                     Next
                                 End Sub
            tmr.Start()
            job()
        End Using
        Return szTexts
    End Function

    ''' <summary>Runs the job while a timer acts every 20 ms (the subject, or the experimenter).</summary>
    Public Sub WithTimer(ByVal tick As Action, ByVal job As Action)
        Using tmr As New Timer With {.Interval = 20}
            AddHandler tmr.Tick, Sub() tick()
            tmr.Start()
            job()
        End Using
    End Sub

End Module
