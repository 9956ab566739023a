Imports System.Globalization

''' <summary>
''' The general settings and the INI file ("Key=Value" lines) that keeps them together with the
''' values of the experiment's constants and variables (keyed by their names).
''' </summary>
Module INISettings

    ''' <summary>Threshold and most comfortable level of one electrode.</summary>
    Public Structure FreqPar
        ''' <summary>
        ''' Rove in Stimulus uses the span sMCL - sTHR of the chosen electrode, scaled by the rove
        ''' ratio, as the limit of the random amplitude offset.
        ''' </summary>
        Dim sTHR As Double
        Dim sMCL As Double
    End Structure

    ''' <summary>
    ''' Save writes back to this path, and Stimulus puts its Stimuli folder in the same directory.
    ''' </summary>
    Public gszINIFile As String
    ''' <summary>
    ''' This is the index into the three-entry experiment arrays; OnExpTypeChange gives Pulse Period
    ''' and SIPI Factor Upper/Lower columns when it is above 0, and Amp L/R too when it is 2.
    ''' </summary>
    Public glExpType As Integer
    Public gStimOutput As STIM.GENMODE
    ''' <summary>
    ''' Electrodes are counted from 1; Rove returns 0 when the electrode is below 1 or beyond the
    ''' THR/MCL list.
    ''' </summary>
    Public glElectrodeL As Integer
    Public glElectrodeR As Integer
    ''' <summary>THR and MCL per electrode; electrode n is at index n-1.</summary>
    Public gfreqParL() As FreqPar
    Public gfreqParR() As FreqPar
    Public glPreStimBreak As Integer
    Public glPreStimVisu As Integer
    Public glInterStimBreak As Integer
    Public glPostStimVisu As Integer
    ''' <summary>Offset of the left channel in us.</summary>
    Public glOffsetL As Integer
    Public gblnExpOnTop As Boolean

    ''' <summary>Sets the defaults, then reads the file if there is one.</summary>
    Public Sub Load(ByVal szFile As String)
        ' Keys match without regard to case, and a key that appears twice keeps the value of its
        ' last line.
        Dim dict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        gszINIFile = szFile
        If File.Exists(szFile) Then
            For Each szLine As String In File.ReadAllLines(szFile)
                Dim lPos As Integer = InStr(szLine, "=")
                ' The line is split at its first "=", so the value may itself contain "="; lines
                ' without "=" or starting with it are skipped. Example: " THRL = 100;200" gives
                ' key "THRL" and value "100;200".
                If lPos > 1 Then dict(Trim(Left(szLine, lPos - 1))) = Trim(Mid(szLine, lPos + 1))
            Next
        End If
        ' Val reads the leading number only, so "2x" gives 2 and text without a number gives 0.
        glExpType = Val(ReadKey(dict, "ExpType", "0"))
        ' The name is matched without regard to case; Save writes the same names through ToString.
        gStimOutput = [Enum].Parse(GetType(STIM.GENMODE), ReadKey(dict, "StimOutput", "genAcoustical"), True)
        glElectrodeL = Val(ReadKey(dict, "ElectrodeL", "1"))
        glElectrodeR = Val(ReadKey(dict, "ElectrodeR", "1"))
        gfreqParL = ReadFreqPar(ReadKey(dict, "THRL", ""), ReadKey(dict, "MCLL", ""))
        gfreqParR = ReadFreqPar(ReadKey(dict, "THRR", ""), ReadKey(dict, "MCLR", ""))
        glPreStimBreak = Val(ReadKey(dict, "PreStimBreak", "500"))
        glPreStimVisu = Val(ReadKey(dict, "PreStimVisu", "300"))
        glInterStimBreak = Val(ReadKey(dict, "InterStimBreak", "300"))
        glPostStimVisu = Val(ReadKey(dict, "PostStimVisu", "300"))
        glOffsetL = Val(ReadKey(dict, "OffsetL", "0"))
        gblnExpOnTop = CBool(ReadKey(dict, "ExpOnTop", "False"))
        ' gconstExp and gvarExp must already be defined here, which Main ensures by calling
        ' Events.OnLoad first; values stay text until EventsSettings.OnSet converts them.
        For i As Integer = 0 To UBound(gconstExp)
            gconstExp(i).szValue = ReadKey(dict, gconstExp(i).szName, gconstExp(i).varDefault)
        Next
        For i As Integer = 0 To UBound(gvarExp)
            gvarExp(i).szValue = ReadKey(dict, gvarExp(i).szName, gvarExp(i).szDefault)
        Next
    End Sub

    Public Sub Save()
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("ExpType=" & glExpType)
        sb.AppendLine("StimOutput=" & gStimOutput.ToString())
        sb.AppendLine("ElectrodeL=" & glElectrodeL)
        sb.AppendLine("ElectrodeR=" & glElectrodeR)
        sb.AppendLine("THRL=" & JoinFreqPar(gfreqParL, True))
        sb.AppendLine("MCLL=" & JoinFreqPar(gfreqParL, False))
        sb.AppendLine("THRR=" & JoinFreqPar(gfreqParR, True))
        sb.AppendLine("MCLR=" & JoinFreqPar(gfreqParR, False))
        sb.AppendLine("PreStimBreak=" & glPreStimBreak)
        sb.AppendLine("PreStimVisu=" & glPreStimVisu)
        sb.AppendLine("InterStimBreak=" & glInterStimBreak)
        sb.AppendLine("PostStimVisu=" & glPostStimVisu)
        sb.AppendLine("OffsetL=" & glOffsetL)
        sb.AppendLine("ExpOnTop=" & gblnExpOnTop)
        ' Constants come before variables; a name used by both would be written twice, and Load
        ' would keep the later line.
        For Each v As ExpVariable In gconstExp.Concat(gvarExp)
            sb.AppendLine(v.szName & "=" & v.szValue)
        Next
        ' The whole file is replaced, so lines this method does not write are dropped.
        File.WriteAllText(gszINIFile, sb.ToString())
    End Sub

    Private Function ReadKey(ByVal dict As Dictionary(Of String, String), ByVal szKey As String, ByVal szDefault As String) As String
        Dim szValue As String = Nothing
        ' A key present with an empty value returns "" rather than the default.
        Return If(dict.TryGetValue(szKey, szValue), szValue, szDefault)
    End Function

    ''' <summary>Pairs two ";" lists (THR and MCL, one entry per electrode).</summary>
    Private Function ReadFreqPar(ByVal szTHR As String, ByVal szMCL As String) As FreqPar()
        ' Without THR entries the list is Nothing and the MCL text is not read, so Rove gives no
        ' offset.
        If szTHR = "" Then Return Nothing
        Dim szT() As String = Split(szTHR, ";")
        Dim szM() As String = Split(szMCL, ";")
        ' The array follows the THR count: extra MCL entries are ignored and missing ones leave
        ' sMCL at 0. Example: "10;20" and "50" give (10, 50) and (20, 0).
        Dim par(UBound(szT)) As FreqPar
        For i As Integer = 0 To UBound(szT)
            par(i).sTHR = Val(szT(i))
            If i <= UBound(szM) Then par(i).sMCL = Val(szM(i))
        Next
        Return par
    End Function

    Private Function JoinFreqPar(ByVal par() As FreqPar, ByVal blnTHR As Boolean) As String
        If par Is Nothing Then Return ""
        ' TStr writes "." as the decimal sign, which Val reads back on Load.
        Return String.Join(";", par.Select(Function(p) TStr(If(blnTHR, p.sTHR, p.sMCL))))
    End Function

End Module
