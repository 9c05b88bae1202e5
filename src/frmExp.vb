Option Explicit On

''' <summary>Position and size of the subject's screen.</summary>
Public Structure RECT
    ''' <summary>
    ''' Filled in frmMain.StartExperiment from the working area of the last screen in
    ''' Screen.AllScreens, then passed to Events.OnExpShow.
    ''' </summary>
    Dim Left As Integer
    Dim Top As Integer
    Dim Width As Integer
    Dim Height As Integer
End Structure

''' <summary>
''' The subject's screen: interval boxes, response buttons and keys, request text and progress.
''' Responses: i for response i, 256 start, 257 next, 258 escape or closing the screen.
''' </summary>
Public Class frmExp
    Inherits Form

    Public Enum EXPFLAGS
        efNone = 0
    End Enum

    Private lblRequest As New Label
    Private pnlIntervals As New FlowLayoutPanel
    Private pnlButtons As New FlowLayoutPanel
    Private btnStart As New Button
    Private prgProgress As New ProgressBar
    Private lblProgress As New Label
    ''' <summary>
    ''' Rebuilt by each Init call: mBoxes holds one label per interval and mButtons one button per
    ''' response, so index i of mButtons is response i.
    ''' </summary>
    Private mBoxes() As Label
    Private mButtons() As Button
    ''' <summary>
    ''' Starts as an empty array so that the Array.IndexOf lookup in frmExp_KeyDown finds nothing
    ''' until SetResponseKeys stores the real key codes.
    ''' </summary>
    Private mKeys() As Integer = {}
    Private mStartKey, mNextKey As Integer
    ''' <summary>
    ''' Set by ShowScreen; the start and next keys are honoured only while this is True.
    ''' </summary>
    Private mStartScreen As Boolean
    Friend mEnabled As Boolean
    ''' <summary>
    ''' A single slot with -1 meaning "nothing waiting": a newer response overwrites one that
    ''' GetResponse has not read yet.
    ''' </summary>
    Friend mResponse As Integer = -1

    Public Sub New()
        Text = "Experiment"
        Icon = My.Resources.Icon
        KeyPreview = True
        Font = New Font(Font.FontFamily, 14)
        lblRequest.Dock = DockStyle.Top
        lblRequest.Height = 90
        lblRequest.TextAlign = ContentAlignment.MiddleCenter
        pnlIntervals.Dock = DockStyle.Top
        pnlIntervals.Height = 130
        pnlButtons.Dock = DockStyle.Top
        pnlButtons.Height = 60
        btnStart.Text = "Start"
        btnStart.Size = New Size(160, 50)
        btnStart.Location = New Point(20, 290)
        ' Start sends 256 through Respond, which drops it unless responses are enabled, so a click
        ' counts only after EnableResponse.
        AddHandler btnStart.Click, Sub() Respond(256)
        prgProgress.Dock = DockStyle.Bottom
        lblProgress.Dock = DockStyle.Bottom
        ' Docked controls are laid out from the last in the collection to the first, so lblRequest
        ' (90) ends up on top, then pnlIntervals (130), then pnlButtons (60). That puts btnStart's
        ' top at 90 + 130 + 60 = 280, plus a 10 pixel gap. At the bottom, prgProgress sits lowest
        ' with lblProgress above it.
        Controls.AddRange(New Control() {btnStart, pnlButtons, pnlIntervals, lblRequest, lblProgress, prgProgress})
    End Sub

    ''' <summary>Makes lAFC response buttons and lIFC interval boxes. Returns "" or an error.</summary>
    Public Function Init(ByVal lMode As Integer, ByVal lAFC As Integer, ByVal lIFC As Integer, ByVal lFlags As EXPFLAGS) As String
        If lAFC < 1 Or lIFC < 1 Then Return "The experiment needs at least one response and one interval."
        ' Drops any response still pending and leaves input off until EnableResponse is called.
        mResponse = -1
        mEnabled = False
        pnlButtons.Controls.Clear()
        ReDim mButtons(lAFC - 1)
        For i As Integer = 0 To lAFC - 1
            ' Copied into a fresh local on each pass. A lambda that captured the For variable
            ' itself would share it, and every button would report the value left after the loop.
            Dim lResponse As Integer = i
            mButtons(i) = New Button With {.Size = New Size(180, 50)}
            AddHandler mButtons(i).Click, Sub() Respond(lResponse)
            pnlButtons.Controls.Add(mButtons(i))
        Next
        pnlIntervals.Controls.Clear()
        ReDim mBoxes(lIFC - 1)
        For i As Integer = 0 To lIFC - 1
            mBoxes(i) = New Label With {.Size = New Size(160, 110), .BorderStyle = BorderStyle.FixedSingle, _
                                        .TextAlign = ContentAlignment.MiddleCenter, .Text = TStr(i + 1)}
            pnlIntervals.Controls.Add(mBoxes(i))
        Next
        Return ""
    End Function

    Public Sub SetResponseNames(ByVal szNames() As String, ByVal a As Object, ByVal b As Object, ByVal c As Object)
        ' Stops at the shorter array, so extra names are ignored and extra buttons keep their old
        ' text.
        For i As Integer = 0 To Math.Min(UBound(szNames), UBound(mButtons))
            mButtons(i).Text = szNames(i)
        Next
    End Sub

    ''' <summary>lButtons(i) is the place of response i's button: left to right in ascending order.</summary>
    Public Sub SetResponseButtons(ByVal lButtons() As Integer, ByVal a As Integer, ByVal b As Integer)
        ' Sorted on a copy so the caller's array keeps its order.
        Dim lPlaces() As Integer = CType(lButtons.Clone(), Integer())
        Dim lOrder(UBound(lPlaces)) As Integer
        For i As Integer = 0 To UBound(lOrder)
            lOrder(i) = i
        Next
        ' Sorts the response numbers along with their places. With lButtons = {2, 0, 1}, lOrder
        ' becomes {1, 2, 0}, so the flow panel shows response 1's button first, then 2, then 0.
        ' lButtons may not have more entries than there are buttons.
        Array.Sort(lPlaces, lOrder)
        For i As Integer = 0 To UBound(lOrder)
            pnlButtons.Controls.SetChildIndex(mButtons(lOrder(i)), i)
        Next
    End Sub

    Public Sub SetResponseKeys(ByVal lKeys() As Integer, ByVal lStartKey As Integer, ByVal lNextKey As Integer)
        ' Position i holds the key code for response i; the array is kept as passed.
        mKeys = lKeys
        mStartKey = lStartKey
        mNextKey = lNextKey
    End Sub

    Public Sub SetRequestText(ByVal szText As String, ByVal clr As Color)
        lblRequest.Text = szText
        lblRequest.ForeColor = clr
    End Sub

    Public Sub SetSize(ByVal lLeft As Integer, ByVal lWidth As Integer, ByVal lTop As Integer, ByVal lHeight As Integer)
        SetBounds(lLeft, lTop, lWidth, lHeight)
    End Sub

    Public Sub SetProgress(ByVal sPercent As Single, ByVal szText As String)
        ' ProgressBar.Value rejects values outside 0..100, so input is clamped first: 150 becomes
        ' 100 and -5 becomes 0.
        prgProgress.Value = CInt(Math.Max(0, Math.Min(100, sPercent)))
        lblProgress.Text = szText
    End Sub

    Private Sub ShowScreen(ByVal bStart As Boolean, ByVal bStim As Boolean)
        mStartScreen = bStart
        btnStart.Visible = bStart
        ' The request text shows on the start and stimulus screens; the blank screen shows only
        ' the progress.
        lblRequest.Visible = bStart Or bStim
        pnlIntervals.Visible = bStim
        pnlButtons.Visible = bStim
    End Sub

    Public Sub ShowBlankScreen(ByVal bOnTop As Boolean)
        ShowScreen(False, False)
        TopMost = bOnTop
        Show()
    End Sub

    Public Sub ShowStartScreen()
        ShowScreen(True, False)
    End Sub

    ''' <summary>Shows the interval boxes with box lInterval lit (256: none).</summary>
    Public Sub ShowStimScreen(ByVal lInterval As Integer, ByVal lFlags As Integer)
        ShowScreen(False, True)
        For i As Integer = 0 To UBound(mBoxes)
            ' Only index lInterval is lit, so 256 or any other number outside the boxes leaves
            ' every box unlit.
            mBoxes(i).BackColor = IIf(i = lInterval, Color.Yellow, SystemColors.Control)
        Next
        ' Forces the new colours to paint now rather than at the next paint message.
        Refresh()
    End Sub

    Public Sub ShowEndScreen()
        ShowScreen(False, False)
        ' ShowScreen has just hidden lblRequest, so it must be made visible again after the text
        ' is set.
        SetRequestText("Vielen Dank!", Color.Empty)
        lblRequest.Visible = True
    End Sub

    Public Sub EnableResponse(ByVal b As Boolean)
        SetResponse(True)
    End Sub

    Public Sub DisableResponse()
        SetResponse(False)
    End Sub

    ''' <summary>Response buttons and keys on or off; a response given while off is dropped.</summary>
    Private Sub SetResponse(ByVal bOn As Boolean)
        ' Respond reads this flag; while it is False, every response except 258 is dropped.
        mEnabled = bOn
        For Each btn As Button In mButtons
            btn.Enabled = bOn
        Next
    End Sub

    ''' <summary>True and the response when one is waiting.</summary>
    Public Function GetResponse(ByRef lResponse As Integer, ByVal dtTime As Date) As Boolean
        ' Meant for polling: each waiting response is handed out once and the slot is reset to -1.
        If mResponse = -1 Then Return False
        lResponse = mResponse
        mResponse = -1
        Return True
    End Function

    Private Sub Respond(ByVal lResponse As Integer)
        ' 258 gets through even while responses are off, so escape or closing the screen always
        ' reaches the caller.
        If mEnabled Or lResponse = 258 Then mResponse = lResponse
    End Sub

    Friend Sub frmExp_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        ' Every key is marked handled, including keys that match nothing.
        e.Handled = True
        If e.KeyCode = Keys.Escape Then
            Respond(258)
        ElseIf mStartScreen And e.KeyCode = mStartKey Then
            Respond(256)
        ElseIf mStartScreen And e.KeyCode = mNextKey Then
            Respond(257)
        ElseIf Array.IndexOf(mKeys, CInt(e.KeyCode)) >= 0 Then
            ' The position in mKeys is the response number; a key code listed twice gives the
            ' first position.
            Respond(Array.IndexOf(mKeys, CInt(e.KeyCode)))
        End If
    End Sub

    Private Sub frmExp_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only a close by the user is intercepted; closes for other reasons, such as the
        ' application shutting down, go ahead.
        If e.CloseReason <> CloseReason.UserClosing Then Exit Sub
        ' The close is cancelled and the form hidden, so the same instance can be shown again. The
        ' closing is reported as 258.
        e.Cancel = True
        Hide()
        Respond(258)
    End Sub

End Class
