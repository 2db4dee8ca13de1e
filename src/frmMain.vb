Option Strict Off
Option Explicit On

''' <summary>
''' The main window and the start: menu, item list and status.
''' </summary>
Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' The bar's four top-level menus are built in New; the Results menu's entries come later from
    ''' SetResultList.
    ''' </summary>
    Friend mnuMain As New MenuStrip
    ''' <summary>
    ''' Every WithEvents item's Click handler below queues its work through Job, except Exit and
    ''' Cancel, which act at once.
    ''' </summary>
    Friend WithEvents mnuSettings As New ToolStripMenuItem("&Settings...")
    Friend WithEvents mnuExit As New ToolStripMenuItem("E&xit")
    Friend WithEvents mnuCreateItemList As New ToolStripMenuItem("&Create Item List")
    Friend WithEvents mnuCreateAllStimuli As New ToolStripMenuItem("Create &All Stimuli")
    Friend WithEvents mnuStimulateSelected As New ToolStripMenuItem("&Stimulate Selected Item")
    Friend WithEvents mnuStimulateAll As New ToolStripMenuItem("Stimulate A&ll Items")
    Friend WithEvents mnuConnect As New ToolStripMenuItem("&Connect")
    Friend WithEvents mnuDisconnect As New ToolStripMenuItem("&Disconnect")
    Friend WithEvents mnuExpShow As New ToolStripMenuItem("Show &Experiment Screen")
    Friend WithEvents mnuStartExperiment As New ToolStripMenuItem("&Start Experiment")
    Friend WithEvents mnuCancel As New ToolStripMenuItem("C&ancel")
    ''' <summary>
    ''' This item is not WithEvents: it has no Click of its own, only the entries SetResultList
    ''' gives it.
    ''' </summary>
    Friend mnuResults As New ToolStripMenuItem("&Results")
    ''' <summary>
    ''' In virtual mode this grid stores no cell values: RefreshItemList sets its columns and row
    ''' count, and CellValueNeeded reads each visible cell from ItemList.
    ''' </summary>
    Friend dgvItemList As New DataGridView
    Friend lblStatus As New ToolStripStatusLabel
    Friend lblOutputL As New ToolStripStatusLabel
    Friend lblOutputR As New ToolStripStatusLabel
    ''' <summary>
    ''' The bar keeps its default range of 0 to 100, and SetProgressbar clamps every value to that
    ''' range.
    ''' </summary>
    Friend prgProgress As New ToolStripProgressBar

    ''' <summary>
    ''' The order matters: ExpSuite.Events.OnLoad runs before the settings are read. The file is
    ''' settings.ini beside the program unless a path is given as the first argument. A read error
    ''' is shown, but start-up still goes on to run the form's default instance.
    ''' </summary>
    <STAThread()> Public Shared Sub Main(ByVal args() As String)
        Application.EnableVisualStyles()
        ExpSuite.Events.OnLoad()
        Dim szFile As String = Path.Combine(Application.StartupPath, "settings.ini")
        If args.Length > 0 Then szFile = args(0)
        Dim szError As String = frmSettings.LoadSettings(szFile)
        ' Under Option Strict Off, a non-zero Len counts as True, so only a non-empty error text
        ' shows the box; an empty one starts silently.
        If Len(szError) Then MsgBox(szError, MsgBoxStyle.Critical, "Settings")
        Application.Run(frmMain)
    End Sub

    Public Sub New()
        Text = "ITD Experiments"
        Size = New Size(1000, 640)
        ' The menu is built with the ToolStripMenuItem(text, image, ParamArray items) constructor,
        ' so each top-level menu is given its entries in display order.
        mnuMain.Items.Add(New ToolStripMenuItem("&File", Nothing, mnuSettings, mnuExit))
        mnuMain.Items.Add(New ToolStripMenuItem("&Item List", Nothing, mnuCreateItemList, mnuCreateAllStimuli, mnuStimulateSelected, mnuStimulateAll))
        mnuMain.Items.Add(New ToolStripMenuItem("&Experiment", Nothing, mnuConnect, mnuDisconnect, mnuExpShow, mnuStartExperiment, mnuCancel))
        mnuMain.Items.Add(mnuResults)
        dgvItemList.Dock = DockStyle.Fill
        dgvItemList.VirtualMode = True
        dgvItemList.ReadOnly = True
        dgvItemList.AllowUserToAddRows = False
        dgvItemList.AllowUserToDeleteRows = False
        ' With full-row, single selection, CurrentRow is the one item that SelectedRow hands to
        ' the Stimulate and Start jobs.
        dgvItemList.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvItemList.MultiSelect = False
        ' The list may have changed since the grid was last refreshed (a job shows messages while it runs).
        AddHandler dgvItemList.CellValueNeeded, Sub(sender As Object, e As DataGridViewCellValueEventArgs)
                                                    ' The column index is passed straight to ItemList,
                                                    ' so grid column i must be list column i;
                                                    ' RefreshItemList keeps this. Rows beyond ItemCount
                                                    ' stay blank.
                                                    If e.RowIndex < ItemList.ItemCount Then e.Value = ItemList.Item(e.RowIndex, e.ColumnIndex)
                                                End Sub
        Dim stsMain As New StatusStrip
        ' Spring gives the status text all the leftover width, which pushes the two channel labels
        ' and the progress bar to the right edge.
        lblStatus.Spring = True
        lblStatus.TextAlign = ContentAlignment.MiddleLeft
        stsMain.Items.AddRange(New ToolStripItem() {lblStatus, lblOutputL, lblOutputR, prgProgress})
        ' The grid is added first so that docking lays it out last; the status strip and the menu
        ' take their edges, and the grid fills what is left.
        Controls.Add(dgvItemList)
        Controls.Add(mnuMain)
        Controls.Add(stsMain)
        MainMenuStrip = mnuMain
        ' Both channel labels start as "idle" (status 0) until a job reports otherwise.
        SetOutputStatus(0, 0)
        SetOutputStatus(1, 0)
    End Sub

    ' The grid shows the item list as it is now.
    Public Sub RefreshItemList()
        If dgvItemList.ColumnCount <> ItemList.ColCount Then
            dgvItemList.RowCount = 0
            dgvItemList.Columns.Clear()
            For i As Integer = 0 To ItemList.ColCount - 1
                dgvItemList.Columns.Add("col" & i, ItemList.ColName(i))
                ' Sorting is turned off because CellValueNeeded maps grid row i to item i; a
                ' sorted grid would show items under the wrong rows.
                dgvItemList.Columns(i).SortMode = DataGridViewColumnSortMode.NotSortable
            Next i
        End If
        For i As Integer = 0 To ItemList.ColCount - 1
            dgvItemList.Columns(i).HeaderText = ItemList.ColName(i)
        Next i
        ' While the list has no columns, the row count is left alone, so an empty list leaves an
        ' empty grid.
        If dgvItemList.ColumnCount > 0 Then dgvItemList.RowCount = ItemList.ItemCount
        dgvItemList.Invalidate()
    End Sub

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The grid is filled when the form first shows, which picks up any list that existed
        ' before Application.Run.
        RefreshItemList()
    End Sub

    Public Sub SetStatus(ByVal szText As String)
        lblStatus.Text = szText
        ' Each status message also refreshes the grid, so a job that reports progress shows the
        ' list as it is at that moment.
        RefreshItemList()
    End Sub

    Public Sub SetProgressbar(ByVal dPercent As Double)
        ' CInt rounds before the clamp: 99.6 becomes 100, 150 becomes 100 and -3 becomes 0. A
        ' value outside 0 to 100 would be refused by the bar.
        prgProgress.Value = Math.Max(0, Math.Min(100, CInt(dPercent)))
    End Sub

    ' lCh: 0 left, 1 right; lStatus: 0 idle, 1 creating, 3 loaded.
    Public Sub SetOutputStatus(ByVal lCh As Integer, ByVal lStatus As Integer)
        ' Any status other than 1 or 3, such as 2, shows "idle"; any channel other than 0 goes to
        ' the right-hand label.
        Dim szStatus As String = "idle"
        If lStatus = 1 Then szStatus = "creating"
        If lStatus = 3 Then szStatus = "loaded"
        If lCh = 0 Then lblOutputL.Text = "Left: " & szStatus Else lblOutputR.Text = "Right: " & szStatus
    End Sub

    ' The names, split by ";", become the Results menu; entry i calls Result.Execute(i).
    Public Sub SetResultList(ByVal szList As String)
        ' Each entry gets its own copy of the index in lIndex, because a lambda capturing the For
        ' variable would see only its last value. For example, "A;B" gives A calling Execute(0)
        ' and B calling Execute(1). An empty list still gives one blank entry, because Split
        ' returns one empty element.
        mnuResults.DropDownItems.Clear()
        Dim szNames() As String = Split(szList, ";")
        For i As Integer = 0 To UBound(szNames)
            Dim lIndex As Integer = i
            mnuResults.DropDownItems.Add(szNames(i), Nothing, Sub() Result.Execute(lIndex))
        Next i
    End Sub

    Private ReadOnly Property SelectedRow As Integer
        Get
            ' With no current row, the Stimulate and Start jobs fall back to the first item.
            If dgvItemList.CurrentRow Is Nothing Then Return 0
            Return dgvItemList.CurrentRow.Index
        End Get
    End Property

    ' Each job clears the cancel flag first and shows the item list after. It runs once the menu's
    ' Click handler has returned: Mono keeps the menu active until then, and the jobs wait in loops
    ' that take clicks on Cancel and on the subject's screen. Mono drops an error of a posted call, so
    ' the job hands it on as an error of the message loop, as a Click handler's would be.
    Private Sub Job(ByVal job As Action)
        BeginInvoke(Sub()
                        Try
                            ' The flag and the bar are reset before the work, so a Cancel from an
                            ' earlier run cannot stop this one.
                            gblnCancel = False
                            SetProgressbar(0)
                            job()
                            ' When the job throws, this refresh is skipped and the grid keeps its
                            ' old view until the next refresh.
                            RefreshItemList()
                        Catch ex As Exception
                            Application.OnThreadException(ex)
                        End Try
                    End Sub)
    End Sub

    Private Sub mnuSettings_Click(sender As Object, e As EventArgs) Handles mnuSettings.Click
        Job(Sub() frmSettings.ShowDialog(Me))
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        ' Closing this form ends Application.Run, and with it the program; this is why it is not
        ' queued as a job.
        Close()
    End Sub

    Private Sub mnuCreateItemList_Click(sender As Object, e As EventArgs) Handles mnuCreateItemList.Click
        Job(Sub()
                ' Only a zero result repeats the list glRepetition times and reports its size;
                ' with any other result the list and the status are left as the handler left them.
                ' For example, 2 items repeated twice give 4.
                If ExpSuite.Events.OnCreateItemList() = 0 Then
                    ItemList.Repeat(glRepetition)
                    SetStatus("Item list created: " & TStr(ItemList.ItemCount) & " items.")
                End If
            End Sub)
    End Sub

    Private Sub mnuCreateAllStimuli_Click(sender As Object, e As EventArgs) Handles mnuCreateAllStimuli.Click
        Job(AddressOf ExpSuite.Events.OnCreateAllStimuli)
    End Sub

    Private Sub mnuStimulateSelected_Click(sender As Object, e As EventArgs) Handles mnuStimulateSelected.Click
        Job(Sub()
                ' lTO, szLeft and szRight start at 0 and "" and are not read again here.
                Dim lRow As Integer = SelectedRow, lTO As Integer, szLeft As String = "", szRight As String = ""
                ExpSuite.Events.OnStimulateSelected(lRow, lTO, szLeft, szRight)
            End Sub)
    End Sub

    Private Sub mnuStimulateAll_Click(sender As Object, e As EventArgs) Handles mnuStimulateAll.Click
        Job(AddressOf ExpSuite.Events.OnStimulateAll)
    End Sub

    Private Sub mnuConnect_Click(sender As Object, e As EventArgs) Handles mnuConnect.Click
        Job(Sub()
                Dim szError As String = Output.Connect()
                ' When the connection fails, the error is shown and the lambda ends, so OnConnect
                ' and the status message are skipped.
                If Len(szError) Then MsgBox(szError, MsgBoxStyle.Critical, "Connect") : Exit Sub
                ExpSuite.Events.OnConnect()
                SetStatus("Connected.")
            End Sub)
    End Sub

    Private Sub mnuDisconnect_Click(sender As Object, e As EventArgs) Handles mnuDisconnect.Click
        Job(Sub()
                ' The disconnect runs in the reverse order of the connect: the handler runs while
                ' the output is still connected, and only then is the output closed.
                ExpSuite.Events.OnDisconnect()
                Output.Disconnect()
                SetStatus("Disconnected.")
            End Sub)
    End Sub

    Private Sub ShowExpScreen()
        ' The subject's screen is the last entry in Screen.AllScreens; with one monitor this is
        ' the main screen.
        Dim rcScreen As Rectangle = Screen.AllScreens(Screen.AllScreens.Length - 1).Bounds
        ' The bounds are copied as left, top, width and height, because Proc.RECT's fields here
        ' take a width and a height rather than a right and a bottom edge.
        Dim rectPos As Proc.RECT
        rectPos.Left = rcScreen.Left
        rectPos.Top = rcScreen.Top
        rectPos.Width = rcScreen.Width
        rectPos.Height = rcScreen.Height
        ExpSuite.Events.OnExpShow(glExpType, rectPos)
    End Sub

    Private Sub mnuExpShow_Click(sender As Object, e As EventArgs) Handles mnuExpShow.Click
        Job(AddressOf ShowExpScreen)
    End Sub

    Private Sub mnuStartExperiment_Click(sender As Object, e As EventArgs) Handles mnuStartExperiment.Click
        Job(Sub()
                ' The subject's screen is shown first if it is hidden, so Start also works without
                ' a separate Show step.
                If Not frmExp.Visible Then ShowExpScreen()
                Dim lRow As Integer = SelectedRow
                ' The item index is set before the handler runs, so the experiment starts at the
                ' selected row.
                ItemList.ItemIndex = lRow
                Dim szResult As String = ExpSuite.Events.OnStartExperiment(lRow)
                ' A non-empty result, such as "Experiment finished." or "Experiment Canceled",
                ' becomes the status; an empty one leaves the status unchanged.
                If Len(szResult) Then SetStatus(szResult)
            End Sub)
    End Sub

    Private Sub mnuCancel_Click(sender As Object, e As EventArgs) Handles mnuCancel.Click
        ' Cancel sets the flag directly, not through Job: Job first resets gblnCancel to False,
        ' and a queued Cancel would not reach a job that is already running.
        gblnCancel = True
    End Sub
End Class
