''' <summary>
''' The stimuli of an item: a pulse train with a pulse every pulse period, amplitude modulated
''' with depth MD at the period, with an extra (SIPI) pulse once per SIPI period, shaped by the
''' trapezoid envelope and roved in amplitude.
''' </summary>
Module Stimulus

    Private ReadOnly mRandom As New Random

    ''' <summary>
    ''' Writes the four stimulation files of the item lRow: the target (the higher pitch, from the
    ''' Lower columns) to szTarL/szTarR and the reference (the Upper columns) to szRefL/szRefR.
    ''' Writes the SIPI periods and roved amplitudes into the item. Returns "" or an error.
    ''' The experiment passes -1, -200, -200 for the last parameters: the item's own settings.
    ''' </summary>
    Public Function CreateStimSequence(ByVal lRow As Integer, ByRef szTarL As String, ByRef szTarR As String, ByRef szRefL As String, ByRef szRefR As String, Optional ByVal lReserved As Integer = -1, Optional ByVal sReservedL As Double = -200, Optional ByVal sReservedR As Double = -200) As String
        Dim myItemList As clsItemList = ItemList()
        Dim szBase As String = Path.Combine(Path.GetDirectoryName(gszINIFile), "Stimuli", "Item" & (lRow + 1))
        Dim sRoveL As Double = Rove(gfreqParL, glElectrodeL)
        Dim sRoveR As Double = Rove(gfreqParR, glElectrodeR)
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(szBase))
            For Each szPart As String In {"UPPER", "LOWER"}
                Dim sPP As Double = PartValue(lRow, szPart, "PULSE PERIOD")
                Dim sPeriod As Double = Val(myItemList.Item(lRow, szPart & " PERIOD"))
                Dim sSipiPeriod As Double = sPeriod * PartValue(lRow, szPart, "SIPI FACTOR")
                Dim sAmpL As Double = PartValue(lRow, szPart, "AMP L") + sRoveL
                Dim sAmpR As Double = PartValue(lRow, szPart, "AMP R") + sRoveR
                Dim pulses As SortedList(Of Double, Double) = CreatePulses(sPP, Val(myItemList.Item(lRow, "SIPI WIDTH")), Val(myItemList.Item(lRow, "MD")),
                    Val(myItemList.Item(lRow, szPart & " SIPI PHASE")), sPeriod, sSipiPeriod)
                SetLimited(lRow, szPart & " SIPI PERIOD", sSipiPeriod)
                If szPart = "UPPER" Then
                    SetLimited(lRow, "AMP L ROVED", sAmpL)
                    SetLimited(lRow, "AMP R ROVED", sAmpR)
                    szRefL = WritePulses(szBase & "_refL.txt", pulses, sAmpL, glOffsetL)
                    szRefR = WritePulses(szBase & "_refR.txt", pulses, sAmpR, 0)
                Else
                    szTarL = WritePulses(szBase & "_tarL.txt", pulses, sAmpL, glOffsetL)
                    szTarR = WritePulses(szBase & "_tarR.txt", pulses, sAmpR, 0)
                End If
            Next
        Catch ex As Exception When TypeOf ex Is IOException Or TypeOf ex Is UnauthorizedAccessException
            Return "Item " & (lRow + 1) & ": " & ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>Pulse times (us) and relative amplitudes (0 to 1) of one stimulus.</summary>
    Private Function CreatePulses(ByVal sPP As Double, ByVal sSipiWidth As Double, ByVal sMD As Double, ByVal sSipiPhase As Double, ByVal sPeriod As Double, ByVal sSipiPeriod As Double) As SortedList(Of Double, Double)
        Dim pulses As New SortedList(Of Double, Double)
        Dim dLen As Double = (glTrapLength + gsTrapInterval * (glTrapNumber - 1)) * 1000
        For t As Double = 0 To dLen - 1 Step sPP
            pulses(t) = Level(t, sMD, sPeriod)
        Next
        If sSipiWidth > 0 And sSipiPeriod > 0 Then
            ' The SIPI pulse follows the carrier pulse at or before the SIPI phase of the period.
            For ts As Double = sSipiPhase / 360 * sPeriod To dLen - 1 Step sSipiPeriod
                Dim tc As Double = Int(ts / sPP) * sPP
                pulses(tc + sSipiWidth / 100 * sPP) = Level(tc, sMD, sPeriod)
            Next
        End If
        Return pulses
    End Function

    ''' <summary>Envelope times modulation at t (us): the modulation has its maximum at phase 0.</summary>
    Private Function Level(ByVal t As Double, ByVal sMD As Double, ByVal sPeriod As Double) As Double
        Dim dEnv As Double = 0
        For k As Integer = 0 To glTrapNumber - 1
            Dim x As Double = t / 1000 - k * gsTrapInterval
            If x >= 0 And x <= glTrapLength Then
                dEnv = Math.Max(dEnv, Math.Min(1, Math.Min(If(glRampOn > 0, x / glRampOn, 1), If(glRampOff > 0, (glTrapLength - x) / glRampOff, 1))))
            End If
        Next
        If sPeriod <= 0 Then Return dEnv
        Return dEnv * (1 - sMD * (1 - Math.Cos(2 * Math.PI * t / sPeriod)) / 2)
    End Function

    Private Function WritePulses(ByVal szFile As String, ByVal pulses As SortedList(Of Double, Double), ByVal sAmp As Double, ByVal lOffset As Integer) As String
        Dim sb As New System.Text.StringBuilder
        For Each pulse As KeyValuePair(Of Double, Double) In pulses
            sb.AppendLine(TStr(Math.Round(pulse.Key + lOffset, 3)) & " " & TStr(Math.Round(sAmp * pulse.Value, 3)))
        Next
        File.WriteAllText(szFile, sb.ToString())
        Return szFile
    End Function

    ''' <summary>The Upper/Lower column of the name where the item list has one, else the common column.</summary>
    Private Function PartValue(ByVal lRow As Integer, ByVal szPart As String, ByVal szName As String) As Double
        If ItemList.Table.Columns.Contains(szPart & " " & szName) Then szName = szPart & " " & szName
        Return Val(ItemList.Item(lRow, szName))
    End Function

    ''' <summary>Writes the value into the item, rounded and limited as its column's flags ask.</summary>
    Private Sub SetLimited(ByVal lRow As Integer, ByVal szCol As String, ByVal dValue As Double)
        Dim col As DataColumn = ItemList.Table.Columns(szCol)
        Dim lFlags As clsItemList.ItemListFlags = col.ExtendedProperties("Flags")
        If lFlags.HasFlag(clsItemList.ItemListFlags.ifInteger) Then dValue = Math.Round(dValue)
        If lFlags.HasFlag(clsItemList.ItemListFlags.ifMin) Then dValue = Math.Max(dValue, col.ExtendedProperties("Min"))
        If lFlags.HasFlag(clsItemList.ItemListFlags.ifMax) Then dValue = Math.Min(dValue, col.ExtendedProperties("Max"))
        ItemList.Item(lRow, szCol) = TStr(dValue)
    End Sub

    ''' <summary>A random amplitude offset within +- the rove ratio of the electrode's (MCL - THR).</summary>
    Private Function Rove(ByVal par() As FreqPar, ByVal lElectrode As Integer) As Double
        If lElectrode < 1 Or GetUbound(par) < lElectrode - 1 Then Return 0
        Return (mRandom.NextDouble() * 2 - 1) * gsRoveRatio / 100 * (par(lElectrode - 1).sMCL - par(lElectrode - 1).sTHR)
    End Function

End Module
