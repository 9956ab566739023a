' Shared set-up of the tests: the program's start sequence on a fresh INI file, and the closing
' of the message boxes that a job shows.
Imports System.Reflection
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestSupport

    ''' <summary>Runs the start sequence of the program (as Sub Main does, without the message
    ''' loop) on an INI file with the given lines, in a fresh folder.</summary>
    Public Function StartProgram(ParamArray szIniLines() As String) As String
        Dim szDir As String = Path.Combine(Path.GetTempPath(), "ExpSuiteTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(szDir)
        Dim szIni As String = Path.Combine(szDir, "ExpSuite.ini")
        File.WriteAllLines(szIni, {"PreStimBreak=10", "PreStimVisu=10", "InterStimBreak=10", "PostStimVisu=10", "Trapezoid Length=40", "Ramp On Duration=10", "Ramp Off Duration=10"}.Concat(szIniLines))
        ExpSuite.gblnCancel = False
        ExpSuite.Events.OnLoad()
        ExpSuite.INISettings.Load(szIni)
        ExpSuite.frmSettings.ApplySettings()
        Return szDir
    End Function

    ''' <summary>Runs the job while closing every message box it shows; returns their texts.</summary>
    Public Function CloseMessageBoxes(ByVal job As Action) As List(Of String)
        Dim szTexts As New List(Of String)
        Dim tmr As New Timer With {.Interval = 50}
        AddHandler tmr.Tick, Sub()
                                 For Each frm As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                     Dim fld As FieldInfo = frm.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                     If fld Is Nothing Then Continue For
                                     szTexts.Add(fld.GetValue(frm))
                                     frm.Close()
                                 Next
                             End Sub
        tmr.Start()
        Try
            job()
        Finally
            tmr.Stop()
        End Try
        Return szTexts
    End Function

End Module
