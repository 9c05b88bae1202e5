Option Explicit On

Imports System.IO

''' <summary>
''' The program's shared state: experiment types, settings in force, channels, timing and the
''' stimulation functions that Events calls.
''' </summary>
Module FWintern

    <Flags()> Public Enum VariableFlags
        vfNonZero = 32      'the value may not be 0
        vfMin = 512         'dMin is checked
        vfMax = 1024        'dMax is checked
        vfElectrodeL = 4096 'the variable is the list of left electrodes
        vfElectrodeR = 8192 'the variable is the list of right electrodes
    End Enum

    Public Structure EXPCONSTANT
        Dim szName As String
        Dim szDescription As String
        Dim szUnit As String
        Dim Flags As VariableFlags
        Dim varDefault As String
        Dim dMin As Double
        Dim dMax As Double
        Dim varValue As String  'value in force
    End Structure

    Public Structure EXPVARIABLE
        Dim szName As String
        Dim szUnit As String
        Dim Flags As VariableFlags
        Dim szDefault As String
        Dim szValue As String   'value in force
    End Structure

    Public Structure FREQPAR
        Dim sTHR As Single
        Dim sMCL As Single
        Dim sAmp As Single
    End Structure

    Public ItemList As clsItemList

    'experiment types, one entry per type
    Public gszExpTypeNames(1), gszExpResponseNames(1), gszExpRequestText(1) As String
    Public glExpAFC(1), glExpIFC(1), glExpMode(1) As Integer
    Public glExpType As Integer

    Public gconstExp() As EXPCONSTANT
    Public gvarExp() As EXPVARIABLE

    'channels per ear: entry i is electrode i + 1
    Public gfreqParL(), gfreqParR() As FREQPAR
    Public glElL(), glElR() As String

    'set by EventsSettings.OnSet
    Public gsRovingLevel, gsAdaptationStep As Single
    Public glStimLength As Integer  'ms
    Public glPulsePeriod As Integer 'us

    'timing of the experiment (ms)
    Public glPreStimBreak As Integer = 500
    Public glPreStimVisu As Integer = 100
    Public glInterStimBreak As Integer = 500
    Public glPostStimVisu As Integer = 100

    Public gblnSilenceCreated, gblnCancel, gblnConnectLeft, gblnConnectRight, gblnExpOnTop As Boolean

    Public gStimDevice As New StimulationDevice
    Public gszStimPath As String = Path.Combine(Path.GetTempPath(), "ExpSuite")
    Private Const STIMEXT As String = ".stim"

    ''' <summary>A number as text with "." as decimal point and no leading space.</summary>
    Public Function TStr(ByVal x As Object) As String
        Return Convert.ToString(x, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' With lDelay = 0 sets lTime to now, else waits until lTime + lDelay and adds lDelay to lTime.
    ''' Returns True when canceled.
    ''' </summary>
    Public Function WaitHP(ByRef lTime As Long, ByVal lDelay As Integer) As Boolean
        If lDelay = 0 Then
            lTime = Now.Ticks \ TimeSpan.TicksPerMillisecond
        Else
            Do While Now.Ticks \ TimeSpan.TicksPerMillisecond < lTime + lDelay
                If gblnCancel Then Return True
                Application.DoEvents()
                Threading.Thread.Sleep(1)
            Loop
            lTime += lDelay
        End If
        Return gblnCancel
    End Function

    Public Function CreateStimFileName(ByVal lChan As Integer, ByVal sAmp As Double, ByVal lSide As Integer) As String
        Return IIf(lSide = 0, "L", "R") & TStr(lChan) & "_" & TStr(Math.Round(sAmp, 3)) & STIMEXT
    End Function

    Public Function AppendExtension(ByVal szName As String) As String
        If szName.EndsWith(STIMEXT, StringComparison.OrdinalIgnoreCase) Then Return szName
        Return szName & STIMEXT
    End Function

    Private Function StimFilePath(ByVal szName As String) As String
        Return Path.Combine(gszStimPath, AppendExtension(szName))
    End Function

    Public Function CheckStimulationFile(ByVal szName As String) As Boolean
        Return File.Exists(StimFilePath(szName))
    End Function

    ''' <summary>Writes a pulse train, one line per pulse: electrode, level, period (us).</summary>
    Public Function CreateStimulus(ByVal lChan As Integer, ByVal lSide As Integer, ByVal sAmp As Single, ByRef szFile As String) As String
        If Len(szFile) = 0 Then szFile = CreateStimFileName(lChan, sAmp, lSide)
        Try
            Directory.CreateDirectory(gszStimPath)
            Using sw As New StreamWriter(StimFilePath(szFile))
                For i As Integer = 1 To glStimLength * 1000 \ glPulsePeriod
                    sw.WriteLine(TStr(lChan) & " " & TStr(sAmp) & " " & TStr(glPulsePeriod))
                Next
            End Using
        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function

    Public Sub CreateSilence()
        CreateStimulus(1, 0, 0, "silence_00")
        CreateStimulus(1, 1, 0, "silence_01")
        gblnSilenceCreated = True
    End Sub

    Public Function LoadStimulationFile(ByVal szLeft As String, ByVal szRight As String, ByVal lLeftOffset As Integer, ByVal lRightOffset As Integer) As String
        Return gStimDevice.Load(StimFilePath(szLeft), StimFilePath(szRight))
    End Function

    Public Function StartStimulation() As String
        Return gStimDevice.Start()
    End Function

    Public Function WaitForReady(ByVal lTimeout As Integer, ByVal lFlags As Integer) As String
        Dim lTime As Long
        WaitHP(lTime, 0)
        Do Until gStimDevice.IsReady
            If Now.Ticks \ TimeSpan.TicksPerMillisecond > lTime + lTimeout Then Return "Time-out: the device is not ready after " & TStr(lTimeout) & " ms."
            Application.DoEvents()
            Threading.Thread.Sleep(1)
        Loop
        Return ""
    End Function

End Module
