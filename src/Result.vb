' Builds summary tables of trial results from the framework's item list and shows them in a result
' form, and can also open the stimulus calculator. Execute dispatches on an index to either
' summary or to the calculator. Both summaries follow the same path: read each row of
' FWintern.ItemList into an Item, fold rows with identical stimulus parameters into one group in a
' working array, trim that array and sort it with SortArray, then write one result-list row per
' group. INISettings.glExpType selects which columns are read, matched, sorted and shown. The
' grouping, SortArray and the table filling must therefore agree on the same keys for each type.
' The module holds no fields of its own; each call works on locals and on the shared settings and
' item list.
Option Strict Off
Option Explicit On

Imports System.Math

''' <summary>
''' Friend module, so Execute is reachable from anywhere in the assembly while the summary builders
''' and SortArray stay private to it.
''' </summary>
Friend Module Result

    ''' <summary>
    ''' lIndex picks the action: 0 for percentage correct, 1 for d-prime scores, 2 for the stimulus
    ''' calculator, and any other value, negatives included, gives an error box naming the index.
    ''' For indices 0 to 2 nothing at all happens when glExpType is outside 0 to 2, since none of
    ''' the inner Select blocks has a Case Else. lIndex is ByRef but is never assigned here.
    ''' </summary>
    Public Sub Execute(ByRef lIndex As Integer)
        ' A calculator instance is constructed on every call, even when index 2 is not chosen or
        ' its guard fails; only the index-2 branch shows it.
        Dim f As New StimulusCalculator

        Select Case lIndex
            Case 0
                ' Percentage correct needs no external computation, so unlike the other two
                ' actions it runs without checking the output state.
                Select Case INISettings.glExpType
                    Case 0, 1, 2 : ShowCorrectPercentagePitchSIPI()

                End Select

            Case 1
                Select Case INISettings.glExpType
                    Case 0, 1, 2
                        ' Both conditions must hold: gblnOutputStable is set and the output mode
                        ' is not genVocoder. The d-prime path sends commands through STIM.Matlab,
                        ' so it is blocked unless this guard passes.
                        If gblnOutputStable And Not INISettings.gStimOutput = STIM.GENMODE.genVocoder Then
                            ShowdPrimeScoresPitchSIPI()
                        Else
                            MsgBox("You have to be connected to MATLAB." & vbNewLine & "Hint: You might not use Electrical Vocoder (Settings -> General)", MsgBoxStyle.Critical, "Result: d'-Scores")
                        End If
                End Select

            Case 2
                Select Case INISettings.glExpType
                    Case 0, 1, 2
                        If gblnOutputStable And Not INISettings.gStimOutput = STIM.GENMODE.genVocoder Then
                            ' Opened under the same guard as the d-prime scores, with its own
                            ' title on the failure message.
                            f.Show()
                        Else
                            MsgBox("You have to be connected to MATLAB." & vbNewLine & "Hint: You might not use Electrical Vocoder (Settings -> General)", MsgBoxStyle.Critical, "Result: Stimulus Calculator")
                        End If
                End Select

            Case Else : MsgBox("Execute #" & TStr(lIndex) & " not provided", MsgBoxStyle.Critical, "Result: Execute")
        End Select
    End Sub

    ''' <summary>
    ''' Groups the scored rows by stimulus parameters and reports, for each group, the number of
    ''' rows, the summed CORRECT values and their ratio as a percentage. Only rows with a non-empty
    ''' CORRECT cell count, and they are dropped before any matching. An empty list returns
    ''' silently, while a list with no scored rows gives a critical message.
    ''' </summary>
    Private Sub ShowCorrectPercentagePitchSIPI()
        ' myItem is reused for every row. Fields that a branch never writes keep their earlier
        ' value, so for type 0 sTargetPP and sTargetSipiFactor stay at zero in every group.
        Dim myItem As Item
        Dim i, j As Integer
        'UPGRADE_NOTE: Object frmResult may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
        Dim frm As New frmResult
        'UPGRADE_NOTE: clsItemList was upgraded to ExpSuite.clsItemList. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="A9E4979A-37FA-4718-9994-97DD76ED70A7"'
        Dim Lst As clsItemList
        ' Working array with one slot per list row, because there can never be more groups than
        ' rows; it is trimmed to ItemsCnt after the loop.
        Dim ItemsArr() As Item
        ' Number of groups filled so far, which is also the slot where the next new group is
        ' written.
        Dim ItemsCnt As Integer
        ' Used as a flag: 1 once a matching group is found, otherwise 0. Option Strict Off lets
        ' this Integer be tested directly as a condition.
        Dim bSamePitch As Integer

        Select Case INISettings.glExpType
            Case 0

                ' The list is only read here; the local reference is cleared once the loop is
                ' done.
                Lst = FWintern.ItemList
                ''check if we have items, actually an array with dim = -1 to 0 if there was no item
                frm.Init()

                ' With no rows the method returns before any message box. The form has been
                ' initialised but is never shown.
                If Lst.ItemCount = 0 Then Return

                ' Starts at zero so the first scored row always opens a new group.
                ItemsCnt = 0
                ' An upper bound of ItemCount - 1 gives exactly one slot per row, and the guard
                ' above keeps this bound from going negative.
                ReDim ItemsArr(0 To Lst.ItemCount - 1) 'one item is minimum

                ' Each pass parses every parameter column first and only then decides, from
                ' CORRECT, whether the row is used at all.
                For i = 0 To Lst.ItemCount - 1

                    ' Val parses the leading number of the cell text and yields 0 for empty or
                    ' non-numeric text, so a missing parameter cell groups as a value of zero.
                    myItem.sBasePP = Val(Lst.Item(i, "PULSE PERIOD"))
                    myItem.lSipiWidth = Val(Lst.Item(i, "SIPI Width"))
                    myItem.lMD = Val(Lst.Item(i, "MD"))
                    myItem.lBaseSipiPhase = Val(Lst.Item(i, "UPPER SIPI Phase"))
                    myItem.lTargetSipiPhase = Val(Lst.Item(i, "LOWER SIPI Phase"))
                    myItem.sBasePeriod = Val(Lst.Item(i, "UPPER PERIOD"))
                    myItem.sTargetPeriod = Val(Lst.Item(i, "LOWER PERIOD"))
                    myItem.sBaseSipiFactor = Val(Lst.Item(i, "SIPI FACTOR"))
                    ' An empty CORRECT marks an unscored row. It is skipped entirely and counts
                    ' toward no group, neither in the sum nor in lNr.
                    If Not (Lst.Item(i, "CORRECT") = "") Then
                        ' The cell is summed as a number, not tested as a flag; the percentage
                        ' below divides this sum by the group's row count.
                        myItem.lCorrect = Val(Lst.Item(i, "CORRECT"))

                        ' Reset for each row so a match found for the previous row does not carry
                        ' over.
                        bSamePitch = 0
                        If ItemsCnt > 0 Then
                            ' Scans the ItemsCnt groups stored so far. On a match, Exit For leaves j
                            ' pointing at that group, and the summing branch below relies on it.
                            For j = 0 To ItemsCnt - 1
                                With ItemsArr(j)
                                    ' All eight keys are compared with exact Double equality, so
                                    ' 2.5 and 2.50001 fall into separate groups. This is also the
                                    ' exact key set SortArray orders type 0 by.
                                    If .sBasePP = myItem.sBasePP And .lSipiWidth = myItem.lSipiWidth And
                                       .lBaseSipiPhase = myItem.lBaseSipiPhase And .lTargetSipiPhase = myItem.lTargetSipiPhase And
                                       .lMD = myItem.lMD And .sBasePeriod = myItem.sBasePeriod And .sTargetPeriod = myItem.sTargetPeriod And
                                       .sBaseSipiFactor = myItem.sBaseSipiFactor Then
                                        bSamePitch = 1
                                    End If
                                End With
                                If bSamePitch Then Exit For
                            Next
                        End If

                        'add if not in array, otherwise sum
                        If bSamePitch = 0 Then
                            'ItemsCnt is always <= UBound(ItemsArr)
                            With ItemsArr(ItemsCnt)
                                ' A new group copies the row's keys and starts its sum and count
                                ' from this one row.
                                .sBasePP = myItem.sBasePP
                                .lSipiWidth = myItem.lSipiWidth
                                .lMD = myItem.lMD

                                .lBaseSipiPhase = myItem.lBaseSipiPhase
                                .lTargetSipiPhase = myItem.lTargetSipiPhase

                                .sBasePeriod = myItem.sBasePeriod
                                .sTargetPeriod = myItem.sTargetPeriod

                                .sBaseSipiFactor = myItem.sBaseSipiFactor

                                .lCorrect = myItem.lCorrect
                                ' lNr counts the rows folded into the group and later serves as
                                ' the divisor. It starts at 1, so a stored group never has a zero
                                ' count.
                                .lNr = 1
                            End With
                            ' Advanced only after the write, so ItemsCnt always points one past
                            ' the last filled slot.
                            ItemsCnt = ItemsCnt + 1
                        Else
                            With ItemsArr(j)
                                ' Example: three rows with the same keys and CORRECT values 1, 0
                                ' and 1 leave the group at lCorrect 2 and lNr 3.
                                .lCorrect = .lCorrect + myItem.lCorrect   'summ up CORRECT
                                .lNr = .lNr + 1
                            End With
                        End If
                    End If
                Next i
                'at last the List is no longer needed
                'UPGRADE_NOTE: Object Lst may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
                Lst = Nothing

                'check if there are results, excactly ItemsCnt = 0 if not
                If (ItemsCnt = 0) Then
                    ' Reached when the list had rows but none carried a CORRECT value; the form is
                    ' released without being shown.
                    MsgBox("There is no item with a valid 'Correct' entry.", MsgBoxStyle.Critical)
                    'UPGRADE_NOTE: Object Frm may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
                    frm = Nothing
                    Return
                End If

                'copy in a new array with exact size
                ReDim Preserve ItemsArr(0 To ItemsCnt - 1)
                ' Trimming happens first because SortArray runs up to UBound. Unused default
                ' slots, all zero, would otherwise sort ahead of real groups with positive
                ' parameters.
                SortArray(ItemsArr)

                'Fill ResultList
                With frm.ResultList
                    ' Every column is added with the ifString flag and filled with TStr text, so
                    ' the table holds formatted text rather than raw numbers.
                    .AddCol("Index", clsItemList.ItemListFlags.ifString)
                    .AddCol("Pulse Period", clsItemList.ItemListFlags.ifString)
                    .AddCol("SIPI Width", clsItemList.ItemListFlags.ifString)
                    .AddCol("MD", clsItemList.ItemListFlags.ifString)
                    .AddCol("Upper SIPI Phase", clsItemList.ItemListFlags.ifString)
                    .AddCol("Lower SIPI Phase", clsItemList.ItemListFlags.ifString)
                    .AddCol("Upper Period", clsItemList.ItemListFlags.ifString)
                    .AddCol("Lower Period", clsItemList.ItemListFlags.ifString)
                    .AddCol("SIPI Factor", clsItemList.ItemListFlags.ifString)
                    .AddCol("# of Items", clsItemList.ItemListFlags.ifString)
                    .AddCol("# of Correct", clsItemList.ItemListFlags.ifString)
                    .AddCol("% Correct", clsItemList.ItemListFlags.ifString)

                    ' The row count is set before filling, so the Item(i, column) writes below
                    ' address rows 0 to ItemsCnt - 1 that already exist.
                    .ItemCount = ItemsCnt

                    For i = 0 To ItemsCnt - 1
                        ' Index is 1-based and follows the sorted order, not the order of rows in
                        ' the source list.
                        .Item(i, "Index") = TStr(i + 1)
                        .Item(i, "Pulse Period") = TStr(ItemsArr(i).sBasePP)
                        .Item(i, "SIPI Width") = TStr(ItemsArr(i).lSipiWidth)
                        .Item(i, "MD") = TStr(ItemsArr(i).lMD)

                        .Item(i, "Upper SIPI Phase") = TStr(ItemsArr(i).lBaseSipiPhase)
                        .Item(i, "Lower SIPI Phase") = TStr(ItemsArr(i).lTargetSipiPhase)

                        .Item(i, "Upper Period") = TStr(ItemsArr(i).sBasePeriod)
                        .Item(i, "Lower Period") = TStr(ItemsArr(i).sTargetPeriod)

                        .Item(i, "SIPI Factor") = TStr(ItemsArr(i).sBaseSipiFactor)

                        .Item(i, "# of Items") = TStr(ItemsArr(i).lNr)
                        .Item(i, "# of Correct") = TStr(ItemsArr(i).lCorrect)
                        ' Example: lCorrect 7 and lNr 9 give 7 / 9 * 100 = 77.777..., which Round
                        ' shows as 77.78. lNr is at least 1 for every stored group, so the divisor
                        ' is never zero.
                        .Item(i, "% Correct") = TStr(Round(CSng(ItemsArr(i).lCorrect) / CSng(ItemsArr(i).lNr) * 100, 2))
                    Next
                End With
            ' Types 1 and 2 read separate upper and lower pulse periods and SIPI factors and use
            ' them in matching, sorting and the table. Otherwise the steps are the same as for
            ' type 0.
            Case 1, 2

                Lst = FWintern.ItemList
                ''check if we have items, actually an array with dim = -1 to 0 if there was no item
                frm.Init()
                ' Same early return as type 0: no rows means no form and no message.
                If Lst.ItemCount = 0 Then Return

                ' The group counter and the working array are rebuilt here because each Case runs
                ' its own pass over the list.
                ItemsCnt = 0
                ReDim ItemsArr(0 To Lst.ItemCount - 1) 'one item is minimum

                For i = 0 To Lst.ItemCount - 1

                    ' Column names differ from type 0: pulse period and SIPI factor each arrive as
                    ' an UPPER and a LOWER pair.
                    myItem.sBasePP = Val(Lst.Item(i, "UPPER PULSE PERIOD"))
                    myItem.sTargetPP = Val(Lst.Item(i, "LOWER PULSE PERIOD"))

                    myItem.lSipiWidth = Val(Lst.Item(i, "SIPI Width"))
                    myItem.lMD = Val(Lst.Item(i, "MD"))
                    myItem.lBaseSipiPhase = Val(Lst.Item(i, "UPPER SIPI Phase"))
                    myItem.lTargetSipiPhase = Val(Lst.Item(i, "LOWER SIPI Phase"))
                    myItem.sBasePeriod = Val(Lst.Item(i, "UPPER PERIOD"))
                    myItem.sTargetPeriod = Val(Lst.Item(i, "LOWER PERIOD"))
                    myItem.sBaseSipiFactor = Val(Lst.Item(i, "UPPER SIPI FACTOR"))
                    myItem.sTargetSipiFactor = Val(Lst.Item(i, "LOWER SIPI FACTOR"))
                    ' Only scored rows continue. Unscored rows still had their parameters parsed,
                    ' but they are discarded here.
                    If Not (Lst.Item(i, "CORRECT") = "") Then
                        myItem.lCorrect = Val(Lst.Item(i, "CORRECT"))

                        bSamePitch = 0
                        ' Skips the scan when no group exists yet, so the first scored row always
                        ' becomes group 0.
                        If ItemsCnt > 0 Then
                            For j = 0 To ItemsCnt - 1
                                With ItemsArr(j)
                                    ' Ten keys here: the eight of type 0 plus lower pulse period
                                    ' and lower SIPI factor. A row joins a group only when all ten
                                    ' match exactly.
                                    If .sBasePP = myItem.sBasePP And .sTargetPP = myItem.sTargetPP And
                                       .lSipiWidth = myItem.lSipiWidth And .lBaseSipiPhase = myItem.lBaseSipiPhase And
                                       .lTargetSipiPhase = myItem.lTargetSipiPhase And .lMD = myItem.lMD And
                                       .sBasePeriod = myItem.sBasePeriod And .sTargetPeriod = myItem.sTargetPeriod And
                                       .sBaseSipiFactor = myItem.sBaseSipiFactor And .sTargetSipiFactor = myItem.sTargetSipiFactor Then
                                        bSamePitch = 1
                                    End If
                                End With
                                If bSamePitch Then Exit For
                            Next
                        End If

                        'add if not in array, otherwise sum
                        If bSamePitch = 0 Then
                            'ItemsCnt is always <= UBound(ItemsArr)
                            With ItemsArr(ItemsCnt)
                                .sBasePP = myItem.sBasePP
                                .sTargetPP = myItem.sTargetPP
                                .lSipiWidth = myItem.lSipiWidth
                                .lMD = myItem.lMD

                                .lBaseSipiPhase = myItem.lBaseSipiPhase
                                .lTargetSipiPhase = myItem.lTargetSipiPhase

                                .sBasePeriod = myItem.sBasePeriod
                                .sTargetPeriod = myItem.sTargetPeriod

                                .sBaseSipiFactor = myItem.sBaseSipiFactor
                                .sTargetSipiFactor = myItem.sTargetSipiFactor

                                .lCorrect = myItem.lCorrect
                                .lNr = 1
                            End With
                            ' One more group; the capacity set by the ReDim above is never
                            ' exceeded because each row adds at most one group.
                            ItemsCnt = ItemsCnt + 1
                        Else
                            With ItemsArr(j)
                                ' The index j comes from the scan above, which stopped at the
                                ' matched group through Exit For.
                                .lCorrect = .lCorrect + myItem.lCorrect   'summ up CORRECT
                                .lNr = .lNr + 1
                            End With
                        End If
                    End If
                Next i
                'at last the List is no longer needed
                'UPGRADE_NOTE: Object Lst may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
                Lst = Nothing

                'check if there are results, excactly ItemsCnt = 0 if not
                If (ItemsCnt = 0) Then
                    ' Same outcome as type 0 when no row carried a CORRECT value: a message box,
                    ' and no form.
                    MsgBox("There is no item with a valid 'Correct' entry.", MsgBoxStyle.Critical)
                    'UPGRADE_NOTE: Object Frm may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
                    frm = Nothing
                    Return
                End If

                'copy in a new array with exact size
                ReDim Preserve ItemsArr(0 To ItemsCnt - 1)
                ' SortArray reads glExpType again, so these groups are ordered by the ten-key
                ' sequence that matches their grouping.
                SortArray(ItemsArr)

                'Fill ResultList
                With frm.ResultList
                    ' The table gets separate upper and lower columns for pulse period and SIPI
                    ' factor, fourteen columns in all.
                    .AddCol("Index", clsItemList.ItemListFlags.ifString)
                    .AddCol("Upper Pulse Period", clsItemList.ItemListFlags.ifString)
                    .AddCol("Lower Pulse Period", clsItemList.ItemListFlags.ifString)
                    .AddCol("SIPI Width", clsItemList.ItemListFlags.ifString)
                    .AddCol("MD", clsItemList.ItemListFlags.ifString)
                    .AddCol("Upper SIPI Phase", clsItemList.ItemListFlags.ifString)
                    .AddCol("Lower SIPI Phase", clsItemList.ItemListFlags.ifString)
                    .AddCol("Upper Period", clsItemList.ItemListFlags.ifString)
                    .AddCol("Lower Period", clsItemList.ItemListFlags.ifString)
                    .AddCol("Upper SIPI Factor", clsItemList.ItemListFlags.ifString)
                    .AddCol("Lower SIPI Factor", clsItemList.ItemListFlags.ifString)
                    .AddCol("# of Items", clsItemList.ItemListFlags.ifString)
                    .AddCol("# of Correct", clsItemList.ItemListFlags.ifString)
                    .AddCol("% Correct", clsItemList.ItemListFlags.ifString)

                    .ItemCount = ItemsCnt

                    For i = 0 To ItemsCnt - 1
                        .Item(i, "Index") = TStr(i + 1)
                        .Item(i, "Upper Pulse Period") = TStr(ItemsArr(i).sBasePP)
                        .Item(i, "Lower Pulse Period") = TStr(ItemsArr(i).sTargetPP)

                        .Item(i, "SIPI Width") = TStr(ItemsArr(i).lSipiWidth)
                        .Item(i, "MD") = TStr(ItemsArr(i).lMD)

                        .Item(i, "Upper SIPI Phase") = TStr(ItemsArr(i).lBaseSipiPhase)
                        .Item(i, "Lower SIPI Phase") = TStr(ItemsArr(i).lTargetSipiPhase)

                        .Item(i, "Upper Period") = TStr(ItemsArr(i).sBasePeriod)
                        .Item(i, "Lower Period") = TStr(ItemsArr(i).sTargetPeriod)

                        .Item(i, "Upper SIPI Factor") = TStr(ItemsArr(i).sBaseSipiFactor)
                        .Item(i, "Lower SIPI Factor") = TStr(ItemsArr(i).sTargetSipiFactor)

                        .Item(i, "# of Items") = TStr(ItemsArr(i).lNr)
                        .Item(i, "# of Correct") = TStr(ItemsArr(i).lCorrect)
                        ' Same percentage formula as type 0; for example, 3 correct out of 4 rows
                        ' gives 75.
                        .Item(i, "% Correct") = TStr(Round(CSng(ItemsArr(i).lCorrect) / CSng(ItemsArr(i).lNr) * 100, 2))
                    Next
                End With
        End Select
        ' Reached only after a table was filled; every failure path above returns before these
        ' lines.
        frm.Text = "Percentage Correct"
        ' PostFix 'correct' tells this table apart from the d-prime table, which sets 'dPrime'.
        frm.PostFix = "correct"
        frm.Show()
        ' Column widths are fitted after Show, once the filled list is on screen.
        frm.SetOptimalColWidth()
    End Sub

    ''' <summary>
    ''' Works like the percentage summary but also splits each group by the ORDER value of its rows,
    ''' counts hits per order and asks MATLAB for a d-prime score from the two hit rates. A row
    ''' counts when its RESPONSE cell is non-empty, and it is a hit when RESPONSE equals ORDER. A
    ''' failed MATLAB call abandons the whole table.
    ''' </summary>
    Private Sub ShowdPrimeScoresPitchSIPI()
        Dim myItem As Item
        Dim i, j As Integer
        'UPGRADE_NOTE: Object frmResult may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
        Dim frm As New frmResult
        'UPGRADE_NOTE: clsItemList was upgraded to ExpSuite.clsItemList. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="A9E4979A-37FA-4718-9994-97DD76ED70A7"'
        Dim Lst As clsItemList
        Dim ItemsArr() As Item
        Dim ItemsCnt As Integer
        Dim bSamePitch As Integer
        ' ORDER value of the current row; it is read for every row, scored or not.
        Dim answer As Integer
        ' Return text of the most recent MATLAB call. Non-empty text means failure and becomes the
        ' error message shown at SummaryError.
        Dim responseMatlab As String
        Dim response As Integer
        ' Running total of the err outputs over all groups that got a score; any nonzero total
        ' triggers the 99% notice after the table is filled.
        Dim dPrimeErrorSum As Integer = 0
        ' 1-by-1 buffers that receive the dPrime and err matrices; only element (0, 0) of each is
        ' read.
        Dim dPrime(,) As Double = New Double(0, 0) {}
        Dim dPrimeError(,) As Double = New Double(0, 0) {}

        responseMatlab = ""

        Select Case INISettings.glExpType
            Case 0

                Lst = FWintern.ItemList
                ''check if we have items, actually an array with dim = -1 to 0 if there was no item
                frm.Init()
                ' Same silent early return on an empty list as in the percentage summary.
                If Lst.ItemCount = 0 Then Return

                ItemsCnt = 0
                ReDim ItemsArr(0 To Lst.ItemCount - 1) 'one item is minimum
                For i = 0 To Lst.ItemCount - 1

                    myItem.sBasePP = Val(Lst.Item(i, "PULSE PERIOD"))

                    myItem.lSipiWidth = Val(Lst.Item(i, "SIPI Width"))
                    myItem.lMD = Val(Lst.Item(i, "MD"))
                    myItem.lBaseSipiPhase = Val(Lst.Item(i, "UPPER SIPI Phase"))
                    myItem.lTargetSipiPhase = Val(Lst.Item(i, "LOWER SIPI Phase"))
                    myItem.sBasePeriod = Val(Lst.Item(i, "UPPER PERIOD"))
                    myItem.sTargetPeriod = Val(Lst.Item(i, "LOWER PERIOD"))
                    myItem.sBaseSipiFactor = Val(Lst.Item(i, "SIPI FACTOR"))
                    ' Val returns a Double. Option Strict Off lets it go into the Integer answer
                    ' through an implicit conversion, and the same holds for response below.
                    answer = Val(Lst.Item(i, "ORDER"))
                    ' Unlike the percentage summary, the filter is on RESPONSE. CORRECT is still
                    ' read and summed, and an empty CORRECT cell adds 0 through Val.
                    If Not (Lst.Item(i, "RESPONSE") = "") Then
                        myItem.lCorrect = Val(Lst.Item(i, "CORRECT"))
                        response = Val(Lst.Item(i, "RESPONSE"))

                        ' Hits are counted per order. With ORDER 0 a matching RESPONSE sets
                        ' lCorrect1, with ORDER 1 it sets lCorrect2, and a mismatch sets both to
                        ' 0. Example: ORDER 1 with RESPONSE 1 gives lCorrect1 0 and lCorrect2 1.
                        If response = answer Then
                            If answer = 0 Then
                                myItem.lCorrect1 = 1
                                myItem.lCorrect2 = 0
                            End If
                            If answer = 1 Then
                                myItem.lCorrect1 = 0
                                myItem.lCorrect2 = 1
                            End If
                        Else
                            myItem.lCorrect1 = 0
                            myItem.lCorrect2 = 0
                        End If

                        bSamePitch = 0
                        If ItemsCnt > 0 Then
                            For j = 0 To ItemsCnt - 1
                                With ItemsArr(j)
                                    ' Same eight-key match as the type 0 percentage summary. ORDER
                                    ' is not a key, so rows of both orders land in the same group.
                                    If .sBasePP = myItem.sBasePP And .lSipiWidth = myItem.lSipiWidth And
                                       .lBaseSipiPhase = myItem.lBaseSipiPhase And .lTargetSipiPhase = myItem.lTargetSipiPhase And
                                       .lMD = myItem.lMD And .sBasePeriod = myItem.sBasePeriod And .sTargetPeriod = myItem.sTargetPeriod And
                                       .sBaseSipiFactor = myItem.sBaseSipiFactor Then
                                        bSamePitch = 1
                                    End If
                                End With
                                If bSamePitch Then Exit For
                            Next
                        End If

                        'add if not in array, otherwise sum
                        If bSamePitch = 0 Then
                            'ItemsCnt is always <= UBound(ItemsArr)
                            With ItemsArr(ItemsCnt)
                                .sBasePP = myItem.sBasePP
                                .lSipiWidth = myItem.lSipiWidth
                                .lMD = myItem.lMD

                                .lBaseSipiPhase = myItem.lBaseSipiPhase
                                .lTargetSipiPhase = myItem.lTargetSipiPhase

                                .sBasePeriod = myItem.sBasePeriod
                                .sTargetPeriod = myItem.sTargetPeriod

                                .sBaseSipiFactor = myItem.sBaseSipiFactor

                                .lCorrect = myItem.lCorrect
                                ' The per-order hit counts of a new group start from this row's
                                ' values.
                                .lCorrect1 = myItem.lCorrect1
                                .lCorrect2 = myItem.lCorrect2
                                .lNr = 1
                                ' The row's order is counted here: ORDER 0 goes to lNr1 and any
                                ' other value to lNr2. A fresh slot has both at zero, so lNr1 +
                                ' lNr2 equals lNr for every group.
                                If answer = 0 Then
                                    .lNr1 = 1
                                Else
                                    .lNr2 = 1
                                End If
                            End With
                            ItemsCnt = ItemsCnt + 1
                        Else
                            With ItemsArr(j)
                                ' Three sums grow side by side: the CORRECT column total and the
                                ' two per-order hit counts from the comparison above.
                                .lCorrect = .lCorrect + myItem.lCorrect   'summ up CORRECT
                                .lCorrect1 = .lCorrect1 + myItem.lCorrect1   'summ up CORRECT
                                .lCorrect2 = .lCorrect2 + myItem.lCorrect2   'summ up CORRECT
                                ' Each merged row adds exactly one to lNr and one to either lNr1
                                ' or lNr2, which keeps lNr1 + lNr2 = lNr.
                                .lNr = .lNr + 1
                                If answer = 0 Then
                                    .lNr1 = .lNr1 + 1
                                Else
                                    .lNr2 = .lNr2 + 1
                                End If
                            End With
                        End If
                    End If
                Next i
                'at last the List is no longer needed
                'UPGRADE_NOTE: Object Lst may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
                Lst = Nothing

                'check if there are results, excactly ItemsCnt = 0 if not
                If (ItemsCnt = 0) Then
                    ' Reached when the list had rows but none carried a RESPONSE value.
                    MsgBox("There is no item with a valid 'Response' entry.", MsgBoxStyle.Critical)
                    'UPGRADE_NOTE: Object Frm may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
                    frm = Nothing
                    Return
                End If

                'copy in a new array with exact size
                ReDim Preserve ItemsArr(0 To ItemsCnt - 1)
                ' Sorting uses only the stimulus keys; the counters move with their group.
                SortArray(ItemsArr)

                'Fill ResultList
                With frm.ResultList
                    ' Nineteen columns: the parameters, the overall counts and percentage, the
                    ' per-order counts and percentages, and the score.
                    .AddCol("Index", clsItemList.ItemListFlags.ifString)
                    .AddCol("Pulse Period", clsItemList.ItemListFlags.ifString)
                    .AddCol("SIPI Width", clsItemList.ItemListFlags.ifString)
                    .AddCol("MD", clsItemList.ItemListFlags.ifString)
                    .AddCol("Upper SIPI Phase", clsItemList.ItemListFlags.ifString)
                    .AddCol("Lower SIPI Phase", clsItemList.ItemListFlags.ifString)
                    .AddCol("Upper Period", clsItemList.ItemListFlags.ifString)
                    .AddCol("Lower Period", clsItemList.ItemListFlags.ifString)
                    .AddCol("SIPI Factor", clsItemList.ItemListFlags.ifString)
                    .AddCol("# Items", clsItemList.ItemListFlags.ifString)
                    .AddCol("# Correct", clsItemList.ItemListFlags.ifString)
                    .AddCol("% Correct", clsItemList.ItemListFlags.ifString)
                    ' The 'downward' columns show the ORDER 0 counters (lNr1, lCorrect1), and the
                    ' 'upward' columns show the others (lNr2, lCorrect2).
                    .AddCol("# Items downward", clsItemList.ItemListFlags.ifString)
                    .AddCol("# Correct downward", clsItemList.ItemListFlags.ifString)
                    .AddCol("# Items upward", clsItemList.ItemListFlags.ifString)
                    .AddCol("# Correct upward", clsItemList.ItemListFlags.ifString)
                    .AddCol("% Correct downward", clsItemList.ItemListFlags.ifString)
                    .AddCol("% Correct upward", clsItemList.ItemListFlags.ifString)
                    .AddCol("d Prime Score", clsItemList.ItemListFlags.ifString)

                    .ItemCount = ItemsCnt

                    For i = 0 To ItemsCnt - 1
                        .Item(i, "Index") = TStr(i + 1)
                        .Item(i, "Pulse Period") = TStr(ItemsArr(i).sBasePP)
                        .Item(i, "SIPI Width") = TStr(ItemsArr(i).lSipiWidth)
                        .Item(i, "MD") = TStr(ItemsArr(i).lMD)

                        .Item(i, "Upper SIPI Phase") = TStr(ItemsArr(i).lBaseSipiPhase)
                        .Item(i, "Lower SIPI Phase") = TStr(ItemsArr(i).lTargetSipiPhase)

                        .Item(i, "Upper Period") = TStr(ItemsArr(i).sBasePeriod)
                        .Item(i, "Lower Period") = TStr(ItemsArr(i).sTargetPeriod)

                        .Item(i, "SIPI Factor") = TStr(ItemsArr(i).sBaseSipiFactor)

                        .Item(i, "# Items") = TStr(ItemsArr(i).lNr)
                        .Item(i, "# Correct") = TStr(ItemsArr(i).lCorrect)

                        .Item(i, "# Items downward") = TStr(ItemsArr(i).lNr1)
                        .Item(i, "# Correct downward") = TStr(ItemsArr(i).lCorrect1)
                        .Item(i, "# Items upward") = TStr(ItemsArr(i).lNr2)
                        .Item(i, "# Correct upward") = TStr(ItemsArr(i).lCorrect2)
                        ' Since lNr1 + lNr2 = lNr and lNr is at least 1, a group with lNr1 = 0 has
                        ' lNr2 of at least 1, so the upward rate is defined. The downward rate and
                        ' the score are shown as ---. The ElseIf branch mirrors this for lNr2 = 0.
                        If ItemsArr(i).lNr1 = 0 Then
                            ' % Correct comes from the CORRECT column total, not from lCorrect1 +
                            ' lCorrect2.
                            .Item(i, "% Correct") = TStr(Round(CSng(ItemsArr(i).lCorrect) / CSng(ItemsArr(i).lNr) * 100, 2))
                            .Item(i, "% Correct downward") = "---"
                            .Item(i, "% Correct upward") = TStr(Round(CSng(ItemsArr(i).lCorrect2) / CSng(ItemsArr(i).lNr2) * 100, 2))
                            .Item(i, "d Prime Score") = "---"
                        ElseIf ItemsArr(i).lNr2 = 0 Then
                            .Item(i, "% Correct") = TStr(Round(CSng(ItemsArr(i).lCorrect) / CSng(ItemsArr(i).lNr) * 100, 2))
                            .Item(i, "% Correct downward") = TStr(Round(CSng(ItemsArr(i).lCorrect1) / CSng(ItemsArr(i).lNr1) * 100, 2))
                            .Item(i, "% Correct upward") = "---"
                            .Item(i, "d Prime Score") = "---"
                        Else
                            ' Both orders are present here, so both rates exist and a score is
                            ' requested.
                            .Item(i, "% Correct") = TStr(Round(CSng(ItemsArr(i).lCorrect) / CSng(ItemsArr(i).lNr) * 100, 2))
                            .Item(i, "% Correct downward") = TStr(Round(CSng(ItemsArr(i).lCorrect1) / CSng(ItemsArr(i).lNr1) * 100, 2))
                            .Item(i, "% Correct upward") = TStr(Round(CSng(ItemsArr(i).lCorrect2) / CSng(ItemsArr(i).lNr2) * 100, 2))
                            ' The hit rates go in as fractions rounded to 4 places, not as
                            ' percentages. Example: lCorrect1 9 of lNr1 10 and lCorrect2 3 of lNr2
                            ' 4 build the command [dPrime,err]=dPrimeScores(0.9,0.75); with the
                            ' numbers written by TStr. One STIM.Matlab call is made per such
                            ' group.
                            responseMatlab = STIM.Matlab("[dPrime,err]=dPrimeScores(" & TStr(Round(CSng(ItemsArr(i).lCorrect1) / CSng(ItemsArr(i).lNr1), 4)) & "," & TStr(Round(CSng(ItemsArr(i).lCorrect2) / CSng(ItemsArr(i).lNr2), 4)) & ");")
                            ' A non-empty return is treated as failure. The jump leaves the loop,
                            ' so rows already filled are dropped together with the form, which is
                            ' never shown.
                            If Not responseMatlab = "" Then GoTo SummaryError
                            ' Results are fetched by the variable names assigned in the command
                            ' string, so these names must match those in the command.
                            STIM.MatlabGetRealMatrix2("dPrime", dPrime)
                            STIM.MatlabGetRealMatrix2("err", dPrimeError)
                            ' CInt rounds the err value to an integer before it is added; only
                            ' whether the total is nonzero matters afterwards.
                            dPrimeErrorSum = dPrimeErrorSum + CInt(dPrimeError(0, 0))
                            ' The score is shown rounded to 3 decimals.
                            .Item(i, "d Prime Score") = TStr(Round(dPrime(0, 0), 3))
                        End If
                    Next
                End With

                ' One notice for the whole table rather than one per group, given after every row
                ' is written and before the form is shown.
                If Not dPrimeErrorSum = 0 Then MsgBox("Results contain 100% values. These values are set to 99%.", MsgBoxStyle.Information)

            ' Types 1 and 2 run the same d-prime steps, using the ten-key grouping and the
            ' upper/lower columns of the percentage summary.
            Case 1, 2

                Lst = FWintern.ItemList
                ''check if we have items, actually an array with dim = -1 to 0 if there was no item
                frm.Init()
                If Lst.ItemCount = 0 Then Return

                ItemsCnt = 0
                ReDim ItemsArr(0 To Lst.ItemCount - 1) 'one item is minimum
                For i = 0 To Lst.ItemCount - 1

                    myItem.sBasePP = Val(Lst.Item(i, "UPPER PULSE PERIOD"))
                    myItem.sTargetPP = Val(Lst.Item(i, "LOWER PULSE PERIOD"))

                    myItem.lSipiWidth = Val(Lst.Item(i, "SIPI Width"))
                    myItem.lMD = Val(Lst.Item(i, "MD"))
                    myItem.lBaseSipiPhase = Val(Lst.Item(i, "UPPER SIPI Phase"))
                    myItem.lTargetSipiPhase = Val(Lst.Item(i, "LOWER SIPI Phase"))
                    myItem.sBasePeriod = Val(Lst.Item(i, "UPPER PERIOD"))
                    myItem.sTargetPeriod = Val(Lst.Item(i, "LOWER PERIOD"))
                    myItem.sBaseSipiFactor = Val(Lst.Item(i, "UPPER SIPI FACTOR"))
                    myItem.sTargetSipiFactor = Val(Lst.Item(i, "LOWER SIPI FACTOR"))
                    ' ORDER is read before the RESPONSE filter here as well, just as for type 0.
                    answer = Val(Lst.Item(i, "ORDER"))
                    If Not (Lst.Item(i, "RESPONSE") = "") Then
                        myItem.lCorrect = Val(Lst.Item(i, "CORRECT"))
                        response = Val(Lst.Item(i, "RESPONSE"))

                        If response = answer Then
                            If answer = 0 Then
                                myItem.lCorrect1 = 1
                                myItem.lCorrect2 = 0
                            End If
                            If answer = 1 Then
                                myItem.lCorrect1 = 0
                                myItem.lCorrect2 = 1
                            End If
                        Else
                            myItem.lCorrect1 = 0
                            myItem.lCorrect2 = 0
                        End If

                        bSamePitch = 0
                        If ItemsCnt > 0 Then
                            For j = 0 To ItemsCnt - 1
                                With ItemsArr(j)
                                    ' Ten-key match as in the type 1 and 2 percentage summary;
                                    ' ORDER stays outside the key.
                                    If .sBasePP = myItem.sBasePP And .sTargetPP = myItem.sTargetPP And
                                       .lSipiWidth = myItem.lSipiWidth And .lBaseSipiPhase = myItem.lBaseSipiPhase And
                                       .lTargetSipiPhase = myItem.lTargetSipiPhase And .lMD = myItem.lMD And
                                       .sBasePeriod = myItem.sBasePeriod And .sTargetPeriod = myItem.sTargetPeriod And
                                       .sBaseSipiFactor = myItem.sBaseSipiFactor And .sTargetSipiFactor = myItem.sTargetSipiFactor Then
                                        bSamePitch = 1
                                    End If
                                End With
                                If bSamePitch Then Exit For
                            Next
                        End If

                        'add if not in array, otherwise sum
                        If bSamePitch = 0 Then
                            'ItemsCnt is always <= UBound(ItemsArr)
                            With ItemsArr(ItemsCnt)
                                .sBasePP = myItem.sBasePP
                                .sTargetPP = myItem.sTargetPP
                                .lSipiWidth = myItem.lSipiWidth
                                .lMD = myItem.lMD

                                .lBaseSipiPhase = myItem.lBaseSipiPhase
                                .lTargetSipiPhase = myItem.lTargetSipiPhase

                                .sBasePeriod = myItem.sBasePeriod
                                .sTargetPeriod = myItem.sTargetPeriod

                                .sBaseSipiFactor = myItem.sBaseSipiFactor
                                .sTargetSipiFactor = myItem.sTargetSipiFactor

                                .lCorrect = myItem.lCorrect
                                .lCorrect1 = myItem.lCorrect1
                                .lCorrect2 = myItem.lCorrect2
                                .lNr = 1

                                ' Same routing as type 0: ORDER 0 counts in lNr1, and any other
                                ' value counts in lNr2.
                                If answer = 0 Then
                                    .lNr1 = 1
                                Else
                                    .lNr2 = 1
                                End If

                            End With
                            ItemsCnt = ItemsCnt + 1
                        Else
                            With ItemsArr(j)
                                .lCorrect = .lCorrect + myItem.lCorrect   'summ up CORRECT
                                .lCorrect1 = .lCorrect1 + myItem.lCorrect1   'summ up CORRECT
                                .lCorrect2 = .lCorrect2 + myItem.lCorrect2   'summ up CORRECT
                                .lNr = .lNr + 1
                                If answer = 0 Then
                                    .lNr1 = .lNr1 + 1
                                Else
                                    .lNr2 = .lNr2 + 1
                                End If
                            End With
                        End If
                    End If
                Next i
                'at last the List is no longer needed
                'UPGRADE_NOTE: Object Lst may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
                Lst = Nothing

                'check if there are results, excactly ItemsCnt = 0 if not
                If (ItemsCnt = 0) Then
                    MsgBox("There is no item with a valid 'Response' entry.", MsgBoxStyle.Critical)
                    'UPGRADE_NOTE: Object Frm may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
                    frm = Nothing
                    Return
                End If

                'copy in a new array with exact size
                ReDim Preserve ItemsArr(0 To ItemsCnt - 1)
                SortArray(ItemsArr)

                'Fill ResultList
                With frm.ResultList
                    ' Twenty-one columns: the type 0 set with pulse period and SIPI factor each
                    ' split into upper and lower.
                    .AddCol("Index", clsItemList.ItemListFlags.ifString)
                    .AddCol("Upper Pulse Period", clsItemList.ItemListFlags.ifString)
                    .AddCol("Lower Pulse Period", clsItemList.ItemListFlags.ifString)
                    .AddCol("SIPI Width", clsItemList.ItemListFlags.ifString)
                    .AddCol("MD", clsItemList.ItemListFlags.ifString)
                    .AddCol("Upper SIPI Phase", clsItemList.ItemListFlags.ifString)
                    .AddCol("Lower SIPI Phase", clsItemList.ItemListFlags.ifString)
                    .AddCol("Upper Period", clsItemList.ItemListFlags.ifString)
                    .AddCol("Lower Period", clsItemList.ItemListFlags.ifString)
                    .AddCol("Upper SIPI Factor", clsItemList.ItemListFlags.ifString)
                    .AddCol("Lower SIPI Factor", clsItemList.ItemListFlags.ifString)
                    .AddCol("# Items", clsItemList.ItemListFlags.ifString)
                    .AddCol("# Correct", clsItemList.ItemListFlags.ifString)
                    .AddCol("% Correct", clsItemList.ItemListFlags.ifString)

                    .AddCol("# Items downward", clsItemList.ItemListFlags.ifString)
                    .AddCol("# Correct downward", clsItemList.ItemListFlags.ifString)
                    .AddCol("# Items upward", clsItemList.ItemListFlags.ifString)
                    .AddCol("# Correct upward", clsItemList.ItemListFlags.ifString)
                    .AddCol("% Correct downward", clsItemList.ItemListFlags.ifString)
                    .AddCol("% Correct upward", clsItemList.ItemListFlags.ifString)
                    .AddCol("d Prime Score", clsItemList.ItemListFlags.ifString)

                    .ItemCount = ItemsCnt

                    For i = 0 To ItemsCnt - 1
                        .Item(i, "Index") = TStr(i + 1)
                        .Item(i, "Upper Pulse Period") = TStr(ItemsArr(i).sBasePP)
                        .Item(i, "Lower Pulse Period") = TStr(ItemsArr(i).sTargetPP)

                        .Item(i, "SIPI Width") = TStr(ItemsArr(i).lSipiWidth)
                        .Item(i, "MD") = TStr(ItemsArr(i).lMD)

                        .Item(i, "Upper SIPI Phase") = TStr(ItemsArr(i).lBaseSipiPhase)
                        .Item(i, "Lower SIPI Phase") = TStr(ItemsArr(i).lTargetSipiPhase)

                        .Item(i, "Upper Period") = TStr(ItemsArr(i).sBasePeriod)
                        .Item(i, "Lower Period") = TStr(ItemsArr(i).sTargetPeriod)

                        .Item(i, "Upper SIPI Factor") = TStr(ItemsArr(i).sBaseSipiFactor)
                        .Item(i, "Lower SIPI Factor") = TStr(ItemsArr(i).sTargetSipiFactor)

                        .Item(i, "# Items") = TStr(ItemsArr(i).lNr)
                        .Item(i, "# Correct") = TStr(ItemsArr(i).lCorrect)

                        .Item(i, "# Items downward") = TStr(ItemsArr(i).lNr1)
                        .Item(i, "# Correct downward") = TStr(ItemsArr(i).lCorrect1)
                        .Item(i, "# Items upward") = TStr(ItemsArr(i).lNr2)
                        .Item(i, "# Correct upward") = TStr(ItemsArr(i).lCorrect2)
                        ' Same lNr1/lNr2 case split as type 0; only the branch with both orders
                        ' present calls MATLAB.
                        If ItemsArr(i).lNr1 = 0 Then
                            .Item(i, "% Correct") = TStr(Round(CSng(ItemsArr(i).lCorrect) / CSng(ItemsArr(i).lNr) * 100, 2))
                            .Item(i, "% Correct downward") = "---"
                            .Item(i, "% Correct upward") = TStr(Round(CSng(ItemsArr(i).lCorrect2) / CSng(ItemsArr(i).lNr2) * 100, 2))
                            .Item(i, "d Prime Score") = "---"
                        ElseIf ItemsArr(i).lNr2 = 0 Then
                            .Item(i, "% Correct") = TStr(Round(CSng(ItemsArr(i).lCorrect) / CSng(ItemsArr(i).lNr) * 100, 2))
                            .Item(i, "% Correct downward") = TStr(Round(CSng(ItemsArr(i).lCorrect1) / CSng(ItemsArr(i).lNr1) * 100, 2))
                            .Item(i, "% Correct upward") = "---"
                            .Item(i, "d Prime Score") = "---"
                        Else
                            .Item(i, "% Correct") = TStr(Round(CSng(ItemsArr(i).lCorrect) / CSng(ItemsArr(i).lNr) * 100, 2))
                            .Item(i, "% Correct downward") = TStr(Round(CSng(ItemsArr(i).lCorrect1) / CSng(ItemsArr(i).lNr1) * 100, 2))
                            .Item(i, "% Correct upward") = TStr(Round(CSng(ItemsArr(i).lCorrect2) / CSng(ItemsArr(i).lNr2) * 100, 2))
                            ' Same dPrimeScores command as type 0, built from the two per-order
                            ' hit rates of this group.
                            responseMatlab = STIM.Matlab("[dPrime,err]=dPrimeScores(" & TStr(Round(CSng(ItemsArr(i).lCorrect1) / CSng(ItemsArr(i).lNr1), 4)) & "," & TStr(Round(CSng(ItemsArr(i).lCorrect2) / CSng(ItemsArr(i).lNr2), 4)) & ");")
                            ' On failure the rows filled so far are lost with the unshown form,
                            ' and the error text is shown instead.
                            If Not responseMatlab = "" Then GoTo SummaryError
                            STIM.MatlabGetRealMatrix2("dPrime", dPrime)
                            STIM.MatlabGetRealMatrix2("err", dPrimeError)
                            dPrimeErrorSum = dPrimeErrorSum + CInt(dPrimeError(0, 0))
                            .Item(i, "d Prime Score") = TStr(Round(dPrime(0, 0), 3))
                        End If
                    Next
                End With
                ' Checked once after the loop, as for type 0.
                If Not dPrimeErrorSum = 0 Then MsgBox("Results contain 100% values. These values are set to 99%.", MsgBoxStyle.Information)

        End Select

        ' Title and PostFix are set only on the success path. The SummaryError label comes after
        ' Exit Sub, so it runs only through the GoTo.
        frm.Text = "Discrimination, SIPI: d Prime-Scores"
        frm.PostFix = "dPrime"
        frm.Show()
        frm.SetOptimalColWidth()
        ' Keeps normal completion from falling through into the error block below.
        Exit Sub
' Entered only from a failed STIM.Matlab call. The message box shows the returned text, and the
' partly filled form stays hidden.
SummaryError:
        MsgBox(responseMatlab, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Exchange sort in place through ByRef. Each position i is compared with every later j and
    ''' swapped whenever j sorts lower, so after pass i, position i holds the lowest remaining
    ''' entry. Keys are compared in order: pulse period, SIPI width, MD, upper phase, lower phase,
    ''' upper period, lower period, factor. A later key only decides when all earlier keys are
    ''' equal.
    ''' </summary>
    Private Sub SortArray(ByRef ItemArr() As Item)
        ' Temporary slot for each swap. Item is a structure, so the assignments copy the fields.
        Dim Titem As Item
        ' The loop bounds come from UBound, so the caller must trim the array to its filled part
        ' before calling.
        Dim i, j As Integer

        ' Type 0 has its own ordering; types 1 and 2 share one.
        Select Case INISettings.glExpType
            Case 0

                ' The outer pass stops one slot short of the end, because the last slot is settled
                ' once every earlier one is. With a single element the loop does not run at all.
                For i = 0 To UBound(ItemArr) - 1
                    For j = (i + 1) To UBound(ItemArr)
                        ' The nested If chain goes one level deeper for each equal key, so the
                        ' first unequal key decides the pair, and only a strictly greater value in
                        ' slot i causes a swap. Two stored groups never tie on all eight keys,
                        ' because grouping already merged such rows.
                        If ItemArr(i).sBasePP = ItemArr(j).sBasePP Then
                            If ItemArr(i).lSipiWidth = ItemArr(j).lSipiWidth Then
                                If ItemArr(i).lMD = ItemArr(j).lMD Then
                                    If ItemArr(i).lBaseSipiPhase = ItemArr(j).lBaseSipiPhase Then
                                        If ItemArr(i).lTargetSipiPhase = ItemArr(j).lTargetSipiPhase Then
                                            If ItemArr(i).sBasePeriod = ItemArr(j).sBasePeriod Then
                                                If ItemArr(i).sTargetPeriod = ItemArr(j).sTargetPeriod Then
                                                    ' Deepest level: the seven earlier keys are all
                                                    ' equal, so the factor alone decides.
                                                    If ItemArr(i).sBaseSipiFactor > ItemArr(j).sBaseSipiFactor Then
                                                        Titem = ItemArr(i)
                                                        ItemArr(i) = ItemArr(j)
                                                        ItemArr(j) = Titem
                                                    End If
                                                Else
                                                    If ItemArr(i).sTargetPeriod > ItemArr(j).sTargetPeriod Then
                                                        Titem = ItemArr(i)
                                                        ItemArr(i) = ItemArr(j)
                                                        ItemArr(j) = Titem
                                                    End If
                                                End If
                                            Else
                                                If ItemArr(i).sBasePeriod > ItemArr(j).sBasePeriod Then
                                                    Titem = ItemArr(i)
                                                    ItemArr(i) = ItemArr(j)
                                                    ItemArr(j) = Titem
                                                End If
                                            End If
                                        Else
                                            If ItemArr(i).lTargetSipiPhase > ItemArr(j).lTargetSipiPhase Then
                                                Titem = ItemArr(i)
                                                ItemArr(i) = ItemArr(j)
                                                ItemArr(j) = Titem
                                            End If
                                        End If
                                    Else
                                        If ItemArr(i).lBaseSipiPhase > ItemArr(j).lBaseSipiPhase Then
                                            Titem = ItemArr(i)
                                            ItemArr(i) = ItemArr(j)
                                            ItemArr(j) = Titem
                                        End If
                                    End If
                                Else
                                    If ItemArr(i).lMD > ItemArr(j).lMD Then
                                        Titem = ItemArr(i)
                                        ItemArr(i) = ItemArr(j)
                                        ItemArr(j) = Titem
                                    End If
                                End If
                            Else
                                If ItemArr(i).lSipiWidth > ItemArr(j).lSipiWidth Then
                                    Titem = ItemArr(i)
                                    ItemArr(i) = ItemArr(j)
                                    ItemArr(j) = Titem
                                End If
                            End If
                        Else
                            ' Example: sBasePP 5 in slot i and 3 in slot j differ, so this branch
                            ' swaps and slot i then holds 3. The later j values are compared
                            ' against the new occupant of slot i.
                            If ItemArr(i).sBasePP > ItemArr(j).sBasePP Then
                                Titem = ItemArr(i)
                                ItemArr(i) = ItemArr(j)
                                ItemArr(j) = Titem
                            End If
                        End If
                    Next j
                Next i

            ' Types 1 and 2 put lower pulse period right after upper pulse period and end with
            ' both SIPI factors, covering the ten grouping keys.
            Case 1, 2
                For i = 0 To UBound(ItemArr) - 1
                    For j = (i + 1) To UBound(ItemArr)
                        If ItemArr(i).sBasePP = ItemArr(j).sBasePP Then
                            If ItemArr(i).sTargetPP = ItemArr(j).sTargetPP Then
                                If ItemArr(i).lSipiWidth = ItemArr(j).lSipiWidth Then
                                    If ItemArr(i).lMD = ItemArr(j).lMD Then
                                        If ItemArr(i).lBaseSipiPhase = ItemArr(j).lBaseSipiPhase Then
                                            If ItemArr(i).lTargetSipiPhase = ItemArr(j).lTargetSipiPhase Then
                                                If ItemArr(i).sBasePeriod = ItemArr(j).sBasePeriod Then
                                                    If ItemArr(i).sTargetPeriod = ItemArr(j).sTargetPeriod Then
                                                        ' When the eight earlier keys are equal, two checks
                                                        ' run in sequence. First the pair is swapped if slot
                                                        ' i has the larger lower factor; then, on the pair
                                                        ' as it now stands, it is swapped again if slot i
                                                        ' has the larger upper factor.
                                                        If ItemArr(i).sTargetSipiFactor > ItemArr(j).sTargetSipiFactor Then
                                                            Titem = ItemArr(i)
                                                            ItemArr(i) = ItemArr(j)
                                                            ItemArr(j) = Titem
                                                        End If
                                                        If ItemArr(i).sBaseSipiFactor > ItemArr(j).sBaseSipiFactor Then
                                                            Titem = ItemArr(i)
                                                            ItemArr(i) = ItemArr(j)
                                                            ItemArr(j) = Titem
                                                        End If
                                                    Else
                                                        If ItemArr(i).sTargetPeriod > ItemArr(j).sTargetPeriod Then
                                                            Titem = ItemArr(i)
                                                            ItemArr(i) = ItemArr(j)
                                                            ItemArr(j) = Titem
                                                        End If
                                                    End If
                                                Else
                                                    If ItemArr(i).sBasePeriod > ItemArr(j).sBasePeriod Then
                                                        Titem = ItemArr(i)
                                                        ItemArr(i) = ItemArr(j)
                                                        ItemArr(j) = Titem
                                                    End If
                                                End If
                                            Else
                                                If ItemArr(i).lTargetSipiPhase > ItemArr(j).lTargetSipiPhase Then
                                                    Titem = ItemArr(i)
                                                    ItemArr(i) = ItemArr(j)
                                                    ItemArr(j) = Titem
                                                End If
                                            End If
                                        Else
                                            If ItemArr(i).lBaseSipiPhase > ItemArr(j).lBaseSipiPhase Then
                                                Titem = ItemArr(i)
                                                ItemArr(i) = ItemArr(j)
                                                ItemArr(j) = Titem
                                            End If
                                        End If
                                    Else
                                        If ItemArr(i).lMD > ItemArr(j).lMD Then
                                            Titem = ItemArr(i)
                                            ItemArr(i) = ItemArr(j)
                                            ItemArr(j) = Titem
                                        End If
                                    End If
                                Else
                                    If ItemArr(i).lSipiWidth > ItemArr(j).lSipiWidth Then
                                        Titem = ItemArr(i)
                                        ItemArr(i) = ItemArr(j)
                                        ItemArr(j) = Titem
                                    End If
                                End If
                            Else
                                ' Lower pulse period decides only when the upper pulse periods
                                ' matched.
                                If ItemArr(i).sTargetPP > ItemArr(j).sTargetPP Then
                                    Titem = ItemArr(i)
                                    ItemArr(i) = ItemArr(j)
                                    ItemArr(j) = Titem
                                End If

                            End If
                        Else
                            If ItemArr(i).sBasePP > ItemArr(j).sBasePP Then
                                Titem = ItemArr(i)
                                ItemArr(i) = ItemArr(j)
                                ItemArr(j) = Titem
                            End If
                        End If
                    Next j
                Next i
        End Select
    End Sub

    ''' <summary>
    ''' Holds one group: the stimulus parameters used as grouping and sorting keys, plus counters
    ''' summed over the group's rows. Because it is a structure, a With block on an array element
    ''' changes the stored element in place, and each assignment copies all fields.
    ''' </summary>
    Private Structure Item
        Dim sBasePP As Double 'UPPER PULSE PERIOD
        Dim sTargetPP As Double 'LOWER PULSE PERIOD

        ''' <summary>
        ''' Despite the l prefix these keys are Double, filled from Val.
        ''' </summary>
        Dim lSipiWidth As Double
        Dim lMD As Double
        Dim lBaseSipiPhase As Double
        Dim lTargetSipiPhase As Double

        Dim sBasePeriod As Double
        Dim sTargetPeriod As Double 'LOWER PERIOD

        Dim sBaseSipiFactor As Double
        Dim sTargetSipiFactor As Double

        ''' <summary>
        ''' lCorrect totals the CORRECT column. lCorrect1 and lCorrect2 count hits for ORDER 0 and
        ''' ORDER 1 in the d-prime summary.
        ''' </summary>
        Dim lCorrect As Integer
        Dim lCorrect1 As Integer
        Dim lCorrect2 As Integer

        Dim ldPrime As Double 'dPrime
        ''' <summary>
        ''' lNr counts the rows in the group. lNr1 and lNr2 split that count by ORDER 0 and other
        ''' values, so in the d-prime summary lNr1 + lNr2 = lNr, while the percentage summary leaves
        ''' both at zero.
        ''' </summary>
        Dim lNr As Integer
        Dim lNr1 As Integer
        Dim lNr2 As Integer
    End Structure

End Module
