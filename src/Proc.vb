Option Explicit On

Module Proc

    Public Structure RECT
        Dim Left As Integer
        Dim Top As Integer
        Dim Width As Integer
        Dim Height As Integer
    End Structure

    Private ReadOnly swTimer As Stopwatch = Stopwatch.StartNew()

    ' The number as text with a point for the decimals, e.g. "5.5" or "0.7".
    Public Function TStr(ByVal value As Object) As String
        TStr = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
    End Function

    ' UBound, or -1 for an array that is Nothing or empty.
    Public Function GetUbound(ByVal arr As Array) As Integer
        If arr Is Nothing Then Return -1
        GetUbound = UBound(arr)
    End Function

    ' lTime 0 sets t0 to now [ms]; otherwise waits until t0 + lTime, keeping the windows alive,
    ' and moves t0 on by lTime. True when the run is cancelled.
    Public Function WaitHP(ByRef t0 As Long, ByVal lTime As Integer) As Boolean
        If lTime = 0 Then
            t0 = swTimer.ElapsedMilliseconds
            Return False
        End If
        Do While swTimer.ElapsedMilliseconds < t0 + lTime And Not gblnCancel
            Application.DoEvents()
            Threading.Thread.Sleep(1)
        Loop
        t0 = t0 + lTime
        WaitHP = gblnCancel
    End Function

End Module
