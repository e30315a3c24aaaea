Option Explicit On

' Reads a comma-separated file.
Public Class CSVParser

    ' Fills asResults(row, column), each value trimmed of blanks and surrounding quotes, blank
    ' lines skipped. Returns "" or the error text; an empty file leaves asResults Nothing.
    Public Function ReadArr(ByVal szFile As String, ByRef asResults(,) As String, ByVal pbStatus As ProgressBar) As String
        Dim szRows As New List(Of String())
        Dim szLine As String
        Dim lRow As Integer
        Dim lCol As Integer
        asResults = Nothing
        Try
            For Each szLine In File.ReadAllLines(szFile)
                If Len(Trim(szLine)) Then szRows.Add(Split(szLine, ","))
            Next
        Catch ex As Exception
            Return ex.Message
        End Try
        If szRows.Count = 0 Then Return ""
        For lRow = 1 To szRows.Count - 1
            If UBound(szRows(lRow)) <> UBound(szRows(0)) Then
                Return "Row " & TStr(lRow + 1) & " has " & TStr(UBound(szRows(lRow)) + 1) & " fields, the first row " & TStr(UBound(szRows(0)) + 1) & "."
            End If
        Next
        ReDim asResults(szRows.Count - 1, UBound(szRows(0)))
        For lRow = 0 To szRows.Count - 1
            For lCol = 0 To UBound(szRows(0))
                asResults(lRow, lCol) = szRows(lRow)(lCol).Trim(" "c, ControlChars.Tab, """"c)
            Next
            pbStatus.Value = (lRow + 1) * 100 \ szRows.Count
        Next
        ReadArr = ""
    End Function

End Class
