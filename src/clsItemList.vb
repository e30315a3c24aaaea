Option Explicit On

' The item list: rows of string values in a DataTable, shown in frmMain's grid. Column names
' are matched without regard to case, rows are zero-based.
Public Class clsItemList

    <Flags()> Public Enum ItemListFlags
        ifAscending = 1
        ifNumeric = 2
        ifUnique = 4
        ifString = 8
        ifZeroSorted = 16
    End Enum

    Public Enum Status
        Processing = 1
    End Enum

    Public ReadOnly Table As New DataTable
    Public ItemIndex As Integer ' current row
    Public Event StatusChanged(ByVal lRow As Integer, ByVal lStatus As Status)

    Public Sub AddCol(ByVal szName As String, ByVal lFlags As ItemListFlags, ByVal szUnit As String, ByVal lWidth As Integer, ByVal lDecimals As Integer)
        Table.Columns.Add(szName).DefaultValue = ""
    End Sub

    Public Property Item(ByVal lRow As Integer, ByVal szCol As String) As String
        Get
            Return CStr(Table.Rows(lRow)(szCol))
        End Get
        Set(ByVal value As String)
            Table.Rows(lRow)(szCol) = value
        End Set
    End Property

    ' Setting it adds or drops rows at the end.
    Public Property ItemCount() As Integer
        Get
            Return Table.Rows.Count
        End Get
        Set(ByVal value As Integer)
            Do While Table.Rows.Count < value
                Table.Rows.Add(Table.NewRow())
            Loop
            Do While Table.Rows.Count > value
                Table.Rows.RemoveAt(value)
            Loop
        End Set
    End Property

    Public Sub Clear()
        Table.Rows.Clear()
        ItemIndex = 0
    End Sub

    Public WriteOnly Property ItemStatus(ByVal lRow As Integer) As Status
        Set(ByVal value As Status)
            RaiseEvent StatusChanged(lRow, value)
        End Set
    End Property

    ' Moves ItemIndex to the next row; True when there was none.
    Public Function NextItem() As Boolean
        If ItemIndex >= ItemCount - 1 Then Return True
        ItemIndex = ItemIndex + 1
        Return False
    End Function

End Class
