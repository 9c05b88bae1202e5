Imports ExpSuite
Imports Xunit

<Collection("Program")>
Public Class StartTests
    <Fact>
    Public Sub MainWindowShowsItemColumnsTypesAndResultViews()
        ' Clearing the form instance makes Main load a fresh window, as at program start.
        Dim frm As frmMain = Program.Start()
        Assert.Equal({"Index", "El Left", "El Right", "Order", "Amp Left", "Amp Right", "Valid", "Description", "File Left", "File Right"},
                     frm.dgvItems.Columns.Cast(Of Windows.Forms.DataGridViewColumn)().Select(Function(c) c.HeaderText).ToArray())
        Assert.Equal({"Constant (not implemented yet!)", "Adaptive"}, frm.cboExpType.Items.Cast(Of String)().ToArray())
        Assert.Equal(4, frm.mnuResults.DropDownItems.Count)
        ' Loading fills the electrode lists with 12 entries per side, the twelfth left one named
        ' "12", and sets the stimulus length to 250.
        Assert.Equal(12, glElR.Length)
        Assert.Equal("12", glElL(11))
        Assert.Equal(250, glStimLength)
    End Sub
End Class
