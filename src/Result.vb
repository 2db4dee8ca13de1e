' Builds result summaries from the shared item table FWintern.ItemList. Execute chooses, from its
' index and the global glExpType, either a left/right response count or one of five grouping
' reports. Each report reads rows by column name and merges rows whose stimulus parameters match
' exactly into one group held in a local Item array. It then fills the ResultList of a new
' frmResult with one row per group and shows the form. Discrimination reports give counts and
' percent of CORRECT, while lateralization reports give count, median and mean of the CORRECT
' values. All but the classic discrimination report add a parameter column only when that
' parameter differs between groups.
Option Strict Off
Option Explicit On 

Module Result
    ''' <summary>
    ''' One group of merged rows: the parameter fields form the match key, lCorrect is the running
    ''' sum of CORRECT, and lNr is how many rows were merged. The report routines also reuse this
    ''' structure as `vary`, where each parameter field is a 0/1 flag that says whether that
    ''' parameter differs between groups.
    ''' </summary>
    Private Structure Item
        Dim lTrapLength As Integer
        Dim sPP As Double
        Dim sITDfs As Double
        Dim sITDenv As Double
        ''' <summary>
        ''' Sum of the CORRECT values of all rows merged into this group; for 0/1 entries this is
        ''' the number of correct rows.
        ''' </summary>
        Dim lCorrect As Integer
        ''' <summary>
        ''' Rows merged into this group; it is 1 when the group is created and is the divisor for
        ''' percent and mean.
        ''' </summary>
        Dim lNr As Integer
        Dim sJI As Double
        Dim lTrapNr As Integer
        Dim sTrapInterval As Double
        Dim sRampOn As Double
        Dim sRampOff As Double
        ''' <summary>
        ''' Used only by the lateralization reports: every CORRECT value of the group in row order,
        ''' kept so a median can be computed. Its length always equals lNr.
        ''' </summary>
        Dim lList() As Integer
        ''' <summary>
        ''' Holds the channel's sign factor (+1 or -1) while the lateralization reports sign the
        ''' ITDs. It is not part of the match key.
        ''' </summary>
        Dim lChannel As Integer
    End Structure

    ''' <summary>
    ''' Entry point for the result menu: index 0 shows the report for the current experiment type,
    ''' and index 1 shows the left/right response split.
    ''' </summary>
    Public Sub Execute(ByRef lIndex As Integer)
        Select Case lIndex
            Case 0
                ' glExpType selects the report: 0 classic discrimination, 1 jittered, 2 classic
                ' lateralization, 3 jittered lateralization, 4 noise. Any other value falls
                ' through, and nothing is shown.
                Select Case glExpType
                    Case 0
                        ShowCorrectPercentage()
                    Case 1
                        ShowCorrectPercentageJitter()
                    Case 2
                        ShowCorrectPercentageLat()
                    Case 3
                        ShowCorrectPercentageLatJitter()
                    Case 4
                        ShowCorrectPercentageNoise()
                End Select
            Case 1
                ResponseDistribution()
            ' Every index other than 0 or 1 only raises an error box. No report is built.
            Case Else
                MsgBox("Execute #" & TStr(lIndex) & " not provided", MsgBoxStyle.Critical, "Result: Execute")
        End Select
    End Sub

    ''' <summary>
    ''' Counts the RESPONSE entries of value 0 (Left) and 1 (Right) over the whole item table and
    ''' shows each count with its share in a message box.
    ''' </summary>
    Private Sub ResponseDistribution()
        Dim lSum As Integer
        ' lNr(0) counts Left and lNr(1) counts Right, so the response value itself is the array
        ' index.
        Dim lNr(1) As Integer
        Dim i As Integer, lResponse As Integer
		Dim ItemList As clsItemList

        ItemList = FWintern.ItemList
        For i = 0 To FWintern.ItemList.ItemCount - 1
            ' Rows with an empty RESPONSE cell are skipped and do not count toward the total.
            If ItemList.Item(i, "RESPONSE") <> "" Then
                ' Val parses the leading number and CInt rounds it, so "1" gives 1 and "0.6" also
                ' gives 1.
                lResponse = CInt(Val(ItemList.Item(i, "RESPONSE")))
                ' Only 0 and 1 are counted. Values such as 2 or -1 are left out of lSum too, so
                ' the percentages are shares of valid responses only.
                If lResponse > -1 And lResponse < 2 Then
                    lNr(lResponse) = lNr(lResponse) + 1
                    lSum = lSum + 1
                End If
            End If
        Next i
        ' Without at least one valid response, lSum would be zero in the divisions below, so the
        ' routine stops here with a message.
        If lSum < 1 Then
            MsgBox("Couldn't find any valid response.")
            Exit Sub
        End If
        ' Example: 3 Left and 1 Right gives lSum 4, so Left shows 3/4*100 = 75% and Right shows
        ' 25%, each rounded to two decimals.
        MsgBox("Left:" & vbTab & TStr(lNr(0)) & " items" & vbTab & TStr(Math.Round(lNr(0) / lSum * 100,2)) & "%" & vbCrLf & "Right:" & vbTab & TStr(lNr(1)) & " items" & vbTab & TStr(Math.Round(lNr(1) / lSum * 100,2)) & "%", 0, "Distribution of Responses")
		ItemList = Nothing
    End Sub


    ''' <summary>
    ''' Classic discrimination report: groups rows by trap length, pulse period and both ITDs, then
    ''' lists every group with its item count, correct count and percent correct.
    ''' </summary>
    Private Sub ShowCorrectPercentage()
        Dim frmNew As New frmResult
        Dim list As Item()
        Dim curItem As Item, bNew As Integer, lNr As Integer, i As Integer, n As Integer
		Dim ItemList As clsItemList

        ItemList = FWintern.ItemList
        
        ' The form is initialised before the empty check. An empty table therefore returns with no
        ' message and no form shown.
        frmNew.Init()

        If ItemList.ItemCount = 0 Then Exit Sub
        
        lNr = 0
        ' Each row adds at most one group, so the row count is an upper bound for the array. It is
        ' trimmed once the real group count is known.
        ReDim list(ItemList.ItemCount - 1)
        For i = 0 To ItemList.ItemCount - 1
            ' Val is used without a numeric check here, so an empty or non-numeric cell reads as
            ' 0, and such rows group with real zero values.
            curItem.lTrapLength = Val(ItemList.Item(i, "TRAP LENGTH"))
            curItem.sPP = Val(ItemList.Item(i, "PULSE PERIOD"))
            curItem.sITDfs = Val(ItemList.Item(i, "ITD FS"))
            curItem.sITDenv = Val(ItemList.Item(i, "ITD ENV"))
            ' Rows whose CORRECT cell is empty take no part in any group and do not appear in "#
            ' of Items".
            If ItemList.Item(i, "CORRECT") <> "" Then
                curItem.lCorrect = CInt(Val(ItemList.Item(i, "CORRECT")))
                bNew = 0
                If lNr > 0 Then
                    For n = 0 To lNr - 1
                        ' The key is compared by exact Double equality, so "10" and "10.0" match
                        ' after Val, but any small difference starts a new group.
                        If (list(n).lTrapLength = curItem.lTrapLength And list(n).sITDfs = curItem.sITDfs And list(n).sPP = curItem.sPP And list(n).sITDenv = curItem.sITDenv) Then
                            bNew = 1
                        End If
                        ' Leaving the loop on a match keeps n at the matching group's index, which
                        ' the Else branch below relies on.
                        If bNew Then Exit For
                    Next n
                End If
                ' No match was found, so a new group is appended at position lNr, the first unused
                ' slot.
                If bNew = 0 Then
                    With list(lNr)
                        .lTrapLength = curItem.lTrapLength
                        .sITDfs = curItem.sITDfs
                        .sITDenv = curItem.sITDenv
                        .sPP = curItem.sPP
                        .lCorrect = curItem.lCorrect
                        .lNr = 1
                    End With
                    lNr = lNr + 1
                Else
                    ' n is still the index of the matched group from the search loop above.
                    With list(n)
                        .lCorrect = .lCorrect + curItem.lCorrect
                        .lNr = .lNr + 1
                    End With
                End If
            End If
        Next i
		ItemList = Nothing
        ' Rows existed but none had a CORRECT entry, so there is nothing to list. Without this
        ' check, the ReDim below would request a bound of -1.
        If lNr = 0 Then
            MsgBox("There is no item with a valid 'Correct' entry.", MsgBoxStyle.Critical)
            frmNew = Nothing
            Exit Sub
        End If
        ' Drops the unused slots so that list holds exactly lNr groups.
        ReDim Preserve list(lNr - 1)

        'make ready list for printing:
		With frmNew.ResultList
            ' Unlike the other reports, this one always shows all four parameter columns, even
            ' when a parameter is the same in every group.
            Call .AddCol("Index", clsItemList.ItemListFlags.ifString, "", 0, 0)
            Call .AddCol("Trap Length", clsItemList.ItemListFlags.ifString, "", 0, 0)
            Call .AddCol("Pulse Period", clsItemList.ItemListFlags.ifString, "", 0, 0)
            Call .AddCol("ITD Fs", clsItemList.ItemListFlags.ifString, "", 0, 0)
            Call .AddCol("ITD Env", clsItemList.ItemListFlags.ifString, "", 0, 0)
            Call .AddCol("# of Items", clsItemList.ItemListFlags.ifString, "", 0, 0)
            Call .AddCol("# of Correct", clsItemList.ItemListFlags.ifString, "", 0, 0)
            Call .AddCol("% Correct", clsItemList.ItemListFlags.ifString, "", 0, 0)

            .ItemCount = lNr
            For i = 0 To lNr - 1
                .Item(i, "Index") = TStr(i + 1)
                .Item(i, "Trap Length") = TStr(list(i).lTrapLength)
                .Item(i, "Pulse Period") = TStr(list(i).sPP)
                .Item(i, "ITD Fs") = TStr(list(i).sITDfs)
                .Item(i, "ITD Env") = TStr(list(i).sITDenv)
                .Item(i, "# of Items") = TStr(list(i).lNr)
                .Item(i, "# of Correct") = TStr(list(i).lCorrect)
                ' Percent correct is the correct sum divided by the row count: 7 correct out of 10
                ' items gives 7/10*100 = 70.
                .Item(i, "% Correct") = TStr(Math.Round(CSng(list(i).lCorrect) / list(i).lNr * 100,2))
            Next i
            frmNew.Text = "Discrimination, Classic: Percentage Correct"
            frmNew.PostFix = "correct"
            frmNew.Show()
            ' Column widths are fitted only after every cell has been filled and the form shown.
            frmNew.SetOptimalColWidth()
        End With
    End Sub


    ''' <summary>
    ''' Jittered discrimination report: like the classic one, but JI, trap number, trap interval and
    ''' both ramps are also part of the group key. Only parameters that differ between groups get
    ''' their own column.
    ''' </summary>
    Private Sub ShowCorrectPercentageJitter()
        Dim frmNew As New frmResult
        Dim list() As Item
        Dim curItem As Item, lItem As Integer, lNr As Integer, i As Integer, n As Integer
        Dim vary As Item
		Dim ItemList As clsItemList

        ItemList = FWintern.ItemList
        
        frmNew.Init()
        
        If ItemList.ItemCount = 0 Then Exit Sub
        
        lNr = 0
        ReDim list(ItemList.ItemCount - 1)
        For i = 0 To ItemList.ItemCount - 1
            ' Each field is set only when its cell is numeric. Because curItem is declared once
            ' outside the loop, a non-numeric cell keeps the value read from an earlier row.
            If IsNumeric(ItemList.Item(i, "TRAP LENGTH")) Then curItem.lTrapLength = CInt(ItemList.Item(i, "TRAP LENGTH"))
            If IsNumeric(ItemList.Item(i, "PULSE PERIOD")) Then curItem.sPP = CSng(ItemList.Item(i, "PULSE PERIOD"))
            If IsNumeric(ItemList.Item(i, "ITD FS")) Then curItem.sITDfs = CSng(ItemList.Item(i, "ITD FS"))
            If IsNumeric(ItemList.Item(i, "ITD ENV")) Then curItem.sITDenv = CSng(ItemList.Item(i, "ITD ENV"))
            If IsNumeric(ItemList.Item(i, "JI")) Then curItem.sJI = CSng(ItemList.Item(i, "JI"))
            ' TRAP NR is parsed with Val and then rounded by CInt, so "2.6" gives 3.
            If IsNumeric(ItemList.Item(i, "TRAP NR")) Then curItem.lTrapNr = CInt(Val(ItemList.Item(i, "TRAP NR")))
            If IsNumeric(ItemList.Item(i, "RAMP ON")) Then curItem.sRampOn = CSng(ItemList.Item(i, "RAMP ON"))
            If IsNumeric(ItemList.Item(i, "RAMP OFF")) Then curItem.sRampOff = CSng(ItemList.Item(i, "RAMP OFF"))
            If IsNumeric(ItemList.Item(i, "TRAP INTERVAL")) Then curItem.sTrapInterval = CSng(ItemList.Item(i, "TRAP INTERVAL"))
            ' Only rows with a numeric CORRECT are grouped. Other rows still update curItem's
            ' fields above, which later rows may inherit.
            If IsNumeric(ItemList.Item(i, "CORRECT")) Then
                curItem.lCorrect = CInt(Val(ItemList.Item(i, "CORRECT")))
                lItem = 0
                If lNr > 0 Then
                    For n = 0 To lNr - 1
                        ' Two rows fall into the same group only if all nine parameters are
                        ' exactly equal.
                        If (list(n).lTrapLength = curItem.lTrapLength And list(n).sITDfs = curItem.sITDfs And list(n).sPP = curItem.sPP And list(n).sITDenv = curItem.sITDenv And list(n).sJI = curItem.sJI And list(n).lTrapNr = curItem.lTrapNr And list(n).sTrapInterval = curItem.sTrapInterval And list(n).sRampOn = curItem.sRampOn And list(n).sRampOff = curItem.sRampOff) Then
                            lItem = 1
                        End If
                        If lItem Then Exit For
                    Next n
                End If
                If lItem = 0 Then
                    With list(lNr)
                        .lTrapLength = curItem.lTrapLength
                        .sITDfs = curItem.sITDfs
                        .sITDenv = curItem.sITDenv
                        .sPP = curItem.sPP
                        .sJI = curItem.sJI
                        .lTrapNr = curItem.lTrapNr
                        .sTrapInterval = curItem.sTrapInterval
                        .sRampOn = curItem.sRampOn
                        .sRampOff = curItem.sRampOff
                        .lCorrect = curItem.lCorrect
                        .lNr = 1
                    End With
                    lNr = lNr + 1
                Else
                    ' n is the matched group left by the Exit For above.
                    With list(n)
                        .lCorrect = .lCorrect + curItem.lCorrect
                        .lNr = .lNr + 1
                    End With
                End If
            End If
        Next i
		ItemList = Nothing
        If lNr = 0 Then
            MsgBox("There is no item with a valid 'Correct' entry.", MsgBoxStyle.Critical)
            frmNew = Nothing
            Exit Sub
        End If
        ' Shrinks list to the lNr groups actually found.
        ReDim Preserve list(lNr - 1)

        'find any variations in items
        If lNr > 0 Then
            ' Each group is compared with group 0, and a flag is set once any group differs.
            ' Example: if every group has pulse period 10 and ITD Fs varies, only vary.sITDfs
            ' becomes 1, and only the "ITD Fs" column is added.
            For i = 1 To lNr - 1
                If list(i).lTrapLength <> list(0).lTrapLength Then vary.lTrapLength = 1
                If list(i).lTrapNr <> list(0).lTrapNr Then vary.lTrapNr = 1
                If list(i).sITDenv <> list(0).sITDenv Then vary.sITDenv = 1
                If list(i).sITDfs <> list(0).sITDfs Then vary.sITDfs = 1
                If list(i).sJI <> list(0).sJI Then vary.sJI = 1
                If list(i).sPP <> list(0).sPP Then vary.sPP = 1
                If list(i).sRampOff <> list(0).sRampOff Then vary.sRampOff = 1
                If list(i).sRampOn <> list(0).sRampOn Then vary.sRampOn = 1
                If list(i).sTrapInterval <> list(0).sTrapInterval Then vary.sTrapInterval = 1
            Next i
        Else
            'vary can't be established.
            vary.lTrapLength = 1 'assume
            vary.lTrapNr = 1
            vary.sITDenv = 1
            vary.sITDfs = 1
            vary.sJI = 1
            vary.sPP = 1
            vary.sRampOff = 1
            vary.sRampOn = 1
            vary.sTrapInterval = 1
        End If

        'make ready list for printing:
		With frmNew.ResultList
            'we have to take care about how many columns we need,
            'because this we cannot correct later on for 
            'grouped data
            i = CInt(Val(vary.lTrapLength + vary.lTrapNr + vary.sITDenv + vary.sITDfs + vary.sJI + vary.sPP + vary.sRampOff + vary.sRampOn + vary.sTrapInterval))
            ' "Index" is added first, so it is column 0. The fill loop writes it by position.
            Call .AddCol("Index", clsItemList.ItemListFlags.ifString, "", 0, 0)

            ' The row count is set before the optional columns are added. The fill loop then
            ' writes into rows 0 to lNr-1.
            .ItemCount = lNr
            ' Column order is fixed here: pulse period, ITDs, trap parameters, ramps and JI,
            ' followed by the three count columns.
            If vary.sPP <> 0 Then Call .AddCol("Pulse Period", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.sITDfs <> 0 Then Call .AddCol("ITD Fs", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.sITDenv <> 0 Then Call .AddCol("ITD Env", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.lTrapLength <> 0 Then Call .AddCol("Trap Length", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.lTrapNr <> 0 Then Call .AddCol("Trap Nr", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.sTrapInterval <> 0 Then Call .AddCol("Trap Interval", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.sRampOn <> 0 Then Call .AddCol("Ramp On", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.sRampOff <> 0 Then Call .AddCol("Ramp Off", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.sJI <> 0 Then Call .AddCol("JI", clsItemList.ItemListFlags.ifString, "", 0, 0)

            Call .AddCol("# of Items", clsItemList.ItemListFlags.ifString, "", 0, 0)
            Call .AddCol("# of Correct", clsItemList.ItemListFlags.ifString, "", 0, 0)
            Call .AddCol("% Correct", clsItemList.ItemListFlags.ifString, "", 0, 0)

            For i = 0 To lNr - 1
                ' Column 0 is the "Index" column added first. It numbers groups from 1 in the
                ' order each group was first seen.
                .Item(i, 0) = TStr(i + 1)
                If vary.sPP <> 0 Then .Item(i, "Pulse Period") = TStr(list(i).sPP)
                If vary.sITDfs <> 0 Then .Item(i, "ITD Fs") = TStr(list(i).sITDfs)
                If vary.sITDenv <> 0 Then .Item(i, "ITD ENV") = TStr(list(i).sITDenv)
                If vary.lTrapLength <> 0 Then .Item(i, "Trap Length") = TStr(list(i).lTrapLength)
                If vary.lTrapNr <> 0 Then .Item(i, "Trap Nr") = TStr(list(i).lTrapNr)
                If vary.sTrapInterval <> 0 Then .Item(i, "Trap Interval") = TStr(list(i).sTrapInterval)
                If vary.sRampOn <> 0 Then .Item(i, "Ramp On") = TStr(list(i).sRampOn)
                If vary.sRampOff <> 0 Then .Item(i, "Ramp Off") = TStr(list(i).sRampOff)
                If vary.sJI <> 0 Then .Item(i, "JI") = TStr(list(i).sJI)
                .Item(i, "# of Items") = TStr(list(i).lNr)
                .Item(i, "# of Correct") = TStr(list(i).lCorrect)
                ' Same percent rule as the classic report: for example, 3 correct of 4 items gives
                ' 75.
                .Item(i, "% Correct") = TStr(Math.Round(CSng(list(i).lCorrect) / list(i).lNr * 100,2))
            Next i
            ' Same result form as the classic report, told apart only by its title.
            frmNew.Text = "Discrimination, Jittered: Percentage Correct"
            frmNew.PostFix = "correct"
            frmNew.Show()
            frmNew.SetOptimalColWidth()
        End With

    End Sub

    ''' <summary>
    ''' Classic lateralization report: ITDs are signed by channel before grouping. Each group
    ''' collects its CORRECT values to report their median and mean instead of a percentage.
    ''' </summary>
    Private Sub ShowCorrectPercentageLat()
        Dim frmNew As New frmResult
        Dim list() As Item
        Dim curItem As Item, lItem As Integer, lNr As Integer, i As Integer, n As Integer
        Dim vary As Item
		Dim ItemList As clsItemList

        ItemList = FWintern.ItemList
        
        frmNew.Init()

        If ItemList.ItemCount = 0 Then Exit Sub

        lNr = 0
        ReDim list(ItemList.ItemCount - 1)
        For i = 0 To ItemList.ItemCount - 1
            If IsNumeric(ItemList.Item(i, "TRAP LENGTH")) Then curItem.lTrapLength = CInt(ItemList.Item(i, "TRAP LENGTH"))
            If IsNumeric(ItemList.Item(i, "PULSE PERIOD")) Then curItem.sPP = CSng(ItemList.Item(i, "PULSE PERIOD"))
            ' Both ITDs are read only when CHANNEL is numeric. Otherwise they keep the values from
            ' an earlier row.
            If IsNumeric(ItemList.Item(i, "CHANNEL")) Then
                ' Turns a channel value into a sign factor: channel 0 gives -1 and channel 1 gives
                ' +1.
                curItem.lChannel = CInt(Val(ItemList.Item(i, "CHANNEL"))) * 2 - 1
                ' A signed ITD lets the same magnitude on opposite channels form separate groups.
                ' For example, ITD FS 0.5 on channel 0 becomes -0.5.
                If IsNumeric(ItemList.Item(i, "ITD FS")) Then curItem.sITDfs = CSng(ItemList.Item(i, "ITD FS")) * curItem.lChannel
                If IsNumeric(ItemList.Item(i, "ITD ENV")) Then curItem.sITDenv = CSng(ItemList.Item(i, "ITD ENV")) * curItem.lChannel
            End If
            If IsNumeric(ItemList.Item(i, "TRAP NR")) Then curItem.lTrapNr = CInt(Val(ItemList.Item(i, "TRAP NR")))
            If IsNumeric(ItemList.Item(i, "RAMP ON")) Then curItem.sRampOn = CSng(ItemList.Item(i, "RAMP ON"))
            If IsNumeric(ItemList.Item(i, "RAMP OFF")) Then curItem.sRampOff = CSng(ItemList.Item(i, "RAMP OFF"))
            If IsNumeric(ItemList.Item(i, "TRAP INTERVAL")) Then curItem.sTrapInterval = CSng(ItemList.Item(i, "TRAP INTERVAL"))
            If IsNumeric(ItemList.Item(i, "CHANNEL")) Then curItem.lChannel = CInt(Val(ItemList.Item(i, "CHANNEL")))
            If IsNumeric(ItemList.Item(i, "CORRECT")) Then
                curItem.lCorrect = CInt(Val(ItemList.Item(i, "CORRECT")))
                lItem = 0
                If lNr > 0 Then
                    For n = 0 To lNr - 1
                        ' JI is not read in this report and is not part of the key. Channel enters
                        ' the key only through the ITD sign.
                        If (list(n).lTrapLength = curItem.lTrapLength And list(n).sITDfs = curItem.sITDfs And list(n).sPP = curItem.sPP And list(n).sITDenv = curItem.sITDenv And list(n).lTrapNr = curItem.lTrapNr And list(n).sTrapInterval = curItem.sTrapInterval And list(n).sRampOn = curItem.sRampOn And list(n).sRampOff = curItem.sRampOff) Then
                            lItem = 1
                        End If
                        If lItem Then Exit For
                    Next n
                End If
                If lItem = 0 Then
                    With list(lNr)
                        .lTrapLength = curItem.lTrapLength
                        .sITDfs = curItem.sITDfs
                        .sITDenv = curItem.sITDenv
                        .sPP = curItem.sPP
                        .lTrapNr = curItem.lTrapNr
                        .sTrapInterval = curItem.sTrapInterval
                        .sRampOn = curItem.sRampOn
                        .sRampOff = curItem.sRampOff
                        .lCorrect = curItem.lCorrect
                        ' A new group starts its value list with this row's CORRECT value as the
                        ' single element.
                        ReDim .lList(0)
                        .lNr = 1
                        .lList(0) = curItem.lCorrect
                    End With
                    lNr = lNr + 1
                Else
                    With list(n)
                        ' Before lNr is incremented, the list is grown to upper bound lNr, so its
                        ' length stays equal to lNr. Example: a third row makes lNr 2, grows the
                        ' list to indices 0 to 2 and stores the value at index 2.
                        ReDim Preserve .lList(.lNr)
                        .lList(.lNr) = curItem.lCorrect
                        .lCorrect = .lCorrect + curItem.lCorrect
                        .lNr = .lNr + 1
                    End With
                End If
            End If
        Next i
		ItemList = Nothing
        If lNr = 0 Then
            MsgBox("There is no item with a valid 'Correct' entry.", MsgBoxStyle.Critical)
            frmNew = Nothing
            Exit Sub
        End If
        ' Trims list to the groups found.
        ReDim Preserve list(lNr - 1)

        'find any variations in items
        If lNr > 0 Then
            ' JI is not compared here, so vary.sJI stays 0 and no JI column can appear.
            For i = 1 To lNr - 1
                If list(i).lTrapLength <> list(0).lTrapLength Then vary.lTrapLength = 1
                If list(i).lTrapNr <> list(0).lTrapNr Then vary.lTrapNr = 1
                If list(i).sITDenv <> list(0).sITDenv Then vary.sITDenv = 1
                If list(i).sITDfs <> list(0).sITDfs Then vary.sITDfs = 1
                If list(i).sPP <> list(0).sPP Then vary.sPP = 1
                If list(i).sRampOff <> list(0).sRampOff Then vary.sRampOff = 1
                If list(i).sRampOn <> list(0).sRampOn Then vary.sRampOn = 1
                If list(i).sTrapInterval <> list(0).sTrapInterval Then vary.sTrapInterval = 1
            Next i
        Else
            'vary can't be established.
            vary.lTrapLength = 1 'assume
            vary.lTrapNr = 1
            vary.sITDenv = 1
            vary.sITDfs = 1
            vary.sPP = 1
            vary.sRampOff = 1
            vary.sRampOn = 1
            vary.sTrapInterval = 1
        End If

        'make ready list for printing:
		With frmNew.ResultList
            'we have to take care about how many columns we need,
            'because this we cannot correct later on for 
            'grouped data
            i = CInt(Val(vary.lTrapLength + vary.lTrapNr + vary.sITDenv + vary.sITDfs + vary.sJI + vary.sPP + vary.sRampOff + vary.sRampOn + vary.sTrapInterval))
            Call .AddCol("Index", clsItemList.ItemListFlags.ifString, "", 0, 0)

            .ItemCount = lNr
            If vary.sPP <> 0 Then Call .AddCol("Pulse Period", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.sITDfs <> 0 Then Call .AddCol("ITD Fs", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.sITDenv <> 0 Then Call .AddCol("ITD Env", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.lTrapLength <> 0 Then Call .AddCol("Trap Length", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.lTrapNr <> 0 Then Call .AddCol("Trap Nr", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.sTrapInterval <> 0 Then Call .AddCol("Trap Interval", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.sRampOn <> 0 Then Call .AddCol("Ramp On", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.sRampOff <> 0 Then Call .AddCol("Ramp Off", clsItemList.ItemListFlags.ifString, "", 0, 0)

            Call .AddCol("# of Items", clsItemList.ItemListFlags.ifString, "", 0, 0)
            ' "Median" and "Mean" take the place of the correct-count and percent columns used in
            ' discrimination.
            Call .AddCol("Median", clsItemList.ItemListFlags.ifString, "", 0, 0)
            Call .AddCol("Mean", clsItemList.ItemListFlags.ifString, "", 0, 0)

            For i = 0 To lNr - 1
                .Item(i, 0) = TStr(i + 1)
                If vary.sPP <> 0 Then .Item(i, "Pulse Period") = TStr(list(i).sPP)
                If vary.sITDfs <> 0 Then .Item(i, "ITD Fs") = TStr(list(i).sITDfs)
                If vary.sITDenv <> 0 Then .Item(i, "ITD ENV") = TStr(list(i).sITDenv)
                If vary.lTrapLength <> 0 Then .Item(i, "Trap Length") = TStr(list(i).lTrapLength)
                If vary.lTrapNr <> 0 Then .Item(i, "Trap Nr") = TStr(list(i).lTrapNr)
                If vary.sTrapInterval <> 0 Then .Item(i, "Trap Interval") = TStr(list(i).sTrapInterval)
                If vary.sRampOn <> 0 Then .Item(i, "Ramp On") = TStr(list(i).sRampOn)
                If vary.sRampOff <> 0 Then .Item(i, "Ramp Off") = TStr(list(i).sRampOff)
                .Item(i, "# of Items") = TStr(list(i).lNr)
                ' Median receives every CORRECT value collected for the group, one per merged row.
                .Item(i, "MEDIAN") = TStr(Median(list(i).lList))
                ' The mean is the sum divided by the row count, rounded to two decimals. For
                ' example, values 3, 5 and 4 give 12/3 = 4.
                .Item(i, "MEAN") = TStr(Math.Round(CSng(list(i).lCorrect) / list(i).lNr, 2))
            Next i
            frmNew.Text = "Lateralization, Classic: Results"
            ' The PostFix differs from the discrimination reports, which all use "correct".
            frmNew.PostFix = "latclassic"
            frmNew.Show()
            frmNew.SetOptimalColWidth()
        End With
    End Sub

    ''' <summary>
    ''' Jittered lateralization report: same signed-ITD grouping and median/mean output as the
    ''' classic lateralization report, with JI added to the key and to the optional columns.
    ''' </summary>
    Private Sub ShowCorrectPercentageLatJitter()
        Dim frmNew As New frmResult
        Dim list() As Item
        Dim curItem As Item, lItem As Integer, lNr As Integer, i As Integer, n As Integer
        Dim vary As Item
		Dim ItemList As clsItemList

        ItemList = FWintern.ItemList
        frmNew.Init()

        If ItemList.ItemCount = 0 Then Exit Sub

        lNr = 0
        ReDim list(ItemList.ItemCount - 1)
        For i = 0 To ItemList.ItemCount - 1
            If IsNumeric(ItemList.Item(i, "TRAP LENGTH")) Then curItem.lTrapLength = CInt(ItemList.Item(i, "TRAP LENGTH"))
            If IsNumeric(ItemList.Item(i, "PULSE PERIOD")) Then curItem.sPP = CSng(ItemList.Item(i, "PULSE PERIOD"))
            ' As in the classic lateralization report, ITDs are updated only when CHANNEL is
            ' numeric.
            If IsNumeric(ItemList.Item(i, "CHANNEL")) Then
                ' Channel 0 maps to -1 and channel 1 maps to +1. Each ITD is multiplied by this
                ' value, so opposite channels give ITDs of opposite sign.
                curItem.lChannel = CInt(Val(ItemList.Item(i, "CHANNEL"))) * 2 - 1
                If IsNumeric(ItemList.Item(i, "ITD FS")) Then curItem.sITDfs = CSng(ItemList.Item(i, "ITD FS")) * curItem.lChannel
                If IsNumeric(ItemList.Item(i, "ITD ENV")) Then curItem.sITDenv = CSng(ItemList.Item(i, "ITD ENV")) * curItem.lChannel
            End If
            If IsNumeric(ItemList.Item(i, "TRAP NR")) Then curItem.lTrapNr = CInt(Val(ItemList.Item(i, "TRAP NR")))
            If IsNumeric(ItemList.Item(i, "RAMP ON")) Then curItem.sRampOn = CSng(ItemList.Item(i, "RAMP ON"))
            If IsNumeric(ItemList.Item(i, "RAMP OFF")) Then curItem.sRampOff = CSng(ItemList.Item(i, "RAMP OFF"))
            If IsNumeric(ItemList.Item(i, "TRAP INTERVAL")) Then curItem.sTrapInterval = CSng(ItemList.Item(i, "TRAP INTERVAL"))
            If IsNumeric(ItemList.Item(i, "CHANNEL")) Then curItem.lChannel = CInt(Val(ItemList.Item(i, "CHANNEL")))
            ' JI is read here, unlike the classic lateralization report, so it becomes part of the
            ' grouping key below.
            If IsNumeric(ItemList.Item(i, "JI")) Then curItem.sJI = CSng(ItemList.Item(i, "JI"))
            If IsNumeric(ItemList.Item(i, "CORRECT")) Then
                curItem.lCorrect = CInt(Val(ItemList.Item(i, "CORRECT")))
                lItem = 0
                If lNr > 0 Then
                    For n = 0 To lNr - 1
                        ' All nine parameters, including JI and the signed ITDs, must match
                        ' exactly for rows to share a group.
                        If (list(n).lTrapLength = curItem.lTrapLength And list(n).sITDfs = curItem.sITDfs And list(n).sPP = curItem.sPP And list(n).sITDenv = curItem.sITDenv And list(n).sJI = curItem.sJI And list(n).lTrapNr = curItem.lTrapNr And list(n).sTrapInterval = curItem.sTrapInterval And list(n).sRampOn = curItem.sRampOn And list(n).sRampOff = curItem.sRampOff) Then
                            lItem = 1
                        End If
                        If lItem Then Exit For
                    Next n
                End If
                If lItem = 0 Then
                    With list(lNr)
                        .lTrapLength = curItem.lTrapLength
                        .sITDfs = curItem.sITDfs
                        .sITDenv = curItem.sITDenv
                        .sPP = curItem.sPP
                        .sJI = curItem.sJI
                        .lTrapNr = curItem.lTrapNr
                        .sTrapInterval = curItem.sTrapInterval
                        .sRampOn = curItem.sRampOn
                        .sRampOff = curItem.sRampOff
                        .lCorrect = curItem.lCorrect
                        ReDim .lList(0)
                        .lNr = 1
                        ' The value list starts with this row's CORRECT value, so Median always
                        ' gets at least one element.
                        .lList(0) = curItem.lCorrect
                    End With
                    lNr = lNr + 1
                Else
                    With list(n)
                        ' The list grows by one per merged row, so its length always equals lNr.
                        ReDim Preserve .lList(.lNr)
                        .lList(.lNr) = curItem.lCorrect
                        .lCorrect = .lCorrect + curItem.lCorrect
                        .lNr = .lNr + 1
                    End With
                End If
            End If
        Next i
        ItemList = Nothing
        If lNr = 0 Then
            MsgBox("There is no item with a valid 'Correct' entry.", MsgBoxStyle.Critical)
            frmNew = Nothing
            Exit Sub
        End If
        ' Reduces list to the groups found.
        ReDim Preserve list(lNr - 1)

        'find any variations in items
        If lNr > 0 Then
            For i = 1 To lNr - 1
                If list(i).lTrapLength <> list(0).lTrapLength Then vary.lTrapLength = 1
                If list(i).lTrapNr <> list(0).lTrapNr Then vary.lTrapNr = 1
                If list(i).sITDenv <> list(0).sITDenv Then vary.sITDenv = 1
                If list(i).sITDfs <> list(0).sITDfs Then vary.sITDfs = 1
                ' JI is included in the variation check, so a "JI" column appears when groups
                ' differ in JI.
                If list(i).sJI <> list(0).sJI Then vary.sJI = 1
                If list(i).sPP <> list(0).sPP Then vary.sPP = 1
                If list(i).sRampOff <> list(0).sRampOff Then vary.sRampOff = 1
                If list(i).sRampOn <> list(0).sRampOn Then vary.sRampOn = 1
                If list(i).sTrapInterval <> list(0).sTrapInterval Then vary.sTrapInterval = 1
            Next i
        Else
            'vary can't be established.
            vary.lTrapLength = 1 'assume
            vary.lTrapNr = 1
            vary.sITDenv = 1
            vary.sITDfs = 1
            vary.sJI = 1
            vary.sPP = 1
            vary.sRampOff = 1
            vary.sRampOn = 1
            vary.sTrapInterval = 1
        End If

        'make ready list for printing:
		With frmNew.ResultList
            'we have to take care about how many columns we need,
            'because this we cannot correct later on for 
            'grouped data
            i = CInt(Val(vary.lTrapLength + vary.lTrapNr + vary.sITDenv + vary.sITDfs + vary.sJI + vary.sPP + vary.sRampOff + vary.sRampOn + vary.sTrapInterval))
            Call .AddCol("Index", clsItemList.ItemListFlags.ifString, "", 0, 0)

            .ItemCount = lNr
            If vary.sPP <> 0 Then Call .AddCol("Pulse Period", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.sITDfs <> 0 Then Call .AddCol("ITD Fs", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.sITDenv <> 0 Then Call .AddCol("ITD Env", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.lTrapLength <> 0 Then Call .AddCol("Trap Length", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.lTrapNr <> 0 Then Call .AddCol("Trap Nr", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.sTrapInterval <> 0 Then Call .AddCol("Trap Interval", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.sRampOn <> 0 Then Call .AddCol("Ramp On", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.sRampOff <> 0 Then Call .AddCol("Ramp Off", clsItemList.ItemListFlags.ifString, "", 0, 0)
            ' JI is placed last among the optional columns, just before the count columns.
            If vary.sJI <> 0 Then Call .AddCol("JI", clsItemList.ItemListFlags.ifString, "", 0, 0)

            Call .AddCol("# of Items", clsItemList.ItemListFlags.ifString, "", 0, 0)
            Call .AddCol("Median", clsItemList.ItemListFlags.ifString, "", 0, 0)
            Call .AddCol("Mean", clsItemList.ItemListFlags.ifString, "", 0, 0)

            For i = 0 To lNr - 1
                .Item(i, 0) = TStr(i + 1)
                If vary.sPP <> 0 Then .Item(i, "Pulse Period") = TStr(list(i).sPP)
                If vary.sITDfs <> 0 Then .Item(i, "ITD Fs") = TStr(list(i).sITDfs)
                If vary.sITDenv <> 0 Then .Item(i, "ITD Env") = TStr(list(i).sITDenv)
                If vary.lTrapLength <> 0 Then .Item(i, "Trap Length") = TStr(list(i).lTrapLength)
                If vary.lTrapNr <> 0 Then .Item(i, "Trap Nr") = TStr(list(i).lTrapNr)
                If vary.sTrapInterval <> 0 Then .Item(i, "Trap Interval") = TStr(list(i).sTrapInterval)
                If vary.sRampOn <> 0 Then .Item(i, "Ramp On") = TStr(list(i).sRampOn)
                If vary.sRampOff <> 0 Then .Item(i, "Ramp Off") = TStr(list(i).sRampOff)
                If vary.sJI <> 0 Then .Item(i, "JI") = TStr(list(i).sJI)
                .Item(i, "# of Items") = TStr(list(i).lNr)
                ' Median is computed over all CORRECT values of the group.
                .Item(i, "Median") = TStr(Median(list(i).lList))
                ' Example: values 2 and 3 give 5/2 = 2.5.
                .Item(i, "Mean") = TStr(Math.Round(CSng(list(i).lCorrect) / list(i).lNr, 2))
            Next i
            frmNew.Text = "Lateralization, Jittered: Results"
            ' Uses its own PostFix, separate from the classic lateralization report.
            frmNew.PostFix = "latjittered"
            frmNew.Show()
            frmNew.SetOptimalColWidth()
        End With
    End Sub

    ''' <summary>
    ''' Noise discrimination report: groups rows by trap and ITD parameters and the noise bandwidth,
    ''' with no pulse period, and shows percent correct as the other discrimination reports do.
    ''' </summary>
    Private Sub ShowCorrectPercentageNoise()
        Dim frmNew As New frmResult
        Dim list() As Item
        Dim curItem As Item, lItem As Integer, lNr As Integer, i As Integer, n As Integer
        Dim vary As Item
		Dim ItemList As clsItemList

        ItemList = FWintern.ItemList
        frmNew.Init()

        If ItemList.ItemCount = 0 Then Exit Sub

        lNr = 0
        ReDim list(ItemList.ItemCount - 1)
        For i = 0 To ItemList.ItemCount - 1
            ' PULSE PERIOD is not read in this report, so sPP stays 0 and takes no part in
            ' grouping or columns.
            If IsNumeric(ItemList.Item(i, "TRAP LENGTH")) Then curItem.lTrapLength = CInt(ItemList.Item(i, "TRAP LENGTH"))
            If IsNumeric(ItemList.Item(i, "ITD FS")) Then curItem.sITDfs = CSng(ItemList.Item(i, "ITD FS"))
            If IsNumeric(ItemList.Item(i, "ITD ENV")) Then curItem.sITDenv = CSng(ItemList.Item(i, "ITD ENV"))
            ' The bandwidth is kept in the sJI field. Everything below that uses sJI is therefore
            ' the bandwidth.
            If IsNumeric(ItemList.Item(i, "BANDWIDTH")) Then curItem.sJI = CSng(ItemList.Item(i, "BANDWIDTH"))
            If IsNumeric(ItemList.Item(i, "TRAP NR")) Then curItem.lTrapNr = CInt(Val(ItemList.Item(i, "TRAP NR")))
            If IsNumeric(ItemList.Item(i, "RAMP ON")) Then curItem.sRampOn = CSng(ItemList.Item(i, "RAMP ON"))
            If IsNumeric(ItemList.Item(i, "RAMP OFF")) Then curItem.sRampOff = CSng(ItemList.Item(i, "RAMP OFF"))
            If IsNumeric(ItemList.Item(i, "TRAP INTERVAL")) Then curItem.sTrapInterval = CSng(ItemList.Item(i, "TRAP INTERVAL"))
            If IsNumeric(ItemList.Item(i, "CORRECT")) Then
                curItem.lCorrect = CInt(Val(ItemList.Item(i, "CORRECT")))
                lItem = 0
                If lNr > 0 Then
                    For n = 0 To lNr - 1
                        ' The key has eight parameters, with bandwidth in place of JI and no pulse
                        ' period.
                        If (list(n).lTrapLength = curItem.lTrapLength And list(n).sITDfs = curItem.sITDfs And list(n).sITDenv = curItem.sITDenv And list(n).sJI = curItem.sJI And list(n).lTrapNr = curItem.lTrapNr And list(n).sTrapInterval = curItem.sTrapInterval And list(n).sRampOn = curItem.sRampOn And list(n).sRampOff = curItem.sRampOff) Then
                            lItem = 1
                        End If
                        If lItem Then Exit For
                    Next n
                End If
                If lItem = 0 Then
                    With list(lNr)
                        .lTrapLength = curItem.lTrapLength
                        .sITDfs = curItem.sITDfs
                        .sITDenv = curItem.sITDenv
                        .sJI = curItem.sJI
                        .lTrapNr = curItem.lTrapNr
                        .sTrapInterval = curItem.sTrapInterval
                        .sRampOn = curItem.sRampOn
                        .sRampOff = curItem.sRampOff
                        .lCorrect = curItem.lCorrect
                        .lNr = 1
                    End With
                    lNr = lNr + 1
                Else
                    With list(n)
                        ' Adds this row's CORRECT value to the matched group's sum and counts one
                        ' more item. No value list is kept, since no median is shown.
                        .lCorrect = .lCorrect + curItem.lCorrect
                        .lNr = .lNr + 1
                    End With
                End If
            End If
        Next i
        ItemList = Nothing
        If lNr = 0 Then
            MsgBox("There is no item with a valid 'Correct' entry.", MsgBoxStyle.Critical)
            frmNew = Nothing
            Exit Sub
        End If
        ' Trims list to the groups found.
        ReDim Preserve list(lNr - 1)

        'find any variations in items
        If lNr > 0 Then
            For i = 1 To lNr - 1
                If list(i).lTrapLength <> list(0).lTrapLength Then vary.lTrapLength = 1
                If list(i).lTrapNr <> list(0).lTrapNr Then vary.lTrapNr = 1
                If list(i).sITDenv <> list(0).sITDenv Then vary.sITDenv = 1
                If list(i).sITDfs <> list(0).sITDfs Then vary.sITDfs = 1
                ' Flags bandwidth variation through the sJI field.
                If list(i).sJI <> list(0).sJI Then vary.sJI = 1
                If list(i).sRampOff <> list(0).sRampOff Then vary.sRampOff = 1
                If list(i).sRampOn <> list(0).sRampOn Then vary.sRampOn = 1
                If list(i).sTrapInterval <> list(0).sTrapInterval Then vary.sTrapInterval = 1
            Next i
        Else
            'vary can't be established.
            vary.lTrapLength = 1 'assume
            vary.lTrapNr = 1
            vary.sITDenv = 1
            vary.sITDfs = 1
            vary.sJI = 1
            vary.sRampOff = 1
            vary.sRampOn = 1
            vary.sTrapInterval = 1
        End If

        'make ready list for printing:
		With frmNew.ResultList
            'we have to take care about how many columns we need,
            'because this we cannot correct later on for 
            'grouped data
            i = CInt(Val(vary.lTrapLength + vary.lTrapNr + vary.sITDenv + vary.sITDfs + vary.sJI + vary.sRampOff + vary.sRampOn + vary.sTrapInterval))
            Call .AddCol("Index", clsItemList.ItemListFlags.ifString, "", 0, 0)

            .ItemCount = lNr
            i = 1

            If vary.sITDfs <> 0 Then Call .AddCol("ITD Fs", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.sITDenv <> 0 Then Call .AddCol("ITD Env", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.lTrapLength <> 0 Then Call .AddCol("Trap Length", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.lTrapNr <> 0 Then Call .AddCol("Trap Nr", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.sTrapInterval <> 0 Then Call .AddCol("Trap Interval", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.sRampOn <> 0 Then Call .AddCol("Ramp On", clsItemList.ItemListFlags.ifString, "", 0, 0)
            If vary.sRampOff <> 0 Then Call .AddCol("Ramp Off", clsItemList.ItemListFlags.ifString, "", 0, 0)
            ' The "Bandwidth" column shows sJI, where the bandwidth was stored.
            If vary.sJI <> 0 Then Call .AddCol("Bandwidth", clsItemList.ItemListFlags.ifString, "", 0, 0)

            Call .AddCol("# of Items", clsItemList.ItemListFlags.ifString, "", 0, 0)
            Call .AddCol("# of Correct", clsItemList.ItemListFlags.ifString, "", 0, 0)
            Call .AddCol("% Correct", clsItemList.ItemListFlags.ifString, "", 0, 0)

            For i = 0 To lNr - 1
                .Item(i, 0) = TStr(i + 1)
                If vary.sITDfs <> 0 Then .Item(i, "ITD Fs") = TStr(list(i).sITDfs)
                If vary.sITDenv <> 0 Then .Item(i, "ITD Env") = TStr(list(i).sITDenv)
                If vary.lTrapLength <> 0 Then .Item(i, "Trap Length") = TStr(list(i).lTrapLength)
                If vary.lTrapNr <> 0 Then .Item(i, "Trap Nr") = TStr(list(i).lTrapNr)
                If vary.sTrapInterval <> 0 Then .Item(i, "Trap Interval") = TStr(list(i).sTrapInterval)
                If vary.sRampOn <> 0 Then .Item(i, "Ramp On") = TStr(list(i).sRampOn)
                If vary.sRampOff <> 0 Then .Item(i, "Ramp Off") = TStr(list(i).sRampOff)
                If vary.sJI <> 0 Then .Item(i, "Bandwidth") = TStr(list(i).sJI)
                .Item(i, "# of Items") = TStr(list(i).lNr)
                .Item(i, "# of Correct") = TStr(list(i).lCorrect)
                ' Example: 9 correct out of 12 items gives 75.
                .Item(i, "% Correct") = TStr(Math.Round(CSng(list(i).lCorrect) / list(i).lNr * 100,2))
            Next i
            frmNew.Text = "Discrimination, Noise: Percentage Correct"
            ' Shares the "correct" PostFix with both other discrimination reports.
            frmNew.PostFix = "correct"
            frmNew.Show()
            frmNew.SetOptimalColWidth()
        End With
    End Sub
End Module
