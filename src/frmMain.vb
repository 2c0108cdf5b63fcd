' frmMain: the main window. It shows the item list and runs the commands of the experiment.
Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Set by a Results menu entry just before OnSnapshot is called, so it holds the zero-based
    ''' position of that entry in the list given to SetResultList.
    ''' </summary>
    Public ResultIndex As Integer ' the entry of the Results menu chosen last

    Friend WithEvents grdItems As New DataGridView
    Friend WithEvents cboDataDir As New ComboBox
    Friend mnuMain As New MenuStrip
    Friend mnuExperiment As New ToolStripMenuItem("&Experiment")
    Friend mnuResults As New ToolStripMenuItem("&Results")
    Friend lblStatus As New ToolStripStatusLabel
    Friend prgProgress As New ToolStripProgressBar
    Friend lblOutput() As ToolStripStatusLabel = {New ToolStripStatusLabel("Left:"), New ToolStripStatusLabel("Right:")}
    ''' <summary>
    ''' Set while ShowItems rebuilds the grid, so selection changes caused by that rebuild are not
    ''' written back into ItemList.ItemIndex.
    ''' </summary>
    Private mblnShowing As Boolean ' True while the grid follows the item list

    Public Sub New()
        Dim mnuItems As New ToolStripMenuItem("&Items")
        Dim mnuStimulate As New ToolStripMenuItem("&Stimulate")
        Dim mnuDevice As New ToolStripMenuItem("&Device")
        Dim stsMain As New StatusStrip
        Dim pnlDataDir As New Panel
        Dim btnCancel As New Button With {.Text = "Cancel", .Dock = DockStyle.Right}

        Text = "ExpSuite"
        Size = New Size(1000, 600)
        mnuMain.Items.Add("S&ettings", Nothing, Sub(sender, e) frmSettings.Show())
        mnuMain.Items.AddRange(New ToolStripItem() {mnuItems, mnuStimulate, mnuExperiment, mnuDevice, mnuResults})
        AddCommand(mnuItems, "Create item list", Sub() OnCreateItemList())
        AddCommand(mnuItems, "Create all stimuli", AddressOf OnCreateAllStimuli)
        AddCommand(mnuStimulate, "Stimulate selected", AddressOf StimulateSelected)
        AddCommand(mnuStimulate, "Stimulate all", AddressOf OnStimulateAll)
        AddCommand(mnuDevice, "Connect", AddressOf OnConnect)
        AddCommand(mnuDevice, "Disconnect", AddressOf OnDisconnect)

        pnlDataDir.Dock = DockStyle.Top
        pnlDataDir.Height = 28
        cboDataDir.Dock = DockStyle.Fill
        pnlDataDir.Controls.Add(cboDataDir)
        pnlDataDir.Controls.Add(btnCancel)
        ' Commands run on the UI thread, so this click is handled only while a running command
        ' lets messages through, for example inside WaitHP.
        AddHandler btnCancel.Click, Sub(sender, e) gblnCancel = True
        pnlDataDir.Controls.Add(New Label With {.Text = "Data directory:", .Dock = DockStyle.Left, .TextAlign = ContentAlignment.MiddleLeft})

        grdItems.Dock = DockStyle.Fill
        ' In virtual mode the grid stores no values; each cell is fetched from ItemList through
        ' CellValueNeeded.
        grdItems.VirtualMode = True
        grdItems.ReadOnly = True
        grdItems.AllowUserToAddRows = False
        grdItems.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grdItems.MultiSelect = False
        grdItems.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        lblStatus.Spring = True
        lblStatus.TextAlign = ContentAlignment.MiddleLeft
        stsMain.Items.AddRange(New ToolStripItem() {lblStatus, prgProgress, lblOutput(0), lblOutput(1)})

        Controls.Add(grdItems)
        Controls.Add(pnlDataDir)
        Controls.Add(mnuMain)
        Controls.Add(stsMain)
        MainMenuStrip = mnuMain
        ' Every change to the item list, its status or its current item redraws the grid.
        AddHandler ItemList.Changed, AddressOf ShowItems
    End Sub

    ' Adds a menu entry; the command clears gblnCancel when it starts, once the menu has closed.
    Private Sub AddCommand(ByVal mnuParent As ToolStripMenuItem, ByVal szText As String, ByVal cmd As Action)
        ' BeginInvoke posts the command, so it runs after the click handler has returned and the
        ' menu has closed. gblnCancel is cleared first, so a Cancel pressed during an earlier
        ' command does not stop this one.
        mnuParent.DropDownItems.Add(szText, Nothing, Sub(sender, e) BeginInvoke(New MethodInvoker(Sub()
                                                                                                      gblnCancel = False
                                                                                                      cmd()
                                                                                                  End Sub)))
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim lType As Integer

        ' One Experiment entry per experiment type. The array is declared with an upper bound of
        ' 0, so at least one entry is always added.
        For lType = 0 To UBound(gszExpTypeNames)
            ' A copy is made on each pass. Lambdas that captured lType itself would all see its
            ' value after the loop ends.
            Dim lThisType As Integer = lType
            AddCommand(mnuExperiment, gszExpTypeNames(lType), Sub() ShowExperiment(lThisType))
        Next lType
        AddCommand(mnuExperiment, "Start experiment", AddressOf StartExperiment)
        cboDataDir.Items.AddRange(DataDirectory.Dirs.ToArray())
        ' Assigning the text raises TextChanged, which writes the same path back into
        ' DataDirectory.Path.
        cboDataDir.Text = DataDirectory.Path
        ' Item list changes made during StartUp, before this form existed, are shown here.
        ShowItems()
    End Sub

    Private Sub ShowExperiment(ByVal lType As Integer)
        Dim rectPos As RECT

        ' The chosen type is kept in the settings, and the experiment screen gets the whole
        ' working area of the primary screen.
        INISettings.glExpType = lType
        With Screen.PrimaryScreen.WorkingArea
            rectPos.Left = .Left
            rectPos.Top = .Top
            rectPos.Width = .Width
            rectPos.Height = .Height
        End With
        OnExpShow(lType, rectPos)
    End Sub

    Private Sub StartExperiment()
        ' The experiment starts from the current item; a non-empty message is shown to the user.
        Dim szMsg As String = OnStartExperiment(ItemList.ItemIndex)
        If Len(szMsg) Then MsgBox(szMsg, MsgBoxStyle.Information, "Start Experiment")
    End Sub

    Private Sub StimulateSelected()
        Dim lTO As Integer
        Dim szLeft As String = ""
        Dim szRight As String = ""
        ' The values these locals hold after the call are not used here.
        OnStimulateSelected(ItemList.ItemIndex, lTO, szLeft, szRight)
    End Sub

    Private Sub cboDataDir_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboDataDir.TextChanged
        ' Updated on every keystroke, so stimulus file names and the deletion of old .stm files in
        ' OnSet use whatever text is in the box.
        DataDirectory.Path = cboDataDir.Text
    End Sub

    ' Shows the item list: "name [unit]" headers, the status of each item and the current item.
    Private Sub ShowItems()
        Dim lCol As Integer

        mblnShowing = True
        ' The grid has one extra column for the status. For example, 9 item columns give 10 grid
        ' columns. Headers are rebuilt only when that count changes.
        If grdItems.ColumnCount <> ItemList.ColCount + 1 Then
            grdItems.Columns.Clear()
            For lCol = 0 To ItemList.ColCount - 1
                grdItems.Columns.Add("Col" & lCol, ItemList.ColCaption(lCol))
            Next lCol
            grdItems.Columns.Add("Status", "Status")
        End If
        grdItems.RowCount = ItemList.ItemCount
        ' The guard covers an empty list, where Clear leaves ItemIndex at 0 with no rows.
        If ItemList.ItemIndex < ItemList.ItemCount Then grdItems.CurrentCell = grdItems.Rows(ItemList.ItemIndex).Cells(0)
        ' Forces the visible cells to be fetched again, so status changes show up even when the
        ' row count stays the same.
        grdItems.Invalidate()
        mblnShowing = False
    End Sub

    Private Sub grdItems_CellValueNeeded(ByVal sender As Object, ByVal e As DataGridViewCellValueEventArgs) Handles grdItems.CellValueNeeded
        If e.RowIndex >= ItemList.ItemCount Then Exit Sub
        ' Indices past the item columns belong to the Status column.
        If e.ColumnIndex < ItemList.ColCount Then
            e.Value = ItemList.Cell(e.RowIndex, e.ColumnIndex)
        Else
            e.Value = ItemList.ItemStatus(e.RowIndex, "").ToString()
        End If
    End Sub

    Private Sub grdItems_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles grdItems.SelectionChanged
        ' Selecting a row makes that item current, which raises Changed and redraws the grid.
        If Not mblnShowing And Not IsNothing(grdItems.CurrentRow) Then ItemList.ItemIndex = grdItems.CurrentRow.Index
    End Sub

    Public Sub SetStatus(ByVal szStatus As String)
        lblStatus.Text = szStatus
    End Sub

    Public Sub SetProgressbar(ByVal sngPercent As Single)
        ' CInt rounds half to even, so 42.5 becomes 42 and 43.5 becomes 44.
        prgProgress.Value = CInt(sngPercent)
    End Sub

    ' lChannel: 0 left, 1 right; lStatus 3: a stimulus is loaded
    Public Sub SetOutputStatus(ByVal lChannel As Integer, ByVal lStatus As Integer)
        ' For example, channel 1 with status 3 shows "Right: stimulus loaded", and status 2 shows
        ' "Right: 2".
        lblOutput(lChannel).Text = IIf(lChannel = 0, "Left: ", "Right: ") & IIf(lStatus = 3, "stimulus loaded", TStr(lStatus))
    End Sub

    ' One Results menu entry for each entry of szList, separated by semicolons
    Public Sub SetResultList(ByVal szList As String)
        Dim lIndex As Integer
        ' For example, "A;B" gives two entries, with indices 0 and 1.
        Dim szEntries() As String = Split(szList, ";")

        mnuResults.DropDownItems.Clear()
        For lIndex = 0 To UBound(szEntries)
            ' Each entry captures its own copy of the index, not the loop variable.
            Dim lThisIndex As Integer = lIndex
            AddCommand(mnuResults, szEntries(lIndex), Sub()
                                                          ResultIndex = lThisIndex
                                                          OnSnapshot()
                                                      End Sub)
        Next lIndex
    End Sub

End Class
