Option Explicit On

''' <summary>
''' The main window: the item list, the experiment type, the commands that call the Events handlers,
''' the result views, and the state of the stimulation device.
''' </summary>
Public Class frmMain
    Inherits Form

    Friend dgvItems As New DataGridView
    Friend cboExpType As New ToolStripComboBox
    Friend mnuResults As New ToolStripMenuItem("Results")
    Friend lblStatus As New ToolStripStatusLabel With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft}
    Friend prgProgress As New ToolStripProgressBar
    ''' <summary>
    ''' Index 0 is the left output and 1 the right, matching the lOutput argument of
    ''' SetOutputStatus.
    ''' </summary>
    Private lblOutput() As ToolStripStatusLabel = {New ToolStripStatusLabel("Left"), New ToolStripStatusLabel("Right")}
    Private lblDevice As New ToolStripStatusLabel("Disconnected")

    Public Sub New()
        Text = "ExpSuite - Loudness Balancing"
        Icon = My.Resources.Icon
        Size = New Size(1000, 600)
        dgvItems.Dock = DockStyle.Fill
        Dim mnuMain As New MenuStrip
        Dim mnuExp As New ToolStripMenuItem("Experiment")
        mnuExp.DropDownItems.Add("Settings...", Nothing, Sub() frmSettings.ShowDialog(Me))
        ' Each command runs through Command, which clears gblnCancel before the handler starts.
        mnuExp.DropDownItems.Add("Create Item List", Nothing, Sub() Command(AddressOf ExpSuite.Events.OnCreateItemList))
        mnuExp.DropDownItems.Add("Create All Stimuli", Nothing, Sub() Command(AddressOf ExpSuite.Events.OnCreateAllStimuli))
        mnuExp.DropDownItems.Add("Stimulate Selected", Nothing, Sub() Command(AddressOf StimulateSelected))
        mnuExp.DropDownItems.Add("Stimulate All", Nothing, Sub() Command(AddressOf ExpSuite.Events.OnStimulateAll))
        mnuExp.DropDownItems.Add("Start Experiment", Nothing, Sub() Command(AddressOf StartExperiment))
        Dim mnuDevice As New ToolStripMenuItem("Device")
        mnuDevice.DropDownItems.Add("Connect", Nothing, Sub() Command(AddressOf Connect))
        mnuDevice.DropDownItems.Add("Disconnect", Nothing, Sub() Command(AddressOf Disconnect))
        cboExpType.DropDownStyle = ComboBoxStyle.DropDownList
        cboExpType.Width = 260
        ' glExpType follows the combo box index, which is also the index into the gszExp* arrays.
        AddHandler cboExpType.SelectedIndexChanged, Sub() glExpType = cboExpType.SelectedIndex
        ' Cancel bypasses Command and only raises gblnCancel. WaitHP returns True the next time it
        ' checks the flag, so it takes effect at the next wait.
        mnuMain.Items.AddRange(New ToolStripItem() {mnuExp, mnuDevice, mnuResults, New ToolStripMenuItem("Cancel", Nothing, Sub() gblnCancel = True), cboExpType})
        Dim stsMain As New StatusStrip
        stsMain.Items.AddRange(New ToolStripItem() {lblStatus, prgProgress, lblOutput(0), lblOutput(1), lblDevice})
        Controls.AddRange(New Control() {dgvItems, mnuMain, stsMain})
        MainMenuStrip = mnuMain
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' The item list is created first, so ItemList is already set when Events.OnLoad and the
        ' later steps run.
        ItemList = New clsItemList(dgvItems)
        ExpSuite.Events.OnLoad()
        cboExpType.Items.AddRange(gszExpTypeNames)
        ' OnLoad must have filled gszExpTypeNames and set glExpType to a valid index, because an
        ' index outside the list throws. Setting it also fires SelectedIndexChanged, which writes
        ' the same value back.
        cboExpType.SelectedIndex = glExpType
        ' Puts the defaults in force and runs frmSettings.Apply. This needs gconstExp and gvarExp
        ' to be set, because UBound of Nothing throws.
        frmSettings.ApplyDefaults()
        SetOutputStatus(0, 0)
        SetOutputStatus(1, 0)
        lblDevice.Image = My.Resources.disconnected
    End Sub

    ''' <summary>Starts a command: a new command clears the cancel flag.</summary>
    Private Sub Command(ByVal cmd As Action)
        gblnCancel = False
        cmd()
    End Sub

    Private Function SelectedRow() As Integer
        ' CurrentCell is Nothing when the grid is empty or nothing is selected; the resulting -1
        ' makes the commands exit.
        If dgvItems.CurrentCell Is Nothing Then Return -1
        Return dgvItems.CurrentCell.RowIndex
    End Function

    Private Sub StimulateSelected()
        Dim lRow As Integer = SelectedRow()
        Dim lTO As Integer
        Dim szLeft As String = "", szRight As String = ""
        If lRow < 0 Then Exit Sub
        Dim szError As String = ExpSuite.Events.OnStimulateSelected(lRow, lTO, szLeft, szRight)
        ' Len is converted to a Boolean here, so any non-empty message counts as an error.
        If Len(szError) Then
            MsgBox(szError, MsgBoxStyle.Critical, "Stimulate Selected")
        ElseIf Len(szLeft) Then
            ' Columns are looked up by name, ignoring case; ColIndex throws ArgumentException if
            ' the list has no such column.
            ItemList(lRow, "FILE LEFT") = szLeft
            ItemList(lRow, "FILE RIGHT") = szRight
        End If
    End Sub

    Private Sub StartExperiment()
        Dim lRow As Integer = SelectedRow()
        If lRow < 0 Then Exit Sub
        ' The experiment starts from the selected row.
        ItemList.ItemIndex = lRow
        ' The subject's screen is the last monitor in Screen.AllScreens, which is the only one on
        ' a single-monitor system. WorkingArea leaves out the taskbar.
        Dim rcScreen As Rectangle = Screen.AllScreens(UBound(Screen.AllScreens)).WorkingArea
        Dim rectPos As New RECT With {.Left = rcScreen.Left, .Top = rcScreen.Top, .Width = rcScreen.Width, .Height = rcScreen.Height}
        ' OnExpShow runs before OnStartExperiment.
        ExpSuite.Events.OnExpShow(glExpType, rectPos)
        Dim szResult As String = ExpSuite.Events.OnStartExperiment(lRow)
        If Len(szResult) Then MsgBox(szResult, MsgBoxStyle.Exclamation, "Start Experiment")
    End Sub

    Private Sub Connect()
        ' Both flags are cleared so that only the outputs OnConnect asks for get connected.
        gblnConnectLeft = False
        gblnConnectRight = False
        ExpSuite.Events.OnConnect()
        ' In a single-line If, every statement after the colon belongs to Then, so the status
        ' changes only when that side is connected.
        If gblnConnectLeft Then gStimDevice.Connect(0) : SetOutputStatus(0, 1)
        If gblnConnectRight Then gStimDevice.Connect(1) : SetOutputStatus(1, 1)
        lblDevice.Image = My.Resources.connected
        lblDevice.Text = "Connected"
    End Sub

    Private Sub Disconnect()
        gStimDevice.Disconnect(0)
        gStimDevice.Disconnect(1)
        ExpSuite.Events.OnDisconnect()
        SetOutputStatus(0, 0)
        SetOutputStatus(1, 0)
        lblDevice.Image = My.Resources.disconnected
        lblDevice.Text = "Disconnected"
    End Sub

    ''' <summary>One entry in the Results menu per view; choosing one calls Result.Execute(its index).</summary>
    Public Sub SetResultList(ByVal szList As String)
        mnuResults.DropDownItems.Clear()
        For Each szView As String In Split(szList, ";")
            ' The item count before Add is the index the new item gets. For "A;B", choosing A
            ' calls Result.Execute(0) and B calls Execute(1). An empty szList still yields one
            ' blank item, because Split returns one empty entry.
            Dim lIndex As Integer = mnuResults.DropDownItems.Count
            mnuResults.DropDownItems.Add(szView, Nothing, Sub() Result.Execute(lIndex))
        Next
    End Sub

    Public Sub SetStatus(ByVal szText As String)
        lblStatus.Text = szText
    End Sub

    Public Sub SetProgressbar(ByVal dPercent As Double)
        ' Clamped to 0..100 because the progress bar rejects values outside its range.
        prgProgress.Value = CInt(Math.Max(0, Math.Min(100, dPercent)))
    End Sub

    ''' <summary>lOutput: 0 left, 1 right; lStatus: 0 not connected, 1 connected, 3 stimulus loaded.</summary>
    Public Sub SetOutputStatus(ByVal lOutput As Integer, ByVal lStatus As Integer)
        ' Status values other than 0, 1 and 3 leave the current image unchanged.
        Select Case lStatus
            Case 0
                lblOutput(lOutput).Image = My.Resources.network_offline
            Case 1
                lblOutput(lOutput).Image = My.Resources.network_idle
            Case 3
                lblOutput(lOutput).Image = My.Resources.network_transmit_receive
        End Select
    End Sub

End Class
