Option Explicit On

' Makes stimulus files in the stimulus folder through MATLAB's automation object.
Module STIM

    Private gobjMatlab As Object
    Private gszStimFile As String ' name of the current stimulus

    Public Function StimFilePath(ByVal szName As String) As String
        StimFilePath = Path.Combine(gszStimFolder, szName & ".stim")
    End Function

    ' True when the stimulus file exists.
    Public Function CheckStimulationFile(ByVal szName As String) As Boolean
        CheckStimulationFile = File.Exists(StimFilePath(szName))
    End Function

    ' Starts a new stimulus for st.szStimFile with the time base st.sTimeBase.
    Public Function NewStimulus(ByRef st As STIMPARAMETER) As String
        gszStimFile = st.szStimFile
        NewStimulus = Matlab("FW_NewStimulus(" & TStr(st.sTimeBase) & ")")
    End Function

    ' Runs szFunction on the current stimulus; strings are passed as they are.
    Public Function MatlabStimulus(ByVal szFunction As String, ByVal varArgs() As Object) As String
        Dim szArgs(UBound(varArgs)) As String
        Dim i As Integer
        For i = 0 To UBound(varArgs)
            If TypeOf varArgs(i) Is String Then szArgs(i) = varArgs(i) Else szArgs(i) = TStr(varArgs(i))
        Next
        MatlabStimulus = Matlab(szFunction & "(" & Join(szArgs, ", ") & ")")
    End Function

    ' Saves the current stimulus to its file and, with blnShow, shows it.
    Public Function AssembleStimulus(ByVal blnShow As Boolean) As String
        AssembleStimulus = Matlab("FW_SaveStimulus('" & StimFilePath(gszStimFile) & "')")
        If Len(AssembleStimulus) = 0 And blnShow Then
            MsgBox(gobjMatlab.Execute("FW_ShowStimulus"), MsgBoxStyle.Information, gszStimFile)
        End If
    End Function

    ' Returns "" or MATLAB's error text.
    Private Function Matlab(ByVal szCommand As String) As String
        Dim szRet As String
        Try
            If gobjMatlab Is Nothing Then gobjMatlab = CreateObject("Matlab.Application")
            szRet = gobjMatlab.Execute(szCommand)
        Catch ex As Exception
            Return "MATLAB: " & ex.Message
        End Try
        If Left(szRet, 3) = "???" Or Left(szRet, 5) = "Error" Then Return szRet
        Matlab = ""
    End Function

End Module

' Values of one pulse train, set by Create.CreateMultStimulus.
Public Class clsSTIMULUS
    Public lPulsePeriod As Integer ' ticks of the time base
    Public lRange As Integer
    Public lPhDur As Integer ' ticks of the time base
End Class
