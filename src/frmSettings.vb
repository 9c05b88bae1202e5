Option Explicit On

''' <summary>
''' The settings dialog: the experiment's constants and variables and the channels of each ear.
''' OK checks and applies the values, then calls the registered OnSet callback.
''' </summary>
Public Class frmSettings
    Inherits Form

    Private tabSettings As New TabControl
    ''' <summary>
    ''' Row i of dgvConst and dgvVar matches entry i of gconstExp and gvarExp; btnOK_Click relies on
    ''' that order.
    ''' </summary>
    Friend dgvConst As New DataGridView
    Friend dgvVar As New DataGridView
    Friend dgvLeft As New DataGridView
    Friend dgvRight As New DataGridView
    Private mOnSet As Action

    Public Sub New()
        Text = "Settings"
        Icon = My.Resources.Icon
        Size = New Size(720, 420)
        tabSettings.Dock = DockStyle.Fill
        AddTab("Constants", MakeGrid(dgvConst, "Name", "Value", "Unit", "Description"))
        AddTab("Variables", MakeGrid(dgvVar, "Name", "Value", "Unit"))
        Dim tblSignal As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 2}
        tblSignal.Controls.Add(New Label With {.Text = "Left"}, 0, 0)
        tblSignal.Controls.Add(New Label With {.Text = "Right"}, 1, 0)
        tblSignal.Controls.Add(MakeGrid(dgvLeft, "THR", "MCL", "Amp"), 0, 1)
        tblSignal.Controls.Add(MakeGrid(dgvRight, "THR", "MCL", "Amp"), 1, 1)
        tblSignal.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        tblSignal.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        tblSignal.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        tblSignal.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        AddTab("Signal", tblSignal)
        ' Must come after MakeGrid, which turns row adding off; only the channel grids let the
        ' user add rows.
        dgvLeft.AllowUserToAddRows = True
        dgvRight.AllowUserToAddRows = True
        ' Only the Value column (index 1) stays editable in the constant and variable grids.
        For Each dgv As DataGridView In New DataGridView() {dgvConst, dgvVar}
            dgv.Columns(0).ReadOnly = True
            dgv.Columns(2).ReadOnly = True
        Next
        dgvConst.Columns(3).ReadOnly = True

        Dim pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 35}
        Dim btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        Dim btnOK As New Button With {.Text = "OK"}
        AddHandler btnOK.Click, AddressOf btnOK_Click
        pnlButtons.Controls.AddRange(New Control() {btnCancel, btnOK})
        Controls.AddRange(New Control() {tabSettings, pnlButtons})
        ' Enter acts as OK and Escape as Cancel. Cancel closes the modal dialog through its
        ' DialogResult without applying anything.
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    Private Sub AddTab(ByVal szName As String, ByVal ctl As Control)
        Dim tab As New TabPage(szName)
        tab.Controls.Add(ctl)
        tabSettings.TabPages.Add(tab)
    End Sub

    Private Function MakeGrid(ByVal dgv As DataGridView, ByVal ParamArray szCols() As String) As DataGridView
        dgv.Dock = DockStyle.Fill
        dgv.AllowUserToAddRows = False
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        For Each szCol As String In szCols
            dgv.Columns.Add(szCol, szCol)
        Next
        Return dgv
    End Function

    Public Sub SetOnSetCallback(ByVal callback As Action)
        ' Apply calls this callback, if one is set, after the values in force change.
        mOnSet = callback
    End Sub

    ''' <summary>Puts the defaults in force and applies them.</summary>
    Public Sub ApplyDefaults()
        ' UBound of Nothing throws, so both arrays must be set before this runs.
        For i As Integer = 0 To UBound(gconstExp)
            gconstExp(i).varValue = gconstExp(i).varDefault
        Next
        For i As Integer = 0 To UBound(gvarExp)
            gvarExp(i).szValue = gvarExp(i).szDefault
        Next
        Apply()
    End Sub

    ''' <summary>Shows the values in force; edits not taken with OK are dropped.</summary>
    Private Sub frmSettings_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.VisibleChanged
        ' VisibleChanged also fires on hiding. On each showing the grids are refilled from the
        ' values in force, which drops any edits from a cancelled session.
        If Not Visible Then Exit Sub
        dgvConst.Rows.Clear()
        For Each c As EXPCONSTANT In gconstExp
            dgvConst.Rows.Add(c.szName, c.varValue, c.szUnit, c.szDescription)
        Next
        dgvVar.Rows.Clear()
        For Each v As EXPVARIABLE In gvarExp
            dgvVar.Rows.Add(v.szName, v.szValue, v.szUnit)
        Next
        ShowChannels(dgvLeft, gfreqParL)
        ShowChannels(dgvRight, gfreqParR)
    End Sub

    Private Sub ShowChannels(ByVal dgv As DataGridView, ByVal freqPar() As FREQPAR)
        dgv.Rows.Clear()
        ' With no channels for an ear, its grid stays empty.
        If freqPar Is Nothing Then Exit Sub
        For Each fp As FREQPAR In freqPar
            dgv.Rows.Add(TStr(fp.sTHR), TStr(fp.sMCL), TStr(fp.sAmp))
        Next
    End Sub

    ''' <summary>"" when szValue keeps the rules that the constant's flags set, else the message.</summary>
    Private Function CheckConstant(ByVal c As EXPCONSTANT, ByVal szValue As String) As String
        ' Val reads only the leading number with "." as the decimal point: "12ms" gives 12 and
        ' "abc" gives 0. The checks run as minimum, maximum, then non-zero, and only the first
        ' failure is reported.
        Dim dValue As Double = Val(szValue)
        If (c.Flags And VariableFlags.vfMin) <> 0 And dValue < c.dMin Then Return c.szName & " must be at least " & TStr(c.dMin) & " " & c.szUnit & "."
        If (c.Flags And VariableFlags.vfMax) <> 0 And dValue > c.dMax Then Return c.szName & " must be at most " & TStr(c.dMax) & " " & c.szUnit & "."
        If (c.Flags And VariableFlags.vfNonZero) <> 0 And dValue = 0 Then Return c.szName & " may not be 0."
        Return ""
    End Function

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' EndEdit commits any cell still being edited, so its text is what gets read.
        dgvConst.EndEdit()
        dgvVar.EndEdit()
        dgvLeft.EndEdit()
        dgvRight.EndEdit()
        ' Every constant is checked before any is written, so one bad value leaves all values in
        ' force unchanged and keeps the dialog open.
        For i As Integer = 0 To UBound(gconstExp)
            Dim szError As String = CheckConstant(gconstExp(i), CStr(dgvConst.Rows(i).Cells(1).Value))
            If Len(szError) Then
                MsgBox(szError, MsgBoxStyle.Exclamation, "Settings")
                Exit Sub
            End If
        Next
        For i As Integer = 0 To UBound(gconstExp)
            ' Values are stored after passing through Val and TStr: "2,5" becomes "2" and "1e3"
            ' becomes "1000".
            gconstExp(i).varValue = TStr(Val(dgvConst.Rows(i).Cells(1).Value))
        Next
        For i As Integer = 0 To UBound(gvarExp)
            ' Variables are not checked and are stored as typed.
            gvarExp(i).szValue = CStr(dgvVar.Rows(i).Cells(1).Value)
        Next
        gfreqParL = ReadChannels(dgvLeft)
        gfreqParR = ReadChannels(dgvRight)
        Apply()
        ' Setting DialogResult closes the modal dialog, which happens only after the new values
        ' are applied.
        DialogResult = DialogResult.OK
    End Sub

    Private Function ReadChannels(ByVal dgv As DataGridView) As FREQPAR()
        Dim freqPar() As FREQPAR = Nothing
        ' The new-row line is skipped, and the array grows to each row's index. Entry i is
        ' electrode i + 1, and a grid with no rows returns Nothing.
        For Each row As DataGridViewRow In dgv.Rows
            If row.IsNewRow Then Continue For
            ReDim Preserve freqPar(row.Index)
            freqPar(row.Index).sTHR = CSng(Val(row.Cells(0).Value))
            freqPar(row.Index).sMCL = CSng(Val(row.Cells(1).Value))
            freqPar(row.Index).sAmp = CSng(Val(row.Cells(2).Value))
        Next
        Return freqPar
    End Function

    ''' <summary>Sets the electrode lists from the variables in force and calls the callback.</summary>
    Private Sub Apply()
        For Each v As EXPVARIABLE In gvarExp
            ' Both branches of IIf are evaluated. A blank value gives an empty list; "1;2;3" gives
            ' {"1", "2", "3"}. Split does not trim, so "1; 2" gives "1" and " 2".
            Dim szList() As String = IIf(Len(Trim(v.szValue)) = 0, New String() {}, Split(v.szValue, ";"))
            ' If no variable has the flag, the list keeps its earlier value. If several do, the
            ' last one wins.
            If (v.Flags And VariableFlags.vfElectrodeL) <> 0 Then glElL = szList
            If (v.Flags And VariableFlags.vfElectrodeR) <> 0 Then glElR = szList
        Next
        ' The callback runs after the electrode lists are set, so it sees them.
        If mOnSet IsNot Nothing Then mOnSet()
    End Sub

End Class
