''' <summary>
''' The output to the stimulation hardware (a left and a right channel) and to MATLAB.
''' </summary>
Module Output

    Private mDevice As StimulationDevice

    ''' <summary>Connects MATLAB and the channels that gblnConnectLeft/Right ask for.</summary>
    Public Function Connect() As String
        Dim szError As String = STIM.MatlabConnect()
        If Len(szError) Then Return szError
        If gblnConnectLeft Or gblnConnectRight Then mDevice = New StimulationDevice
        gblnOutputStable = True
        ShowConnected()
        Return ""
    End Function

    ''' <summary>Shows each channel as connected when it is asked for.</summary>
    Private Sub ShowConnected()
        frmMain.SetOutputStatus(0, If(gblnConnectLeft, 1, 0))
        frmMain.SetOutputStatus(1, If(gblnConnectRight, 1, 0))
    End Sub

    Public Sub Disconnect()
        mDevice = Nothing
        STIM.MatlabDisconnect()
        gblnOutputStable = False
        frmMain.SetOutputStatus(0, 0)
        frmMain.SetOutputStatus(1, 0)
    End Sub

    ''' <summary>Loads the files of the connected channels. Returns "" or an error.</summary>
    Public Function LoadStimulationFile(ByVal szLeft As String, ByVal szRight As String, Optional ByVal lReserved1 As Integer = 0, Optional ByVal lReserved2 As Integer = 0) As String
        If mDevice Is Nothing Then Return "Output not connected."
        Return mDevice.Load(If(gblnConnectLeft, szLeft, Nothing), If(gblnConnectRight, szRight, Nothing))
    End Function

    Public Function StartStimulation() As String
        If mDevice Is Nothing Then Return "Output not connected."
        mDevice.Start()
        frmMain.SetOutputStatus(0, 2)
        frmMain.SetOutputStatus(1, 2)
        Return ""
    End Function

    ''' <summary>Waits until the stimulation has ended. Returns "" or a timeout error.</summary>
    Public Function WaitForReady(ByVal lTimeoutMs As Integer, Optional ByVal lReserved As Integer = 0) As String
        If mDevice Is Nothing Then Return "Output not connected."
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do Until mDevice.IsReady
            If watch.ElapsedMilliseconds > lTimeoutMs Then Return "Stimulation timeout (" & lTimeoutMs & " ms)."
            Application.DoEvents()
            Threading.Thread.Sleep(1)
        Loop
        ShowConnected()
        Return ""
    End Function

    ''' <summary>Sends a command to the device and hands its answer to Events.OnOutputResponse.</summary>
    Public Sub Send(ByVal szCmd As String, ByVal varValue As Object)
        If mDevice Is Nothing Then Return
        Dim varArgs() As Object = mDevice.Send(szCmd, varValue)
        Events.OnOutputResponse(szCmd, varArgs)
    End Sub

End Module
