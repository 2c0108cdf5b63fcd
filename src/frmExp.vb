' frmExp: the subject's screen. It shows the request, the row of response positions, the cue while
' a stimulus plays and the Start, Stop and Next buttons, and takes the subject's answers.
Public Class frmExp
    Inherits Form

    Public Enum EXPFLAGS
        efDefault = 0
    End Enum

    ' Answers that are not responses; -1 means no answer yet.
    Public Enum RESPONSE
        ccResponse_RUNSTART = -2
        ccResponse_RUNSTOP = -3
        ccResponse_RUNCONT = -4
    End Enum

    Friend lblRequest As New Label
    Friend lblCue As New Label
    Friend tblResponses As New TableLayoutPanel
    Friend WithEvents btnStart As New Button
    Friend WithEvents btnStop As New Button
    Friend WithEvents btnNext As New Button
    Friend prgExp As New ProgressBar
    Friend lblProgress As New Label
    Private mlAFC As Integer
    Private mszVisuCaption As String = ""
    Private mlKeys() As Integer
    Private mlKeyStart As Integer
    Private mlKeyNext As Integer
    Private mlResponse As Integer = -1 ' the pending answer
    Friend mblnAcceptRun As Boolean ' Start, Stop and Next are taken
    Friend mblnAcceptResponse As Boolean ' the response keys and buttons are taken

    Public Sub New()
        Dim pnlButtons As New FlowLayoutPanel

        Text = "Experiment"
        KeyPreview = True
        lblRequest.Dock = DockStyle.Top
        lblRequest.Height = 80
        lblRequest.Font = New Font(FontFamily.GenericSansSerif, 18)
        lblRequest.TextAlign = ContentAlignment.MiddleCenter
        lblCue.Dock = DockStyle.Fill
        lblCue.Font = New Font(FontFamily.GenericSansSerif, 72)
        lblCue.TextAlign = ContentAlignment.MiddleCenter
        tblResponses.Dock = DockStyle.Bottom
        tblResponses.Height = 80
        tblResponses.RowCount = 2
        pnlButtons.Dock = DockStyle.Bottom
        pnlButtons.Height = 50
        btnStart.Text = "Start"
        btnStop.Text = "Stop"
        btnStart.BackColor = Color.LightGreen
        btnStart.Visible = False
        btnStop.Visible = False
        btnNext.Visible = False
        btnStop.BackColor = Color.LightGreen
        prgExp.Width = 200
        lblProgress.AutoSize = True
        pnlButtons.Controls.AddRange(New Control() {btnStart, btnStop, btnNext, prgExp, lblProgress})
        Controls.AddRange(New Control() {lblCue, tblResponses, pnlButtons, lblRequest})
    End Sub

    ' Returns "" or why the screen cannot be set up.
    Public Function Init(ByVal lMode As Integer, ByVal lAFC As Integer, ByVal lIFC As Integer, ByVal lFlags As EXPFLAGS) As String
        If lAFC < 1 Then Return "At least one response is needed."
        mlAFC = lAFC
        mlKeys = New Integer(lAFC - 1) {}
        tblResponses.Controls.Clear()
        tblResponses.ColumnStyles.Clear()
        tblResponses.ColumnCount = lAFC
        Do While tblResponses.ColumnStyles.Count < lAFC
            tblResponses.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100 / lAFC))
        Loop
        Init = ""
    End Function

    ' The captions of the response positions, shown as one row. The key captions and images are
    ' not used by this screen.
    Public Sub SetResponseNames(ByVal szNames() As String, ByVal szKeyNames() As String, ByVal imgNames As Object, ByVal imgPressed As Object)
        Dim lIndex As Integer

        For lIndex = 0 To Math.Min(UBound(szNames), mlAFC - 1)
            tblResponses.Controls.Add(New Label With {.Text = szNames(lIndex), .Dock = DockStyle.Fill, .BorderStyle = BorderStyle.FixedSingle, .TextAlign = ContentAlignment.MiddleCenter}, lIndex, 0)
        Next lIndex
    End Sub

    ' A button for the response i under the position lPos(i); none for -1
    Public Sub SetResponseButtons(ByVal lPos() As Integer, ByVal lFlags As Integer, ByVal lStyle As Integer)
        Dim lIndex As Integer

        For lIndex = 0 To UBound(lPos)
            If lPos(lIndex) >= 0 Then
                Dim btnResponse As New Button With {.Text = TStr(lIndex), .Tag = lIndex, .Dock = DockStyle.Fill}
                AddHandler btnResponse.Click, Sub(sender, e) If mblnAcceptResponse Then mlResponse = sender.Tag
                tblResponses.Controls.Add(btnResponse, lPos(lIndex), 1)
            End If
        Next lIndex
    End Sub

    ' The key code of each response (0: none), the start key and the next key
    Public Sub SetResponseKeys(ByVal lKeys() As Integer, ByVal lKeyStart As Integer, ByVal lKeyNext As Integer)
        mlKeys = lKeys
        mlKeyStart = lKeyStart
        mlKeyNext = lKeyNext
    End Sub

    Friend Sub frmExp_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If mblnAcceptResponse And e.KeyValue <> 0 And Array.IndexOf(mlKeys, e.KeyValue) >= 0 Then
            mlResponse = Array.IndexOf(mlKeys, e.KeyValue)
        ElseIf mblnAcceptRun And e.KeyValue = mlKeyStart And btnStart.Visible Then
            mlResponse = RESPONSE.ccResponse_RUNSTART
        ElseIf mblnAcceptRun And e.KeyValue = mlKeyNext And btnNext.Visible Then
            mlResponse = RESPONSE.ccResponse_RUNCONT
        End If
    End Sub

    Private Sub btnStart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStart.Click
        If mblnAcceptRun Then mlResponse = RESPONSE.ccResponse_RUNSTART
    End Sub

    Private Sub btnStop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStop.Click
        If mblnAcceptRun Then mlResponse = RESPONSE.ccResponse_RUNSTOP
    End Sub

    Private Sub btnNext_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNext.Click
        If mblnAcceptRun Then mlResponse = RESPONSE.ccResponse_RUNCONT
    End Sub

    ' The cue shown while a stimulus plays
    Public Sub SetVisuCaption(ByVal szCaption() As String)
        mszVisuCaption = Join(szCaption, " ")
    End Sub

    Public Sub SetRequestText(ByVal szText As String, ByVal colText As Color)
        lblRequest.Text = szText
        lblRequest.ForeColor = IIf(colText.IsEmpty, ForeColor, colText)
    End Sub

    Public Sub SetSize(ByVal lLeft As Integer, ByVal lWidth As Integer, ByVal lTop As Integer, ByVal lHeight As Integer)
        Bounds = New Rectangle(lLeft, lTop, lWidth, lHeight)
    End Sub

    Public Sub SetProgress(ByVal lValue As Integer, ByVal szText As String)
        prgExp.Value = lValue
        lblProgress.Text = szText
    End Sub

    Public Sub ShowBlankScreen(ByVal blnOnTop As Boolean)
        TopMost = blnOnTop
        lblCue.Text = ""
        btnStart.Visible = False
        btnStop.Visible = False
        btnNext.Visible = False
        Show()
    End Sub

    Public Sub ShowStartScreen()
        btnStart.Visible = True
        btnStart.Enabled = True
        btnStop.Visible = True
    End Sub

    ' Shows the cue and enables or disables the button lButton.
    Public Sub ShowStimScreen(ByVal lButton As RESPONSE, ByVal blnEnabled As Boolean)
        lblCue.Text = mszVisuCaption
        Select Case lButton
            Case RESPONSE.ccResponse_RUNSTART : btnStart.Enabled = blnEnabled
            Case RESPONSE.ccResponse_RUNSTOP : btnStop.Enabled = blnEnabled
            Case RESPONSE.ccResponse_RUNCONT : btnNext.Enabled = blnEnabled
        End Select
    End Sub

    Public Sub ShowNextScreen(ByVal szText As String, ByVal colButton As Color)
        lblCue.Text = ""
        btnStart.Visible = False
        btnNext.Text = szText
        If Not colButton.IsEmpty Then btnNext.BackColor = colButton
        btnNext.Visible = True
    End Sub

    ' False takes Start, Stop and Next only; True also the responses.
    Public Sub EnableResponse(ByVal blnResponses As Boolean)
        mlResponse = -1
        mblnAcceptRun = True
        mblnAcceptResponse = blnResponses
    End Sub

    Public Sub DisableResponse()
        mblnAcceptRun = False
        mblnAcceptResponse = False
    End Sub

    ' The pending answer, if any, once
    Public Sub GetResponse(ByRef lResponse As Integer)
        If mlResponse = -1 Then Exit Sub
        lResponse = mlResponse
        mlResponse = -1
    End Sub

End Class
