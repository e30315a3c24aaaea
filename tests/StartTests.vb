Option Explicit On

Imports ExpSuite.My.MyProject

Public Class StartTests

    ' frmMain's load runs Events.OnLoad, then gives the constants and variables the file's values
    ' or OnLoad's defaults, and the registered callback sets Config's globals.
    <Fact> Public Sub LoadRunsOnLoadAndAppliesTheSettingsFile()
        StartProgram()
        ' The item grid has 16 columns, the last of them (index 15) being Exp Vec.
        Assert.Equal(16, Forms.frmMain.grdItems.Columns.Count)
        Assert.Equal("Exp Vec", Forms.frmMain.grdItems.Columns(15).HeaderText)
        Assert.Equal(5, Forms.frmMain.cmbResult.Items.Count)
        Assert.False(Forms.frmMain.cmdCreateAllStimuli.Visible)
        Assert.Equal("Amplitude Discrimination", gszExpTypeNames(1))
        ' TimeBase and PulsePeriod come from [Framework]; the right fitting "3,40,10,150" gives
        ' index 11 (electrode 12) MCL 150 and phase duration 40.
        Assert.Equal(10, gstRight.sTimeBase)
        Assert.Equal(100, F4FL.PulsePeriod)
        Assert.Equal(150, gfreqParR(11).sMCL)
        Assert.Equal(40, gfreqParR(0).lPhDur)
        Assert.Equal(200, gfreqParL(0).sMCL)
        ' Values in [Constants] replace the defaults; Electrode Order is not in the file, so
        ' OnLoad's default order is kept.
        Assert.Equal(6, glNturnarounds)
        Assert.Equal(300, glStimLength)
        Assert.Equal("1 7 2 8 3 9 4 10 5 11 6 12", gszElectrodeOrder)
        ' Relative names in the file resolve against the settings file's folder.
        Assert.Equal(Path.Combine(szFolder, "amps.csv"), szAmpFile)
        Assert.Equal(New String() {"6", "7"}, gNRef)
        Assert.Equal(New String() {"-20"}, gATarget)
        ' Direction is not in the file, so its default "0" becomes the one entry.
        Assert.Equal(New String() {"0"}, gDirection)
        Assert.Equal(Path.Combine(szFolder, "Stimuli"), gszStimFolder)
    End Sub

End Class
