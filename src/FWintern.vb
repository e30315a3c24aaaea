Option Explicit On

' The framework's item list and globals, shared by the experiment's code and the forms.
Module FWintern

    Public ItemList As New clsItemList

    Public Const LEFT_CHANNEL As Integer = 0
    Public Const RIGHT_CHANNEL As Integer = 1
    ' states shown by frmMain.SetOutputStatus: 0 closed, 3 a stimulus pair loaded
    Public Const STIMULATION_OFF As Integer = 1
    Public Const STIMULATION_ON As Integer = 2

    ' experiment types, set by Events.OnLoad
    Public gszExpTypeNames(ExpTypeNumber - 1) As String
    Public gszExpResponseNames(ExpTypeNumber - 1) As String
    Public gszExpRequestText(ExpTypeNumber - 1) As String
    Public glExpAFC(ExpTypeNumber - 1) As Integer
    Public glExpIFC(ExpTypeNumber - 1) As Integer
    Public glExpMode(ExpTypeNumber - 1) As Integer
    Public glExpType As Integer

    ' from the settings file: breaks [ms], offset [µs], folders
    Public glPreStimBreak As Integer
    Public glPreStimVisu As Integer
    Public glPostStimVisu As Integer
    Public glInterStimBreak As Integer
    Public glOffsetL As Integer
    Public gl_ChannelL As Integer
    Public gszStimFolder As String
    Public gszINIFile As String

    Public gblnCancel As Boolean
    Public gblnShowStimulus As Boolean
    Public gblnExpOnTop As Boolean
    Public gblnConnectLeft As Boolean
    Public gblnConnectRight As Boolean
    Public gblnSilenceCreated As Boolean

    ' fitting of electrodes 1 to 12 at indices 0 to 11
    Public Structure FREQPARAMETER
        Dim lRange As Integer
        Dim lPhDur As Integer ' phase duration [µs]
        Dim sTHR As Single
        Dim sMCL As Single
    End Structure

    Public Structure STIMPARAMETER
        Dim szStimFile As String
        Dim sTimeBase As Single ' [µs]
        Dim freqPar() As FREQPARAMETER
    End Structure

    Public gfreqParL(11) As FREQPARAMETER
    Public gfreqParR(11) As FREQPARAMETER
    Public gstLeft As STIMPARAMETER
    Public gstRight As STIMPARAMETER

End Module

Module F4FL
    Public PulsePeriod As Integer ' ticks of the time base
End Module
