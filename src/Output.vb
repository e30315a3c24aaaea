Option Explicit On

' The left and the right output: stimulus files played on the implant's stimulation device.
Module Output

    Private gDevice As Stubs.StimulationDevice ' Nothing while disconnected

    ' Opens the device for the channels that Events.OnConnect flags.
    Public Sub Connect()
        If gblnConnectLeft Or gblnConnectRight Then gDevice = New Stubs.StimulationDevice
        If gblnConnectLeft Then frmMain.SetOutputStatus(LEFT_CHANNEL, STIMULATION_OFF)
        If gblnConnectRight Then frmMain.SetOutputStatus(RIGHT_CHANNEL, STIMULATION_OFF)
    End Sub

    Public Sub Disconnect()
        gDevice = Nothing
        frmMain.SetOutputStatus(LEFT_CHANNEL, 0)
        frmMain.SetOutputStatus(RIGHT_CHANNEL, 0)
    End Sub

    ' Loads the named stimulus files for the left and the right output.
    Public Function LoadStimulationFile(ByVal szLeft As String, ByVal szRight As String) As String
        If gDevice Is Nothing Then Return "The outputs are not connected."
        If Not CheckStimulationFile(szLeft) Then Return "Stimulus file not found: " & szLeft
        If Not CheckStimulationFile(szRight) Then Return "Stimulus file not found: " & szRight
        gDevice.Load(StimFilePath(szLeft), StimFilePath(szRight))
        LoadStimulationFile = ""
    End Function

    Public Function StartStimulation() As String
        If gDevice Is Nothing Then Return "The outputs are not connected."
        gDevice.Start()
        StartStimulation = ""
    End Function

    ' Waits until the device is ready again, keeping the windows alive.
    Public Function WaitForReady(ByVal lTimeout As Integer) As String
        Dim swWait As Stopwatch = Stopwatch.StartNew()
        Do Until gDevice.Ready
            If swWait.ElapsedMilliseconds > lTimeout Then Return "Time-out: the device was not ready after " & TStr(lTimeout) & " ms."
            Application.DoEvents()
        Loop
        WaitForReady = ""
    End Function

End Module
