Option Explicit On

Imports ExpSuite.My.MyProject

Public Class ExperimentTests

    Private Sub CreateList(ByVal szNRef As String)
        StartProgram()
        ConnectList("0", "0", szNRef, "0", "-20", "0")
    End Sub

    ' Sets the variables, then Create Item List and Connect.
    Private Sub ConnectList(ByVal ParamArray szValues() As String)
        SetVariables(szValues)
        Forms.frmMain.cmdCreateItemList.PerformClick()
        Forms.frmMain.cmdConnect.PerformClick()
    End Sub

    ' Start Experiment with the subject's scripted answers.
    Private Sub RunExperiment(ByVal ParamArray szScript() As String)
        For Each szAnswer As String In szScript
            szAnswers.Enqueue(szAnswer)
        Next
        Forms.frmMain.cmdStartExperiment.PerformClick()
    End Sub

    ' As a subject would, by key and by button: the fast start moves the target 2 steps a correct
    ' answer until the first wrong one; then a wrong answer is a turnaround down and a step back,
    ' two correct answers a step up, the second of them after a wrong answer a turnaround up.
    ' Ave and StDev take the turnarounds after the first four, relative to El Ref.
    <Fact> Public Sub WholeItemWithScriptedAnswers()
        CreateList("6")
        RunExperiment("start", "right", "right button", "wrong", "right", "right", "wrong button", "right", "right button", "wrong", "right", "right")
        Assert.Empty(szMessages)
        Assert.Equal("Experiment finished.", Forms.frmMain.lblStatus.Text)
        Assert.Equal("110 114 118 116 116 118 116 116 118 116 116 ", FWintern.ItemList.Item(0, "Exp Vec"))
        Assert.Equal("B(3)=118 T(5)=116 B(6)=118 T(8)=116 B(9)=118 T(11)=116 ", FWintern.ItemList.Item(0, "Turnarounds"))
        Assert.Equal("11", FWintern.ItemList.Item(0, "N Trials"))
        Assert.Equal("-13", FWintern.ItemList.Item(0, "Ave"))
        Assert.Equal("1.4", FWintern.ItemList.Item(0, "StDev"))
        Dim szLog() As String = DeviceLog()
        Assert.Equal(33, szLog.Length)
        Assert.StartsWith("stim_01.105_07.135_02.110_08.140_03.115_09.145_04.120_10.150_05.125_11.155_06.130_12.160_len0300_00" & vbTab & "stim_silence_len0300_01", szLog(0))
        Assert.Contains("_06.110_", szLog(1) & szLog(2))
        Assert.False(Forms.frmExp.Visible)
    End Sub

    ' An item whose level fails its check is skipped with empty results, and the next item waits
    ' for its start; Escape and Cancel end the experiment.
    <Fact> Public Sub SkippedItemAndCancel()
        CreateList("6;7")
        gfreqParL(5).sMCL = 150
        RunExperiment("start", "start", "escape")
        RunExperiment("start", "cancel")
        Assert.Equal(New String() {"Experiment cancelled.", "Experiment cancelled."}, szMessages)
        Assert.Equal("", FWintern.ItemList.Item(0, "Ave"))
        Assert.Equal("", FWintern.ItemList.Item(0, "N Trials"))
        Assert.Equal(3, DeviceLog().Length)
        Assert.Contains("_07.135_", DeviceLog()(0))
    End Sub

    ' Frequency discrimination: the first target electrode is N Ref - 3 for Direction 0, A Target
    ' plays on the reference and the target electrode, and the target moves one electrode a step.
    <Fact> Public Sub FrequencyDiscriminationMovesTheTargetElectrode()
        StartProgram()
        glExpType = 2
        INISettings.gconstExp(1).varValue = "1"
        INISettings.gconstExp(3).varValue = "1 2 3 4 5 6 7 8 9 10 11 12"
        ConnectList("0", "0", "6", "0", "10", "0")
        RunExperiment("start", "right", "right", "right", "right", "wrong", "right", "right", "wrong", "right", "right", "wrong", "right", "right")
        Dim szLog() As String = DeviceLog()
        Assert.StartsWith("stim_01.105_02.110_03.115_04.120_05.125_06.120_07.135_", szLog(0))
        Assert.Contains("_03.105_04.120_05.125_06.130_", szLog(1) & szLog(2))
        Assert.Equal("3 3 4 4 5 4 4 5 4 4 5 4 4 ", FWintern.ItemList.Item(0, "Exp Vec"))
        Assert.Equal("13", FWintern.ItemList.Item(0, "N Trials"))
        Assert.Equal("-1.5", FWintern.ItemList.Item(0, "Ave"))
        Assert.Equal("0.7", FWintern.ItemList.Item(0, "StDev"))
    End Sub

    ' Direction 0 plays the reference A Ref below the file's level, as Ave is taken.
    <Fact> Public Sub DirectionSignOfARef()
        StartProgram()
        glExpType = 1
        INISettings.gconstExp(1).varValue = "3"
        ConnectList("1", "0", "8 9", "5", "-20", "0")
        RunExperiment("start", "right", "right", "wrong", "right", "right", "wrong", "right", "right", "wrong", "right", "right")
        Assert.Contains("_08.135_03.115_09.140_", DeviceLog()(0))
        Assert.Equal("120 126 132 129 129 132 129 129 132 129 129 ", FWintern.ItemList.Item(0, "Exp Vec"))
        Assert.Equal("-4.5", FWintern.ItemList.Item(0, "Ave"))
    End Sub

    ' An item's roving offset stays with it: the next item, with roving 0, plays the file's
    ' levels (the first, roving by up to 1000000, is skipped at its level check).
    <Fact> Public Sub RovingStaysWithItsItem()
        StartProgram()
        ConnectList("0", "0", "6", "0", "-20", "1000000;0")
        RunExperiment("start", "start", "escape")
        Assert.Equal(3, DeviceLog().Length)
        Assert.StartsWith("stim_01.105_07.135_02.110_08.140_03.115_09.145_04.120_10.150_05.125_11.155_06.130_12.160_len0300_00", DeviceLog()(0))
    End Sub

    ' The outputs disconnected before interval C end the experiment with that error.
    <Fact> Public Sub DisconnectBeforeTheThirdInterval()
        CreateList("6")
        AddHandler Forms.frmMain.lblStatus.TextChanged, Sub() If Forms.frmMain.lblStatus.Text = "Starting stimulation C" Then Output.Disconnect()
        RunExperiment("start")
        Assert.Equal("Experiment Error: The outputs are not connected.", szMessages.Single())
        Assert.Equal(2, DeviceLog().Length)
    End Sub

    ' Stimulate Selected and Start Experiment on an empty item list only say so.
    <Fact> Public Sub ButtonsOnAnEmptyList()
        StartProgram()
        Forms.frmMain.cmdStimulateSelected.PerformClick()
        Assert.Equal("No items: create the item list first.", Forms.frmMain.lblStatus.Text)
        Forms.frmMain.SetStatus("")
        Forms.frmMain.cmdStartExperiment.PerformClick()
        Assert.Equal("No items: create the item list first.", Forms.frmMain.lblStatus.Text)
        Assert.False(Forms.frmExp.Visible)
    End Sub

End Class
