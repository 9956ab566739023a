' Stand-in for the stimulation hardware, which is not available here. It loads and checks the
' two stimulation files (one pulse a line: time in us, amplitude), plays nothing, and is ready
' once the time of the last pulse has passed after Start. It keeps the volume that Send sets.
Imports System.Globalization

Public Class StimulationDevice

    Private mLastPulseUs As Double
    Private mStart As Stopwatch
    Public Volume As Double = 100

    ''' <summary>Loads the files of both channels (Nothing: channel not used). Returns "" or an error.</summary>
    Public Function Load(ByVal szLeft As String, ByVal szRight As String) As String
        Dim dLast As Double = 0
        Dim dTime, dAmp As Double
        For Each szFile As String In {szLeft, szRight}
            If szFile Is Nothing Then Continue For
            If Not File.Exists(szFile) Then Return "Stimulation file not found: " & szFile
            Dim szLines() As String = File.ReadAllLines(szFile)
            For i As Integer = 0 To UBound(szLines)
                Dim szParts() As String = szLines(i).Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If szParts.Length <> 2 OrElse Not Double.TryParse(szParts(0), NumberStyles.Float, CultureInfo.InvariantCulture, dTime) _
                    OrElse Not Double.TryParse(szParts(1), NumberStyles.Float, CultureInfo.InvariantCulture, dAmp) Then
                    Return "Malformed stimulation file " & szFile & ", line " & (i + 1)
                End If
                dLast = Math.Max(dLast, dTime)
            Next
        Next
        mLastPulseUs = dLast
        mStart = Nothing
        Return ""
    End Function

    Public Sub Start()
        mStart = Stopwatch.StartNew()
    End Sub

    Public ReadOnly Property IsReady As Boolean
        Get
            Return mStart Is Nothing OrElse mStart.Elapsed.TotalMilliseconds * 1000 >= mLastPulseUs
        End Get
    End Property

    ''' <summary>Knows "/DAC/SetVol/*"; answers with the volume, or an error text.</summary>
    Public Function Send(ByVal szCmd As String, ByVal varValue As Object) As Object()
        If szCmd <> "/DAC/SetVol/*" Then Return {"Unknown command: " & szCmd}
        Volume = varValue
        Return {Volume}
    End Function

End Class
