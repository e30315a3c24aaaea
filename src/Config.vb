' Holds the shared settings, fixed limits and global per-channel string arrays that the
' stimulus-building code reads, including the stimulus length in milliseconds used to size
' generated pulse trains.
Option Explicit

Module Config

	Public FLGTEXT As String
	Public Const FLGSORTCOLS As Short = 7
	Public Const PLAYER_MAXCHANNELS As Short = 2
	Public Const ExpTypeNumber As Short = 3

	Public glStimLength As Integer 'length of stimulus [ms]
	Public glAdaptationSize As Integer

    ''' <summary>
    ''' These names follow the pattern CreateSilence builds: for a 300 ms length, "stim_silence_len"
    ''' plus "0300" plus "_00" for left or "_01" for right.
    ''' </summary>
    Public Const SILENCELEFT As String = "stim_silence_len0300_00"
    Public Const SILENCERIGHT As String = "stim_silence_len0300_01"

	Public glNturnarounds As Integer

	Public gszElectrodeOrder As String

    Public szAmpFile As String

	Public gChannel() As String
    Public gDirection() As String
    Public gNRef() As String
    Public gNTarget() As String
    Public gARef() As String
    Public gATarget() As String
    Public gAmps() As String
    Public gRoving() As String

End Module
