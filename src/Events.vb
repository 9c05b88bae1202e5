' Event handlers for a two-ear loudness-balancing experiment, driven by a main window, a subject
' window (frmExp) and a shared ItemList. OnLoad fills per-experiment tables (names, button counts,
' modes, prompts), the item-list columns and the settings entries; the later handlers index those
' tables with glExpType or lType, so the two slots must stay aligned. Building the item list pairs
' left and right electrodes, and stimulus files can be pre-built over each electrode's
' threshold-to-comfort range. Single-item and full-run stimulation play two intervals, each with
' one ear's stimulus and silence on the other ear. The "Constant" type (index 0) is refused with a
' message by the list, stimulus and experiment handlers.
Option Explicit On 

Imports System.Windows.Forms
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Friend Module Events
    'Ereignisse
    Public Sub OnLoad()
        'Konstanten:
        '       index first experiment
        gszExpTypeNames(0) = "Constant (not implemented yet!)"
        ' Slot 0 of the experiment tables; glExpAFC sets how many response buttons and keys
        ' OnExpShow allocates, and glExpIFC is the interval count used in the stimulation timeout.
        glExpAFC(0) = 2
        glExpIFC(0) = 2
        glExpMode(0) = 0
        ' One name per response button, separated by ';' and split in OnExpShow.
        gszExpResponseNames(0) = "Erstes lauter;Zweites lauter"
        gszExpRequestText(0) = "Welcher Ton war lauter?"

        '       index second experiment
        gszExpTypeNames(1) = "Adaptive"
        ' Slot 1, the adaptive procedure: four buttons in mode 2. OnStartExperiment treats answers
        ' 0 and 1 as a one-step level shift and answers 2 and 3 as end-of-item or repeat.
        glExpAFC(1) = 4
        glExpIFC(1) = 2
        glExpMode(1) = 2
        gszExpResponseNames(1) = "Lauter;Lauter;Gleich laut;Nicht möglich"
        gszExpRequestText(1) = "Stellen Sie den Ton links und rechts" & vbNewLine & "gleich laut ein."

        'Itemlist:
        With ItemList
            ' Reset clears the columns before they are re-added in this order. The headers are
            ' later read back in upper case ("EL LEFT", "ORDER", "AMP LEFT", ...) by the handlers
            ' below.
            .Reset()
            .AddCol("Index", clsItemList.ItemListFlags.ifIndex, "", 0.0, 0.0)
            .AddCol("El Left", clsItemList.ItemListFlags.ifElectrodeL, "", 0.0, 0.0)
            .AddCol("El Right", clsItemList.ItemListFlags.ifElectrodeR, "", 0.0, 0.0)
            ' ORDER is limited to the list "0;1": 0 plays the left-ear interval first, 1 plays the
            ' right-ear interval first.
            .AddCol("Order", clsItemList.ItemListFlags.ifNonZero, "0;1", 0.0, 0.0)
            .AddCol("Amp Left", clsItemList.ItemListFlags.ifNumeric, "", 0.0, 0.0)
            .AddCol("Amp Right", clsItemList.ItemListFlags.ifNumeric, "", 0.0, 0.0)
            ' VALID is written by OnStartExperiment as 1 when an item ended on answer 2 and 0
            ' otherwise.
            .AddCol("Valid", clsItemList.ItemListFlags.ifString, "", 0.0, 0.0)
            .AddCol("Description", clsItemList.ItemListFlags.ifString, "", 0.0, 0.0)
            .AddCol("File Left", clsItemList.ItemListFlags.ifString, "", 0.0, 0.0)
            .AddCol("File Right", clsItemList.ItemListFlags.ifString, "", 0.0, 0.0)
        End With

        'Ergebnisse
        frmMain.SetResultList("Summary of valid items;Mean Amplitudes Values;Binaural Amp-El-Pairs;Advanced Binaural Amp-El-Pairs")

        'INI Dateien
        ReDim gconstExp(3)

        'Constanten
        With gconstExp(0)
            .szName = "Stimulus Length"
            .szDescription = "Sets the length of stimulus. Offset is not included."
            .szUnit = "ms"
            .Flags = CType(1555, VariableFlags)
            ' Stimulus Length is the only entry here with both a minimum and a maximum (1 to 1000
            ' ms), and its default is built with TStr instead of a literal string.
            .varDefault = TStr(250)
            .dMin = 1.0
            .dMax = 1000.0
        End With

        'Constanten
        With gconstExp(1)
            .szName = "Pulse Period"
            .szDescription = "Sets the period of pulses in a pulse train stimulus."
            .szUnit = "us"
            .Flags = CType(307, VariableFlags)
            .varDefault = "1000"
        End With

        'Constanten
        With gconstExp(2)
            .szName = "Roving Level"
            .szDescription = "Sets the range of a random variation of the start level in the adaptive experiment."
            .szUnit = "+/- dB or cu"
            .Flags = CType(515, VariableFlags)
            ' Roving Level and Adaptation Step only get a lower bound of 0; no maximum is set for
            ' them.
            .dMin = 0.0
            .varDefault = "0"
        End With

        'Constanten
        With gconstExp(3)
            .szName = "Adaptation Step"
            .szDescription = "Sets the minimal change of amplitude in adaptive experiment."
            .szUnit = "dB or cu"
            .Flags = CType(547, VariableFlags)
            .dMin = 0.0
            .varDefault = "1"
        End With

        'Variablen
        ReDim gvarExp(1)
        With gvarExp(0)
            .szName = "Electrode Left"
            .szUnit = ""
            .Flags = VariableFlags.vfElectrodeL
            .szDefault = "1;2;3;4;5;6;7;8;9;10;11;12"
        End With
        With gvarExp(1)
            .szName = "Electrode Right"
            .szUnit = ""
            .Flags = VariableFlags.vfElectrodeR
            .szDefault = "1;2;3;4;5;6;7;8;9;10;11;12"
        End With

        ' The settings callback is registered only after all tables above exist, so
        ' EventsSettings.OnSet never sees them half filled.
        frmSettings.SetOnSetCallback(AddressOf EventsSettings.OnSet)
    End Sub

    ''' <summary>
    ''' Opens the subject window for experiment type lType. frmExp.Init must succeed before any
    ''' names, buttons or keys are set; on an error the window is not shown at all.
    ''' </summary>
    Public Sub OnExpShow(ByRef lType As Integer, ByRef rectPos As RECT, Optional ByRef lFlags As frmExp.EXPFLAGS = 0)
        Dim szError As String
        Dim szResponseNames() As String
        Dim lResponseKeys() As Integer

        'show frmExp
        szError = frmExp.Init(glExpMode(lType), glExpAFC(lType), glExpIFC(lType), lFlags)
        If Len(szError) Then
            MsgBox(szError, MsgBoxStyle.Critical)
            Exit Sub
        End If

        ' The split names go to the window as-is; their count comes from the table string, not
        ' from glExpAFC.
        szResponseNames = Split(gszExpResponseNames(lType), ";")
        frmExp.SetResponseNames(szResponseNames, Nothing, Nothing, Nothing)

        ' The array has one slot per response button (glExpAFC). Mode 0 or 3 fills two button ids
        ' and mode 2 fills four; mode 1 leaves every slot at 0.
        ReDim lResponseKeys(glExpAFC(lType) - 1)
        Select Case glExpMode(lType)
            Case 0, 3
                lResponseKeys(0) = 6
                lResponseKeys(1) = 7
            Case 1

            Case 2
                lResponseKeys(0) = 11
                lResponseKeys(1) = 12
                lResponseKeys(2) = 0
                lResponseKeys(3) = 8
        End Select
        frmExp.SetResponseButtons(lResponseKeys, 0, 0)

        ' The same array is redimensioned and reused for keyboard shortcuts, matched slot by slot
        ' to the buttons above. Mode 0/3 uses NumPad4/NumPad6; mode 2 uses NumPad8, NumPad2, Add
        ' and Subtract.
        ReDim lResponseKeys(glExpAFC(lType) - 1)
        Select Case glExpMode(lType)
            Case 0, 3
                lResponseKeys(0) = Keys.NumPad4
                lResponseKeys(1) = Keys.NumPad6
            Case 1

            Case 2
                lResponseKeys(0) = Keys.NumPad8
                lResponseKeys(1) = Keys.NumPad2
                lResponseKeys(2) = Keys.Add
                lResponseKeys(3) = Keys.Subtract
        End Select
        frmExp.SetResponseKeys(lResponseKeys, Keys.Add, Keys.Add)

        ' Color.Empty is passed here and in OnStartExperiment whenever the normal prompt is
        ' restored, as opposed to the red warnings.
        frmExp.SetRequestText(gszExpRequestText(lType), Color.Empty)

        ' The window is shown first and then positioned from rectPos.
        frmExp.Show()
        frmExp.SetSize(rectPos.Left, rectPos.Width, rectPos.Top, rectPos.Height)
    End Sub

    ''' <summary>
    ''' Returns 0 on success and a non-zero code on failure, so callers can tell whether the list
    ''' was rebuilt.
    ''' </summary>
    Public Function OnCreateItemList() As Integer
        Dim szError As String
        Dim i, j, k As Integer
        Dim lIndex As Integer

        With ItemList
            Select Case glExpType
                Case 0  'Constant
                    MsgBox("Procedure 'Constant' not implemented yet!", MsgBoxStyle.Exclamation, "Create Item List")
                    Return 1
                Case 1  'Adaptive
                    ' The checks run in order and the first failure sets szError. Both channel
                    ' tables and both electrode lists must exist and be non-empty before the list
                    ' is cleared.
                    If IsNothing(gfreqParL) Or IsNothing(gfreqParR) Then
                        szError = "No channels defined for Left and Right in Signal Tab!"
                    ElseIf IsNothing(glElL) Or IsNothing(glElR) Then
                        szError = "Electrodes have to be defined for left and right ear in Variables Tab!"
                    ElseIf glElL.Length = 0 Then
                        szError = "Electrode(s) left not specified."
                    ElseIf glElR.Length = 0 Then
                        szError = "Electrode(s) right not specified."
                    Else
                        .Clear()
                        ' One row per left electrode, right electrode and order. For example, 12
                        ' left and 12 right electrodes give 12 * 12 * 2 = 288 rows.
                        .ItemCount = (UBound(glElL) + 1) * (UBound(glElR) + 1) * 2
                        lIndex = 0
                        For i = 0 To UBound(glElL)
                            For j = 0 To UBound(glElR)
                                ' k is the innermost loop, so each electrode pair takes two
                                ' adjacent rows, ORDER 0 then ORDER 1. For example, L1/R1 fills
                                ' rows 0 and 1, and L1/R2 fills rows 2 and 3. INDEX is the 1-based
                                ' row number.
                                For k = 0 To 1
                                    .Item(lIndex, "INDEX") = TStr(lIndex + 1)
                                    ' Val followed by TStr stores the electrode as a normalized
                                    ' number string rather than the raw text from the variable
                                    ' list.
                                    .Item(lIndex, "EL LEFT") = TStr(Val(glElL(i)))
                                    .Item(lIndex, "EL RIGHT") = TStr(Val(glElR(j)))
                                    .Item(lIndex, "ORDER") = TStr(k)

                                    lIndex = lIndex + 1
                                Next
                            Next
                        Next
                        ' Exit Select leaves the Select on success and skips the GoTo E0 that the
                        ' failed checks fall through to.
                        Exit Select
                    End If
                    GoTo E0
            End Select

            ' After a rebuild the silence flag is cleared, so the next stimulation calls
            ' CreateSilence again.
            gblnSilenceCreated = False

            Return 0

E0:
            ' Any validation error reaches this point with its message already set. The Err.Number
            ' fallback only fills an empty message, and the returned code is forced to at least 1
            ' so failure is never reported as 0.
            If Len(szError) = 0 Then szError = TStr(Err.Number)
            MsgBox(szError, MsgBoxStyle.Critical, "Create Item List")

            If Err.Number = 0 Then Err.Number = 1
            Return Err.Number
        End With
    End Function

    ''' <summary>
    ''' Plays one item as two intervals. It fills szLeft, szRight and the timeout lTO for the
    ''' caller, returns "" on success, on an empty roving input or on cancel, and returns the error
    ''' text otherwise.
    ''' </summary>
    Public Function OnStimulateSelected(ByRef lRow As Integer, ByRef lTO As Integer, ByRef szLeft As String, ByRef szRight As String) As String
        Dim szError As String
        Dim lSilence As Integer

        Dim lTime As Long
        Dim lChan As Integer

        Dim sRovingLevel As Double
        Dim szInput As String

        With ItemList
            Select Case glExpType
                Case 0  'Constant
                    MsgBox("Procedure 'Constant' not implemented yet!", MsgBoxStyle.Exclamation, "Stimulate Selected")
                    GoTo E0

                Case 1  'Adaptive
                    If IsNothing(gfreqParL) Or IsNothing(gfreqParR) Then
                        szError = "No channels defined for Left and Right in Signal Tab!"
                        GoTo E1
                    End If

                    ' An empty answer, which is what the dialog's Cancel gives, ends the call
                    ' quietly through E0.
                    szInput = InputBox("Input additional roving level:", "Stimulate", "0")
                    If Len(szInput) = 0 Then GoTo E0
                    WaitHP(lTime, 0)
                    ' The extra roving is in amplitude units and is added on the left and
                    ' subtracted on the right. For example, with both ears at 100 and input 3,
                    ' left plays at 103 and right at 97.
                    sRovingLevel = Val(szInput)

                    'Load Stimulus:
                    lChan = Val(.Item(lRow, "EL LEFT"))
                    szLeft = ""
                    frmMain.SetStatus("Stimulus for the left ear:" & TStr(lChan) & "/" & TStr(gfreqParL(lChan - 1).sAmp + sRovingLevel))
                    szError = CreateStimulus(lChan, 0, gfreqParL(lChan - 1).sAmp + sRovingLevel, szLeft)
                    If Len(szError) Then GoTo E1

                    lChan = Val(.Item(lRow, "EL RIGHT"))
                    szRight = ""
                    frmMain.SetStatus("Stimulus for the right ear:" & TStr(lChan) & "/" & TStr(gfreqParR(lChan - 1).sAmp - sRovingLevel))
                    szError = CreateStimulus(lChan, 1, gfreqParR(lChan - 1).sAmp - sRovingLevel, szRight)
                    If Len(szError) Then GoTo E1

                    'Calc Timeout
                    lTO = 2 * (glExpIFC(glExpType) * glStimLength + (glExpIFC(glExpType) - 1) * glInterStimBreak)

                    ' ORDER chooses which ear's interval comes first; an item with no ORDER value
                    ' gives 0.
                    lSilence = .Item(lRow, "ORDER")
            End Select

            ' Both intervals pair one ear's stimulus with a silence file, so the silence must
            ' exist before loading.
            If Not gblnSilenceCreated Then CreateSilence()

            '********************************************************************
            'stimulate:
            '********************************************************************
            frmMain.SetStatus("Loading stimulus A")
            ' Interval A: ORDER 0 loads the left stimulus with right-side silence, and ORDER 1
            ' loads left-side silence with the right stimulus.
            If lSilence = 0 Then
                szError = LoadStimulationFile(szLeft, "silence_01", 0, 0)
            Else
                szError = LoadStimulationFile("silence_00", szRight, 0, 0)
            End If
            If Len(szError) Then GoTo E1

            ' Both outputs get status 3 after each load, here and again before interval B.
            frmMain.SetOutputStatus(0, 3)
            frmMain.SetOutputStatus(1, 3)

            'ISI
            If WaitHP(lTime, glPreStimBreak) Then GoTo E2

            ' gblnCancel set during the wait skips both intervals but still returns "".
            If gblnCancel Then
                'don't change status if canceled
                frmMain.SetStatus("Stimulation canceled")
            Else
                frmMain.SetStatus("Starting stimulation")
                szError = StartStimulation()
                If Len(szError) Then GoTo E1
                frmMain.SetStatus("Stimulation in process - Please wait...")
                szError = WaitForReady(lTO, 0)
                If Len(szError) Then GoTo E1

                WaitHP(lTime, 0)

                'Stimulate silence
                frmMain.SetStatus("Loading stimulus B")
                ' Interval B is the opposite ear of interval A, so each item presents both ears
                ' once.
                If lSilence = 0 Then
                    szError = LoadStimulationFile("silence_00", szRight, 0, 0)
                Else
                    szError = LoadStimulationFile(szLeft, "silence_01", 0, 0)
                End If
                If Len(szError) Then GoTo E1

                frmMain.SetStatus("Waiting for interstimulus break")
                frmMain.SetOutputStatus(0, 3)
                frmMain.SetOutputStatus(1, 3)

                'ISI
                If WaitHP(lTime, glPreStimVisu + glInterStimBreak + glPostStimVisu) Then GoTo E2

                'Stimulus B
                szError = StartStimulation()
                If Len(szError) Then GoTo E1
                frmMain.SetStatus("Stimulation in process - Please wait...")
                szError = WaitForReady(lTO, 0)
                If Len(szError) Then GoTo E1
            End If

' E0 and E2 both return "", so a caller cannot tell a cancel from a success by the return value
' alone.
E0:
            Return ""
E1:
            Return szError
E2:
            MsgBox("Stimulation canceled", MsgBoxStyle.Critical, "Stimulate Selected Item")
            Return ""
        End With
    End Function

    ''' <summary>
    ''' Builds every stimulus file for the selected electrodes, from threshold to comfort level in
    ''' adaptation steps. It first counts the files for a side, then creates them, updating a
    ''' progress bar and polling for cancel after each file.
    ''' </summary>
    Public Sub OnCreateAllStimuli()
        Dim szError As String
        Dim szStimulus As String

        Dim i As Integer
        Dim lGlobal, lLocal, lMaxGlobal As Integer
        Dim lChan As Integer
        Dim sAmp As Double

        Select Case glExpType
            Case 0  'Constant
                MsgBox("Procedure 'Constant' not implemented yet!", MsgBoxStyle.Exclamation, "Create All Stimuli")
                GoTo E0
            Case 1  'Adaptive
                If IsNothing(gfreqParL) Or IsNothing(gfreqParR) Then
                    szError = "No channels defined for Left and Right in Signal Tab!"
                    GoTo E1
                End If

                'Calculate Maximum Global Value
                lMaxGlobal = 0

                'Left:
                For i = 0 To UBound(glElL)
                    With gfreqParL(CInt(glElL(i)) - 1)
                        'calculate min&max Local:
                        Dim lMinL As Integer = CInt(Fix((.sTHR - .sAmp) / gsAdaptationStep))
                        Dim lMaxL As Integer = CInt(Fix((.sMCL - .sAmp) / gsAdaptationStep))


                        For lLocal = lMinL To lMaxL
                            lMaxGlobal = lMaxGlobal + 1
                        Next
                    End With
                Next

                frmMain.SetStatus("Creating all stimuli for the left channel")

                'Create
                lGlobal = 0
                For i = 0 To UBound(glElL)
                    lChan = CInt(glElL(i))
                    With gfreqParL(lChan - 1)
                        'set variables to MCL or hearing threshold:
                        Dim lMinL As Integer = CInt(Fix((.sTHR - .sAmp) / gsAdaptationStep))
                        Dim lMaxL As Integer = CInt(Fix((.sMCL - .sAmp) / gsAdaptationStep))

                        For lLocal = lMinL To lMaxL
                            ' Levels are whole steps around the current amplitude. For example,
                            ' amp 100, THR 90, MCL 110, step 2 gives lLocal -5 to 5 and 11 files
                            ' from 90 to 110.
                            sAmp = lLocal * gsAdaptationStep + .sAmp

                            'Get Stimulation filename
                            szStimulus = CreateStimFileName(lChan, sAmp, 0)

                            'Create Stimulus
                            frmMain.SetStatus("Stimulus for the left ear:" & TStr(lChan) & "/" & TStr(sAmp))
                            szError = CreateStimulus(lChan, 0, CSng(sAmp), szStimulus)
                            If Len(szError) Then GoTo E1

                            'Set progress bar
                            lGlobal = lGlobal + 1
                            ' DoEvents lets the cancel control run between files; gblnCancel is
                            ' checked after each file, so at most one file is finished after a
                            ' cancel.
                            frmMain.SetProgressbar(lGlobal / lMaxGlobal * 100.0)
                            Application.DoEvents()
                            If gblnCancel Then GoTo E2
                        Next
                    End With
                Next

                'Calculate Maximum Global Value
                lMaxGlobal = 0

                'Right:
                For i = 0 To UBound(glElR)
                    With gfreqParR(CInt(glElR(i)) - 1)
                        'calculate mincalc & maxcalc local:
                        Dim lMinL As Integer = CInt(Fix((.sTHR - .sAmp) / gsAdaptationStep))
                        Dim lMaxL As Integer = CInt(Fix((.sMCL - .sAmp) / gsAdaptationStep))


                        For lLocal = lMinL To lMaxL
                            lMaxGlobal = lMaxGlobal + 1
                        Next
                    End With
                Next

                frmMain.SetStatus("Creating all stimuli for the right channel")

                'Create
                lGlobal = 0
                For i = 0 To UBound(glElR)
                    lChan = CInt(glElR(i))
                    With gfreqParR(lChan - 1)
                        'set variables to MCL or hearing threshold:
                        Dim lMinL As Integer = CInt(Fix((.sTHR - .sAmp) / gsAdaptationStep))
                        Dim lMaxL As Integer = CInt(Fix((.sMCL - .sAmp) / gsAdaptationStep))

                        For lLocal = lMinL To lMaxL
                            sAmp = lLocal * gsAdaptationStep + .sAmp

                            'Get Stimulation filename
                            szStimulus = CreateStimFileName(lChan, sAmp, 1)

                            'Create Stimulus
                            frmMain.SetStatus("Stimulus for the right ear:" & VB6.Format(lChan, "#0") & "/" & VB6.Format(sAmp, "0.0"))
                            szError = CreateStimulus(lChan, 1, CSng(sAmp), szStimulus)
                            If Len(szError) Then GoTo E1

                            'Set progress bar
                            lGlobal = lGlobal + 1
                            frmMain.SetProgressbar(lGlobal / lMaxGlobal * 100.0)
                            Application.DoEvents()
                            If gblnCancel Then GoTo E2
                        Next
                    End With
                Next
        End Select

        ' Silence is made after all stimuli on success only; errors and cancels leave through
        ' E1/E2 before this line.
        If Not gblnSilenceCreated Then CreateSilence()

        frmMain.SetStatus("All stimuli created.")

E0:
        Exit Sub
E1:
        MsgBox(szError, MsgBoxStyle.Critical, "Create All Stimuli")
        Exit Sub
E2:
        frmMain.SetStatus("Creating of stimuli canceled!")
        Exit Sub
    End Sub

    Public Sub OnStimulateAll()
        ' Running every item in sequence is refused for this experiment with an information
        ' message.
        MsgBox("Not implemented (because of additional level roving)!", MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, "Stimulate All")
    End Sub

    ''' <summary>
    ''' Runs the adaptive balance over every item. It returns "" when finished or for the Constant
    ''' type, "Experiment Canceled" on a cancel or exit response, and "Experiment Error: " followed
    ''' by the message on any failure.
    ''' </summary>
    Public Function OnStartExperiment(ByRef lRow As Integer) As String
        Dim szError As String

        Dim szLeft, szRight As String
        Dim sElLeft, sElRight As Double
        Dim sAmpLeft, sAmpRight As Single

        Dim lOrder As Integer
        Dim sRoving As Double

        Dim lResponse As Integer
        Dim lTime As Long

        Dim szStim As String

        Dim bWarning As Boolean
        Dim lReversals As Integer

        frmExp.SetProgress(0.0, "")

        frmExp.SetRequestText(gszExpRequestText(glExpType), Color.Empty)

        ' The subject screen is prepared before the type check, so it is shown even when the
        ' Constant type is refused.
        frmExp.ShowBlankScreen(gblnExpOnTop)
        frmExp.DisableResponse()
        frmExp.ShowStartScreen()

        If Not gblnSilenceCreated Then CreateSilence()

        With ItemList
            Select Case glExpType
                Case 0  'Constant
                    MsgBox("Procedure 'Constant' not implemented yet!", MsgBoxStyle.Exclamation, "Start Experiment")
                    GoTo E0

                Case 1  'Adaptive
                    If IsNothing(gfreqParL) Or IsNothing(gfreqParR) Then
                        szError = "No channels defined in Signal Tab!"
                        GoTo E2
                    End If


                    'Repeat with next item:
                    frmMain.SetStatus("Waiting for subject...")
                    ' Waits for a start response. Only codes 256, 257 and 258, or a cancel, end
                    ' the wait, and 258 ends the experiment like a cancel.
                    frmExp.EnableResponse(False)
                    lResponse = -1  'Timeout
                    Do
                        Application.DoEvents()
                        frmExp.GetResponse(lResponse, Date.MinValue)
                    Loop Until lResponse = 256 Or lResponse = 258 Or lResponse = 257 Or gblnCancel

                    frmExp.DisableResponse()

                    If gblnCancel Then GoTo E1
                    If lResponse = 258 Then GoTo E1

                    Do
                        ' ItemStamp("*") marks the current item before its values are read, once
                        ' per item.
                        .ItemStamp("*")
                        sElLeft = CInt(.Item(.ItemIndex, "EL LEFT"))
                        sElRight = CInt(.Item(.ItemIndex, "EL RIGHT"))
                        lOrder = CInt(.Item(.ItemIndex, "ORDER"))
                        ' Random starting offset in whole steps within +/- the roving range. For
                        ' example, roving 3 with step 1 gives 6*Rnd() - 3, rounded by CInt to
                        ' -3..3; roving 0 gives 0.
                        sRoving = CInt(2 * Int(gsRovingLevel / gsAdaptationStep) * Rnd() - Int(gsRovingLevel / gsAdaptationStep))
                        szStim = "[Start] El L: " & TStr(sElLeft) & " El R: " & TStr(sElRight) & " "
                        ' lReversals counts every left or right answer, not only changes of
                        ' direction.
                        lReversals = 0
                        bWarning = False

                        'start adaptation
                        Do
                            'play stimulus A:=============================================================
                            frmExp.ShowStimScreen(256, 0)
                            WaitHP(lTime, 0)

                            ' While a warning is pending, the limit checks below are skipped, so
                            ' sAmpRight keeps the value from the previous pass.
                            If bWarning Then
                                frmExp.SetRequestText("Bitte überprüfen Sie Ihre Entscheidungen mehrfach!", Color.Red)
                                bWarning = True
                            Else
                                bWarning = False
                                'Min&Max Orthogonal (kein Problem der Elektrode)
                                'left:
                                With gfreqParL(CInt(sElLeft) - 1)
                                    ' sRoving is clamped so the left level stays between THR and
                                    ' MCL. For example, amp 100, MCL 110, THR 90, step 2 allows
                                    ' -5..5. Hitting a limit sets the warning and a red notice.
                                    If sRoving > Fix((.sMCL - .sAmp) / gsAdaptationStep) Then
                                        sRoving = Fix((.sMCL - .sAmp) / gsAdaptationStep)
                                        bWarning = True
                                        frmExp.SetRequestText("Maximum links erreicht", Color.Red)
                                    ElseIf sRoving < Fix((.sTHR - .sAmp) / gsAdaptationStep) Then
                                        sRoving = Fix((.sTHR - .sAmp) / gsAdaptationStep)
                                        bWarning = True
                                        frmExp.SetRequestText("Minimum links erreicht", Color.Red)
                                    End If
                                End With

                                'right:
                                With gfreqParR(CInt(sElRight) - 1)
                                    ' The right ear moves opposite to the left, so its limits are
                                    ' tested against -sRoving.
                                    If -sRoving > Fix((.sMCL - .sAmp) / gsAdaptationStep) Then
                                        sRoving = -Fix((.sMCL - .sAmp) / gsAdaptationStep)
                                        bWarning = True
                                        frmExp.SetRequestText("Maximum rechts erreicht", Color.Red)
                                    ElseIf -sRoving < Fix((.sTHR - .sAmp) / gsAdaptationStep) Then
                                        sRoving = -Fix((.sTHR - .sAmp) / gsAdaptationStep)
                                        bWarning = True
                                        frmExp.SetRequestText("Minimum rechts erreicht", Color.Red)
                                    End If

                                    ' The right level goes down by the same number of steps that
                                    ' the left goes up.
                                    sAmpRight = .sAmp - sRoving * gsAdaptationStep
                                End With
                            End If

                            If Not bWarning Then frmExp.SetRequestText(gszExpRequestText(glExpType), Color.Empty)

                            'Create stim A if not existing:
                            sAmpLeft = gfreqParL(CInt(sElLeft) - 1).sAmp + sRoving * gsAdaptationStep
                            szStim += " Left: " & TStr(sAmpLeft) & " Right: " & TStr(sAmpRight)
                            frmMain.SetStatus(szStim)
                            'Stim A left:
                            szLeft = CreateStimFileName(CInt(sElLeft), sAmpLeft, 0)
                            ' Files are only created when missing, so levels made earlier or by
                            ' OnCreateAllStimuli are reused.
                            If Not CheckStimulationFile(szLeft) Then
                                szError = CreateStimulus(CInt(sElLeft), 0, sAmpLeft, szLeft)
                                If Len(szError) Then GoTo E2
                            End If

                            'Stim A right
                            szRight = CreateStimFileName(CInt(sElRight), sAmpRight, 1)
                            If Not CheckStimulationFile(szRight) Then
                                szError = CreateStimulus(CInt(sElRight), 1, sAmpRight, szRight)
                                If Len(szError) Then GoTo E2
                            End If

                            'Stimulate now:
                            If lOrder = 0 Then
                                szError = LoadStimulationFile(szLeft, AppendExtension("silence_01"), 0, 0)
                            Else
                                szError = LoadStimulationFile(AppendExtension("silence_00"), szRight, 0, 0)
                            End If
                            If Len(szError) Then GoTo E2

                            frmMain.SetOutputStatus(0, 3)
                            frmMain.SetOutputStatus(1, 3)


                            If WaitHP(lTime, glPreStimBreak) Then GoTo E1
                            frmExp.ShowStimScreen(0, 0)
                            If WaitHP(lTime, glPreStimVisu) Then GoTo E1
                            szError = StartStimulation()
                            If Len(szError) Then GoTo E2

                            ' Each interval may take up to twice the stimulus length before
                            ' WaitForReady returns an error.
                            szError = WaitForReady(2 * glStimLength, 0)
                            If Len(szError) Then GoTo E2

                            'ISI
                            If WaitHP(lTime, 0) Then GoTo E1
                            ' When the post-stimulus display is shorter than the break, the screen
                            ' is reset before loading B, so the load happens during the remaining
                            ' break. Otherwise (next block) B is loaded first and the screen is
                            ' reset after the display time.
                            If glPostStimVisu < glInterStimBreak Then
                                If WaitHP(lTime, glPostStimVisu) Then GoTo E1
                                frmExp.ShowStimScreen(256, 0)
                            End If

                            If lOrder = 0 Then
                                szError = LoadStimulationFile(AppendExtension("silence_00"), szRight, 0, 0)
                            Else
                                szError = LoadStimulationFile(szLeft, AppendExtension("silence_01"), 0, 0)
                            End If
                            If Len(szError) Then GoTo E2

                            If glPostStimVisu >= glInterStimBreak Then
                                If WaitHP(lTime, glPostStimVisu) Then GoTo E1
                                frmExp.ShowStimScreen(256, 0)
                            End If

                            frmMain.SetOutputStatus(0, 3)
                            frmMain.SetOutputStatus(1, 3)

                            If WaitHP(lTime, glInterStimBreak) Then GoTo E1
                            frmExp.ShowStimScreen(1, 0)

                            'Wait for pre Visu
                            If WaitHP(lTime, glPreStimVisu) Then GoTo E1

                            'play stimulus B:=========================================
                            szError = StartStimulation()
                            If Len(szError) Then GoTo E2
                            szError = WaitForReady(2 * glStimLength, 0)
                            If Len(szError) Then GoTo E2

                            'Wait for post stimulus visualization
                            If WaitHP(lTime, glPostStimVisu) Then GoTo E1
                            frmExp.ShowStimScreen(256, 0)
                            frmExp.SetRequestText(gszExpRequestText(glExpType), Color.Empty)
                            frmExp.EnableResponse(False)

                            'Set new level by adaptation:
                            lResponse = -1  'Timeout
                            ' The answer is accepted only when GetResponse reports one whose code
                            ' is at most glExpAFC or is 258; a cancel also ends the wait.
                            Do
                                Application.DoEvents()
                            Loop Until (frmExp.GetResponse(lResponse, Date.MinValue) Or gblnCancel) AndAlso (lResponse <= glExpAFC(glExpType) Or lResponse = 258 Or gblnCancel)
                            frmExp.DisableResponse()

                            If gblnCancel Then GoTo E1
                            If lResponse = 258 Then
                                'Test exit
                                GoTo E1
                            End If

                            ' With ORDER 1 the intervals are swapped, so answers 0 and 1 are
                            ' swapped to keep 0 meaning left and 1 meaning right.
                            If lOrder = 1 Then
                                If lResponse = 0 Then lResponse = 1 Else If lResponse = 1 Then lResponse = 0
                            End If

                            ' Answer 0 raises the left level and lowers the right by one step,
                            ' answer 1 does the reverse, and answers 2 and 3 keep the level and
                            ' set the warning for the next pass.
                            Select Case lResponse
                                Case 0
                                    sRoving += 1
                                    szStim = "[Left] "
                                    lReversals = lReversals + 1
                                    bWarning = False
                                Case 1
                                    sRoving -= 1
                                    szStim = "[Right] "
                                    lReversals = lReversals + 1
                                    bWarning = False
                                Case 2, 3
                                    szStim = "[Repeat] "
                                    bWarning = True
                            End Select

                        Loop Until Not lResponse = 0 And Not lResponse = 1 And lReversals > 2

                        .Item(.ItemIndex, "AMP LEFT") = TStr(sAmpLeft)
                        .Item(.ItemIndex, "AMP RIGHT") = TStr(sAmpRight)
                        ' CInt(True) is -1 in VB, so answer 2 stores 1 and answers 1, 3 and others
                        ' store 0.
                        .Item(.ItemIndex, "VALID") = TStr(-1 * CInt(lResponse = 2))

                    Loop Until .NextItem(-1.0F)

            End Select

            ' Reached only after NextItem ends the item loop; cancel and error paths return before
            ' this line.
            frmExp.ShowEndScreen()
            frmMain.SetStatus("Experiment finished.")

E0:
            Return ""

E1:
            Return "Experiment Canceled"

E2:
            Return "Experiment Error: " & szError
        End With

    End Function

    Public Sub OnSnapshot()
    End Sub

    Public Sub OnConnect()
        ' Connecting marks both ears as connected.
        gblnConnectLeft = True
        gblnConnectRight = True
    End Sub

    Public Sub OnDisconnect()
        ' Disconnecting clears the silence flag, so the next stimulation or experiment calls
        ' CreateSilence again.
        gblnSilenceCreated = False
    End Sub

    Public Sub OnOutputResponse(ByRef szCmd As String, ByRef varArgs() As Object)

    End Sub

End Module
