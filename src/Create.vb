' Builds stimulus file names and drives the STIM layer to generate silence, pulse-train and noise
' stimuli for the left (channel 0) and right (channel 1) ear. CreateStimSequence is the entry
' point for one item-list row: it reads the row's parameters, names the reference (zero-ITD) and
' test files, and calls CreateStimulus or CreateStimulusNoise only for files that
' CheckStimulationFile reports missing. Each generator follows the same order: set the ear's
' global stimulus record, NewStimulus, one MatlabStimulus append, AssembleStimulus, then
' CloseStimulus and reset the output status, also on failure. CreateJitter and CreateNoise must
' run before the appends that use them, because they leave PPvecL, PPvecR and vecNoise in the
' Matlab workspace. Every function returns an empty string on success and an error message
' otherwise.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Module Create
	''' <summary>
	''' Encodes every parameter in a file name, so an existing file can be found again by
	''' CheckStimulationFile and reused. The two ITDs are rounded first, so ITDs that round to the
	''' same whole number share a name. The optional sJI and lIdx default to 0, which selects the
	''' short form.
	''' </summary>
	Public Function CreateStimFileName(ByRef lCh As Integer, ByRef sITDfs As Double, ByRef sITDenv As Double, ByRef sPP As Double, ByRef lTrapLength As Integer, ByRef sAmp As Double, ByRef sTrapInterval As Double, ByRef lTrapNr As Integer, ByRef lRampOn As Integer, ByRef lRampOff As Integer, Optional ByRef sJI As Double = 0, Optional ByRef lIdx As Integer = 0) As String
		
		' There are three forms. With lIdx and sJI both 0, the name ends after ROff and the
		' channel, e.g. "...ROff10_0". If either is nonzero and sPP > 0, "JI" & sJI & "#" & lIdx
		' is appended. If sPP <= 0, the PP part is dropped and the same values are tagged "BW". A
		' noise call with bandwidth 0 and index 0 therefore lands in the first form, as
		' "stim_PP0...".
		If lIdx = 0 And sJI = 0 Then 
            ' For backward compatibility
            CreateStimFileName = "stim_PP" & TStr(sPP) & "Fs" & TStr(System.Math.Round(sITDfs)) & "Env" & TStr(System.Math.Round(sITDenv)) & "Len" & TStr(lTrapLength) & "Amp" & TStr(sAmp) & "T#" & TStr(lTrapNr) & "TI" & TStr(sTrapInterval) & "ROn" & TStr(lRampOn) & "ROff" & TStr(lRampOff) & "_" & TStr(lCh)
        ElseIf sPP > 0 Then
            ' For backward compatibility
            CreateStimFileName = "stim_PP" & TStr(sPP) & "Fs" & TStr(System.Math.Round(sITDfs)) & "Env" & TStr(System.Math.Round(sITDenv)) & "Len" & TStr(lTrapLength) & "Amp" & TStr(sAmp) & "T#" & TStr(lTrapNr) & "TI" & TStr(sTrapInterval) & "ROn" & TStr(lRampOn) & "ROff" & TStr(lRampOff) & "JI" & TStr(sJI) & "#" & TStr(lIdx) & "_" & TStr(lCh)
        Else
            ' New Version
            CreateStimFileName = "stim_Fs" & TStr(System.Math.Round(sITDfs)) & "Env" & TStr(System.Math.Round(sITDenv)) & "Len" & TStr(lTrapLength) & "Amp" & TStr(sAmp) & "T#" & TStr(lTrapNr) & "TI" & TStr(sTrapInterval) & "ROn" & TStr(lRampOn) & "ROff" & TStr(lRampOff) & "BW" & TStr(sJI) & "#" & TStr(lIdx) & "_" & TStr(lCh)
        End If
		
	End Function
	
	''' <summary>
	''' Fixed-width zero padding keeps the names uniform: sPP 500, length 300 and channel 1 give
	''' "silence00500len0300_01". A fractional sPP is rounded by the format, so close periods share
	''' a name.
	''' </summary>
	Public Function CreateSilenceFileName(ByRef lCh As Integer, ByRef sPP As Double, ByRef lStimLength As Integer) As String
		CreateSilenceFileName = "silence" & VB6.Format(sPP, "00000") & "len" & VB6.Format(lStimLength, "0000") & "_" & VB6.Format(lCh, "00")
	End Function
	
	''' <summary>
	''' Generates a silent stimulus for one channel as a single break appended to an empty stimulus.
	''' szFileName comes in as the requested name and is overwritten with the name the ear's record
	''' holds after assembly.
	''' </summary>
	Public Function CreateSilence(ByRef lCh As Integer, ByRef sPulsePeriod As Double, ByRef lStimLength As Integer, ByRef szFileName As String) As String
		Dim lNrOfPulses As Integer
        Dim sPP As Double
        Dim lStimOffset As Integer
		Dim szError As String
		
		sPP = sPulsePeriod
		
        ' Status is set to 1 for the channel here and reset to 0 on both the success and the
        ' failure exit.
        frmMain.SetOutputStatus(lCh, 1)
		
		' Example: lStimLength 500 and sPulsePeriod 1000 give 500 pulses. The break length is
		' pulses times period, so the silence lasts as long as a pulse train with the same
		' settings.
		lNrOfPulses = Val(1000 * lStimLength / sPulsePeriod)
		
		' Any lCh other than 0 is handled as the right channel here, unlike in CreateStimulus.
		If lCh = 0 Then
            gstLeft.szStimFile = szFileName
            szError = STIM.NewStimulus(gstLeft)
            ' sPP is converted to ticks of the ear's time base. With a period of 1000 and
            ' sTimeBase 10 it becomes 100, so the break is 500 * 100 = 50000 ticks plus the ear's
            ' offset, also in ticks.
            sPP = System.Math.Round(sPP / gstLeft.sTimeBase)
			lStimOffset = Val(System.Math.Round(INISettings.glOffsetL / gstLeft.sTimeBase))
		Else
            gstRight.szStimFile = szFileName
            szError = STIM.NewStimulus(gstRight)
            sPP = System.Math.Round(sPP / gstRight.sTimeBase)
			lStimOffset = Val(System.Math.Round(INISettings.glOffsetR / gstRight.sTimeBase))
		End If
		
		' Each STIM step runs only if the previous one returned an empty string. The first failure
		' falls through to the shared close-and-report code below.
		If Len(szError) = 0 Then
			szError = STIM.MatlabStimulus("FW_AppendBreak", lNrOfPulses * sPP + lStimOffset)
			If Len(szError) = 0 Then
				szError = STIM.AssembleStimulus(FWintern.gblnShowStimulus)
				If Len(szError) = 0 Then
					If lCh = 0 Then
                        szFileName = gstLeft.szStimFile
					Else
                        szFileName = gstRight.szStimFile
					End If
					' CloseStimulus is called only after the file name has been read back from the
					' record.
					STIM.CloseStimulus()
					frmMain.SetOutputStatus(lCh, 0)
					CreateSilence = ""
					Exit Function
				End If
			End If
		End If
		
		' On failure the stimulus is still closed and the status cleared, so the next generator
		' starts from a closed state.
		STIM.CloseStimulus()
		frmMain.SetOutputStatus(lCh, 0)
		CreateSilence = "CreateSilence: " & szError
	End Function
	
    ''' <summary>
    ''' Generates one pulse-train stimulus for ear lCh (0 left, 1 right) on electrode lEl, which is
    ''' 1-based because it indexes gfreqParL/gfreqParR at lEl - 1. With blnJitter, the per-pulse
    ''' periods come from the Matlab variable PPvecL or PPvecR, so CreateJitter must have run
    ''' beforehand. sJI is ByVal, so the conversion below doesn't reach the caller. For an lCh other
    ''' than 0 or 1, nothing is generated and "" is returned.
    ''' </summary>
    Public Function CreateStimulus(ByRef lEl As Integer, ByRef lCh As Integer, ByRef sITDfs As Double, ByRef sITDenv As Double, ByRef sPP As Double, ByRef lTrapLength As Integer, ByRef sAmp As Double, ByRef szStimName As String, ByRef sTrapInterval As Double, ByRef lTrapNr As Integer, ByRef lRampOn As Integer, ByRef lRampOff As Integer, Optional ByRef blnJitter As Boolean = False, Optional ByVal sJI As Double = 0) As String
        Dim lNrOfPulses As Integer
        Dim lStimOffset As Integer
        Dim szError As String
        ' The clsSTIMULUS instance only gathers the converted values that are passed to
        ' MatlabStimulus.
        Dim cstStimulus As clsSTIMULUS

        cstStimulus = New clsSTIMULUS

        ' Pulse count for one trapezoid: lTrapLength 300 and sPP 1000 give 300 pulses. The
        ' assignment to Integer rounds the quotient.
        lNrOfPulses = Val(1000 * lTrapLength / sPP)

        Select Case lCh
            Case 0
                ' sJI is rescaled according to the output mode; for modes not listed it is passed
                ' on unchanged. Example for acoustical output: sJI 20 at glSamplingRate 48000
                ' becomes 20 * 48000 / 1000000 = 0.96.
                Select Case INISettings.gStimOutput
                    Case STIM.GENMODE.genAcoustical
                        ' Elemets of Jitter are in samples => convert from samples into sTimeBase
                        sJI = sJI * INISettings.glSamplingRate / 1000000.0#
                    Case STIM.GENMODE.genElectricalNIC, STIM.GENMODE.genElectricalRIB, STIM.GENMODE.genElectricalRIB2
                        ' Elemets of Jitter are in us => convert into sTimeBase
                        sJI = sJI / gstLeft.sTimeBase
                End Select

                With cstStimulus
                    gstLeft.szStimFile = szStimName
                    ' The record gets its file name and the global frequency-parameter array
                    ' before NewStimulus is called with it.
                    gstLeft.freqPar = gfreqParL

                    szError = STIM.NewStimulus(gstLeft)
                    If Len(szError) <> 0 Then
                        GoTo CreateStimulusError
                    End If

                    frmMain.SetStatus("Stimulus for the left ear: " & VB6.Format(sITDfs, "#0") & "/" & VB6.Format(sITDenv, "#0") & " PPer:" & VB6.Format(sPP, "#0"))
                    frmMain.SetOutputStatus(0, 1)

                    .lElectrode = lEl
                    .sAmp = sAmp
                    ' Range and phase duration come from the electrode's entry. The phase duration
                    ' and the pulse period are rounded to whole ticks of the left time base.
                    .lRange = gfreqParL(lEl - 1).lRange
                    .lPhDur = Val(System.Math.Round(gfreqParL(lEl - 1).lPhDur / gstLeft.sTimeBase))
                    .lPulsePeriod = Val(System.Math.Round(sPP / gstLeft.sTimeBase))

                    ' The left offset from the INI settings is converted to ticks in the same way
                    ' as the other durations.
                    lStimOffset = Val(System.Math.Round(INISettings.glOffsetL / gstLeft.sTimeBase))

                    ' The branches differ only in the period argument. The literal "[PPvecL]"
                    ' makes the Matlab side use the vector built by CreateJitter, while the other
                    ' branch passes the fixed period in ticks.
                    If blnJitter = True Then
                        ' Arguments are passed in this order: amplitude, range, electrode, phase
                        ' duration, pulse count, period, offset, fine-structure and envelope ITD
                        ' in ticks, two constant 1s, ramp on and off in pulses (1000 * ramp /
                        ' sPP), the electrode's sTHR twice, trapezoid count, trapezoid interval in
                        ' ticks, and the jitter value.
                        szError = STIM.MatlabStimulus("AppendItdSync", .sAmp, .lRange, .lElectrode, .lPhDur, lNrOfPulses, "[PPvecL]", lStimOffset, System.Math.Round(sITDfs / gstLeft.sTimeBase), System.Math.Round(sITDenv / gstLeft.sTimeBase), 1, 1, System.Math.Round((1000 * lRampOn) / sPP), System.Math.Round((1000 * lRampOff) / sPP), gfreqParL(lEl - 1).sTHR, gfreqParL(lEl - 1).sTHR, lTrapNr, System.Math.Round(sTrapInterval * 1000 / gstLeft.sTimeBase), sJI)
                    Else
                        szError = STIM.MatlabStimulus("AppendItdSync", .sAmp, .lRange, .lElectrode, .lPhDur, lNrOfPulses, .lPulsePeriod, lStimOffset, System.Math.Round(sITDfs / gstLeft.sTimeBase), System.Math.Round(sITDenv / gstLeft.sTimeBase), 1, 1, System.Math.Round((1000 * lRampOn) / sPP), System.Math.Round((1000 * lRampOff) / sPP), gfreqParL(lEl - 1).sTHR, gfreqParL(lEl - 1).sTHR, lTrapNr, System.Math.Round(sTrapInterval * 1000 / gstLeft.sTimeBase), sJI)
                    End If
                    If Len(szError) <> 0 Then
                        GoTo CreateStimulusError
                    End If
                    ' FWintern.gblnShowStimulus is passed through unchanged to AssembleStimulus.
                    szError = STIM.AssembleStimulus(FWintern.gblnShowStimulus)
                    If Len(szError) <> 0 Then
                        GoTo CreateStimulusError
                    End If

                    frmMain.SetOutputStatus(0, 0)
                    ' The caller's szStimName receives the name the record holds after assembly.
                    szStimName = gstLeft.szStimFile

                    Call STIM.CloseStimulus()
                 End With

            ' Mirrors the left branch with gstRight, gfreqParR, glOffsetR and PPvecR; keep both
            ' branches in step when changing either.
            Case 1
                Select Case INISettings.gStimOutput
                    Case STIM.GENMODE.genAcoustical
                        ' Elemets of Jitter are in samples => convert from samples into sTimeBase
                        sJI = sJI * INISettings.glSamplingRate / 1000000.0#
                    Case STIM.GENMODE.genElectricalNIC, STIM.GENMODE.genElectricalRIB, STIM.GENMODE.genElectricalRIB2
                        ' Elemets of Jitter are in us => convert into sTimeBase
                        sJI = sJI / gstRight.sTimeBase
                End Select
                With cstStimulus
                    gstRight.szStimFile = szStimName
                    gstRight.freqPar = gfreqParR

                    szError = STIM.NewStimulus(gstRight)
                    If Len(szError) <> 0 Then
                        GoTo CreateStimulusError
                    End If

                    frmMain.SetStatus("Stimulus for the right ear: " & VB6.Format(sITDfs, "#0") & "/" & VB6.Format(sITDenv, "#0") & " PPer:" & VB6.Format(sPP, "#0"))
                    frmMain.SetOutputStatus(1, 1)

                    .lElectrode = lEl
                    .sAmp = sAmp
                    .lRange = gfreqParR(lEl - 1).lRange
                    .lPhDur = Val(System.Math.Round(gfreqParR(lEl - 1).lPhDur / gstRight.sTimeBase))
                    .lPulsePeriod = Val(System.Math.Round(sPP / gstRight.sTimeBase))

                    lStimOffset = Val(System.Math.Round(INISettings.glOffsetR / gstRight.sTimeBase))

                    If blnJitter = True Then
                        ' "[PPvecR]" is the right-ear copy of the jitter vector, which
                        ' CreateJitter rescales to the right time base.
                        szError = STIM.MatlabStimulus("AppendItdSync", .sAmp, .lRange, .lElectrode, .lPhDur, lNrOfPulses, "[PPvecR]", lStimOffset, System.Math.Round(sITDfs / gstRight.sTimeBase), System.Math.Round(sITDenv / gstRight.sTimeBase), 1, 1, System.Math.Round((1000 * lRampOn) / sPP), System.Math.Round((1000 * lRampOff) / sPP), gfreqParR(lEl - 1).sTHR, gfreqParR(lEl - 1).sTHR, lTrapNr, System.Math.Round(sTrapInterval * 1000 / gstRight.sTimeBase), sJI)
                    Else
                        szError = STIM.MatlabStimulus("AppendItdSync", .sAmp, .lRange, .lElectrode, .lPhDur, lNrOfPulses, .lPulsePeriod, lStimOffset, System.Math.Round(sITDfs / gstRight.sTimeBase), System.Math.Round(sITDenv / gstRight.sTimeBase), 1, 1, System.Math.Round((1000 * lRampOn) / sPP), System.Math.Round((1000 * lRampOff) / sPP), gfreqParR(lEl - 1).sTHR, gfreqParR(lEl - 1).sTHR, lTrapNr, System.Math.Round(sTrapInterval * 1000 / gstRight.sTimeBase), sJI)
                    End If
                    If Len(szError) <> 0 Then
                        GoTo CreateStimulusError
                    End If
                    szError = STIM.AssembleStimulus(FWintern.gblnShowStimulus)
                    If Len(szError) <> 0 Then
                        GoTo CreateStimulusError
                    End If

                    frmMain.SetOutputStatus(1, 0)
                    szStimName = gstRight.szStimFile

                    Call STIM.CloseStimulus()
                 End With
        End Select

        ' Reached when every step succeeded, or when lCh matched neither case.
        CreateStimulus = ""
        Exit Function

' Shared failure exit for any failed STIM call in either branch. NewStimulus may already have
' opened a stimulus, so CloseStimulus is called here too.
CreateStimulusError: 
        Call STIM.CloseStimulus()
        frmMain.SetOutputStatus(lCh, 0)
        CreateStimulus = "CreateStimulus: " & szError
    End Function
	
	''' <summary>
	''' Prepares all files needed to present item-list row lRow and returns their names through the
	''' four ByRef strings. szLeftref and szRightref are the zero-ITD references; szLeft and szRight
	''' are the test pair, in which only the ear named by the row's CHANNEL gets the ITD. glExpType
	''' selects the mode: 0 and 2 are plain pulse trains, 1 and 3 jittered pulse trains, and 4 noise
	''' with a bandwidth. Files already present are reused, and in modes 1, 3 and 4 the repetition
	''' index used is written back to the row.
	''' </summary>
	Public Function CreateStimSequence(ByVal lRow As Integer, ByRef szLeft As String, ByRef szRight As String, ByRef szLeftref As String, ByRef szRightref As String) As String
		Dim szError As String
        Dim lCount As Integer
        Dim lCh As Integer

        Dim lTrapLength As Integer

        Dim sAmpL As Double
        Dim sAmpR As Double

        Dim sITDfs As Double
        Dim sITDenv As Double
        Dim sPP As Double

        Dim sJI As Double

        Dim lRampOn As Integer
        Dim lRampOff As Integer
        Dim lTrapNr As Integer

        Dim blnCreate As Boolean
        Dim szRepIdx As String = ""

        Dim sTrapInterval As Double

        With FWintern.ItemList
            ' Empty or non-numeric cells read as 0 through Val.
            lTrapLength = Val(.item(lRow, "TRAP LENGTH"))

            lCh = Val(.item(lRow, "CHANNEL"))
            sITDfs = Val(.item(lRow, "ITD FS"))
            sITDenv = Val(.item(lRow, "ITD ENV"))

            sAmpL = Val(.item(lRow, "AMP L"))
            sAmpR = Val(.item(lRow, "AMP R"))

            ' Only the columns the mode uses are read. In mode 4, sPP stays 0, which makes
            ' CreateStimFileName choose its "BW" form whenever the bandwidth or the index is
            ' nonzero.
            Select Case INISettings.glExpType
                Case 0, 2
                    sPP = Val(.item(lRow, "PULSE PERIOD"))
                Case 1, 3
                    szRepIdx = .item(lRow, "REP INDEX")
                    sJI = Val(.item(lRow, "JI"))
                    sPP = Val(.item(lRow, "PULSE PERIOD"))
                Case 4
                    szRepIdx = .item(lRow, "REP INDEX")
                    sJI = Val(.item(lRow, "BANDWIDTH"))
            End Select

            ' Modes above 0 take trapezoid interval, ramps and trapezoid count from the row; mode
            ' 0 takes them from the global Config values.
            If INISettings.glExpType > 0 Then
                sTrapInterval = Val(.item(lRow, "TRAP INTERVAL"))
                lRampOn = Val(.item(lRow, "RAMP ON"))
                lRampOff = Val(.item(lRow, "RAMP OFF"))
                lTrapNr = Val(.item(lRow, "TRAP NR"))
            Else
                sTrapInterval = Config.gsTrapInterval
                lRampOn = Config.glRampOnDuration
                lRampOff = Config.glRampOffDuration
                lTrapNr = Config.glTrapNumber
            End If
        End With

        ' References for modes 0 to 3 use ITD 0 and no index, so one reference pair is shared by
        ' every row with the same period, length, amplitude and trapezoid settings.
        Select Case INISettings.glExpType
            Case 0, 1, 2, 3
                szLeftref = CreateStimFileName(0, 0, 0, sPP, lTrapLength, sAmpL, sTrapInterval, lTrapNr, lRampOn, lRampOff)
                If STIM.CheckStimulationFile(szLeftref) = False Then
                    ' A reference is generated only if its name isn't found. It is never jittered,
                    ' even in modes 1 and 3, because blnJitter is False.
                    szError = CreateStimulus(INISettings.glElectrodeL, 0, 0, 0, sPP, lTrapLength, sAmpL, szLeftref, sTrapInterval, lTrapNr, lRampOn, lRampOff, False, sJI)
                    If Len(szError) <> 0 Then
                        GoTo ExitCreateStimSequence
                    End If
                End If
                szRightref = CreateStimFileName(1, 0, 0, sPP, lTrapLength, sAmpR, sTrapInterval, lTrapNr, lRampOn, lRampOff)
                If STIM.CheckStimulationFile(szRightref) = False Then
                    szError = CreateStimulus(INISettings.glElectrodeR, 1, 0, 0, sPP, lTrapLength, sAmpR, szRightref, sTrapInterval, lTrapNr, lRampOn, lRampOff, False, sJI)
                    If Len(szError) <> 0 Then
                        GoTo ExitCreateStimSequence
                    End If
                End If
            Case 4
                ' The noise length covers all trapezoids: with lTrapLength 300, lTrapNr 3 and
                ' sTrapInterval 500 it is (300 + 2 * 500) * 1000 = 1300000. The noise is drawn
                ' before the name search, so it is drawn even when the existing files end up being
                ' reused.
                szError = CreateNoise(Val((lTrapLength + (lTrapNr - 1) * sTrapInterval) * 1000.0#))
                If Len(szError) <> 0 Then
                    GoTo ExitCreateStimSequence
                End If

                ' blnCreate stays True unless a stored index finds all four files present.
                blnCreate = True
                '-- Noise-Index found?
                If Len(szRepIdx) = 0 Or IsNumeric(szRepIdx) = False Then
                    '-- Stim-Index NOT found
                    lCount = -1
                    ' Without a stored index, the loop starts at 0 and stops at the first index
                    ' for which at least one of the four files is missing. For example, if all
                    ' four exist for indexes 0 and 1 but not for 2, index 2 is used and all four
                    ' files are generated for it.
                    Do
                        lCount = lCount + 1
                        szLeftref = CreateStimFileName(0, 0, 0, 0, lTrapLength, sAmpL, sTrapInterval, lTrapNr, lRampOn, lRampOff, sJI, lCount)
                        szRightref = CreateStimFileName(1, 0, 0, 0, lTrapLength, sAmpR, sTrapInterval, lTrapNr, lRampOn, lRampOff, sJI, lCount)
                        szLeft = CreateStimFileName(0, sITDfs, sITDenv, 0, lTrapLength, sAmpL, sTrapInterval, lTrapNr, lRampOn, lRampOff, sJI, lCount)
                        szRight = CreateStimFileName(1, sITDfs, sITDenv, 0, lTrapLength, sAmpR, sTrapInterval, lTrapNr, lRampOn, lRampOff, sJI, lCount)
                    Loop While STIM.CheckStimulationFile(szLeftref) And STIM.CheckStimulationFile(szRightref) And STIM.CheckStimulationFile(szLeft) And STIM.CheckStimulationFile(szRight)
                Else
                    '-- Stim-Index found
                    lCount = Val(szRepIdx)

                    ' With a stored index, the names are rebuilt for that index, and generation is
                    ' skipped only if all four files exist.
                    szLeftref = CreateStimFileName(0, 0, 0, 0, lTrapLength, sAmpL, sTrapInterval, lTrapNr, lRampOn, lRampOff, sJI, lCount)
                    szRightref = CreateStimFileName(1, 0, 0, 0, lTrapLength, sAmpR, sTrapInterval, lTrapNr, lRampOn, lRampOff, sJI, lCount)
                    szLeft = CreateStimFileName(0, sITDfs, sITDenv, 0, lTrapLength, sAmpL, sTrapInterval, lTrapNr, lRampOn, lRampOff, sJI, lCount)
                    szRight = CreateStimFileName(1, sITDfs, sITDenv, 0, lTrapLength, sAmpR, sTrapInterval, lTrapNr, lRampOn, lRampOff, sJI, lCount)

                    If (STIM.CheckStimulationFile(szLeftref) And STIM.CheckStimulationFile(szRightref) And STIM.CheckStimulationFile(szLeft) And STIM.CheckStimulationFile(szRight)) = True Then
                        blnCreate = False
                    End If
                End If

                If blnCreate = True Then
                    ' Both references and both test files are made from the same vecNoise drawn
                    ' above, so the four files of one index share one noise sample.
                    szError = CreateStimulusNoise(INISettings.glElectrodeL, 0, 0, 0, sJI, lTrapLength, sAmpL, szLeftref, sTrapInterval, lTrapNr, lRampOn, lRampOff)
                    If Len(szError) <> 0 Then
                        GoTo ExitCreateStimSequence
                    End If

                    szError = CreateStimulusNoise(INISettings.glElectrodeR, 1, 0, 0, sJI, lTrapLength, sAmpR, szRightref, sTrapInterval, lTrapNr, lRampOn, lRampOff)
                    If Len(szError) <> 0 Then
                        GoTo ExitCreateStimSequence
                    End If

                    ' The ear not named by lCh gets its test file generated with zero ITD, under
                    ' the ITD-bearing name.
                    If lCh = 0 Then
                        szError = CreateStimulusNoise(INISettings.glElectrodeL, 0, sITDfs, sITDenv, sJI, lTrapLength, sAmpL, szLeft, sTrapInterval, lTrapNr, lRampOn, lRampOff)
                    Else
                        szError = CreateStimulusNoise(INISettings.glElectrodeL, 0, 0, 0, sJI, lTrapLength, sAmpL, szLeft, sTrapInterval, lTrapNr, lRampOn, lRampOff)
                    End If
                    If Len(szError) <> 0 Then
                        GoTo ExitCreateStimSequence
                    End If
                    If lCh = 1 Then
                        szError = CreateStimulusNoise(INISettings.glElectrodeR, 1, sITDfs, sITDenv, sJI, lTrapLength, sAmpR, szRight, sTrapInterval, lTrapNr, lRampOn, lRampOff)
                    Else
                        szError = CreateStimulusNoise(INISettings.glElectrodeR, 1, 0, 0, sJI, lTrapLength, sAmpR, szRight, sTrapInterval, lTrapNr, lRampOn, lRampOff)
                    End If
                    If Len(szError) <> 0 Then
                        GoTo ExitCreateStimSequence
                    End If
                    ' Stores the index used, so later runs of this row find the same files through
                    ' the stored-index branch.
                    FWintern.ItemList.item(lRow, "REP INDEX") = lCount
                End If
        End Select

        '-- With a Pulse Period of 0 JIs are disabled
        Select Case INISettings.glExpType
            ' In modes 0 and 2, the ear carrying the ITD gets its own file, created only if
            ' missing; the other ear reuses its reference file.
            Case 0, 2
                If lCh = 0 Then
                    szLeft = CreateStimFileName(0, sITDfs, sITDenv, sPP, lTrapLength, sAmpL, sTrapInterval, lTrapNr, lRampOn, lRampOff)
                    If STIM.CheckStimulationFile(szLeft) = False Then
                        szError = CreateStimulus(INISettings.glElectrodeL, 0, sITDfs, sITDenv, sPP, lTrapLength, sAmpL, szLeft, sTrapInterval, lTrapNr, lRampOn, lRampOff, False, sJI)
                        If Len(szError) <> 0 Then
                            GoTo ExitCreateStimSequence
                        End If
                    End If
                Else
                    szLeft = szLeftref
                End If
                If lCh = 1 Then
                    szRight = CreateStimFileName(1, sITDfs, sITDenv, sPP, lTrapLength, sAmpR, sTrapInterval, lTrapNr, lRampOn, lRampOff)
                    If STIM.CheckStimulationFile(szRight) = False Then
                        szError = CreateStimulus(INISettings.glElectrodeR, 1, sITDfs, sITDenv, sPP, lTrapLength, sAmpR, szRight, sTrapInterval, lTrapNr, lRampOn, lRampOff, False, sJI)
                        If Len(szError) <> 0 Then
                            GoTo ExitCreateStimSequence
                        End If
                    End If
                Else
                    szRight = szRightref
                End If

            Case 1, 3
                ' Modes 1 and 3 use a repetition index, so files from separate jitter draws with
                ' otherwise equal settings get distinct names.
                blnCreate = True
                '-- JitterIndex found?
                If Len(szRepIdx) = 0 Or IsNumeric(szRepIdx) = False Then
                    '-- Rep-Index NOT found
                    lCount = -1
                    ' The search checks only the left test file; the right name is then built with
                    ' the same index.
                    Do
                        lCount = lCount + 1
                        szLeft = CreateStimFileName(0, sITDfs, sITDenv, sPP, lTrapLength, sAmpL, sTrapInterval, lTrapNr, lRampOn, lRampOff, sJI, lCount)
                    Loop While STIM.CheckStimulationFile(szLeft)
                    szRight = CreateStimFileName(1, sITDfs, sITDenv, sPP, lTrapLength, sAmpR, sTrapInterval, lTrapNr, lRampOn, lRampOff, sJI, lCount)
                Else
                    '-- Rep-Index found
                    lCount = Val(szRepIdx)
                    ' With a stored index, generation is skipped only if both test files exist.
                    szLeft = CreateStimFileName(0, sITDfs, sITDenv, sPP, lTrapLength, sAmpL, sTrapInterval, lTrapNr, lRampOn, lRampOff, sJI, lCount)
                    szRight = CreateStimFileName(1, sITDfs, sITDenv, sPP, lTrapLength, sAmpR, sTrapInterval, lTrapNr, lRampOn, lRampOff, sJI, lCount)
                    If (STIM.CheckStimulationFile(szLeft) And STIM.CheckStimulationFile(szRight)) = True Then
                        blnCreate = False
                    End If
                End If

                If blnCreate = True Then
                    ' One jitter draw serves both ears, so the left and right test files of this
                    ' index share one pulse-period sequence, rescaled for the right time base.
                    szError = CreateJitter(Val((lTrapLength + (lTrapNr - 1) * sTrapInterval) * 1000.0#), sPP, sJI)
                    If Len(szError) <> 0 Then
                        GoTo ExitCreateStimSequence
                    End If

                    If lCh = 0 Then
                        szError = CreateStimulus(INISettings.glElectrodeL, 0, sITDfs, sITDenv, sPP, lTrapLength, sAmpL, szLeft, sTrapInterval, lTrapNr, lRampOn, lRampOff, True, sJI)
                    Else
                        ' As in mode 4, the ear not named by lCh is generated without ITD, but
                        ' still with the shared jitter vector.
                        szError = CreateStimulus(INISettings.glElectrodeL, 0, 0, 0, sPP, lTrapLength, sAmpL, szLeft, sTrapInterval, lTrapNr, lRampOn, lRampOff, True, sJI)
                    End If
                    If Len(szError) <> 0 Then
                        GoTo ExitCreateStimSequence
                    End If

                    If lCh = 1 Then
                        szError = CreateStimulus(INISettings.glElectrodeR, 1, sITDfs, sITDenv, sPP, lTrapLength, sAmpR, szRight, sTrapInterval, lTrapNr, lRampOn, lRampOff, True, sJI)
                    Else
                        szError = CreateStimulus(INISettings.glElectrodeR, 1, 0, 0, sPP, lTrapLength, sAmpR, szRight, sTrapInterval, lTrapNr, lRampOn, lRampOff, True, sJI)
                    End If
                    If Len(szError) <> 0 Then
                        GoTo ExitCreateStimSequence
                    End If

                    ' The index is written back only when files were generated; when they are
                    ' reused, the row keeps its value.
                    FWintern.ItemList.item(lRow, "REP INDEX") = lCount
                End If
            ' Mode 4 files were all prepared in the first Select, so nothing remains to do here.
            Case 4
        End Select

        CreateStimSequence = ""
        Exit Function

' Messages from the called generators already carry their function prefix and are returned
' unchanged.
ExitCreateStimSequence: 
        CreateStimSequence = szError
    End Function
	
	''' <summary>
	''' Builds the jittered pulse-period vectors PPvecL and PPvecR in the Matlab workspace for the
	''' jitter mode of CreateStimulus. The number of periods is lLen / sPP, e.g. 1300000 / 1000
	''' gives 1300 entries. Period and jitter are passed in ticks of the left time base, rounded to
	''' integers.
	''' </summary>
	Private Function CreateJitter(ByRef lLen As Integer, ByRef sPP As Double, ByRef sJI As Double) As String
		Dim lNrOfPulses As Integer
		Dim szError As String
		
		lNrOfPulses = Val(lLen / sPP)
        '-- Values of Jitter are in samples 
        '-- => convert from samples into sTimeBase
        '-- jitter values are integers
        szError = STIM.Matlab("PPvecL=ItdSyncJitter(" & TStr(lNrOfPulses) & "," & TStr(System.Math.Round(sPP / gstLeft.sTimeBase)) & "," & TStr(System.Math.Round(sJI / gstLeft.sTimeBase)) & ");")
        If Len(szError) <> 0 Then
            CreateJitter = szError
            Exit Function
        End If
        ' PPvecR is PPvecL rescaled to the right time base and rounded: with a left sTimeBase of
        ' 10 and a right one of 5, a period of 100 ticks becomes 200 ticks. This call must come
        ' after the left vector is built, and it is skipped if building the left vector failed.
        szError = STIM.Matlab("PPvecR=round(PPvecL*" & TStr(gstLeft.sTimeBase) & "/" & TStr(gstRight.sTimeBase) & ");")
        CreateJitter = szError
    End Function
	
	''' <summary>
	''' Draws vecNoise in Matlab as a column of Gaussian samples, one per left-time-base tick: an
	''' lLen of 1300000 at sTimeBase 10 gives 130000 samples. The same vector, sized by the left
	''' time base, is used for both ears.
	''' </summary>
	Private Function CreateNoise(ByRef lLen As Integer) As String
        CreateNoise = STIM.Matlab("vecNoise=randn(" & TStr(System.Math.Round(lLen / gstLeft.sTimeBase)) & ",1);")
    End Function

    ''' <summary>
    ''' Generates one noise stimulus for ear lCh from the Matlab vector vecNoise, so CreateNoise
    ''' must run first. sBW is stored as the bandwidth of electrode lEl's entry. Like
    ''' CreateStimulus, it returns "" on success or for an lCh other than 0 or 1, and a prefixed
    ''' message on failure.
    ''' </summary>
    Public Function CreateStimulusNoise(ByRef lEl As Integer, ByRef lCh As Integer, ByRef sITDfs As Double, ByRef sITDenv As Double, ByRef sBW As Double, ByRef lTrapLength As Integer, ByRef sAmp As Double, ByRef szStimName As String, ByRef sTrapInterval As Double, ByRef lTrapNr As Integer, ByRef lRampOn As Integer, ByRef lRampOff As Integer) As String
        Dim lStimOffset As Integer
        Dim szError As String
        Dim cstStimulus As clsSTIMULUS

        cstStimulus = New clsSTIMULUS

        Select Case lCh
            Case 0
                With cstStimulus
                    gstLeft.szStimFile = szStimName
                    ' A clone of gfreqParL is attached instead of the array itself, and the
                    ' bandwidth is then set on the record's array for this electrode.
                    gstLeft.freqPar = gfreqParL.Clone()
                    gstLeft.freqPar(lEl - 1).sBandwidth = sBW

                    szError = STIM.NewStimulus(gstLeft)
                    If Len(szError) <> 0 Then
                        GoTo CreateStimulusError
                    End If

                    frmMain.SetStatus("Stimulus for the left ear: " & VB6.Format(sITDfs, "#0") & "/" & VB6.Format(sITDenv, "#0") & " BW:" & VB6.Format(sBW, "#0"))
                    frmMain.SetOutputStatus(0, 1)

                    .lElectrode = lEl
                    .sAmp = sAmp
                    .lRange = gfreqParL(lEl - 1).lRange
                    ' No pulse period is set, because the noise append takes no period argument.
                    .lPhDur = Val(System.Math.Round(gfreqParL(lEl - 1).lPhDur / gstLeft.sTimeBase))

                    lStimOffset = Val(System.Math.Round(INISettings.glOffsetL / gstLeft.sTimeBase))

                    ' Unlike in AppendItdSync, the ramps here are converted with 1000 * ramp /
                    ' sTimeBase, giving ticks rather than pulses: a ramp of 10 at sTimeBase 10
                    ' gives 1000.
                    szError = STIM.MatlabStimulus("AppendItdSyncNoise", .sAmp, .lElectrode, "[vecNoise]", lStimOffset, System.Math.Round(sITDfs / gstLeft.sTimeBase), System.Math.Round(sITDenv / gstLeft.sTimeBase), 1, 1, System.Math.Round((1000 * lRampOn) / gstLeft.sTimeBase), System.Math.Round((1000 * lRampOff) / gstLeft.sTimeBase), gfreqParL(lEl - 1).sTHR, gfreqParL(lEl - 1).sTHR, lTrapNr, System.Math.Round(sTrapInterval * 1000 / gstLeft.sTimeBase))

                    If Len(szError) <> 0 Then
                        GoTo CreateStimulusError
                    End If
                    szError = STIM.AssembleStimulus(FWintern.gblnShowStimulus)
                    If Len(szError) <> 0 Then
                        GoTo CreateStimulusError
                    End If

                    frmMain.SetOutputStatus(0, 0)
                    szStimName = gstLeft.szStimFile
                    Call STIM.CloseStimulus()
                 End With

            Case 1
                With cstStimulus
                    gstRight.szStimFile = szStimName
                    ' Right-ear mirror of the left branch, using a clone of gfreqParR and the
                    ' right time base and offset.
                    gstRight.freqPar = gfreqParR.Clone()
                    gstRight.freqPar(lEl - 1).sBandwidth = sBW

                    szError = STIM.NewStimulus(gstRight)
                    If Len(szError) <> 0 Then
                        GoTo CreateStimulusError
                    End If

                    frmMain.SetStatus("Stimulus for the right ear: " & VB6.Format(sITDfs, "#0") & "/" & VB6.Format(sITDenv, "#0") & " BW:" & VB6.Format(sBW, "#0"))
                    frmMain.SetOutputStatus(1, 1)

                    .lElectrode = lEl
                    .sAmp = sAmp
                    .lRange = gfreqParR(lEl - 1).lRange
                    .lPhDur = Val(System.Math.Round(gfreqParR(lEl - 1).lPhDur / gstRight.sTimeBase))
                    lStimOffset = Val(System.Math.Round(INISettings.glOffsetR / gstRight.sTimeBase))

                    szError = STIM.MatlabStimulus("AppendItdSyncNoise", .sAmp, .lElectrode, "[vecNoise]", lStimOffset, System.Math.Round(sITDfs / gstRight.sTimeBase), System.Math.Round(sITDenv / gstRight.sTimeBase), 1, 1, System.Math.Round((1000 * lRampOn) / gstRight.sTimeBase), System.Math.Round((1000 * lRampOff) / gstRight.sTimeBase), gfreqParR(lEl - 1).sTHR, gfreqParR(lEl - 1).sTHR, lTrapNr, System.Math.Round(sTrapInterval * 1000 / gstRight.sTimeBase))

                    If Len(szError) <> 0 Then
                        GoTo CreateStimulusError
                    End If
                    szError = STIM.AssembleStimulus(FWintern.gblnShowStimulus)
                    If Len(szError) <> 0 Then
                        GoTo CreateStimulusError
                    End If

                    frmMain.SetOutputStatus(1, 0)
                    szStimName = gstRight.szStimFile
                    Call STIM.CloseStimulus()
                 End With
        End Select

        CreateStimulusNoise = ""
        Exit Function

' Shared failure exit: closes the stimulus and clears the status for lCh, as in CreateStimulus.
CreateStimulusError: 
        Call STIM.CloseStimulus()
        frmMain.SetOutputStatus(lCh, 0)
        CreateStimulusNoise = "CreateStimulusNoise: " & szError
    End Function
End Module
