' Stand-in for the implant's stimulation device, which is not on these machines. It loads the
' stimulus files of the left and the right output and, when started, appends a line to
' device.log in their folder: the time, the left file and the right file. It is ready at once.
Option Explicit On

Namespace Stubs

    Public Class StimulationDevice
        Private szLeftFile As String
        Private szRightFile As String

        Public Sub Load(ByVal szLeft As String, ByVal szRight As String)
            szLeftFile = szLeft
            szRightFile = szRight
        End Sub

        Public Sub Start()
            File.AppendAllText(Path.Combine(Path.GetDirectoryName(szLeftFile), "device.log"), Now.ToString("HH:mm:ss.fff") & vbTab & Path.GetFileNameWithoutExtension(szLeftFile) & vbTab & Path.GetFileNameWithoutExtension(szRightFile) & vbNewLine)
        End Sub

        Public ReadOnly Property Ready() As Boolean
            Get
                Return True
            End Get
        End Property
    End Class

End Namespace
