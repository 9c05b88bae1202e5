Imports System.Reflection
Imports System.Windows.Forms
Imports ExpSuite
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The tests share one running program; its windows are closed after the last test.</summary>
<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramCollection), IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each frm As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            frm.Dispose()
        Next
        ExpSuite.My.MyProject.Forms.frmSettings.Dispose()
    End Sub
End Class

''' <summary>Starts the program once, as its start does, and drives its main window.</summary>
Module Program
    Public ReadOnly Property Main As frmMain
        Get
            If Not ExpSuite.My.MyProject.Forms.frmMain.Visible Then ExpSuite.My.MyProject.Forms.frmMain.Show()
            Return ExpSuite.My.MyProject.Forms.frmMain
        End Get
    End Property

    ''' <summary>Starts the program anew: a new main window, loaded as at the program's start.</summary>
    Public Function Start() As frmMain
        ExpSuite.My.MyProject.Forms.frmMain = Nothing
        Return Main
    End Function

    ''' <summary>Clicks the main window's menu entry with this text.</summary>
    Public Sub Click(ByVal szText As String)
        FindItem(Main.MainMenuStrip.Items, szText).PerformClick()
    End Sub

    Private Function FindItem(ByVal items As ToolStripItemCollection, ByVal szText As String) As ToolStripItem
        For Each item As ToolStripItem In items
            If item.Text = szText Then Return item
            If TypeOf item Is ToolStripMenuItem Then
                Dim found As ToolStripItem = FindItem(CType(item, ToolStripMenuItem).DropDownItems, szText)
                If found IsNot Nothing Then Return found
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens Settings and fills it as a user would: the constants Stimulus Length, Pulse Period, Roving
    ''' Level and Adaptation Step, the electrode lists and the channels (THR, MCL, Amp) of each side.
    ''' </summary>
    Public Sub Settings(ByVal szConst() As String, ByVal szElL As String, ByVal szElR As String, ByVal lChannels As Integer, Optional ByVal answer As DialogAnswerer = Nothing)
        Dim dlg As DialogAnswerer = If(answer, New DialogAnswerer())
        dlg.OnDialog.Enqueue(Sub(f As Form)
                                 Dim frm As frmSettings = CType(f, frmSettings)
                                 For i As Integer = 0 To UBound(szConst)
                                     frm.dgvConst.Rows(i).Cells(1).Value = szConst(i)
                                 Next
                                 frm.dgvVar.Rows(0).Cells(1).Value = szElL
                                 frm.dgvVar.Rows(1).Cells(1).Value = szElR
                                 For Each dgv As DataGridView In New DataGridView() {frm.dgvLeft, frm.dgvRight}
                                     dgv.Rows.Clear()
                                     For i As Integer = 1 To lChannels
                                         dgv.Rows.Add("100", "110", "105")
                                     Next
                                 Next
                                 frm.AcceptButton.PerformClick()
                             End Sub)
        Click("Settings...")
        If answer Is Nothing Then dlg.Dispose()
    End Sub

    ''' <summary>
    ''' One electrode per side with THR 100, MCL 110, Amp 105, step 5, roving 0, stimuli in a new folder;
    ''' Adaptive, connected, item list made and its first item selected.
    ''' </summary>
    Public Sub PrepareStimulation(ByVal szStimLength As String)
        gszStimPath = IO.Path.Combine(IO.Path.GetTempPath(), "ExpSuiteTests", Guid.NewGuid().ToString())
        Program.Settings({szStimLength, "1000", "0", "5"}, "1", "1", 1)
        ChooseType(1)
        Click("Connect")
        Click("Create Item List")
        Main.dgvItems.CurrentCell = Main.dgvItems(0, 0)
    End Sub

    Public Sub ChooseType(ByVal lType As Integer)
        Main.cboExpType.SelectedIndex = lType
    End Sub
End Module

''' <summary>
''' Answers the modal dialogs that the program opens while it lives: records and closes each message
''' box, answers each other dialog with the next action queued, or with Cancel when none is left.
''' </summary>
Public Class DialogAnswerer
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly OnDialog As New Queue(Of Action(Of Form))
    Private ReadOnly mTimer As New Timer With {.Interval = 50}

    Public Sub New(ByVal ParamArray actions() As Action(Of Form))
        For Each a As Action(Of Form) In actions
            OnDialog.Enqueue(a)
        Next
        AddHandler mTimer.Tick, AddressOf Answer
        mTimer.Start()
    End Sub

    ''' <summary>An action that types szText into an input box and presses OK.</summary>
    Public Shared Function Input(ByVal szText As String) As Action(Of Form)
        Return Sub(f As Form)
                   f.Controls.OfType(Of TextBox)().First().Text = szText
                   f.AcceptButton.PerformClick()
               End Sub
    End Function

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        Dim frm As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal And f.Visible)
        If frm Is Nothing Then Exit Sub
        Dim fiText As FieldInfo = frm.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        If fiText IsNot Nothing Then
            Messages.Add(CStr(fiText.GetValue(frm)))
            frm.Close()
        ElseIf OnDialog.Count > 0 Then
            frm.BeginInvoke(OnDialog.Dequeue(), frm) 'outside the tick, so that a dialog it opens is answered too
        Else
            frm.CancelButton.PerformClick()
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mTimer.Dispose()
    End Sub
End Class
