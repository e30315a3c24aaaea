Option Explicit On

' The settings: experiment type, constants and variables, each with its current value.
Public Class frmSettings
    Inherits Form

    ''' <summary>
    ''' Signature of the callback that OK runs after the new values are stored; it takes no
    ''' arguments, so the callback reads everything from the globals.
    ''' </summary>
    Public Delegate Sub OnSetCallback()
    ''' <summary>
    ''' Shared, so the one registered callback serves every instance of the form, and RunOnSet can
    ''' call it without a form, as the tests' SetVariables does; a later SetOnSetCallback replaces
    ''' the earlier one.
    ''' </summary>
    Private Shared gOnSet As OnSetCallback

    Friend cmbExpType As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' One value per constant, so the value column is headed "Value"; the variables' grid takes
    ''' semicolon-separated lists and is headed "Values".
    ''' </summary>
    Friend grdConst As DataGridView = NewGrid("Value")
    Friend grdVar As DataGridView = NewGrid("Values")
    Friend pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft}
    Friend WithEvents cmdOK As New Button With {.Text = "OK"}
    Friend WithEvents cmdCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = "Settings"
        Size = New Size(900, 520)
        grdConst.Dock = DockStyle.Top
        grdConst.Height = 180
        ' RightToLeft flow puts the first control at the right, so Cancel sits rightmost with OK
        ' to its left.
        pnlButtons.Controls.AddRange(New Control() {cmdCancel, cmdOK})
        ' WinForms docks from the last control in the collection to the first, so the buttons take
        ' the bottom, the combo the top, and the constants grid goes below the combo; grdVar, with
        ' Fill, takes the space left.
        Controls.AddRange(New Control() {grdVar, grdConst, cmbExpType, pnlButtons})
        ' Enter clicks OK and Escape clicks Cancel; Cancel's DialogResult closes the form when it
        ' is shown as a dialog.
        AcceptButton = cmdOK
        CancelButton = cmdCancel
    End Sub

    ''' <summary>
    ''' Only column 1, the value, is editable; szValue is just its header. Users can't add rows, so
    ''' grid row i stays entry i of its array, which cmdOK_Click relies on when it reads cells back
    ''' by index.
    ''' </summary>
    Private Shared Function NewGrid(ByVal szValue As String) As DataGridView
        NewGrid = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        NewGrid.Columns.Add("Name", "Name")
        NewGrid.Columns.Add("Value", szValue)
        NewGrid.Columns.Add("Unit", "Unit")
        NewGrid.Columns.Add("Description", "Description")
        NewGrid.Columns(0).ReadOnly = True
        NewGrid.Columns(2).ReadOnly = True
        NewGrid.Columns(3).ReadOnly = True
    End Function

    Public Sub SetOnSetCallback(ByVal cbOnSet As OnSetCallback)
        gOnSet = cbOnSet
    End Sub

    ' Runs the callback that the experiment registered.
    Public Shared Sub RunOnSet()
        ' With nothing registered, nothing runs.
        If gOnSet IsNot Nothing Then gOnSet()
    End Sub

    Private Sub frmSettings_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim i As Integer
        cmbExpType.Items.AddRange(gszExpTypeNames)
        ' The stored type becomes the selection, so glExpType must lie within the names just
        ' added.
        cmbExpType.SelectedIndex = glExpType
        For i = 0 To UBound(gconstExp)
            grdConst.Rows.Add(gconstExp(i).szName, gconstExp(i).varValue, gconstExp(i).szUnit, gconstExp(i).szDescription)
        Next
        For i = 0 To UBound(gvarExp)
            grdVar.Rows.Add(gvarExp(i).szName, gvarExp(i).szValue, gvarExp(i).szUnit, gvarExp(i).szDescription)
        Next
    End Sub

    ' Checks every value against its flags; the first that fails is shown and the dialog stays
    ' open. When all pass, they become the current values and the callback runs.
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        Dim i As Integer
        Dim szEntry As String
        Dim szErr As String
        For i = 0 To UBound(gconstExp)
            szErr = CheckValue(gconstExp(i).szName, CStr(grdConst(1, i).Value), gconstExp(i).Flags, gconstExp(i).dMin, gconstExp(i).dMax)
            If Len(szErr) Then GoTo Refused
        Next
        For i = 0 To UBound(gvarExp)
            ' Each semicolon-separated entry is checked alone: "6;13" checks "6" and then "13",
            ' and "13" is refused for N Ref. An empty cell splits into one empty entry, so the
            ' flags decide whether an empty variable passes.
            For Each szEntry In Split(CStr(grdVar(1, i).Value), ";")
                szErr = CheckValue(gvarExp(i).szName, szEntry, gvarExp(i).Flags, gvarExp(i).dMin, gvarExp(i).dMax)
                If Len(szErr) Then GoTo Refused
            Next
        Next
        ' Nothing is stored until every check has passed, so a refusal leaves all the old values
        ' in place.
        glExpType = cmbExpType.SelectedIndex
        For i = 0 To UBound(gconstExp)
            gconstExp(i).varValue = CStr(grdConst(1, i).Value)
        Next
        For i = 0 To UBound(gvarExp)
            ' The whole string, semicolons included, is stored; splitting it into entries is left
            ' to the callback.
            gvarExp(i).szValue = CStr(grdVar(1, i).Value)
        Next
        ' The values are stored before the callback runs so that it sees the new ones.
        DialogResult = DialogResult.OK
        RunOnSet()
        Exit Sub
' DialogResult is not set on this path, so the form stays open with the user's edits still in the
' grids.
Refused:
        MsgBox(szErr, MsgBoxStyle.Exclamation, "Settings")
    End Sub

End Class
