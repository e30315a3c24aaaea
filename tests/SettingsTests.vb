Option Explicit On

Imports ExpSuite.My.MyProject

''' <summary>
''' The default grid rows follow the test settings file: variables Channel, Direction, N Ref, A Ref,
''' A Target, Roving; constants Stimulus Length, Adaptation Step Size, Number Of Turnarounds,
''' Electrode Order, Amplitude Input File.
''' </summary>
Public Class SettingsTests

    ' As a user would: a refused value keeps the dialog and the old values; taken values become
    ' the current ones and the callback sets the globals.
    <Fact> Public Sub OKChecksTheValuesAndAppliesThem()
        StartProgram()
        ' Show rather than ShowDialog keeps the test running; TestProgram's timer closes the
        ' message box that OK raises and records its text.
        Using frm As New frmSettings
            frm.Show()
            ' Column 1 is the value and row 2 is N Ref.
            frm.grdVar(1, 2).Value = "6;13"
            frm.cmdOK.PerformClick()
            Application.DoEvents()
            Assert.Equal("N Ref: ""13"" must not be above 12.", szMessages.Single())
            ' The refused OK stored nothing, so N Ref keeps the value from the settings file.
            Assert.Equal("6;7", INISettings.gvarExp(2).szValue)
            frm.cmbExpType.SelectedIndex = 1
            ' "5 6" is one entry holding two electrodes; row 4 is A Target, and constants row 2 is
            ' the number of turnarounds.
            frm.grdVar(1, 2).Value = "5 6;7"
            frm.grdVar(1, 4).Value = "10;20"
            frm.grdConst(1, 2).Value = "8"
            frm.cmdOK.PerformClick()
        End Using
        ' The second OK passed every check, so its values were stored and the callback filled the
        ' globals.
        Assert.Equal(1, glExpType)
        Assert.Equal(New String() {"5 6", "7"}, gNRef)
        Assert.Equal(New String() {"10", "20"}, gATarget)
        Assert.Equal(8, glNturnarounds)
    End Sub

    ' OnSet gives each variable's entries, trimmed; an empty variable gives an empty array.
    <Fact> Public Sub OnSetFillsTheGlobals()
        StartProgram()
        ' " 5 6 ; 7" shows that entries are trimmed but the space inside "5 6" is kept; an empty
        ' Direction or A Target gives an array whose upper bound is -1.
        SetVariables("0;1", "", " 5 6 ; 7", "0", "", "2")
        Assert.Equal(New String() {"0", "1"}, gChannel)
        Assert.Equal(-1, Proc.GetUbound(gDirection))
        Assert.Equal(New String() {"5 6", "7"}, gNRef)
        Assert.Equal(-1, Proc.GetUbound(gATarget))
        Assert.Equal(New String() {"2"}, gRoving)
    End Sub

    <Fact> Public Sub FlagRulesRefuse()
        StartProgram()
        Dim v() As INISettings.VARIABLEPARAMETER = INISettings.gvarExp
        ' Each message has the form Name: "value" must …, with the limit taken from that
        ' variable's own dMin and dMax.
        Assert.Equal("Roving: ""-1"" must not be below 0.", CheckValue("Roving", "-1", v(5).Flags, v(5).dMin, v(5).dMax))
        Assert.Equal("Channel: ""2"" must not be above 1.", CheckValue("Channel", "2", v(0).Flags, v(0).dMin, v(0).dMax))
        Assert.Equal("N Ref: ""0"" must not be 0.", CheckValue("N Ref", "0", v(2).Flags, v(2).dMin, v(2).dMax))
        ' For N Ref each space-separated number is checked: "x" is not a number, and 13 is above
        ' 12.
        Assert.Equal("N Ref: ""5 x"" must be a number.", CheckValue("N Ref", "5 x", v(2).Flags, v(2).dMin, v(2).dMax))
        Assert.Equal("N Ref: ""5 13"" must not be above 12.", CheckValue("N Ref", "5 13", v(2).Flags, v(2).dMin, v(2).dMax))
        Assert.Equal("Channel: ""0.5"" must be a whole number.", CheckValue("Channel", "0.5", v(0).Flags, v(0).dMin, v(0).dMax))
        ' The value is trimmed before the check, so " " is reported as empty, "".
        Assert.Equal("Channel: """" must not be empty.", CheckValue("Channel", " ", v(0).Flags, v(0).dMin, v(0).dMax))
        ' Channel takes one number only, so "0 1" fails where N Ref accepts "5 6".
        Assert.Equal("Channel: ""0 1"" must be a number.", CheckValue("Channel", "0 1", v(0).Flags, v(0).dMin, v(0).dMax))
    End Sub

    <Fact> Public Sub FlagRulesAccept()
        StartProgram()
        Dim v() As INISettings.VARIABLEPARAMETER = INISettings.gvarExp
        Dim c() As INISettings.CONSTANTPARAMETER = INISettings.gconstExp
        Assert.Equal("", CheckValue("N Ref", "5 6", v(2).Flags, v(2).dMin, v(2).dMax))
        ' A Ref accepts a negative fraction, and here an empty value too.
        Assert.Equal("", CheckValue("A Ref", "-2.5", v(3).Flags, v(3).dMin, v(3).dMax))
        Assert.Equal("", CheckValue("A Ref", "", v(3).Flags, v(3).dMin, v(3).dMax))
        Assert.Equal("", CheckValue("Roving", "0", v(5).Flags, v(5).dMin, v(5).dMax))
        ' Electrode Order passes "1 7 x" and the file name passes a space, so their flags require
        ' no number.
        Assert.Equal("", CheckValue("Electrode Order", "1 7 x", c(3).Flags, c(3).dMin, c(3).dMax))
        Assert.Equal("", CheckValue("Amplitude Input File", "a b.csv", c(4).Flags, c(4).dMin, c(4).dMax))
    End Sub

End Class
