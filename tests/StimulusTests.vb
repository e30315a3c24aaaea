Option Explicit On

Imports ExpSuite.My.MyProject

Public Class StimulusTests

    ''' <summary>
    ''' The reference stimulus for N Ref 6: electrode.amplitude pairs in Electrode Order, length
    ''' 300, ending _00 for the left output (the right output's file ends _01).
    ''' </summary>
    Private Const REF6 As String = "stim_01.105_07.135_02.110_08.140_03.115_09.145_04.120_10.150_05.125_11.155_06.130_12.160_len0300_00"

    Private Sub CreateList(ByVal ParamArray szValues() As String)
        StartProgram()
        SetVariables(szValues)
        Forms.frmMain.cmdCreateItemList.PerformClick()
    End Sub

    Private Function StimFile(ByVal szName As String) As String
        Return Path.Combine(szFolder, "Stimuli", szName & ".stim")
    End Function

    ' As a user would: Connect, then Stimulate Selected plays the reference, then the target, each
    ' with the silence on the other output; the silence is made once.
    <Fact> Public Sub StimulateSelectedPlaysReferenceThenTarget()
        ' The target equals the reference with electrode 6 moved by A Target -20: 130 becomes 110.
        Dim szTarget As String = Replace(REF6, "06.130", "06.110")
        CreateList("0", "0", "6;7", "0", "-20", "0")
        Forms.frmMain.cmdConnect.PerformClick()
        Forms.frmMain.cmdStimulateSelected.PerformClick()
        ' The second click still ends with "kept", which shows the existing silence file is
        ' reused, not written again.
        File.AppendAllText(StimFile("stim_silence_len0300_00"), "kept")
        Forms.frmMain.cmdStimulateSelected.PerformClick()
        Assert.Empty(szMessages)
        ' Each log line is the left file, then the right: the left channel plays on the left with
        ' the silence _01 on the right.
        Assert.Equal(New String() {REF6 & vbTab & "stim_silence_len0300_01", szTarget & vbTab & "stim_silence_len0300_01"}, DeviceLog().Take(2).ToArray())
        ' Two clicks, each playing reference and target, give four lines.
        Assert.Equal(4, DeviceLog().Length)
        Assert.EndsWith("kept", File.ReadAllText(StimFile("stim_silence_len0300_00")))
        Assert.Equal(New String() {"FW_NewStimulus(10)", "FW_AppendBreak(30000)"}, File.ReadAllLines(StimFile("stim_silence_len0300_01")))
        ' Electrode 6's line carries the target amplitude 110, and the other electrodes keep the
        ' file's levels, as electrode 12's 160 shows.
        Assert.Contains("; 6   110   2   03 0 0; 12   160   2   03 0 0; ], 300, 100, 0, 0)", File.ReadAllText(StimFile(szTarget)))
        Assert.Equal("Left: loaded", Forms.frmMain.lblOutput(0).Text)
    End Sub

    ' The right channel plays on the right output with the right fitting's range and phase.
    <Fact> Public Sub StimulateSelectedOnTheRight()
        CreateList("1", "0", "6", "0", "-20", "0")
        Forms.frmMain.cmdConnect.PerformClick()
        Forms.frmMain.cmdStimulateSelected.PerformClick()
        ' For the right channel the silence goes to the left output (_00) and the reference to the
        ' right (_01).
        Assert.Equal("stim_silence_len0300_00" & vbTab & Replace(REF6, "_00", "_01"), DeviceLog()(0))
        ' The right fitting's fields appear after the amplitude, 3 and 04, where the left gives 2
        ' and 03.
        Assert.Contains("6   130   3   04 0 0;", File.ReadAllText(StimFile(Replace(REF6, "_00", "_01"))))
    End Sub

    <Fact> Public Sub StimulateAllPlaysEveryRowFirstToLast()
        CreateList("0", "0", "6;7", "0", "-20", "0")
        Forms.frmMain.cmdConnect.PerformClick()
        Forms.frmMain.cmdStimulateAll.PerformClick()
        ' Two rows, each playing reference and target, give four lines; the last is row 2's
        ' target, with electrode 7 at 135 - 20 = 115.
        Assert.Equal(4, DeviceLog().Length)
        Assert.StartsWith(REF6, DeviceLog()(0))
        Assert.StartsWith(Replace(REF6, "07.135", "07.115"), DeviceLog()(3))
        Assert.Equal("All items stimulated.", Forms.frmMain.lblStatus.Text)
        Assert.Equal(100, Forms.frmMain.pbStatus.Value)
    End Sub

    <Fact> Public Sub CancelStopsStimulateAll()
        CreateList("0", "0", "6;7", "0", "-20", "0")
        Forms.frmMain.cmdConnect.PerformClick()
        ' The timer clicks Cancel after 100 ms, and a 500 ms inter-stimulus break keeps the run
        ' waiting, so only the first stimulation is logged before the cancel.
        Dim tmrCancel As New Timer With {.Interval = 100}
        AddHandler tmrCancel.Tick, Sub() Forms.frmMain.cmdCancel.PerformClick()
        glInterStimBreak = 500
        tmrCancel.Start()
        Forms.frmMain.cmdStimulateAll.PerformClick()
        tmrCancel.Dispose()
        Assert.Equal(New String() {"Stimulation cancelled", "Stimulation cancelled"}, szMessages)
        Assert.Single(DeviceLog())
    End Sub

    ' A level past the MCL or below the THR stops the row with its message and plays nothing;
    ' with several reference electrodes the message names the electrode's own limit.
    <Fact> Public Sub LevelChecksStopTheRow()
        ' Row 1 has two reference electrodes, 5 and 6.
        CreateList("0", "0", "6;5 6", "0", "-20", "0")
        Forms.frmMain.cmdConnect.PerformClick()
        ' A Target 100 lifts every level past its MCL: electrode 6 in row 0 gives 130 + 100 = 230
        ' > 200.
        FWintern.ItemList.Item(0, "A Target") = "100"
        FWintern.ItemList.Item(1, "A Target") = "100"
        ' Electrode 5's left MCL becomes 190, so row 1's message names 190 rather than 200.
        gfreqParL(4).sMCL = 190
        ExpSuite.Events.OnStimulateSelected(0, 0, "", "")
        FWintern.ItemList.ItemIndex = 1
        ExpSuite.Events.OnStimulateSelected(1, 0, "", "")
        ' After this, the check of row 1 reports the right output, with the right fitting's MCL
        ' for electrode 5 lowered to 120.
        gl_ChannelL = 1
        gfreqParR(4).sMCL = 120
        ExpSuite.Events.OnStimulateSelected(1, 0, "", "")
        Assert.Equal(3, szMessages.Count)
        Assert.Equal("Row #0 error: Amplitude Left exceeds MCL = 200" & vbNewLine, szMessages(0))
        Assert.Equal("Row #1 error: Amplitude Left exceeds MCL = 190" & vbNewLine, szMessages(1))
        Assert.Equal("Row #1 error: Amplitude Right exceeds MCL = 120" & vbNewLine, szMessages(2))
        ' No stimulus was played for any of the refused rows.
        Assert.Empty(DeviceLog())
    End Sub

    ' A target that can't be made stops the row with the maker's error before anything plays.
    <Fact> Public Sub StimulusThatCannotBeMadePlaysNothing()
        Dim szTarget As String = StimFile(Replace(REF6, "06.130", "06.110"))
        CreateList("0", "0", "6", "0", "-20", "0")
        Forms.frmMain.cmdConnect.PerformClick()
        ' A folder with the target file's name makes the stub's file write fail, so its "???" text
        ' reaches the message; the folder is removed again afterwards.
        Directory.CreateDirectory(szTarget)
        Forms.frmMain.cmdStimulateSelected.PerformClick()
        Directory.Delete(szTarget)
        Assert.StartsWith("CreateStimulus: ??? ", szMessages(1))
        Assert.Empty(DeviceLog())
    End Sub

    <Fact> Public Sub WithoutConnectNothingPlays()
        CreateList("0", "0", "6", "0", "-20", "0")
        ' Before Connect, Stimulate Selected only reports the outputs as not connected; Disconnect
        ' returns the outputs to that state, and the right label shows closed.
        Forms.frmMain.cmdStimulateSelected.PerformClick()
        Forms.frmMain.cmdConnect.PerformClick()
        Forms.frmMain.cmdDisconnect.PerformClick()
        Assert.Equal("Right: closed", Forms.frmMain.lblOutput(1).Text)
        Forms.frmMain.cmdStimulateSelected.PerformClick()
        Assert.Equal(New String() {"The outputs are not connected.", "The outputs are not connected."}, szMessages)
        Assert.Empty(DeviceLog())
    End Sub

End Class
