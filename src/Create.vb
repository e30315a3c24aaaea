' Generates stimulus files through the STIM object and reports progress on the main form. Each
' builder checks or names a stimulus, fills the per-ear global settings, starts a new stimulus,
' appends content via a named MATLAB routine, then assembles it. The steps must run in that order,
' and the first non-empty error string ends the sequence. Both builders mark the ear's output as
' active while building and turn it off after a clean build. On failure they show a message box
' and return a prefixed error string.
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility

Module Create

	Public Function CreateSilence(ByRef lstimlength As Integer) As String
		Dim szStimName As String
		Dim szErrorMessage As String

		' For lstimlength 300 this gives "stim_silence_len0300_00"; the "_00" suffix is the left
		' ear and "_01" the right.
		szStimName = "stim_silence_len" & VB6.Format(lstimlength, "0000") & "_00"

		' A silence file that already exists is not rebuilt, so repeated calls only generate
		' missing ears.
		If Not STIM.CheckStimulationFile(szStimName) Then
			frmMain.SetStatus("Silence for the left ear: " & szStimName)
			frmMain.SetOutputStatus(LEFT_CHANNEL, STIMULATION_ON)
			gstLeft.szStimFile = szStimName
			szErrorMessage = STIM.NewStimulus(gstLeft)
			If Len(szErrorMessage) <> 0 Then GoTo SubError
			' The break length is the duration in milliseconds times 1000, divided by the ear's
			' time base.
			szErrorMessage = STIM.MatlabStimulus("FW_AppendBreak", New Object() {lstimlength * 1000 / gstLeft.sTimeBase})
			If Len(szErrorMessage) <> 0 Then GoTo SubError
			szErrorMessage = STIM.AssembleStimulus(gblnShowStimulus)
			If Len(szErrorMessage) <> 0 Then GoTo SubError
		End If

		szStimName = "stim_silence_len" & VB6.Format(lstimlength, "0000") & "_01"

		If Not STIM.CheckStimulationFile(szStimName) Then
			frmMain.SetStatus("Silence for the right ear: " & szStimName)
			frmMain.SetOutputStatus(RIGHT_CHANNEL, STIMULATION_ON)
			gstRight.szStimFile = szStimName
			szErrorMessage = STIM.NewStimulus(gstRight)
			If Len(szErrorMessage) <> 0 Then GoTo SubError
			szErrorMessage = STIM.MatlabStimulus("FW_AppendBreak", New Object() {lstimlength * 1000 / gstRight.sTimeBase})
			If Len(szErrorMessage) <> 0 Then GoTo SubError
			szErrorMessage = STIM.AssembleStimulus(gblnShowStimulus)
			If Len(szErrorMessage) <> 0 Then GoTo SubError
		End If

		frmMain.SetOutputStatus(LEFT_CHANNEL, STIMULATION_OFF)
		frmMain.SetOutputStatus(RIGHT_CHANNEL, STIMULATION_OFF)

		' Success is signalled by an empty return string, and the global flag records that both
		' silence files are now present.
		CreateSilence = ""
		gblnSilenceCreated = True
		Exit Function

' Any failed step jumps here, so later steps for either ear are skipped and the STIM message is
' returned with the function name prepended.
SubError:
		MsgBox(szErrorMessage, MsgBoxStyle.Critical, "Error: ")
		CreateSilence = "CreateSilence" & szErrorMessage

	End Function

    ''' <summary>
    ''' Builds a name from parallel electrode and amplitude arrays; szAmp needs at least as many
    ''' entries as szEl. Example: electrodes {"3","7"}, amplitudes {"120","95"}, channel 1, length
    ''' 300 give "stim_03.120_07.095_len0300_01".
    ''' </summary>
    Public Function CreateMultStimFileName(ByRef szEl() As String, ByRef lCh As Integer, _
ByRef szAmp() As String, ByRef lstimlength As Integer) As String
        Dim indi As Integer
        Dim szTmp As String

        szTmp = "stim"

        For indi = 0 To UBound(szEl)
            szTmp = szTmp & "_" & VB6.Format(szEl(indi), "00") & "." & VB6.Format(szAmp(indi), "000")
        Next indi
        'Add length of stimulus and channel
        szTmp = szTmp & "_len" & VB6.Format(lstimlength, "0000") & "_" & VB6.Format(lCh, "00")

        CreateMultStimFileName = szTmp
    End Function

	Public Function CreateMultStimulus(ByRef szEl() As String, ByRef lCh As Integer, ByRef szAmp() As String, ByRef szStimName As String) As String
		Dim szErrorMessage As String
		Dim indi As Integer
		Dim szStimCommand As String
		Dim stimulus As clsSTIMULUS
		Dim lChunks As Integer

		' A channel value other than the two known ones builds nothing and leaves the error string
		' empty, so szStimName comes back unchanged.
		Select Case lCh
			Case LEFT_CHANNEL
				stimulus = New clsSTIMULUS
				gstLeft.szStimFile = szStimName
				gstLeft.freqPar = gfreqParL
				szErrorMessage = STIM.NewStimulus(gstLeft)
				If Len(szErrorMessage) = 0 Then
					frmMain.SetOutputStatus(LEFT_CHANNEL, STIMULATION_ON)
					stimulus.lPulsePeriod = F4FL.PulsePeriod
					' The repeat count uses the global stimulus length, not a parameter: 300 ms,
					' time base 5 and pulse period 200 give 300000 / 5 / 200 = 300.
					lChunks = CInt(glStimLength * 1000 / gstLeft.sTimeBase / stimulus.lPulsePeriod)
					szStimCommand = ""
					For indi = 0 To UBound(szEl)
						' Electrode numbers are 1-based, so electrode 3 reads entry 2 of the
						' left-ear frequency parameters.
						stimulus.lRange = gfreqParL(CInt(szEl(indi)) - 1).lRange
						stimulus.lPhDur = CInt(System.Math.Round(gfreqParL(CInt(szEl(indi)) - 1).lPhDur / gstLeft.sTimeBase))
						' Each electrode adds one row of six values: electrode, amplitude, range,
						' phase duration in time-base units, then two zeros, ending in a
						' semicolon.
						szStimCommand = szStimCommand & VB6.Format(szEl(indi), "0") & "   " & VB6.Format(szAmp(indi), "000") & "   " & VB6.Format(stimulus.lRange, "0") & "   " & VB6.Format(stimulus.lPhDur, "00") & " 0 0; "
					Next indi
					' The rows are wrapped in brackets so the routine receives a single matrix
					' with one row per electrode.
					szErrorMessage = STIM.MatlabStimulus("FW_AppendCISPulseTrain", New Object() {"[" & szStimCommand & "]", lChunks, stimulus.lPulsePeriod, 0, 0})
					If Len(szErrorMessage) = 0 Then
						szErrorMessage = STIM.AssembleStimulus(gblnShowStimulus)
						If Len(szErrorMessage) = 0 Then
							frmMain.SetOutputStatus(LEFT_CHANNEL, STIMULATION_OFF)
							' Because szStimName is ByRef, the caller's variable also receives the
							' name stored on the ear's settings after assembly.
							szStimName = gstLeft.szStimFile
						End If
					End If
				End If
				stimulus = Nothing
			Case RIGHT_CHANNEL
				stimulus = New clsSTIMULUS
				gstRight.szStimFile = szStimName
				gstRight.freqPar = gfreqParR
				szErrorMessage = STIM.NewStimulus(gstRight)
				If Len(szErrorMessage) = 0 Then
					frmMain.SetOutputStatus(RIGHT_CHANNEL, STIMULATION_ON)
					stimulus.lPulsePeriod = F4FL.PulsePeriod
					lChunks = CInt(glStimLength * 1000 / gstRight.sTimeBase / stimulus.lPulsePeriod)
					szStimCommand = ""
					For indi = 0 To UBound(szEl)
						stimulus.lRange = gfreqParR(CInt(szEl(indi)) - 1).lRange
						stimulus.lPhDur = CInt(System.Math.Round(gfreqParR(CInt(szEl(indi)) - 1).lPhDur / gstRight.sTimeBase))
						szStimCommand = szStimCommand & VB6.Format(szEl(indi), "0") & "   " & VB6.Format(szAmp(indi), "000") & "   " & VB6.Format(stimulus.lRange, "0") & "   " & VB6.Format(stimulus.lPhDur, "00") & " 0 0; "
					Next indi
					szErrorMessage = STIM.MatlabStimulus("FW_AppendCISPulseTrain", New Object() {"[" & szStimCommand & "]", lChunks, stimulus.lPulsePeriod, 0, 0})
					If Len(szErrorMessage) = 0 Then
						szErrorMessage = STIM.AssembleStimulus(gblnShowStimulus)
						If Len(szErrorMessage) = 0 Then
							frmMain.SetOutputStatus(RIGHT_CHANNEL, STIMULATION_OFF)
							szStimName = gstRight.szStimFile
						End If
					End If
				End If
				stimulus = Nothing
		End Select

		' Callers tell outcomes apart by the text: a success returns the stimulus name, a failure
		' returns the message prefixed with "CreateStimulus: ".
		If Len(szErrorMessage) <> 0 Then
			MsgBox(szErrorMessage, MsgBoxStyle.Critical, "Error: ")
			CreateMultStimulus = "CreateStimulus: " & szErrorMessage
		Else
			CreateMultStimulus = szStimName
		End If

	End Function


End Module
