Option Explicit On

' The main window: the item list, the buttons of the experiment's jobs, the status line, the
' progress bar, the state of the outputs and the result list.
Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' AllowUserToAddRows off keeps the grid's row count equal to ItemCount, so grid row i is item
    ''' i.
    ''' </summary>
    Friend grdItems As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Friend pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
    Friend pnlStatus As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
    Friend lblStatus As New Label With {.AutoSize = True, .Text = "Ready"}
    Public pbStatus As New ProgressBar
    ''' <summary>
    ''' Indexed by LEFT_CHANNEL and RIGHT_CHANNEL, 0 and 1.
    ''' </summary>
    Friend lblOutput() As Label = {New Label With {.AutoSize = True}, New Label With {.AutoSize = True}}
    Friend cmbResult As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 260}
    Friend WithEvents cmdSettings As New Button With {.Text = "Settings", .AutoSize = True}
    Friend WithEvents cmdCreateItemList As New Button With {.Text = "Create Item List", .AutoSize = True}
    Friend WithEvents cmdConnect As New Button With {.Text = "Connect", .AutoSize = True}
    Friend WithEvents cmdDisconnect As New Button With {.Text = "Disconnect", .AutoSize = True}
    Friend WithEvents cmdStimulateSelected As New Button With {.Text = "Stimulate Selected", .AutoSize = True}
    Friend WithEvents cmdStimulateAll As New Button With {.Text = "Stimulate All", .AutoSize = True}
    Public WithEvents cmdCreateAllStimuli As New Button With {.Text = "Create All Stimuli", .AutoSize = True}
    Friend WithEvents cmdStartExperiment As New Button With {.Text = "Start Experiment", .AutoSize = True}
    Friend WithEvents cmdCancel As New Button With {.Text = "Cancel", .AutoSize = True}

    Public Sub New()
        Text = "ExpSuite"
        Size = New Size(1100, 600)
        pnlButtons.Controls.AddRange(New Control() {cmdSettings, cmdCreateItemList, cmdConnect, cmdDisconnect, cmdStimulateSelected, cmdStimulateAll, cmdCreateAllStimuli, cmdStartExperiment, cmdCancel, cmbResult})
        pnlStatus.Controls.AddRange(New Control() {pbStatus, lblOutput(0), lblOutput(1), lblStatus})
        ' The Fill grid, added first, is docked last, so it takes the space the two panels leave.
        Controls.AddRange(New Control() {grdItems, pnlButtons, pnlStatus})
        ' Both outputs read "closed" until Output.Connect runs.
        SetOutputStatus(LEFT_CHANNEL, 0)
        SetOutputStatus(RIGHT_CHANNEL, 0)
    End Sub

    ' Reads the settings file (the first argument, else ExpSuite.ini beside the program), lets
    ' the experiment define itself, then applies the stored constants and variables.
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim szArgs() As String = Environment.GetCommandLineArgs()
        Dim szErr As String
        Dim col As DataGridViewColumn
        ' A file name already set skips the command line and the default.
        If Len(gszINIFile) = 0 Then
            ' Element 0 is the program's own path, so a first argument exists only when UBound is
            ' above 0.
            If UBound(szArgs) > 0 Then gszINIFile = szArgs(1) Else gszINIFile = Path.Combine(Application.StartupPath, "ExpSuite.ini")
        End If
        szErr = INISettings.ReadINI(gszINIFile)
        ' The error is only shown; loading goes on, and ReadExpValues then uses the defaults for
        ' every key that was not read.
        If Len(szErr) Then MsgBox(szErr, MsgBoxStyle.Critical, "Settings")
        ' Must run before ReadExpValues, which walks gconstExp and gvarExp as OnLoad defines them.
        ExpSuite.Events.OnLoad()
        INISettings.ReadExpValues()
        frmSettings.RunOnSet()
        AddHandler FWintern.ItemList.StatusChanged, AddressOf ItemList_StatusChanged
        ' Binding creates the grid's columns from the table, so the loop below must follow it.
        grdItems.DataSource = FWintern.ItemList.Table
        ' rows are not sorted, so a row of the grid is the item of the same index
        For Each col In grdItems.Columns
            col.SortMode = DataGridViewColumnSortMode.NotSortable
        Next
    End Sub

    Public Sub SetStatus(ByVal szText As String)
        lblStatus.Text = szText
    End Sub

    ' A value outside 0 to 100 leaves the bar as it is.
    Public Sub SetProgressbar(ByVal dPercent As Double)
        ' CInt rounds, so 99.6 shows 100, while -1 leaves the bar unchanged.
        If dPercent >= 0 And dPercent <= 100 Then pbStatus.Value = CInt(dPercent)
    End Sub

    Public Sub SetOutputStatus(ByVal lChannel As Integer, ByVal lStatus As Integer)
        ' Choose counts from 1, hence the + 1; STIMULATION_ON on the left reads "Left: on", and a
        ' status outside 0 to 3 makes Choose return Nothing, leaving just "Left: ".
        lblOutput(lChannel).Text = Choose(lChannel + 1, "Left: ", "Right: ") & Choose(lStatus + 1, "closed", "off", "on", "loaded")
    End Sub

    Public Sub SetResultList(ByVal szList As String)
        cmbResult.Items.Clear()
        ' Split of "" gives one empty entry, so index 0 always exists.
        cmbResult.Items.AddRange(Split(szList, ";"))
        cmbResult.SelectedIndex = 0
    End Sub

    Private Sub ItemList_StatusChanged(ByVal lRow As Integer, ByVal lStatus As clsItemList.Status)
        ' Every status change colors the row yellow, whatever lStatus is; lRow is taken as a grid
        ' row, which holds as long as rows are not sorted.
        grdItems.Rows(lRow).DefaultCellStyle.BackColor = Color.Yellow
    End Sub

    ' The selected row, the first when none.
    Private Function SelectedRow() As Integer
        SelectedRow = 0
        ' CurrentRow is Nothing when no cell is current, as in an empty grid.
        If grdItems.CurrentRow IsNot Nothing Then SelectedRow = grdItems.CurrentRow.Index
    End Function

    Private Sub cmdSettings_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSettings.Click
        Using frm As New frmSettings
            frm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub cmdCreateItemList_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCreateItemList.Click
        ExpSuite.Events.OnCreateItemList()
    End Sub

    Private Sub cmdConnect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdConnect.Click
        ExpSuite.Events.OnConnect()
        Output.Connect()
    End Sub

    Private Sub cmdDisconnect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDisconnect.Click
        ExpSuite.Events.OnDisconnect()
        Output.Disconnect()
    End Sub

    Private Sub cmdStimulateSelected_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdStimulateSelected.Click
        Dim lTO As Integer
        If NoItems() Then Exit Sub
        ' Resets a Cancel from an earlier run, which would otherwise make Proc.WaitHP return True
        ' at once.
        gblnCancel = False
        FWintern.ItemList.ItemIndex = SelectedRow()
        ' The selected row is both the current item and the index handed over; lTO is passed in as
        ' 0.
        ExpSuite.Events.OnStimulateSelected(FWintern.ItemList.ItemIndex, lTO, "", "")
    End Sub

    Private Sub cmdStimulateAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdStimulateAll.Click
        gblnCancel = False
        ExpSuite.Events.OnStimulateAll()
    End Sub

    Private Sub cmdCreateAllStimuli_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCreateAllStimuli.Click
        ExpSuite.Events.OnCreateAllStimuli()
    End Sub

    ' Runs the experiment on the subject's screen from the selected row on.
    Private Sub cmdStartExperiment_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdStartExperiment.Click
        ' The working area leaves out the taskbar; the whole of it is passed to OnExpShow.
        Dim rcArea As Rectangle = Screen.PrimaryScreen.WorkingArea
        Dim rectPos As Proc.RECT
        Dim szRet As String
        If NoItems() Then Exit Sub
        gblnCancel = False
        FWintern.ItemList.ItemIndex = SelectedRow()
        rectPos.Left = rcArea.Left
        rectPos.Top = rcArea.Top
        rectPos.Width = rcArea.Width
        rectPos.Height = rcArea.Height
        ' OnExpShow gets the type and the area before OnStartExperiment starts from the selected
        ' item.
        ExpSuite.Events.OnExpShow(glExpType, rectPos)
        szRet = ExpSuite.Events.OnStartExperiment(FWintern.ItemList.ItemIndex)
        If Len(szRet) Then MsgBox(szRet, MsgBoxStyle.Exclamation, "Start Experiment")
        ' Hidden after every run, whether it ended with an error text or not.
        frmExp.Hide()
    End Sub

    ' The experiment's handlers read the current item, so they are called only when there is one.
    Private Function NoItems() As Boolean
        NoItems = FWintern.ItemList.ItemCount = 0
        ' The status line tells the user why the button did nothing.
        If NoItems Then SetStatus("No items: create the item list first.")
    End Function

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        ' Only sets the flag; Proc.WaitHP ends its wait and returns True when it next checks it.
        gblnCancel = True
    End Sub

End Class
