Option Explicit On

Imports ExpSuite.My.MyProject

' Starts the program for each test as its start does, with a settings file of the tests' own
' (no breaks), closes the message boxes that the code shows and keeps their texts, and gives
' the experiment its scripted answers.
Module TestProgram

    Public szFolder As String
    Public ReadOnly szMessages As New List(Of String)
    Public ReadOnly szAnswers As New Queue(Of String)
    Private WithEvents tmrTest As New Timer With {.Interval = 10}

    Public Sub StartProgram()
        Dim szINI As New List(Of String)(Split("[Framework]|StimulusFolder=Stimuli|TimeBase=10|PulsePeriod=100|[Constants]|Stimulus Length=300|Adaptation Step Size=2|Number Of Turnarounds=6|Amplitude Input File=amps.csv|[Variables]|Channel=0|N Ref=6;7|A Ref=0|A Target=-20", "|"))
        Dim i As Integer
        If szFolder Is Nothing Then
            szFolder = Path.Combine(Path.GetTempPath(), "ExpSuiteTests")
            Directory.CreateDirectory(szFolder)
            szINI.Add("[Fitting Left]")
            For i = 1 To 12
                szINI.Add(i & "=2,30,20,200")
            Next
            szINI.Add("[Fitting Right]")
            For i = 1 To 12
                szINI.Add(i & "=3,40,10,150")
            Next
            File.WriteAllLines(Path.Combine(szFolder, "test.ini"), szINI)
            gszINIFile = Path.Combine(szFolder, "test.ini")
            tmrTest.Start()
        End If
        Forms.frmMain = Nothing
        For Each szFile As String In Directory.GetFiles(szFolder, "*.*", SearchOption.AllDirectories)
            If Path.GetExtension(szFile) <> ".ini" Then File.Delete(szFile)
        Next
        WriteAmplitudes("Electrode,Amplitude,StdDev")
        FWintern.ItemList = New clsItemList
        gblnCancel = False
        szMessages.Clear()
        szAnswers.Clear()
        Output.Disconnect()
        Forms.frmMain.Show()
    End Sub

    ' amps.csv: the given rows, then electrodes 1 to 12 with amplitudes 105 to 160
    Public Sub WriteAmplitudes(ByVal ParamArray szRows() As String)
        Dim szLines As New List(Of String)(szRows)
        Dim i As Integer
        For i = 1 To 12
            szLines.Add(i & "," & (100 + 5 * i) & ",1.5")
        Next
        File.WriteAllLines(Path.Combine(szFolder, "amps.csv"), szLines)
    End Sub

    ' Sets the variables Channel, Direction, N Ref, A Ref, A Target, Roving as Settings' OK does.
    Public Sub SetVariables(ByVal ParamArray szValues() As String)
        Dim i As Integer
        For i = 0 To UBound(szValues)
            INISettings.gvarExp(i).szValue = szValues(i)
        Next
        frmSettings.RunOnSet()
    End Sub

    ' The device's log: one line a stimulation, "time, left file, right file".
    Public Function DeviceLog() As String()
        Dim szFile As String = Path.Combine(szFolder, "Stimuli", "device.log")
        If Not File.Exists(szFile) Then Return New String() {}
        Return File.ReadAllLines(szFile).Select(Function(s) Mid(s, InStr(s, vbTab) + 1)).ToArray()
    End Function

    Private Sub tmrTest_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrTest.Tick
        For Each frm As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If frm.GetType().Name = "MessageBoxForm" Then
                szMessages.Add(frm.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frm))
                frm.Close()
            End If
        Next
        ' one answer at a time: the last one is taken before the next is given
        If GetType(frmExp).GetField("lResponse", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Forms.frmExp) <> -1 Then Exit Sub
        If szAnswers.Count > 0 Then
            Answer()
        ElseIf Forms.frmMain.lblStatus.Text.StartsWith("Waiting for subject") Then
            gblnCancel = True ' the script has run out
        End If
    End Sub

    ' "start", "escape" or "cancel" while the item waits for its start; "right" or "wrong", by
    ' key or, with " button", by button, or "escape" while the trial waits for the answer. The target's
    ' interval is the one whose file differs from A's in the device's log.
    Private Sub Answer()
        Dim szLog() As String = DeviceLog()
        Dim lTarget As Integer
        Dim szAnswer As String
        Select Case Forms.frmMain.lblStatus.Text
            Case "Waiting for subject..."
                szAnswer = szAnswers.Dequeue()
                If szAnswer = "start" Then Forms.frmExp.cmdStart.PerformClick()
                If szAnswer = "escape" Then PressKey(Keys.Escape)
                If szAnswer = "cancel" Then Forms.frmMain.cmdCancel.PerformClick()
            Case "Waiting for subject response..."
                szAnswer = szAnswers.Dequeue()
                If szLog(UBound(szLog) - 1) <> szLog(UBound(szLog) - 2) Then lTarget = 1 Else lTarget = 2
                If szAnswer.StartsWith("wrong") Then lTarget = 3 - lTarget
                If szAnswer = "escape" Then
                    PressKey(Keys.Escape)
                ElseIf szAnswer.EndsWith("button") Then
                    Forms.frmExp.cmdResponse(lTarget).PerformClick()
                Else
                    PressKey(Keys.NumPad1 + lTarget)
                End If
        End Select
    End Sub

    Private Sub PressKey(ByVal key As Keys)
        GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Forms.frmExp, New Object() {New KeyEventArgs(key)})
    End Sub

End Module
