Imports System.IO
Imports System.Windows.Forms
Imports ExpSuite
Imports Xunit

<Collection("Program")>
Public Class StimulusTests
    <Fact>
    Public Sub CreateAllStimuliWritesEachLevelPerSideAndTheSilence()
        PrepareStimulation("250")
        Click("Create All Stimuli")
        ' One electrode with THR 100, Amp 105 and MCL 110 gives three files per side plus two
        ' silence files; the ordinal sort puts upper-case L and R before "silence".
        Assert.Equal({"L1_100.stim", "L1_105.stim", "L1_110.stim", "R1_100.stim", "R1_105.stim", "R1_110.stim", "silence_00.stim", "silence_01.stim"},
                     Directory.GetFiles(gszStimPath).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray())
        Assert.Equal(250, File.ReadAllLines(Path.Combine(gszStimPath, "L1_110.stim")).Length)
        ' Each line is one pulse, and the third field is the time the device adds per pulse in
        ' microseconds, so 250 lines of 1000 take 250 ms.
        Assert.Equal("1 110 1000", File.ReadAllLines(Path.Combine(gszStimPath, "L1_110.stim"))(0))
        Assert.Equal(100, Main.prgProgress.Value)
        Assert.Equal("All stimuli created.", Main.lblStatus.Text)
    End Sub

    <Fact>
    Public Sub CancelStopsCreatingStimuli()
        PrepareStimulation("250")
        ' The handler clicks Cancel the first time the status announces a stimulus, so only one
        ' file should exist afterwards.
        AddHandler Main.lblStatus.TextChanged, AddressOf CancelOnFirstStimulus
        Click("Create All Stimuli")
        ' The handler is removed because Main is shared, and a later test would otherwise cancel
        ' too.
        RemoveHandler Main.lblStatus.TextChanged, AddressOf CancelOnFirstStimulus
        Assert.Equal("Creating of stimuli canceled!", Main.lblStatus.Text)
        Assert.Single(Directory.GetFiles(gszStimPath))
    End Sub

    Private Sub CancelOnFirstStimulus(ByVal sender As Object, ByVal e As EventArgs)
        If Main.lblStatus.Text.StartsWith("Stimulus for") Then Click("Cancel")
    End Sub

    <Fact>
    Public Sub StimulateSelectedPlaysEachEarAtItsRovedLevelAndNamesTheFiles()
        ' A length of 20 gives 20 pulses per file and a 20 ms wait on the device.
        PrepareStimulation("20")
        Dim szStatus As New List(Of String)
        AddHandler Main.lblStatus.TextChanged, Sub() szStatus.Add(Main.lblStatus.Text)
        Dim swOut As New StringWriter
        Dim twOld As TextWriter = Console.Out
        ' The device reports each stimulation on standard output, so the console is captured and
        ' restored in Finally.
        Console.SetOut(swOut)
        Try
            ' The first Stimulate Selected gets "2" typed into its roving box; with no action
            ' left, the second box is cancelled.
            Using New DialogAnswerer(DialogAnswerer.Input("2")) 'the second roving box is canceled
                Click("Stimulate Selected")
                Click("Stimulate Selected")
            End Using
        Finally
            Console.SetOut(twOld)
        End Try
        ' The left file plays against the right silence file, then the other way round; 107 and
        ' 103 lie 2 above and below Amp 105.
        Assert.Equal({"Stimulation: left L1_107.stim (20 pulses), right silence_01.stim (20 pulses)",
                      "Stimulation: left silence_00.stim (20 pulses), right R1_103.stim (20 pulses)"},
                     swOut.ToString().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries))
        Assert.Contains("Stimulus for the left ear:1/107", szStatus)
        Assert.Contains("Stimulus for the right ear:1/103", szStatus)
        ' The item records the file names played for each ear.
        Assert.Equal("L1_107.stim", ItemList(0, "FILE LEFT"))
        Assert.Equal("R1_103.stim", ItemList(0, "FILE RIGHT"))
    End Sub

    <Fact>
    Public Sub StimulateSelectedBeforeConnectShowsTheDevicesErrorAndStimulateAllIsNotImplemented()
        PrepareStimulation("20")
        ' After Disconnect, loading fails on output 0, and the device's text is shown as a
        ' message.
        Click("Disconnect")
        Using dlg As New DialogAnswerer(DialogAnswerer.Input("0"))
            Click("Stimulate Selected")
            Click("Stimulate All")
            Assert.Equal({"Device: output 0 is not connected.", "Not implemented (because of additional level roving)!"}, dlg.Messages)
        End Using
    End Sub
End Class
