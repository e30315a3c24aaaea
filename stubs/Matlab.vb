' Stand-in for MATLAB's automation object ("Matlab.Application"), a host program that is not on
' these machines. It keeps the commands of the current stimulus, writes them one a line to the
' file that FW_SaveStimulus names and returns them for FW_ShowStimulus.
Option Explicit On

Namespace Stubs

    <Runtime.InteropServices.ProgId("Matlab.Application")>
    Public Class MatlabApplication
        Private ReadOnly szCommands As New List(Of String)

        ' Returns "" or, like MATLAB, the error text starting with "???".
        Public Function Execute(ByVal szCommand As String) As String
            If szCommand.StartsWith("FW_NewStimulus") Then szCommands.Clear()
            If szCommand.StartsWith("FW_SaveStimulus") Then
                Try
                    File.WriteAllLines(Split(szCommand, "'")(1), szCommands)
                Catch ex As Exception
                    Return "??? " & ex.Message
                End Try
                Return ""
            End If
            If szCommand = "FW_ShowStimulus" Then Return Join(szCommands.ToArray(), vbNewLine)
            szCommands.Add(szCommand)
            Return ""
        End Function
    End Class

End Namespace
