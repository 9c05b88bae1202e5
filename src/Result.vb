''' <summary>
''' Builds summary tables from the valid rows of FWintern.ItemList by grouping rows on their left
''' and right electrode numbers, and shows each table in a new frmResult window. Execute maps an
''' index to one of two builders. One builds a matrix of the glElL electrodes against the glElR
''' electrodes, holding either item counts or mean amplitudes. The other lists each electrode pair
''' found in the data with its mean amplitudes and, in advanced mode, population standard
''' deviations. Both builders fill rForm.ResultList, set the title from their totals and a PostFix
''' tag, then show the form and fit its columns.
''' </summary>
Module Result

    ''' <summary>
    ''' One accumulator per distinct left/right electrode pair, filled while scanning the item list;
    ''' the mean is the sum divided by lCnt.
    ''' </summary>
    Private Structure ResultEntry
        Dim lElL As Integer     'Electrode Left Semisphere
        Dim lElR As Integer     'Electrode Right Semisphere
        Dim sSumL As Double     'Sum of amplitude (left). (Sum of amplitudes)/Count is equal to average value
        Dim sSumR As Double     'Sum of amplitude (right)
        ''' <summary>
        ''' When amplitudes are kept, lCnt is also the next free slot in sAmpsL and sAmpsR.
        ''' </summary>
        Dim lCnt As Integer     'Total number of items
        Dim sAmpsL() As Double  'Amplitude values of items (left)
        Dim sAmpsR() As Double  'Amplitude values of items (right)
    End Structure

    ''' <summary>
    ''' Indexes 0 and 1 give the count and mean matrices, and 2 and 3 give the plain and advanced
    ''' pair lists; any other index only shows an error box.
    ''' </summary>
    Public Sub Execute(ByRef lIndex As Integer)
        Select Case lIndex
            Case 0
                ShowMeanAmplitudes(0)
            Case 1
                ShowMeanAmplitudes(1)
            Case 2
                BinauralAmpElValues(False)
            Case 3
                BinauralAmpElValues(True)
            Case Else
                MsgBox("Execute #" & lIndex & " not provided", MsgBoxStyle.Critical, "Result: Execute")
        End Select
    End Sub

    Private Sub AmplitudeSignalTable()
        MsgBox("not implemented yet...")
    End Sub

    ''' <summary>
    ''' lMode 0 writes the number of valid items into each cell; any other value writes the mean
    ''' left and right amplitudes joined by " : ". Rows follow glElL and columns follow glElR, and
    ''' row 0 and column 0 hold the bold headers.
    ''' </summary>
    Private Sub ShowMeanAmplitudes(ByRef lMode As Integer)
        Dim rForm As New frmResult
        Dim lELl, lELr As Integer
        Dim lIndexL, lIndexR, lCnt, lIndexTemp As Integer
        Dim dSumAmpL, dSumAmpR As Double
        ' dSumV totals valid items over all cells, and dCntV counts the cells that had at least
        ' one, for the title.
        Dim dSumV, dCntV As Integer

        rForm.Init()

        dSumV = 0
        dCntV = 0

        With rForm.ResultList

            ' This check runs before any column is added, so an empty electrode list ends with the
            ' message and the form is never shown.
            If glElL.Length < 1 Or glElR.Length < 1 Then
                MsgBox("No electrodes specified.", MsgBoxStyle.Critical)
                Exit Sub
            End If

            .AddCol("", clsItemList.ItemListFlags.ifString, "", 0, 0)
            ' One header row plus one row per left electrode; columns are added one at a time, the
            ' first here for the left labels.
            .ItemCount = UBound(glElL) + 2

            .Item(0, 0) = "El L \ El R"
            ' The grid indexer takes column first, then row, the reverse order of
            ' ResultList.Item(row, col).
            rForm.dgvResult.Item(0, 0).Style.Font = New Font(rForm.dgvResult.Font, FontStyle.Bold)

            For lIndexR = 1 To UBound(glElR) + 1
                .AddCol("", clsItemList.ItemListFlags.ifString, "", 0, 0)
                .Item(0, lIndexR) = TStr(Val(glElR(lIndexR - 1)))
                rForm.dgvResult.Item(lIndexR, 0).Style.Font = New Font(rForm.dgvResult.Font, FontStyle.Bold)
            Next lIndexR

            For lIndexL = 1 To UBound(glElL) + 1
                .Item(lIndexL, 0) = TStr(Val(glElL(lIndexL - 1)))
                rForm.dgvResult.Item(0, lIndexL).Style.Font = New Font(rForm.dgvResult.Font, FontStyle.Bold)
            Next lIndexL

            With FWintern.ItemList
                For lELl = 0 To UBound(glElL)
                    For lELr = 0 To UBound(glElR)

                        dSumAmpL = 0
                        dSumAmpR = 0
                        lCnt = 0

                        For lIndexTemp = 0 To .ItemCount - 1
                            ' Electrode numbers are compared through Val on both sides, and the
                            ' whole item list is scanned once for every cell.
                            If Val(.Item(lIndexTemp, "EL LEFT")) = Val(glElL(lELl)) And _
                               Val(.Item(lIndexTemp, "EL RIGHT")) = Val(glElR(lELr)) Then
                                ' Only items whose VALID field equals 1 count toward a cell.
                                If Val(.Item(lIndexTemp, "VALID")) = 1 Then
                                    dSumAmpL = dSumAmpL + Val(.Item(lIndexTemp, "AMP LEFT"))
                                    dSumAmpR = dSumAmpR + Val(.Item(lIndexTemp, "AMP RIGHT"))
                                    lCnt = lCnt + 1
                                End If
                            End If
                        Next lIndexTemp


                        ' Example: cells with 3, 0 and 2 valid items give dSumV 5 and dCntV 2, so
                        ' the title reads "5 Items in 2 Conditions".
                        If lMode = 0 Then
                            rForm.ResultList.Item(lELl + 1, lELr + 1) = TStr(lCnt)
                            If lCnt > 0 Then dCntV = dCntV + 1
                            dSumV = dSumV + lCnt
                        Else
                            ' A cell with no valid items stays empty in mean mode, so there is no
                            ' division by zero. Example: sums of 30 and 12 over 3 items show 10
                            ' and 4.
                            If lCnt > 0 Then
                                rForm.ResultList.Item(lELl + 1, lELr + 1) = TStr(Math.Round(dSumAmpL / lCnt, 1)) & " : " & _
                                                                            TStr(Math.Round(dSumAmpR / lCnt, 1))
                                If lCnt > 0 Then dCntV = dCntV + 1
                                dSumV = dSumV + lCnt
                            End If
                        End If
                    Next lELr
                Next lELl
            End With

        End With

        ' If nothing valid was found, the message box replaces the window.
        If lMode = 0 Then
            If dSumV = 0 Then
                MsgBox("No Valid Items in Item List!", MsgBoxStyle.Exclamation, "Summary of Valid Items")
                Exit Sub
            Else
                If dSumV = 1 Then
                    rForm.Text = "Summary of Valid Items (Total: 1 Item in 1 Condition)"
                ElseIf dSumV > 1 And dCntV = 1 Then
                    rForm.Text = "Summary of Valid Items (Total: " & TStr(dSumV) & " Items in 1 Condition)"
                Else
                    rForm.Text = "Summary of Valid Items (Total: " & TStr(dSumV) & " Items in " & TStr(dCntV) & " Conditions)"
                End If
                rForm.PostFix = "valid"
            End If
        Else
            If dSumV = 0 Then
                MsgBox("No Valid Items in Item List!", MsgBoxStyle.Exclamation, "Mean Amplitude Values")
                Exit Sub
            Else
                If dSumV = 1 Then
                    rForm.Text = "Mean Amplitude Values (Total: 1 Item in 1 Condition)"
                ElseIf dSumV > 1 And dCntV = 1 Then
                    rForm.Text = "Mean Amplitude Values (Total: " & TStr(dSumV) & " Items in 1 Condition)"
                Else
                    rForm.Text = "Mean Amplitude Values (Total: " & TStr(dSumV) & " Items in " & TStr(dCntV) & " Conditions)"
                End If
                rForm.PostFix = "mean"
            End If
        End If

        ' Column widths are fitted after Show, once the grid holds its final content.
        rForm.Show()
        rForm.ResultList.SetOptimalColWidth()
    End Sub

    ''' <summary>
    ''' Groups valid items by electrode pair in order of first appearance and lists each pair with
    ''' its mean amplitudes. bAdvanced adds standard deviations and the item count per pair.
    ''' </summary>
    Private Sub BinauralAmpElValues(Optional ByRef bAdvanced As Boolean = False)
        Dim rForm As New frmResult
        Dim lIndex, lIndex2, lIndexTemp As Integer
        Dim lElL, lElR As Integer
        ' rResult grows by one entry for each new pair, and lUbound is its last index, -1 while it
        ' is empty.
        Dim rResult() As ResultEntry = Nothing
        Dim lUbound As Integer = -1
        Dim dTemp1, dTemp2 As Double
        ' dSum counts the valid items across all pairs, for the title.
        Dim dSum As Single
        Dim sPre As String

        rForm.Init()

        dSum = 0
        sPre = ""

        With FWintern.ItemList


            If .ItemCount = 0 Then

                Exit Sub

            End If

            lUbound = -1

            For lIndexTemp = 0 To .ItemCount - 1
                ' Here any VALID value above zero counts.
                If Val(.Item(lIndexTemp, "VALID")) > 0 Then

                    lElL = .Item(lIndexTemp, "EL LEFT")
                    lElR = .Item(lIndexTemp, "EL RIGHT")

                    If lUbound > -1 Then

                        lIndex = -1
                        For lIndex2 = 0 To lUbound
                            If rResult(lIndex2).lElL = lElL And rResult(lIndex2).lElR = lElR Then
                                lIndex = lIndex2
                                Exit For
                            End If
                        Next lIndex2

                        ' After Exit For, lIndex2 is the found index. If the loop runs out, it is
                        ' lUbound + 1, which marks a new pair that gets a fresh zeroed entry.
                        If lIndex2 > lUbound Then
                            'no entry found, add
                            lUbound = lUbound + 1
                            ReDim Preserve rResult(lUbound)
                            lIndex2 = lUbound
                        End If
                    Else
                        'no entry found, add
                        ReDim rResult(0)
                        lUbound = 0
                        lIndex2 = lUbound
                    End If

                    rResult(lIndex2).lElL = lElL
                    rResult(lIndex2).lElR = lElR

                    If bAdvanced = True Then
                        ' Both arrays grow to lCnt + 1 slots and the value is written at index
                        ' lCnt before lCnt is incremented, so the arrays always hold lCnt values.
                        ReDim Preserve rResult(lIndex2).sAmpsL(rResult(lIndex2).lCnt)
                        ReDim Preserve rResult(lIndex2).sAmpsR(rResult(lIndex2).lCnt)
                        rResult(lIndex2).sAmpsL(rResult(lIndex2).lCnt) = Val(.Item(lIndexTemp, "AMP LEFT"))
                        rResult(lIndex2).sAmpsR(rResult(lIndex2).lCnt) = Val(.Item(lIndexTemp, "AMP RIGHT"))
                    End If

                    rResult(lIndex2).sSumL = rResult(lIndex2).sSumL + Val(.Item(lIndexTemp, "AMP LEFT"))
                    rResult(lIndex2).sSumR = rResult(lIndex2).sSumR + Val(.Item(lIndexTemp, "AMP RIGHT"))
                    rResult(lIndex2).lCnt = rResult(lIndex2).lCnt + 1

                    dSum += 1

                End If
            Next lIndexTemp
        End With

        ' If there are no valid items, rResult stays empty and the form is not shown.
        If lUbound = -1 Then
            MsgBox("Electrode pairs not found.", MsgBoxStyle.Critical)
            Exit Sub
        End If

        With rForm.ResultList

            .AddCol("El L", clsItemList.ItemListFlags.ifString, "", 0, 0)
            .AddCol("El R", clsItemList.ItemListFlags.ifString, "", 0, 0)

            .AddCol("AMP LEFT", clsItemList.ItemListFlags.ifString, "", 0, 0)
            .AddCol("AMP RIGHT", clsItemList.ItemListFlags.ifString, "", 0, 0)

            ' The advanced columns come at indexes 4, 5 and 6, after the two electrode columns and
            ' the two mean columns.
            If bAdvanced = True Then
                .AddCol("Std L", clsItemList.ItemListFlags.ifString, "", 0, 0)
                .AddCol("Std R", clsItemList.ItemListFlags.ifString, "", 0, 0)
                .AddCol("Number of Items", clsItemList.ItemListFlags.ifString, "", 0, 0)
                sPre = "Advanced "
            End If

            .ItemCount = lUbound + 1

            For lIndexTemp = 0 To lUbound

                .Item(lIndexTemp, 0) = TStr(rResult(lIndexTemp).lElL)
                .Item(lIndexTemp, 1) = TStr(rResult(lIndexTemp).lElR)

                ' Every stored pair has lCnt of at least 1, so this division cannot be by zero.
                .Item(lIndexTemp, 2) = TStr(Math.Round(rResult(lIndexTemp).sSumL / rResult(lIndexTemp).lCnt, 1))
                .Item(lIndexTemp, 3) = TStr(Math.Round(rResult(lIndexTemp).sSumR / rResult(lIndexTemp).lCnt, 1))

                If bAdvanced = True Then

                    .Item(lIndexTemp, 6) = TStr(rResult(lIndexTemp).lCnt)

                    dTemp1 = 0
                    dTemp2 = 0
                    For lIndex = 0 To Proc.GetUbound(rResult(lIndexTemp).sAmpsL)
                        ' Sums the squared deviations from the pair mean. Example: amplitudes 2
                        ' and 4 give a mean of 3 and a sum of 2, and sqrt(2 / 2) = 1.
                        dTemp1 = dTemp1 + (rResult(lIndexTemp).sAmpsL(lIndex) - (rResult(lIndexTemp).sSumL / rResult(lIndexTemp).lCnt)) ^ 2
                        dTemp2 = dTemp2 + (rResult(lIndexTemp).sAmpsR(lIndex) - (rResult(lIndexTemp).sSumR / rResult(lIndexTemp).lCnt)) ^ 2
                    Next lIndex

                    ' Dividing by lCnt rather than lCnt - 1 gives the population standard
                    ' deviation.
                    .Item(lIndexTemp, 4) = TStr(Math.Round(System.Math.Sqrt(dTemp1 / rResult(lIndexTemp).lCnt), 1))
                    .Item(lIndexTemp, 5) = TStr(Math.Round(System.Math.Sqrt(dTemp2 / rResult(lIndexTemp).lCnt), 1))

                End If

            Next lIndexTemp
        End With

        ' The title counts items from dSum and conditions as the number of distinct pairs, which
        ' is the row count.
        If dSum = 1 Then
            rForm.Text = sPre & "Amplitude-Electrode Pairs (Total: 1 Item in 1 Condition)"
        ElseIf dSum > 1 And rForm.ResultList.ItemCount = 1 Then
            rForm.Text = sPre & "Amplitude-Electrode Pairs (Total: " & TStr(dSum) & " Items in 1 Condition)"
        Else
            rForm.Text = sPre & "Amplitude-Electrode Pairs (Total: " & TStr(dSum) & " Items in " & TStr(rForm.ResultList.ItemCount) & " Conditions)"
        End If

        rForm.PostFix = "ampel"
        rForm.Show()
        rForm.ResultList.SetOptimalColWidth()
    End Sub

End Module
