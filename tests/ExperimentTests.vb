Imports System.Windows.Forms
Imports ExpSuite
Imports Xunit

''' <summary>
''' Joins the Program collection, so these tests share the one running program with the other test
''' classes and run one after another.
''' </summary>
<Collection("Program")>
Public Class ExperimentTests
    ''' <summary>
    ''' Prepared as for stimulation, stimulus length 20 ms, two items; runs
    ''' Start Experiment on the first item while the subject presses the keys, each when the screen takes it.
    ''' </summary>
    Private Function Run(ByVal ParamArray presses() As Keys) As DialogAnswerer
        PrepareStimulation("20")
        glPreStimBreak = 10 : glPreStimVisu = 10 : glInterStimBreak = 10 : glPostStimVisu = 10
        Dim subject As New Queue(Of Keys)(presses)
        Dim dlg As New DialogAnswerer()
        ' Every 5 ms the timer sends the next key, but only while mResponse is -1. Escape goes in
        ' as soon as it is next, while other keys also wait for mEnabled.
        Using tmr As New Timer With {.Interval = 5}
            AddHandler tmr.Tick, Sub()
                                     Dim exp As frmExp = ExpSuite.My.MyProject.Forms.frmExp
                                     If subject.Count = 0 OrElse exp.mResponse <> -1 Then Exit Sub
                                     If exp.mEnabled Or subject.Peek() = Keys.Escape Then exp.frmExp_KeyDown(exp, New KeyEventArgs(subject.Dequeue()))
                                 End Sub
            tmr.Start()
            ' The click returns only when the run ends, and the timer's ticks feed the keys
            ' meanwhile.
            Click("Start Experiment")
        End Using
        dlg.Dispose()
        Return dlg
    End Function

    <Fact>
    Public Sub ExperimentAdaptsEachItemUntilTheClosingAnswer()
        ' From Amp 105 and step 5, the presses 8, 2, 8 net one step, which gives 110 on one side
        ' and 100 on the other, with the sides swapped in the second item; the item closed by Add
        ' is valid and the one closed by Subtract is not.
        Run(Keys.Add, Keys.NumPad8, Keys.NumPad2, Keys.NumPad8, Keys.Add, Keys.NumPad8, Keys.NumPad2, Keys.NumPad8, Keys.Subtract)
        Assert.Equal({"110", "100", "1"}, {ItemList(0, "AMP LEFT"), ItemList(0, "AMP RIGHT"), ItemList(0, "VALID")})
        Assert.Equal({"100", "110", "0"}, {ItemList(1, "AMP LEFT"), ItemList(1, "AMP RIGHT"), ItemList(1, "VALID")})
        Assert.Equal("Experiment finished.", Main.lblStatus.Text)
    End Sub

    <Fact>
    Public Sub EscapeEndsTheRunAndLeavesTheItemsEmpty()
        Dim dlg As DialogAnswerer = Run(Keys.Add, Keys.Escape)
        Assert.Equal({"Experiment Canceled"}, dlg.Messages)
        ' Even the first item, where Add was already pressed, keeps no amplitude.
        Assert.Equal({"", "", ""}, {ItemList(0, "AMP LEFT"), ItemList(1, "AMP LEFT"), ItemList(1, "VALID")})
    End Sub
End Class
