Option Explicit On

' The subject's screen: the request text, the interval marks, the response buttons with the
' yellow Start button, the feedback and the progress.
Public Class frmExp
    Inherits Form

    Friend lblRequest As New Label With {.Dock = DockStyle.Top, .Height = 90, .TextAlign = ContentAlignment.MiddleCenter}
    Friend pnlMarks As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 130}
    Friend pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 130}
    Friend lblNext As New Label With {.Dock = DockStyle.Top, .Height = 90, .TextAlign = ContentAlignment.MiddleCenter}
    Friend pbProgress As New ProgressBar With {.Dock = DockStyle.Bottom}
    Friend WithEvents cmdStart As New Button With {.Text = "Start", .BackColor = Color.Yellow, .Size = New Size(200, 110)}
    Friend lblMarks() As Label
    Friend cmdResponse() As Button
    Private lButtons() As Integer ' button numbers of a response box, which these machines lack
    Private lKeys() As Integer
    Private lStartKey As Integer
    Private lNextKey As Integer
    Private blnResponse As Boolean ' keys and buttons give responses
    Private lResponse As Integer = -1 ' the response given since, -1 for none

    Public Sub New()
        Text = "Experiment"
        Font = New Font(FontFamily.GenericSansSerif, 20)
        StartPosition = FormStartPosition.Manual
        ' Lets the form see keys first, so response keys work even while a button has the focus.
        KeyPreview = True
        ' Docking runs from the last control added to the first, so from the top down the screen
        ' shows lblRequest, pnlMarks, pnlButtons and lblNext, with the bar at the bottom;
        ' reordering this array reorders the screen.
        Controls.AddRange(New Control() {lblNext, pnlButtons, pnlMarks, lblRequest, pbProgress})
    End Sub

    ' Lays out lAFC response buttons and lIFC interval marks.
    Public Function Init(ByVal lMode As Integer, ByVal lAFC As Integer, ByVal lIFC As Integer, ByVal lFlags As Integer) As String
        Dim i As Integer
        ReDim lblMarks(lIFC - 1)
        ReDim cmdResponse(lAFC - 1)
        For i = 0 To lIFC - 1
            ' Marks are lettered from "A", so three intervals show A, B and C.
            lblMarks(i) = New Label With {.Text = Chr(65 + i), .Size = New Size(120, 110), .TextAlign = ContentAlignment.MiddleCenter, .BorderStyle = BorderStyle.FixedSingle}
        Next
        For i = 0 To lAFC - 1
            ' Tag holds the button's index, which cmdResponse_Click turns into a key code.
            cmdResponse(i) = New Button With {.Size = New Size(200, 110), .Tag = i}
            AddHandler cmdResponse(i).Click, AddressOf cmdResponse_Click
        Next
        pnlMarks.Controls.Clear()
        pnlMarks.Controls.AddRange(lblMarks)
        pnlButtons.Controls.Clear()
        pnlButtons.Controls.AddRange(cmdResponse)
        pnlButtons.Controls.Add(cmdStart)
        Init = ""
    End Function

    Public Sub SetResponseNames(ByVal szNames() As String)
        Dim i As Integer
        ' The smaller upper bound is used, so surplus names or surplus buttons are left as they
        ' are.
        For i = 0 To System.Math.Min(UBound(szNames), UBound(cmdResponse))
            cmdResponse(i).Text = szNames(i)
        Next
    End Sub

    Public Sub SetResponseButtons(ByVal lValues() As Integer, ByVal lStart As Integer, ByVal lNext As Integer)
        lButtons = lValues
    End Sub

    ' Key lKeys(i) gives response i, lStartKeyCode 256, lNextKeyCode 257, Escape 258.
    Public Sub SetResponseKeys(ByVal lKeyCodes() As Integer, ByVal lStartKeyCode As Integer, ByVal lNextKeyCode As Integer)
        lKeys = lKeyCodes
        lStartKey = lStartKeyCode
        lNextKey = lNextKeyCode
    End Sub

    Public Sub SetRequestText(ByVal szText As String, ByVal clr As Color)
        lblRequest.Text = szText
        lblRequest.ForeColor = clr
    End Sub

    Public Sub SetSize(ByVal lLeft As Integer, ByVal lWidth As Integer, ByVal lTop As Integer, ByVal lHeight As Integer)
        SetBounds(lLeft, lTop, lWidth, lHeight)
    End Sub

    Public Sub SetProgress(ByVal lPercent As Integer)
        ' The value must lie in the bar's range, 0 to 100 by default, or the ProgressBar throws.
        pbProgress.Value = lPercent
    End Sub

    Public Sub ShowBlankScreen(ByVal blnOnTop As Boolean)
        TopMost = blnOnTop
        ' ShowStimScreen(256) keeps lblNext, so it is cleared here to give a blank screen.
        lblNext.Text = ""
        ShowStimScreen(256)
        Show()
        Activate()
    End Sub

    Public Sub ShowStartScreen()
        ShowNextScreen("Starten Sie den Test mit dem gelben Knopf", Color.Black)
    End Sub

    ' Marks interval lInterval; 256 marks none.
    Public Sub ShowStimScreen(ByVal lInterval As Integer)
        Dim i As Integer
        ' 256 clears all marks but leaves a next-screen text standing; any other value clears it,
        ' and a value such as 1 turns mark B yellow and the rest back to the form's color.
        If lInterval <> 256 Then lblNext.Text = ""
        For i = 0 To UBound(lblMarks)
            If i = lInterval Then lblMarks(i).BackColor = Color.Yellow Else lblMarks(i).BackColor = BackColor
        Next
    End Sub

    Public Sub ShowNextScreen(ByVal szText As String, ByVal clr As Color)
        lblNext.Text = szText
        lblNext.ForeColor = clr
    End Sub

    Public Sub EnableResponse(ByVal blnFlag As Boolean)
        ' Dropping the stored response means an answer from before, not yet fetched, is not
        ' reported for the new trial.
        lResponse = -1
        blnResponse = True
    End Sub

    Public Sub DisableResponse()
        ' lResponse is kept, so a response given before this call can still be fetched.
        blnResponse = False
    End Sub

    ' Hands over the response given since, else leaves lRet as it is.
    Public Sub GetResponse(ByRef lRet As Integer)
        ' Callers poll this; lRet keeps its value when nothing came, and a fetched response is
        ' handed over only once.
        If lResponse = -1 Then Exit Sub
        lRet = lResponse
        lResponse = -1
    End Sub

    Private Sub frmExp_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        OnKey(e.KeyValue)
    End Sub

    ' Response button j counts as the numeric keypad's key j + 1.
    Private Sub cmdResponse_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Button 1 becomes NumPad2, so it gives a response only when lKeys contains that key code,
        ' and then the index of that key.
        OnKey(Keys.NumPad1 + sender.Tag)
    End Sub

    Private Sub cmdStart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdStart.Click
        ' Unlike OnKey, this sets 256 without comparing with lStartKey.
        If blnResponse Then lResponse = 256
    End Sub

    Private Sub OnKey(ByVal lKey As Integer)
        If Not blnResponse Then Exit Sub
        ' Escape is checked first, then the start and the next key, so each wins over the same
        ' code in lKeys; a key listed twice in lKeys gives its first index, and a new key
        ' overwrites a response not yet fetched.
        If lKey = Keys.Escape Then
            lResponse = 258
        ElseIf lKey = lStartKey Then
            lResponse = 256
        ElseIf lKey = lNextKey Then
            lResponse = 257
        ElseIf Array.IndexOf(lKeys, lKey) >= 0 Then
            lResponse = Array.IndexOf(lKeys, lKey)
        End If
    End Sub

End Class
