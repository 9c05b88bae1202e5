Imports ExpSuite
Imports Xunit

<Collection("Program")>
Public Class ItemListTests
    ''' <summary>
    ''' These are the constants in the order Settings fills them: Stimulus Length 250, Pulse Period
    ''' 1000, Roving Level 0 and Adaptation Step 5.
    ''' </summary>
    Private Shared ReadOnly Defaults() As String = {"250", "1000", "0", "5"}

    Private Function Column(ByVal szName As String) As String()
        Return Enumerable.Range(0, ItemList.ItemCount).Select(Function(i) ItemList(i, szName)).ToArray()
    End Function

    <Fact>
    Public Sub CreateItemListPairsEachLeftWithEachRightElectrodeInBothOrders()
        ' Two left electrodes and one right give two pairs, and each pair appears in both orders,
        ' so there are four items.
        Program.Settings(Defaults, "1;2", "3", 3)
        ChooseType(1)
        Click("Create Item List")
        Assert.Equal({"1", "2", "3", "4"}, Column("Index"))
        Assert.Equal({"1", "1", "2", "2"}, Column("EL LEFT"))
        ' The lower-case name reads the same column as "EL RIGHT" would, so lookups by column name
        ' ignore case.
        Assert.Equal({"3", "3", "3", "3"}, Column("el right"))
        Assert.Equal({"0", "1", "0", "1"}, Column("Order"))
    End Sub

    <Fact>
    Public Sub CreateItemListSaysWhatIsMissing()
        Using dlg As New DialogAnswerer()
            ' The same answerer goes to Settings and records every message of the three failing
            ' clicks in order: no channels, no left electrodes, then the Constant type.
            Program.Settings(Defaults, "1;2", "3", 0, dlg)
            ChooseType(1)
            Click("Create Item List")
            Program.Settings(Defaults, "", "3", 3, dlg)
            Click("Create Item List")
            ChooseType(0)
            Click("Create Item List")
            Assert.Equal({"No channels defined for Left and Right in Signal Tab!", "Electrode(s) left not specified.",
                          "Procedure 'Constant' not implemented yet!"}, dlg.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsRefusesConstantsThatBreakTheirRules()
        Using dlg As New DialogAnswerer()
            ' After each refusal the message is recorded and closed, and with no action left the
            ' Settings dialog is cancelled.
            Program.Settings({"250", "1000", "0", "0"}, "1", "1", 1, dlg)
            Program.Settings({"0", "1000", "0", "5"}, "1", "1", 1, dlg)
            Program.Settings({"1001", "1000", "0", "5"}, "1", "1", 1, dlg)
            Assert.Equal({"Adaptation Step may not be 0.", "Stimulus Length must be at least 1 ms.",
                          "Stimulus Length must be at most 1000 ms."}, dlg.Messages)
        End Using
        ' The refused step of 0 never reaches the global, so the step stays non-zero.
        Assert.NotEqual(0.0F, gsAdaptationStep)
    End Sub
End Class
