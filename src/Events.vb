Option Strict Off
Option Explicit On

''' <summary>
''' Public handlers for this experiment. OnLoad fills the per-type tables, the item columns, the
''' parameter definitions and the settings callbacks. OnCreateItemList turns the Config value lists
''' into item rows. OnStimulateSelected, OnStimulateAll and OnCreateAllStimuli work on those rows
''' outside a run, and OnStartExperiment presents them to the subject. All of them share ItemList
''' and the type index glExpType. The stimulation and experiment code read columns that
''' OnCreateItemList writes, so the list must be built before either runs.
''' </summary>
Module Events
    ''' <summary>
    ''' Fills the five per-type tables at indices 0 to 4, which glExpType and OnExpShow's lType
    ''' later index. It then defines the item columns, the constant and variable parameter tables
    ''' and the settings form callbacks. The tables must be filled before any handler below reads
    ''' them.
    ''' </summary>
    Public Sub OnLoad()
        ' The type index bits drive the rest of this module. Bit 1 (types 1 and 3) means jittered
        ' pulses. Bit 2 (types 2 and 3) means lateralization with one interval and 12 answers.
        ' Type 4 has neither bit, so it runs as a discrimination type without jitter.
        gszExpTypeNames(0) = "Discrimination, Classic"
        ' AFC is the number of answer alternatives and IFC the number of intervals. OnExpShow
        ' passes both to frmExp.Init and sizes its button and key arrays from AFC.
        ' OnStartExperiment accepts only response indices 0 to AFC − 1, which is 0 and 1 here.
        glExpAFC(0) = 2
        glExpIFC(0) = 2
        ' The mode is passed as the first argument of frmExp.Init. Discrimination types use 0 and
        ' lateralization types use 3.
        glExpMode(0) = 0
        ' OnExpShow splits this on ';' into one name per alternative, so the two names match the
        ' AFC of 2.
        gszExpResponseNames(0) = "Links;Rechts"
        gszExpRequestText(0) = "War der zweite Ton links oder rechts vom ersten Ton?"

        gszExpTypeNames(1) = "Discrimination, Jittered Pulses"
        glExpAFC(1) = 2
        glExpIFC(1) = 2
        glExpMode(1) = 0
        gszExpResponseNames(1) = "Links;Rechts"
        gszExpRequestText(1) = "War der zweite Ton links oder rechts vom ersten Ton?"

        gszExpTypeNames(2) = "Lateralization, Classic"
        ' Twelve alternatives: eleven positions plus one replay key, matching the twelve keys set
        ' in OnExpShow.
        glExpAFC(2) = 12
        ' One interval, which matches OnStartExperiment: it plays no second interval when bit 2 of
        ' the type is set.
        glExpIFC(2) = 1
        glExpMode(2) = 3
        gszExpResponseNames(2) = ""
        gszExpRequestText(2) = "Drücken eine der Tasten -5 bis +5," & vbCrLf & _
                               "entsprechend der Position," & vbCrLf & _
                               "von der sie den Ton hörten"

        gszExpTypeNames(3) = "Lateralization, Jittered Pulses"
        glExpAFC(3) = 12
        glExpIFC(3) = 1
        glExpMode(3) = 3
        gszExpResponseNames(3) = ""
        gszExpRequestText(3) = "Drücken eine der Tasten -5 bis +5," & vbCrLf & _
                               "entsprechend der Position," & vbCrLf & _
                               "von der sie den Ton hörten"

        ' Type 4 uses the same answer setup as type 0. OnCreateItemList gives it its own branch,
        ' which writes bandwidths instead of pulse periods.
        gszExpTypeNames(4) = "Discrimination, Noise"
        glExpAFC(4) = 2
        glExpIFC(4) = 2
        glExpMode(4) = 0
        gszExpResponseNames(4) = "Links;Rechts"
        gszExpRequestText(4) = "War der zweite Ton links oder rechts vom ersten Ton?"

        ' Columns in display order. The generated rows fill ORDER and CHANNEL with 0 or 1, and
        ' OnStartExperiment fills RESPONSE with the answer index and CORRECT with a score or a
        ' position.
        With ItemList
            .Reset()
            ' OnCreateItemList writes the 1-based row number into this column.
            .AddCol("Index", clsItemList.ItemListFlags.ifIndex)
            .AddCol("Trap Length", clsItemList.ItemListFlags.ifString, "ms")
            .AddCol("Pulse Period", clsItemList.ItemListFlags.ifNumeric, "pps")
            .AddCol("ITD Fs", clsItemList.ItemListFlags.ifNumeric, "us")
            .AddCol("ITD Env", clsItemList.ItemListFlags.ifNumeric, "us")
            .AddCol("Order", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifString Or clsItemList.ItemListFlags.ifIntegerOnly, "", , 1)
            .AddCol("Channel", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifString Or clsItemList.ItemListFlags.ifIntegerOnly, "", , 1)
            ' RESPONSE and CORRECT are written only after an answer in OnStartExperiment, and are
            ' cleared there for fresh or interrupted items.
            .AddCol("Response", clsItemList.ItemListFlags.ifString)
            .AddCol("Correct", clsItemList.ItemListFlags.ifString)
            .AddCol("Amp L", clsItemList.ItemListFlags.ifNumeric)
            .AddCol("Amp R", clsItemList.ItemListFlags.ifNumeric)
            .AddCol("Description", clsItemList.ItemListFlags.ifString)
        End With

        ' The string is separated by semicolons and gives two result views.
        frmMain.SetResultList("Show Average Results;Show Response Distribution")

        ' ReDim takes the upper bound, so 4 gives entries 0..4 and 7 below gives 0..7. A new entry
        ' needs its bound raised.
        ReDim gconstExp(4)
        Dim i As Integer

        i = 0
        ' Constant 0 has a range of 1 to 2500 ms and a default of 50. Ramp Off below uses the same
        ' range and default.
        gconstExp(i).szName = "Ramp On Duration"
        gconstExp(i).szDescription = "Sets the duration of the fade in ramp of the stimulus."
        gconstExp(i).szUnit = "ms"
        gconstExp(i).Flags = &H613
        gconstExp(i).dMax = 2500
        gconstExp(i).dMin = 1
        gconstExp(i).varDefault = "50"
        i = 1
        gconstExp(i).szName = "Ramp Off Duration"
        gconstExp(i).szDescription = "Sets the duration of fade out ramp in the stimulus."
        gconstExp(i).szUnit = "ms"
        gconstExp(i).Flags = &H613
        gconstExp(i).dMax = 2500
        gconstExp(i).dMin = 1
        gconstExp(i).varDefault = "50"
        i = 2
        ' Range 1 to 1000, default 1. With one trapezoid, the interval term interval × (number −
        ' 1) in the timeout formula is zero.
        gconstExp(i).szName = "Trapezoid Number"
        gconstExp(i).szDescription = "Sets the number of trapezoids in the stimulus."
        gconstExp(i).szUnit = ""
        gconstExp(i).Flags = &H613
        gconstExp(i).dMax = 1000
        gconstExp(i).dMin = 1
        gconstExp(i).varDefault = "1"
        i = 3
        gconstExp(i).szName = "Trapezoid Interval"
        gconstExp(i).szDescription = "Sets the interval (period) of the trapezoids in the stimulus. Used only in case of Trapezoid Number > 1 and must be greater than the greatest Trapezoid Length + Offset/2."
        gconstExp(i).szUnit = "ms"
        gconstExp(i).Flags = &H603
        gconstExp(i).dMax = 1000
        gconstExp(i).dMin = 1
        ' Default 80 ms. In the timeout formula, a length of 125 with 3 trapezoids gives 125 + 80
        ' × 2 = 285 before the offset term is added.
        gconstExp(i).varDefault = "80"
        i = 4
        ' Range 1 to 100 presentations, default 1.
        gconstExp(i).szName = "1st Interval"
        gconstExp(i).szDescription = "Sets the number of presentations of the 1st interval."
        gconstExp(i).szUnit = "presentations"
        gconstExp(i).Flags = &H613
        gconstExp(i).dMax = 100
        gconstExp(i).dMin = 1
        gconstExp(i).varDefault = "1"

        ReDim gvarExp(7)

        i = 0
        ' Variable 0 lists three default lengths, and each value later becomes its own block of
        ' rows. By the description's formula, one trapezoid of 125 ms gives 1 × 80 − (80 − 125) =
        ' 125 ms plus Offset/2.
        gvarExp(i).szName = "Trapezoid Length"
        gvarExp(i).szDescription = "Sets the length of each trapezoid in the stimulus." & vbCrLf & _
                                   "The total stimulus length is: Trap. Number * Trap. Period - (Trap. Period - Trap. Length) + Offset/2"
        gvarExp(i).szUnit = "ms"
        gvarExp(i).Flags = &H613
        gvarExp(i).dMax = 2500
        gvarExp(i).dMin = 1
        gvarExp(i).szDefault = "125;250;375"
        i = 1
        ' Five default periods. The two amplitude lists below also hold five values, so with all
        ' defaults the check that each amplitude list has at least as many entries as gPP passes.
        gvarExp(i).szName = "Pulse Period"
        gvarExp(i).szDescription = "Sets the period of pulses in the pulse train."
        gvarExp(i).szUnit = "us"
        gvarExp(i).Flags = &H133
        gvarExp(i).szDefault = "20000;10000;5000;2500;1250"
        i = 2
        gvarExp(i).szName = "Amplitude Left"
        gvarExp(i).szDescription = "Sets the amplitude for the left channel according to the linked Pulse Period."
        gvarExp(i).szUnit = "dB/cu"
        gvarExp(i).Flags = &H20003
        gvarExp(i).szDefault = "0;-6;-12;-18;-24"
        i = 3
        gvarExp(i).szName = "Amplitude Right"
        gvarExp(i).szDescription = "Sets the amplitude for the right channel according to the linked Pulse Period."
        gvarExp(i).szUnit = "dB/cu"
        gvarExp(i).Flags = &H20003
        gvarExp(i).szDefault = "0;-6;-12;-18;-24"
        i = 4
        ' Defaults 100 to 500. OnCreateItemList rejects any value above half of either side's
        ' offset.
        gvarExp(i).szName = "ITDfs"
        gvarExp(i).szDescription = "Sets the interaural time delay between each fine structure pulse." & vbCrLf & "This values is applied to the active stimulus."
        gvarExp(i).szUnit = "us"
        gvarExp(i).Flags = &HA13
        gvarExp(i).dMin = 0
        gvarExp(i).szDefault = "100;200;300;400;500"
        i = 5
        gvarExp(i).szName = "ITDenv"
        gvarExp(i).szDescription = "Sets the interaural time delay of envelopes." & vbCrLf & "This values is applied to the active stimulus." & "Set value to -1 for ITDenv = ITDfs."
        gvarExp(i).szUnit = "us"
        gvarExp(i).Flags = &HA13
        ' -1 is allowed so that ITDenv can follow ITDfs per item.
        gvarExp(i).dMin = -1
        ' Same defaults as ITDfs, so no default entry uses the -1 rule that copies ITDfs.
        gvarExp(i).szDefault = "100;200;300;400;500"
        i = 6
        ' OnStimulateSelected and OnStartExperiment read ORDER for each item. Order 0 plays the
        ' first sequence pair first, and order 1 plays it second.
        gvarExp(i).szName = "Order"
        gvarExp(i).szDescription = "Sets the position of the active stimulus." & vbCrLf & "(0: first stimulus is active, second stimulus is reference)"
        gvarExp(i).szUnit = "0;1"
        gvarExp(i).Flags = VariableFlags.vfNonZero
        gvarExp(i).szDefault = "0;1"
        i = 7
        ' The default is the single value 0.
        gvarExp(i).szName = "Jitter Interval"
        gvarExp(i).szDescription = "Sets the interval of jitter. Not used in this experiment type."
        gvarExp(i).szUnit = "us"
        gvarExp(i).Flags = VariableFlags.vfNumeric
        gvarExp(i).szDefault = "0"

        ' Routes the settings form's set, load, change and type-change events to the matching
        ' EventsSettings handlers.
        frmSettings.SetOnSetCallback(AddressOf EventsSettings.OnSet)
        frmSettings.SetOnLoadCallback(AddressOf EventsSettings.OnLoad)
        frmSettings.SetOnChangeCallback(AddressOf EventsSettings.OnChange)
        frmSettings.SetOnExpTypeCallback(AddressOf EventsSettings.OnExpTypeChange)

    End Sub

    ''' <summary>
    ''' Prepares and shows the experiment form for type lType. Init gets the type's mode,
    ''' alternatives and intervals. Then the response names, buttons, keys and request text are set,
    ''' the form is shown, and it is placed at rectPos. lFlags is passed on to Init.
    ''' </summary>
    Public Sub OnExpShow(ByRef lType As Int32, ByRef rectPos As Proc.RECT, Optional ByRef lFlags As frmExp.EXPFLAGS = 0)
        Dim szError As String
        ' If init fails, the message is shown and the form is neither configured nor shown.
        szError = frmExp.Init(glExpMode(lType), glExpAFC(lType), glExpIFC(lType), lFlags)
        If Len(szError) <> 0 Then
            MsgBox(szError, MsgBoxStyle.Critical)
        Else
            Dim varItem() As String
            ' Discrimination types give two names here. Lateralization types split an empty
            ' string.
            varItem = Split(gszExpResponseNames(lType), ";")
            frmExp.SetResponseNames(varItem)

            ' One entry per alternative: 2 for discrimination, 12 for lateralization.
            Dim varButtons(glExpAFC(lType) - 1) As Integer
            Select Case lType
                Case 0, 1, 4
                    ' Fixed button values for the two discrimination answers, one per alternative
                    ' index.
                    varButtons(0) = 6
                    varButtons(1) = 7
                Case 2, 3
                    For i As Integer = 0 To UBound(varButtons)
                        ' Every one of the twelve lateralization entries gets -1.
                        varButtons(i) = -1
                    Next i
            End Select
            frmExp.SetResponseButtons(varButtons)

            ' ReDim without Preserve gives a fresh array of the same length, which is reused for
            ' the key codes.
            ReDim varButtons(glExpAFC(lType) - 1)
            Select Case lType
                Case 0, 1, 4
                    varButtons(0) = 100
                    varButtons(1) = 102
                    ' The two key codes map to answers 0 and 1 in that order. The two further
                    ' arguments carry the same value.
                    frmExp.SetResponseKeys(varButtons, 107, 107)
                Case 2, 3
                    ' Twelve keys map in order to response indices 0..11. Indices 0..10 are
                    ' positions -5..+5, and 11 replays the item.
                    varButtons(0) = 220
                    varButtons(1) = 49
                    varButtons(2) = 50
                    varButtons(3) = 51
                    varButtons(4) = 52
                    varButtons(5) = 53
                    varButtons(6) = 54
                    varButtons(7) = 55
                    varButtons(8) = 56
                    varButtons(9) = 57
                    varButtons(10) = 48
                    varButtons(11) = 96
                    frmExp.SetResponseKeys(varButtons, 32, 32)

                    ' Only lateralization types set a visual caption, here with a single entry.
                    Dim varCap(0) As String
                    varCap(0) = "!"
                    frmExp.SetVisuCaption(varCap)


            End Select

            ' The request text is the per-type text set in OnLoad.
            frmExp.SetRequestText(gszExpRequestText(lType))

            frmExp.Show()
            ' The form is placed from the rectangle's left, width, top and height after it has
            ' been shown.
            frmExp.SetSize(rectPos.Left, rectPos.Width, rectPos.Top, rectPos.Height)
        End If
    End Sub

    ''' <summary>
    ''' Builds the item rows from the Config value lists for the current glExpType. Validation runs
    ''' in stages: missing lists, count mismatches, electrode and offset limits, then amplitude
    ''' limits. Each stage that finds a problem jumps to the error exit before the list is touched.
    ''' Returns 0 on success, even when items were skipped for jitter, and a nonzero value after a
    ''' critical message otherwise.
    ''' </summary>
    Public Function OnCreateItemList() As Integer
        Dim szError As String = ""
        With ItemList
            Dim lItemCount As Integer
            Select Case glExpType
                ' Pulse-train types: 0 and 2 are plain, and 1 and 3 are jittered.
                Case 0, 1, 2, 3
                    'short version

                    If IsNothing(gPP) Then
                        szError &= "No Pulse Period specified" & vbCrLf
                    End If
                    If IsNothing(gITDfs) Then
                        szError &= "No ITDfs specified" & vbCrLf
                    End If
                    If IsNothing(gITDenv) Then
                        szError &= "No ITDEnv specified" & vbCrLf
                    End If
                    If IsNothing(gOrder) Then
                        szError &= "No order specified" & vbCrLf
                    End If
                    If IsNothing(gTrapLength) Then
                        szError &= "No Trapezoid Length specified" & vbCrLf
                    End If
                    ' Zero also fails this check.
                    If glRepetition < 1 Then
                        szError &= "Item Repetition is negative" & vbCrLf
                    End If
                    If IsNothing(gAmpL) Then
                        szError &= "No Amplitude Left specified" & vbCrLf
                    End If

                    If IsNothing(gAmpR) Then
                        szError &= "No Amplitude Right specified" & vbCrLf
                    End If

                    ' Electrode numbers count from 1. The checks below index the frequency
                    ' parameter arrays at electrode − 1.
                    If glElectrodeL < 1 Or glElectrodeR < 1 Then
                        szError &= "No Electrodes specified" & vbCrLf
                    End If

                    ' Jitter intervals are required only for the jittered types 1 and 3.
                    If (glExpType And &H1) = &H1 And IsNothing(gJI) Then
                        szError &= "No Jitter Intervals specified" & vbCrLf
                    End If
                    ' Missing inputs stop here, before the checks below use them. The jitter count
                    ' check needs both gJI and gPP.
                    If Len(szError) > 0 Then GoTo createitemlist_exit

                    'check number of jitter intervals matches number of pulse periods
                    If (glExpType And &H1) = &H1 Then
                        ' Each pulse period uses the jitter interval at the same position, so the
                        ' counts must match.
                        If gJI.Length <> gPP.Length Then
                            ' A plain assignment instead of &= is enough here, because szError is
                            ' still empty at this point.
                            szError = "Number of Pulse Periods must match the number of Jitter Intervals" & vbCrLf
                        End If
                    End If
                    ' Each pulse period uses the amplitudes at the same position.
                    If gAmpL.Length < gPP.Length Then
                        szError &= "Number of Amplitudes Left must not be less than the number of Pulse Periods" & vbCrLf
                    End If
                    If gAmpR.Length < gPP.Length Then
                        szError &= "Number of Amplitudes Right must not be less than the number of Pulse Periods" & vbCrLf
                    End If
                    ' Count errors stop here, because the generation loop indexes gAmpL, gAmpR and
                    ' gJI by the pulse-period position.
                    If Len(szError) > 0 Then GoTo createitemlist_exit

                    szError = ""
                    'check for valid pulse period / ITDfs relationship
                    If GetUbound(gfreqParL) < glElectrodeL - 1 Then
                        szError &= "Left Channel: Signal not specified for electrode " & TStr(glElectrodeL) & vbCrLf
                    End If
                    If GetUbound(gfreqParR) < glElectrodeR - 1 Then
                        szError &= "Right Channel: Signal not specified for electrode " & TStr(glElectrodeR) & vbCrLf
                    End If

                    For i As Integer = 0 To UBound(Config.gITDfs)
                        ' Each ITD may be at most half of each side's offset. With an offset of
                        ' 1000, the defaults 100 to 500 just pass.
                        If Config.gITDfs(i) > glOffsetL / 2 Then
                            szError &= "ITDfs (=" & TStr(Config.gITDfs(i)) & ") must not exceed Offset Left / 2 (=" & TStr(glOffsetL / 2) & ")." & vbCrLf
                        End If
                        If Config.gITDfs(i) > glOffsetR / 2 Then
                            szError &= "ITDfs (=" & TStr(Config.gITDfs(i)) & ") must not exceed Offset Right / 2 (=" & TStr(glOffsetR / 2) & ")." & vbCrLf
                        End If
                    Next i
                    ' Envelope delays must meet the same half-offset limit. A -1 entry passes
                    ' whenever the offset is not negative.
                    For i As Integer = 0 To UBound(Config.gITDenv)
                        If Config.gITDenv(i) > glOffsetL / 2 Then
                            szError &= "ITDenv (=" & TStr(Config.gITDenv(i)) & ") must not exceed Offset Left / 2 (=" & TStr(glOffsetL / 2) & ")." & vbCrLf
                        End If
                        If Config.gITDenv(i) > glOffsetR / 2 Then
                            szError &= "ITDenv values (=" & TStr(Config.gITDenv(i)) & ") must not exceed Offset Right / 2(=" & TStr(glOffsetR / 2) & ")." & vbCrLf
                        End If
                    Next i

                    ' Len returns a length that Option Strict Off converts to a Boolean, so any
                    ' nonzero length takes the exit.
                    If Len(szError) Then
                        GoTo createitemlist_exit
                    End If

                    szError = ""

                    'check for valid amplitude range
                    For i As Integer = 0 To UBound(Config.gAmpL)
                        ' Each amplitude must lie between THR and MCL of the selected electrode on
                        ' that side, both ends included.
                        If gfreqParL(glElectrodeL - 1).sMCL < Config.gAmpL(i) Then
                            szError &= "Amplitude Left (=" & TStr(Val(Config.gAmpL(i))) & ") must not exceed MCL (=" & TStr(gfreqParL(glElectrodeL - 1).sMCL) & ")." & vbCrLf
                        End If

                        If gfreqParL(glElectrodeL - 1).sTHR > Config.gAmpL(i) Then
                            szError &= "Amplitude Left (=" & TStr(Val(Config.gAmpL(i))) & ") must be at least at THR (=" & TStr(gfreqParL(glElectrodeL - 1).sTHR) & ")." & vbCrLf
                        End If
                    Next i
                    ' The same THR to MCL range applies on the right side, using the right
                    ' electrode's entry.
                    For i As Integer = 0 To UBound(Config.gAmpR)
                        If gfreqParR(glElectrodeR - 1).sMCL < Config.gAmpR(i) Then
                            szError &= "Amplitude Right (=" & TStr(Val(Config.gAmpR(i))) & ") must not exceed MCL (=" & TStr(gfreqParR(glElectrodeR - 1).sMCL) & ")." & vbCrLf
                        End If

                        If gfreqParR(glElectrodeR - 1).sTHR > Config.gAmpR(i) Then
                            szError &= "Amplitude Right (=" & TStr(Val(Config.gAmpR(i))) & ") must be at least at THR (=" & TStr(gfreqParR(glElectrodeR - 1).sTHR) & ")." & vbCrLf
                        End If
                    Next i
                    If Len(szError) Then
                        GoTo createitemlist_exit
                    End If
                    ' The old rows are cleared only now, so a failed validation leaves the
                    ' previous list in place.
                    .Clear()
                    ' lItemIndex is the 0-based row being written, and the INDEX column shows it
                    ' plus 1.
                    Dim lItemIndex As Integer = 0
                    Dim lRep As Integer = 0
                    ' The nesting sets the row order: trap length outermost, then pulse period,
                    ' ITDfs, ITDenv, and order innermost. Within each pair, the channel 0 row
                    ' comes before the channel 1 row. With the defaults, the first four rows all
                    ' have length 125, period 20000, ITDfs 100 and ITDenv 100, in this order:
                    ' order 0 channel 0, order 0 channel 1, order 1 channel 0, order 1 channel 1.
                    For j As Integer = 0 To UBound(Config.gTrapLength)
                        For i As Integer = 0 To UBound(Config.gPP)
                            ' A jitter interval not shorter than its pulse period drops every item
                            ' of that period. The reason is collected and shown as information
                            ' after the list is built, and the shortened list is kept.
                            If (glExpType And &H1) = &H1 AndAlso Val(Config.gJI(i)) >= Val(Config.gPP(i)) Then
                                ' Equality also skips. JI 20000 with PP 20000 drops every item of
                                ' that period.
                                szError &= "All items with Pulse Period " & TStr(Config.gPP(i)) & "µs skipped. Reason: JI > PP." & vbCrLf
                            Else
                                For l As Integer = 0 To UBound(Config.gITDfs)
                                    For k As Integer = 0 To UBound(Config.gITDenv)
                                        For o As Integer = 0 To UBound(Config.gOrder)
                                            ' Room for both rows of a pair is made before either
                                            ' is written. Each parameter combination yields two
                                            ' rows that differ only in CHANNEL (0 and 1). The list
                                            ' therefore has 2 × lengths × periods × ITDfs × ITDenv
                                            ' × orders rows, and the defaults give 2 × 3 × 5 × 5 ×
                                            ' 5 × 2 = 1500.
                                            .ItemCount = lItemIndex + 2
                                            .Item(lItemIndex, "INDEX") = TStr(lItemIndex + 1)
                                            .Item(lItemIndex, "TRAP LENGTH") = TStr(Val(Config.gTrapLength(j)))
                                            .Item(lItemIndex, "PULSE PERIOD") = TStr(Val(Config.gPP(i)))
                                            .Item(lItemIndex, "ITD FS") = TStr(Val(Config.gITDfs(l)))
                                            ' An ITDenv of -1 or below makes the envelope delay
                                            ' follow ITDfs for this item.
                                            If Config.gITDenv(k) > -1 Then
                                                .Item(lItemIndex, "ITD ENV") = TStr(Val(Config.gITDenv(k)))
                                            Else
                                                .Item(lItemIndex, "ITD ENV") = TStr(Config.gITDfs(l))
                                            End If
                                            .Item(lItemIndex, "ORDER") = TStr(Val(Config.gOrder(o)))
                                            .Item(lItemIndex, "CHANNEL") = "0"

                                            ' Amplitudes take the pulse-period index i, so each
                                            ' period is paired with the amplitude at the same
                                            ' position. gAmpL and gAmpR therefore need at least as
                                            ' many entries as gPP.
                                            .Item(lItemIndex, "AMP L") = TStr(Val(Config.gAmpL(i)))
                                            .Item(lItemIndex, "AMP R") = TStr(Val(Config.gAmpR(i)))
                                            ' Only jittered types store the JI from the same
                                            ' position as the pulse period.
                                            If (glExpType And &H1) = &H1 Then
                                                .Item(lItemIndex, "JI") = TStr(Val(Config.gJI(i)))
                                            End If
                                            ' Type 0 items carry no trapezoid or ramp columns. For
                                            ' type 0 the stimulation code reads those values from
                                            ' the global settings instead.
                                            If glExpType <> 0 Then
                                                .Item(lItemIndex, "TRAP INTERVAL") = TStr(Config.gsTrapInterval)
                                                .Item(lItemIndex, "TRAP NR") = TStr(Config.glTrapNumber)
                                                .Item(lItemIndex, "RAMP ON") = TStr(Config.glRampOnDuration)
                                                .Item(lItemIndex, "RAMP OFF") = TStr(Config.glRampOffDuration)
                                            End If

                                            ' Second row of the pair. Every value repeats the
                                            ' first row except CHANNEL, which is 1.
                                            lItemIndex += 1
                                            .Item(lItemIndex, "INDEX") = TStr(lItemIndex + 1)
                                            .Item(lItemIndex, "TRAP LENGTH") = TStr(Val(Config.gTrapLength(j)))
                                            .Item(lItemIndex, "PULSE PERIOD") = TStr(Val(Config.gPP(i)))
                                            .Item(lItemIndex, "ITD FS") = TStr(Val(Config.gITDfs(l)))
                                            If Config.gITDenv(k) > -1 Then
                                                .Item(lItemIndex, "ITD ENV") = TStr(Config.gITDenv(k))
                                            Else
                                                .Item(lItemIndex, "ITD ENV") = TStr(Config.gITDfs(l))
                                            End If
                                            .Item(lItemIndex, "ORDER") = TStr(Val(Config.gOrder(o)))
                                            .Item(lItemIndex, "CHANNEL") = "1"
                                            .Item(lItemIndex, "AMP L") = TStr(Val(Config.gAmpL(i)))
                                            .Item(lItemIndex, "AMP R") = TStr(Val(Config.gAmpR(i)))
                                            If (glExpType And &H1) = &H1 Then
                                                .Item(lItemIndex, "JI") = TStr(Val(Config.gJI(i)))
                                            End If
                                            If glExpType <> 0 Then
                                                .Item(lItemIndex, "TRAP INTERVAL") = TStr(Config.gsTrapInterval)
                                                .Item(lItemIndex, "TRAP NR") = TStr(Config.glTrapNumber)
                                                .Item(lItemIndex, "RAMP ON") = TStr(Config.glRampOnDuration)
                                                .Item(lItemIndex, "RAMP OFF") = TStr(Config.glRampOffDuration)
                                            End If

                                            ' Moves past the pair, so the next ItemCount
                                            ' assignment grows the list by two again.
                                            lItemIndex += 1
                                        Next o
                                    Next k
                                Next l
                            End If
                        Next i
                    Next j

                    If lRep > 0 Then
                        szError &= TStr(lRep) & " combinations of Stimulation Length, Pulse Period and ITDfs skipped. Reason: ITDfs >= PP." & vbCrLf
                    End If

                    ' Skip notes are shown as information only. The list stays as built, and the
                    ' method goes on to return 0.
                    If Len(szError) > 0 Then
                        MsgBox(szError, MsgBoxStyle.Information)
                    End If
                ' Noise discrimination: gPP holds bandwidths here, written to the BANDWIDTH
                ' column. There is no jitter, and trapezoid and ramp values are stored for every
                ' item.
                Case 4
                    'short version

                    If IsNothing(gITDfs) Then
                        szError &= "No ITDfs specified" & vbCrLf
                    End If

                    If IsNothing(gITDenv) Then
                        szError &= "No ITDEnv specified" & vbCrLf
                    End If
                    If IsNothing(gOrder) Then
                        szError &= "No order specified" & vbCrLf
                    End If
                    If IsNothing(gTrapLength) Then
                        szError &= "No Trapezoid Length specified" & vbCrLf
                    End If
                    If glRepetition < 1 Then
                        szError &= "Item Repetition is negative" & vbCrLf
                    End If
                    If IsNothing(gAmpL) Then
                        szError &= "No Amplitude Left specified" & vbCrLf
                    End If

                    If IsNothing(gAmpR) Then
                        szError &= "No Amplitude Right specified" & vbCrLf
                    End If

                    If glElectrodeL < 1 Or glElectrodeR < 1 Then
                        szError &= "No Electrodes specified" & vbCrLf
                    End If
                    If IsNothing(gPP) Then
                        szError &= "No bandwidths specified" & vbCrLf
                    End If

                    If Len(szError) > 0 Then GoTo createitemlist_exit

                    ' Each bandwidth uses the amplitudes at the same position.
                    If gAmpL.Length < gPP.Length Then
                        szError &= "Number of Amplitudes Left must not be less than the number of bandwidths" & vbCrLf
                    End If
                    If gAmpR.Length < gPP.Length Then
                        szError &= "Number of Amplitudes Right must not be less than the number of bandwidths" & vbCrLf
                    End If

                    'check for valid pulse period / ITDfs relation

                    If GetUbound(gfreqParL) < glElectrodeL - 1 Then
                        szError &= "Left Channel: Signal not specified for electrode " & TStr(glElectrodeL) & vbCrLf
                    End If
                    If GetUbound(gfreqParR) < glElectrodeR - 1 Then
                        szError &= "Right Channel: Signal not specified for electrode " & TStr(glElectrodeR) & vbCrLf
                    End If

                    For i As Integer = 0 To UBound(Config.gITDfs)
                        If Config.gITDfs(i) > glOffsetL / 2 Then
                            szError &= "ITDfs (=" & TStr(Config.gITDfs(i)) & ") must not exceed Offset Left / 2 (=" & TStr(glOffsetL / 2) & ")." & vbCrLf
                        End If
                        If Config.gITDfs(i) > glOffsetR / 2 Then
                            szError &= "ITDfs (=" & TStr(Config.gITDfs(i)) & ") must not exceed Offset Right / 2 (=" & TStr(glOffsetR / 2) & ")." & vbCrLf
                        End If
                    Next i
                    For i As Integer = 0 To UBound(Config.gITDenv)
                        If Config.gITDenv(i) > glOffsetL / 2 Then
                            szError &= "ITDenv (=" & TStr(Config.gITDenv(i)) & ") must not exceed Offset Left / 2 (=" & TStr(glOffsetL / 2) & ")." & vbCrLf
                        End If
                        If Config.gITDenv(i) > glOffsetR / 2 Then
                            szError &= "ITDenv values (=" & TStr(Config.gITDenv(i)) & ") must not exceed Offset Right / 2(=" & TStr(glOffsetR / 2) & ")." & vbCrLf
                        End If
                    Next i
                    If Len(szError) Then
                        GoTo createitemlist_exit
                    End If

                    szError = ""

                    'check for valid amplitude range
                    For i As Integer = 0 To UBound(Config.gAmpL)
                        If gfreqParL(glElectrodeL - 1).sMCL < Config.gAmpL(i) Then
                            szError &= "Amplitude Left (=" & TStr(Val(Config.gAmpL(i))) & ") must not exceed MCL (=" & TStr(gfreqParL(glElectrodeL - 1).sMCL) & ")." & vbCrLf
                        End If

                        If gfreqParL(glElectrodeL - 1).sTHR > Config.gAmpL(i) Then
                            szError &= "Amplitude Left (=" & TStr(Val(Config.gAmpL(i))) & ") must be at least at THR (=" & TStr(gfreqParL(glElectrodeL - 1).sTHR) & ")." & vbCrLf
                        End If
                    Next i
                    For i As Integer = 0 To UBound(Config.gAmpR)
                        If gfreqParR(glElectrodeR - 1).sMCL < Config.gAmpR(i) Then
                            szError &= "Amplitude Right (=" & TStr(Val(Config.gAmpR(i))) & ") must not exceed MCL (=" & TStr(gfreqParR(glElectrodeR - 1).sMCL) & ")." & vbCrLf
                        End If

                        If gfreqParR(glElectrodeR - 1).sTHR > Config.gAmpR(i) Then
                            szError &= "Amplitude Right (=" & TStr(Val(Config.gAmpR(i))) & ") must be at least at THR (=" & TStr(gfreqParR(glElectrodeR - 1).sTHR) & ")." & vbCrLf
                        End If
                    Next i
                    If Len(szError) Then
                        GoTo createitemlist_exit
                    End If
                    ' Cleared only after every check has passed, so a failure keeps the previous
                    ' rows.
                    .Clear()
                    Dim lItem As Integer = 0
                    szError = ""
                    Dim lRep As Integer = 0
                    ' Same loop nesting and pair layout as the pulse-train branch, but no
                    ' combination is skipped. The row count is therefore 2 × lengths × bandwidths
                    ' × ITDfs × ITDenv × orders.
                    For j As Integer = 0 To UBound(Config.gTrapLength)
                        For i As Integer = 0 To UBound(Config.gPP)
                            For k As Integer = 0 To UBound(Config.gITDfs)
                                For l As Integer = 0 To UBound(Config.gITDenv)
                                    For m As Integer = 0 To UBound(Config.gOrder)
                                        .ItemCount = lItem + 2
                                        .Item(lItem, "INDEX") = TStr(lItem + 1)
                                        .Item(lItem, "TRAP LENGTH") = TStr(Val(Config.gTrapLength(j)))
                                        .Item(lItem, "ITD FS") = TStr(Val(Config.gITDfs(k)))
                                        ' Here the ITDenv test uses Val, and a value of -1 or less
                                        ' again copies the ITDfs value.
                                        If Val(Config.gITDenv(l)) > -1 Then
                                            .Item(lItem, "ITD ENV") = TStr(Val(Config.gITDenv(l)))
                                        Else
                                            .Item(lItem, "ITD ENV") = TStr(Val(Config.gITDfs(k)))
                                        End If
                                        .Item(lItem, "ORDER") = TStr(Val(Config.gOrder(m)))
                                        .Item(lItem, "CHANNEL") = "0"

                                        .Item(lItem, "AMP L") = TStr(Val(Config.gAmpL(i)))
                                        .Item(lItem, "AMP R") = TStr(Val(Config.gAmpR(i)))
                                        ' The gPP value at position i goes into BANDWIDTH. This
                                        ' branch writes no PULSE PERIOD cell.
                                        .Item(lItem, "BANDWIDTH") = TStr(Val(Config.gPP(i)))
                                        .Item(lItem, "TRAP INTERVAL") = TStr(Config.gsTrapInterval)
                                        .Item(lItem, "TRAP NR") = TStr(Config.glTrapNumber)
                                        .Item(lItem, "RAMP ON") = TStr(Config.glRampOnDuration)
                                        .Item(lItem, "RAMP OFF") = TStr(Config.glRampOffDuration)

                                        lItem += 1
                                        .Item(lItem, "INDEX") = TStr(lItem + 1)
                                        .Item(lItem, "TRAP LENGTH") = TStr(Val(Config.gTrapLength(Val(j))))
                                        .Item(lItem, "ITD FS") = TStr(Val(Config.gITDfs(k)))
                                        If Config.gITDenv(l) > -1 Then
                                            .Item(lItem, "ITD ENV") = TStr(Config.gITDenv(l))
                                        Else
                                            .Item(lItem, "ITD ENV") = TStr(Config.gITDfs(k))
                                        End If
                                        .Item(lItem, "ORDER") = TStr(Val(Config.gOrder(m)))
                                        .Item(lItem, "CHANNEL") = "1"
                                        .Item(lItem, "AMP L") = TStr(Val(Config.gAmpL(i)))
                                        .Item(lItem, "AMP R") = TStr(Val(Config.gAmpR(i)))
                                        .Item(lItem, "BANDWIDTH") = TStr(Val(Config.gPP(i)))
                                        .Item(lItem, "TRAP INTERVAL") = TStr(Config.gsTrapInterval)
                                        .Item(lItem, "TRAP NR") = TStr(Config.glTrapNumber)
                                        .Item(lItem, "RAMP ON") = TStr(Config.glRampOnDuration)
                                        .Item(lItem, "RAMP OFF") = TStr(Config.glRampOffDuration)

                                        lItem += 1
                                    Next m
                                Next l
                            Next k
                        Next i
                    Next j

                    If lRep > 0 Then
                        szError &= TStr(lRep) & " combinations of Stimulation Length, Pulse Period and ITDfs skipped. Reason: ITDfs >= PP." & vbCrLf
                    End If

                    If Len(szError) > 0 Then
                        MsgBox(szError, MsgBoxStyle.Information)
                    End If

                Case Else
                    MsgBox("he?")
            End Select

            ' Reached after either branch has finished generating.
            OnCreateItemList = 0
            Exit Function

createitemlist_exit:
            ' A failure always returns at least 1, so it can never be read as the success value 0.
            ' When no reason was collected, the message falls back to the count text.
            If Len(szError) = 0 Then szError = TStr(lItemCount)
            MsgBox(szError, MsgBoxStyle.Critical, "Create Item List")
            If lItemCount = 0 Then lItemCount = 1
            OnCreateItemList = lItemCount

        End With

    End Function

    ''' <summary>
    ''' Plays one row outside a run. CreateStimSequence fills two sequence pairs, and ORDER picks
    ''' which pair plays first. Discrimination types then play the other pair after the
    ''' inter-interval pauses. lTO receives the computed timeout, and szLeft and szRight return the
    ''' first pair to the caller. Returns an empty string on success or cancel and prefixed error
    ''' text otherwise.
    ''' </summary>
    Public Function OnStimulateSelected(ByRef lRow As Int32, ByRef lTO As Int32, ByRef szLeft As String, ByRef szRight As String) As String
        Dim ts As Long
        Dim szError As String = ""
        Dim szL As String = ""
        Dim szR As String = ""
        Dim lOrder As Integer

        'set output volume
        Output.Send("/DAC/SetVol/*", 100)

        With ItemList
            Dim lNr As Integer
            ' Every WaitHP call in this method takes ts. When the two-argument form returns True,
            ' the method exits with no message and an empty result, because szError is still empty
            ' at those points.
            WaitHP(ts)
            ' lNr holds the trap length, which is the base of the timeout below.
            lNr = Val(.Item(lRow, "TRAP LENGTH"))
            Select Case glExpType
                Case 2, 3
                    ' Lateralization types always play the first pair first.
                    lOrder = 0
                Case 0, 1, 4


                    lOrder = Val(.Item(lRow, "ORDER"))
            End Select

            'Create stimesequence
            szError = CreateStimSequence(lRow, szLeft, szRight, szL, szR)
            If Len(szError) Then GoTo OnStimulateSelected_exit

            ' Any nonzero type reads the trapezoid values stored in the item. Type 0 items do not
            ' store them, so the global settings are used.
            If glExpType Then
                ' Timeout from the stimulus duration: trap length plus (number - 1) intervals,
                ' scaled by 1000 so glOffsetL can be added, then scaled back. Length 125, interval
                ' 80, number 3 and offset 2000 give (125 + 160) × 1000 + 2000 = 287000, so lTO =
                ' 287.
                lTO = ((lNr + Val(.Item(lRow, "TRAP INTERVAL")) * (Val(.Item(lRow, "TRAP NR")) - 1)) * 1000 + glOffsetL) / 1000
            Else
                ' Type 0 reads interval and number from the global settings. Length 250, interval
                ' 80, number 1 and offset 1000 give (250 + 0) × 1000 + 1000 = 251000, so lTO =
                ' 251.
                lTO = ((lNr + gsTrapInterval * (glTrapNumber - 1)) * 1000 + glOffsetL) / 1000
            End If

            'load stimulation file
            Dim i As Integer = 0
            ' ORDER 0 plays szLeft/szRight first and szL/szR second, and ORDER 1 swaps them.
            ' Lateralization types force order 0 and play only the first pair.
            If lOrder = i Then
                szError = Output.LoadStimulationFile(szLeft, szRight)
            Else
                szError = Output.LoadStimulationFile(szL, szR)
            End If

            If Len(szError) Then GoTo OnStimulateSelected_exit

            ' Both outputs, 0 and 1, get the same status before the start.
            frmMain.SetOutputStatus(0, 3)
            frmMain.SetOutputStatus(1, 3)

            'stimulate the stimulus
            If WaitHP(ts, glPreStimBreak) Then GoTo OnStimulateSelected_exit
            If gblnCancel Then
                frmMain.SetStatus("Stimulation canceled")
                GoTo OnStimulateSelected_exit
            End If
            szError = Output.StartStimulation()

            If Len(szError) Then GoTo OnStimulateSelected_exit

            frmMain.SetStatus("Stimulation in process - Please wait...")

            ' WaitForReady gets twice lTO, which allows double the computed duration.
            szError = Output.WaitForReady(2 * lTO)
            If Len(szError) Then GoTo OnStimulateSelected_exit
            If gblnCancel Then
                frmMain.SetStatus("Stimulation canceled")
                GoTo OnStimulateSelected_exit
            End If


            ' Only discrimination types (bit 2 clear: types 0, 1 and 4) have a second interval.
            If (glExpType And &H2) = 0 Then
                i = 1
                WaitHP(ts)
                ' Here i is 1, so order 1 plays szLeft/szRight now and order 0 plays szL/szR. With
                ' order 0 the full sequence is therefore szLeft/szRight first and szL/szR second.
                If lOrder = i Then
                    szError = Output.LoadStimulationFile(szLeft, szRight)
                Else
                    szError = Output.LoadStimulationFile(szL, szR)
                End If
                ' Cancel is checked after loading, before the load error is tested.
                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo OnStimulateSelected_exit
                End If
                If Len(szError) Then GoTo OnStimulateSelected_exit
                frmMain.SetOutputStatus(0, 3)
                frmMain.SetOutputStatus(1, 3)
                ' The gap before the second stimulus is the sum of the three pauses a running
                ' experiment uses between its intervals.
                If WaitHP(ts, glPreStimVisu + glInterStimBreak + glPostStimVisu) Then GoTo OnStimulateSelected_exit
                szError = Output.StartStimulation()
                If Len(szError) Then GoTo OnStimulateSelected_exit
                frmMain.SetStatus("Stimulation in process - Please wait...")
                szError = Output.WaitForReady(2 * lTO)
                If Len(szError) Then GoTo OnStimulateSelected_exit
            End If
        End With
        OnStimulateSelected = ""
        Exit Function

OnStimulateSelected_exit:
        If Len(szError) Then MsgBox(szError, MsgBoxStyle.Critical, "Stimulate Selected Item")
        ' The error has already been shown above, so the prefixed text only tells callers that
        ' something failed. A cancel returns an empty string.
        OnStimulateSelected = IIf(Len(szError) = 0, "", "Stimulate Selected Item: " & szError)
    End Function

    ''' <summary>
    ''' Builds the stimulus sequences of every row in order and updates progress. It stops with a
    ''' critical message at the first build error or on cancel. Only a full pass sets the "All
    ''' stimuli created." status, because the exit label comes after it.
    ''' </summary>
    Public Sub OnCreateAllStimuli()
        Dim szError As String = ""
        Dim szL As String = ""
        Dim szR As String = ""
        Dim timeout As String = ""
        Dim szRight As String = ""
        With ItemList
            Dim i As Integer

            For i = 0 To .ItemCount - 1
                ' The current item follows the loop before each build.
                .ItemIndex = i
                ' This only builds the sequences. The four output strings are overwritten on each
                ' pass and are neither loaded nor played.
                szError = CreateStimSequence(i, szL, szR, timeout, szRight)
                If Len(szError) > 0 Then GoTo OnCreateAllStimuli_exit
                ' DoEvents lets the cancel control set gblnCancel while the loop runs.
                System.Windows.Forms.Application.DoEvents()
                If gblnCancel Then
                    szError = "Creating canceled"
                    GoTo OnCreateAllStimuli_exit
                End If
                ' Percent done: item 3 of 1500 gives 0.2.
                frmMain.SetProgressbar((i + 1) / .ItemCount * 100)
            Next i
            frmMain.SetStatus("All stimuli created.")
OnCreateAllStimuli_exit:
            If Len(szError) > 0 Then MsgBox(szError, MsgBoxStyle.Critical, "Create All Stimuli")
        End With


    End Sub

    ''' <summary>
    ''' Plays every row in list order through OnStimulateSelected and updates progress after each
    ''' one. The completion status is set only when the loop finishes, because every stop jumps past
    ''' it.
    ''' </summary>
    Public Sub OnStimulateAll()
        Dim szPerform As String
        Dim lTO As Int32
        Dim szL As String = ""
        Dim szR As String = ""
        With ItemList
            Dim i As Integer
            For i = 0 To .ItemCount - 1
                .ItemIndex = i
                szPerform = OnStimulateSelected(i, lTO, szL, szR) ' We set the result to the Perfomed-Variable
                ' OnStimulateSelected has already shown its error, so this loop stops without a
                ' second message. A cancel inside it returns an empty string and is caught by the
                ' check below.
                If Len(szPerform) > 0 Then GoTo OnStimulateAll_exit
                ' DoEvents lets a cancel request set gblnCancel between items.
                System.Windows.Forms.Application.DoEvents()
                If gblnCancel Then
                    MsgBox("Stimulation canceled", MsgBoxStyle.Critical)
                    GoTo OnStimulateAll_exit
                End If
                frmMain.SetProgressbar((i + 1) / .ItemCount * 100)
            Next i
        End With
        frmMain.SetStatus("All items stimulated.")
OnStimulateAll_exit:
    End Sub

    ''' <summary>
    ''' Runs the subject loop from ItemList's current item until NextItem returns True. Each pass
    ''' waits for a start response and presents the first interval the configured number of times.
    ''' Discrimination types then get a second interval, and finally the method waits for an answer
    ''' and stores RESPONSE and CORRECT. Returns an empty string when done, "Experiment Canceled" on
    ''' cancel or the end code, and "Experiment Error: " plus the text when a stimulation step
    ''' fails.
    ''' </summary>
    Public Function OnStartExperiment(ByRef lRow As Int32) As String
        Dim ts As Long
        Dim M As Int32
        Dim T As Int32, lTO As Int32
        Dim lOrder As Int32
        Dim lResponse As Int32

        Dim szLeft As String = ""

        Dim szL As String = ""
        Dim szR As String = ""
        Dim szError As String
        Dim szRight As String = ""

        'display start screen
        frmExp.SetProgress(0)
        frmExp.SetRequestText(gszExpRequestText(glExpType))
        frmExp.ShowBlankScreen(gblnExpOnTop)
        frmExp.DisableResponse()
        frmExp.ShowStartScreen()

        'set output volume
        Output.Send("/DAC/SetVol/*", 100)

        With ItemList
            Select Case glExpType
                Case 0, 1, 2, 3, 4

                    Do

                        ' Checked at the top of each item, so a cancel set between items ends the
                        ' run before anything is cleared.
                        If gblnCancel Then GoTo OnStartExperiment_aborted

                        ' Only fresh items, or ones left Processing by a cancel, lose their old
                        ' answers here. A finished item shown again keeps RESPONSE and CORRECT
                        ' until the new answer overwrites them.
                        If .ItemStatus(.ItemIndex) = clsItemList.Status.Fresh Or .ItemStatus(.ItemIndex) = clsItemList.Status.Processing Then
                            .Item(.ItemIndex, "RESPONSE") = ""
                            .Item(.ItemIndex, "CORRECT") = ""
                        End If

                        ' Marked Processing before the wait, so a cancel from here on leaves the
                        ' item in that state.
                        .ItemStatus(.ItemIndex) = clsItemList.Status.Processing

                        frmMain.SetStatus("Waiting for subject...")

                        frmExp.EnableResponse(False)
                        lResponse = -1
                        ' Start screen: 256 and 257 both begin the item, and 258 ends the run as
                        ' cancelled.
                        Do
                            ' DoEvents keeps the form responsive, so GetResponse can see new input
                            ' and gblnCancel can change.
                            System.Windows.Forms.Application.DoEvents()
                            frmExp.GetResponse(lResponse)
                        Loop Until lResponse = 256 Or _
                                   lResponse = 258 Or _
                                   lResponse = 257 Or _
                                   gblnCancel

                        frmExp.DisableResponse()

                        If gblnCancel Then GoTo OnStartExperiment_aborted

                        If lResponse = 258 Then GoTo OnStartExperiment_aborted

' Target of the replay jump: the start-screen wait and the clearing of old answers are skipped,
' and all first-interval presentations play again.
OnStartExperiment_repeat:
                        ' The first stimulus is played gl1stIntervalPresentations times before any
                        ' second interval.
                        For M = 1 To gl1stIntervalPresentations
                            '1st Interval
                            frmExp.ShowStimScreen(256, 0)

                            WaitHP(ts)

                            ' ORDER is read again on each presentation. Lateralization types
                            ' always use 0.
                            Select Case glExpType
                                Case 0, 1, 4
                                    lOrder = Val(.Item(.ItemIndex, "ORDER"))
                                Case 2, 3
                                    lOrder = 0
                            End Select
                            T = Val(.Item(.ItemIndex, "TRAP LENGTH"))


                            ' The sequences are rebuilt on every presentation. Output positions
                            ' two and three give the first pair (szL, szLeft), and positions four
                            ' and five give the second (szR, szRight).
                            szError = CreateStimSequence(.ItemIndex, szL, szLeft, szR, szRight)
                            If Len(szError) Then GoTo OnStartExperiment_err


                            ' Same timeout formula as OnStimulateSelected: item values for nonzero
                            ' types, global settings for type 0.
                            If glExpType Then
                                lTO = ((T + Val(.Item(.ItemIndex, "TRAP INTERVAL")) * (Val(.Item(.ItemIndex, "TRAP NR")) - 1)) * 1000 + glOffsetL) / 1000
                            Else
                                lTO = ((T + gsTrapInterval * (glTrapNumber - 1)) * 1000 + glOffsetL) / 1000
                            End If

                            ' ORDER 0 plays the szL/szLeft pair first. The second interval below
                            ' plays the other pair.
                            If lOrder = 0 Then
                                szError = Output.LoadStimulationFile(szL, szLeft)
                            Else
                                szError = Output.LoadStimulationFile(szR, szRight)
                            End If
                            If Len(szError) Then GoTo OnStartExperiment_err


                            frmMain.SetOutputStatus(0, 3)
                            frmMain.SetOutputStatus(1, 3)

                            ' One presentation runs in this order: pre-stim break, stimulus
                            ' screen, pre-stim visual pause, start, then the wait for the end.
                            If WaitHP(ts, glPreStimBreak) Then GoTo OnStartExperiment_aborted

                            frmExp.ShowStimScreen(0, 0)


                            If WaitHP(ts, glPreStimVisu) Then GoTo OnStartExperiment_aborted


                            frmMain.SetStatus("Starting stimulation 1")
                            szError = Output.StartStimulation()
                            If Len(szError) Then GoTo OnStartExperiment_err

                            ' Lateralization accepts an answer as soon as its single stimulus
                            ' starts. Discrimination enables answers only when the second interval
                            ' starts.
                            If glExpType And &H2 Then frmExp.EnableResponse(True)

                            ' The wait allows twice the computed stimulus duration.
                            szError = Output.WaitForReady(2 * lTO)
                            If Len(szError) Then GoTo OnStartExperiment_err

                            ' A final WaitHP after the stimulus ends. A True result aborts the
                            ' run.
                            If WaitHP(ts) Then GoTo OnStartExperiment_aborted

                        Next M

                        ' The second interval plays only when bit 2 is clear, that is for types 0,
                        ' 1 and 4.
                        If (glExpType And &H2) = 0 Then

                            ' Both branches switch the screen after glPostStimVisu. The comparison
                            ' only decides whether the second file is loaded before or after that
                            ' switch.
                            If glPostStimVisu < glInterStimBreak Then
                                ' With a post-stim visual pause of 300 and an inter-stim break of
                                ' 500, this branch runs: the screen switches after 300 and the
                                ' second file loads afterwards. With 500 and 500, the load comes
                                ' first.
                                If WaitHP(ts, glPostStimVisu) Then GoTo OnStartExperiment_aborted
                                frmExp.ShowStimScreen(256, 0)
                            End If

                            'hilfsinterval
                            If lOrder = 1 Then
                                ' Mirror of the first interval: order 1 now loads szL/szLeft and
                                ' order 0 loads szR/szRight. Each item thus plays both pairs once,
                                ' in opposite order for the two ORDER values.
                                szError = Output.LoadStimulationFile(szL, szLeft)
                            Else
                                szError = Output.LoadStimulationFile(szR, szRight)
                            End If

                            If Len(szError) Then GoTo OnStartExperiment_err
                            If glPostStimVisu >= glInterStimBreak Then
                                If WaitHP(ts, glPostStimVisu) Then GoTo OnStartExperiment_aborted
                                frmExp.ShowStimScreen(256, 0)
                            End If

                            frmMain.SetOutputStatus(0, 3)
                            frmMain.SetOutputStatus(1, 3)
                            ' The inter-stimulus break follows the loading and the post-stim
                            ' visual pause.
                            If WaitHP(ts, glInterStimBreak) Then GoTo OnStartExperiment_aborted


                            '2nd interval
                            frmExp.ShowStimScreen(1, 0)

                            If WaitHP(ts, glPreStimVisu) Then GoTo OnStartExperiment_aborted

                            frmMain.SetStatus("Starting stimulation 2")
                            szError = Output.StartStimulation()
                            If Len(szError) Then GoTo OnStartExperiment_err

                            If (glExpType And &H2) = 0 Then frmExp.EnableResponse(True)

                            ' Same doubled timeout as the first interval.
                            szError = Output.WaitForReady(2 * lTO)

                            If Len(szError) Then GoTo OnStartExperiment_err

                        End If
                        ' Both type groups reach this point. The post-stim visual pause comes
                        ' before the answer screen.
                        If WaitHP(ts, glPostStimVisu) Then GoTo OnStartExperiment_aborted

                        'Response
                        frmExp.ShowStimScreen(256, 0)
                        frmMain.SetStatus("Waiting for subject response...")
                        lResponse = -1
                        ' Only indices 0 to AFC − 1, the end code 258 or a cancel leave this loop,
                        ' and the start codes 256 and 257 are ignored here. Discrimination
                        ' therefore accepts 0 or 1, and lateralization accepts 0 to 11.
                        Do
                            System.Windows.Forms.Application.DoEvents()
                            frmExp.GetResponse(lResponse)
                        Loop Until (lResponse >= 0 And lResponse < glExpAFC(glExpType)) Or _
                               lResponse = 258 Or _
                               gblnCancel

                        frmExp.DisableResponse()

                        If gblnCancel Then GoTo OnStartExperiment_aborted
                        If lResponse = 258 Then GoTo OnStartExperiment_aborted
                        ' Index 11 replays the item in lateralization types only. Nothing is
                        ' recorded and the item stays Processing.
                        If lResponse = 11 And (glExpType And &H2) = &H2 Then GoTo OnStartExperiment_repeat
                        ' The raw answer index is stored, which is 0 to 10 for lateralization.
                        .Item(.ItemIndex, "RESPONSE") = TStr(lResponse)
                        M = Val(.Item(.ItemIndex, "CHANNEL"))
                        ' Expected answer index: CHANNEL gives 0 or 1, and a nonzero ORDER swaps
                        ' it. Channel 1 with order 0 expects 1, channel 1 with order 1 expects 0.
                        ' M served as the first-interval counter before and is reused here.
                        If Val(.Item(.ItemIndex, "ORDER")) Then M = 1 - M

                        If glExpType And &H2 Then
                            ' In lateralization the stored value is a position, not a score: key
                            ' index 0 gives -5, 5 gives 0 and 10 gives +5. Index 11 never gets
                            ' here because it replays the item.
                            .Item(.ItemIndex, "CORRECT") = TStr(lResponse - 5)
                            frmExp.ShowNextScreen("Antwort: " & TStr(lResponse - 5), Color.Black)
                        Else

                            ' Discrimination scores 1 when the answer index equals the expected M,
                            ' otherwise 0. Channel 0 with order 1 gives M = 1, so answer 1 is
                            ' correct.
                            If lResponse = M Then
                                .Item(.ItemIndex, "CORRECT") = "1"
                                frmExp.ShowNextScreen("Richtig", Color.DarkGreen)
                            Else
                                .Item(.ItemIndex, "CORRECT") = "0"
                                frmExp.ShowNextScreen("Nicht Richtig", Color.Red)
                            End If

                        End If

                        ' The item is marked finished before advancing. The loop continues while
                        ' NextItem returns False.
                        .ItemStatus(.ItemIndex) = clsItemList.Status.FinishedOK
                    Loop Until .NextItem()

            End Select
        End With

        ' Reached only when NextItem ends the loop.
        frmMain.SetStatus("Experiment finished.")
        OnStartExperiment = ""
        Exit Function

' A cancel leaves the current item Processing, so the next run clears and presents it again. Only
' the error path below marks FinishedError.
OnStartExperiment_aborted:
        OnStartExperiment = "Experiment Canceled"
        Exit Function

' Unlike the other handlers, this path shows no message box. It marks the current item
' FinishedError and returns the prefixed text to the caller.
OnStartExperiment_err:
        ItemList.ItemStatus(ItemList.ItemIndex) = clsItemList.Status.FinishedError
        OnStartExperiment = "Experiment Error: " & szError

    End Function

    Public Sub OnSnapshot()
    End Sub

    ''' <summary>
    ''' Marks both sides, left and right, as connected. Nothing else is done on connect.
    ''' </summary>
    Public Sub OnConnect()
        gblnConnectLeft = True
        gblnConnectRight = True
    End Sub

    Public Sub OnDisconnect()

    End Sub

    Public Sub OnOutputResponse(ByRef szCmd As String, ByRef varArgs() As Object)
    End Sub

End Module
