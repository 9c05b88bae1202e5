Imports System.IO
Imports System.Windows.Forms
Imports ExpSuite
Imports Xunit

<Collection("Program")>
Public Class ResultTests
    ''' <summary>Electrodes left 1;2, right 3; results typed in: (1,3) valid twice, (2,3) not valid.</summary>
    Private Sub Prepare(ByVal szValid As String)
        ' Left electrodes 1;2 and right 3 give four items, with the two rows of each pair in both
        ' orders.
        Program.Settings({"250", "1000", "0", "5"}, "1;2", "3", 3)
        ChooseType(1)
        Click("Create Item List")
        ' Rows 0 and 1 belong to pair (1,3) with amplitudes 3/2 and 4/3; rows 2 and 3 belong to
        ' pair (2,3) and are always invalid.
        Dim szItems(,) As String = {{"3", "2", szValid}, {"4", "3", szValid}, {"", "", "0"}, {"", "", "0"}}
        For i As Integer = 0 To 3
            ItemList(i, "AMP LEFT") = szItems(i, 0)
            ItemList(i, "AMP RIGHT") = szItems(i, 1)
            ItemList(i, "VALID") = szItems(i, 2)
        Next
    End Sub

    Private Function View(ByVal szView As String) As frmResult
        Click(szView)
        ' The view the click just opened is the last frmResult in the open forms.
        Return Application.OpenForms.OfType(Of frmResult)().Last()
    End Function

    Private Function Rows(ByVal frm As frmResult) As String()
        Return Enumerable.Range(0, frm.ResultList.ItemCount).Select(
            Function(r) String.Join("|", Enumerable.Range(0, frm.dgvResult.Columns.Count).Select(Function(c) frm.ResultList(r, c)))).ToArray()
    End Function

    <Fact>
    Public Sub ViewsSummariseTheValidItemsPerElectrodePair()
        Prepare("1")
        Dim frm As frmResult = View("Summary of valid items")
        Assert.Equal("Summary of Valid Items (Total: 2 Items in 1 Condition)", frm.Text)
        ' Pair (1,3) has two valid items and pair (2,3) has none.
        Assert.Equal({"El L \ El R|3", "1|2", "2|0"}, Rows(frm))
        ' Means are (3+4)/2 = 3.5 left and (2+3)/2 = 2.5 right; a pair with no valid items shows
        ' an empty cell.
        Assert.Equal({"El L \ El R|3", "1|3.5 : 2.5", "2|"}, Rows(View("Mean Amplitudes Values")))
        Assert.Equal({"1|3|3.5|2.5"}, Rows(View("Binaural Amp-El-Pairs")))
        frm = View("Advanced Binaural Amp-El-Pairs")
        ' Each standard deviation is 0.5: the values 3 and 4 lie 0.5 from their mean 3.5, which is
        ' the population spread, not the sample spread of about 0.71.
        Assert.Equal({"1|3|3.5|2.5|0.5|0.5|2"}, Rows(frm))
        Dim szFile As String = Path.GetTempFileName()
        frm.SaveTable(szFile)
        ' The saved table has the column headers as its first line and tab-separated cells.
        Assert.Equal({"El L" & vbTab & "El R" & vbTab & "AMP LEFT" & vbTab & "AMP RIGHT" & vbTab & "Std L" & vbTab & "Std R" & vbTab & "Number of Items",
                      "1" & vbTab & "3" & vbTab & "3.5" & vbTab & "2.5" & vbTab & "0.5" & vbTab & "0.5" & vbTab & "2"}, File.ReadAllLines(szFile))
        Assert.Equal("ampel", frm.PostFix)
    End Sub

    <Fact>
    Public Sub SummaryWithoutValidItemsSaysSoAndOpensNoWindow()
        Prepare("0")
        ' The views already open are counted first, so the check shows that no new one was added.
        Dim lViews As Integer = Application.OpenForms.OfType(Of frmResult)().Count()
        Using dlg As New DialogAnswerer()
            Click("Summary of valid items")
            Assert.Equal({"No Valid Items in Item List!"}, dlg.Messages)
        End Using
        Assert.Equal(lViews, Application.OpenForms.OfType(Of frmResult)().Count())
    End Sub
End Class
