Option Explicit On

Imports System.IO

''' <summary>A result view: a table on dgvResult, which Save writes as text.</summary>
Public Class frmResult
    Inherits Form

    Public dgvResult As New DataGridView
    ''' <summary>
    ''' Stays Nothing until Init runs, and SaveTable reads through it, so Init must be called before
    ''' saving.
    ''' </summary>
    Public ResultList As clsItemList
    Public PostFix As String = ""

    Public Sub New()
        Icon = My.Resources.Icon
        Size = New Size(640, 400)
        dgvResult.Dock = DockStyle.Fill
        dgvResult.ReadOnly = True
        Dim mnuMain As New MenuStrip
        mnuMain.Items.Add("Save...", Nothing, AddressOf mnuSave_Click)
        Controls.AddRange(New Control() {dgvResult, mnuMain})
    End Sub

    Public Sub Init()
        ResultList = New clsItemList(dgvResult)
    End Sub

    Private Sub mnuSave_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using dlg As New SaveFileDialog
            dlg.FileName = "Result_" & PostFix
            dlg.DefaultExt = "txt"
            dlg.Filter = "Text files (*.txt)|*.txt|All files (*.*)|*.*"
            ' The file is written only when the dialog returns OK.
            If dlg.ShowDialog(Me) = DialogResult.OK Then SaveTable(dlg.FileName)
        End Using
    End Sub

    ''' <summary>Writes the table as text: the column names, then one line per row, tab-separated.</summary>
    Friend Sub SaveTable(ByVal szFile As String)
        Using sw As New StreamWriter(szFile)
            Dim szCells As New List(Of String)
            For Each col As DataGridViewColumn In dgvResult.Columns
                ' AddCol sets HeaderText to the column name, so the first line holds the column
                ' names.
                szCells.Add(col.HeaderText)
            Next
            sw.WriteLine(String.Join(vbTab, szCells))
            ' clsItemList turns off the grid's new-row line, so ItemCount counts only real rows.
            ' Cells with no value come out as "".
            For lRow As Integer = 0 To ResultList.ItemCount - 1
                szCells.Clear()
                For lCol As Integer = 0 To dgvResult.Columns.Count - 1
                    szCells.Add(ResultList(lRow, lCol))
                Next
                sw.WriteLine(String.Join(vbTab, szCells))
            Next
        End Using
    End Sub

End Class
