' Stand-in for the VB6 compatibility library (Microsoft.VisualBasic.Compatibility), which is not
' on these machines: Format only.
Option Explicit On

Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module FormatSupport

        ' Like VB6, a numeric string is formatted as a number: Format("3", "00") is "03".
        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            If TypeOf Expression Is String AndAlso IsNumeric(Expression) Then Expression = CDbl(Expression)
            Return Strings.Format(Expression, Style)
        End Function

    End Module

End Namespace
