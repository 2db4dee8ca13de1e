Option Strict Off
Option Explicit On

''' <summary>
''' The settings file: INI text of key=value lines in sections; a line starting with ";" is a comment.
''' </summary>
Module INISettings
    Public gStimOutput As STIM.GENMODE
    Public glSamplingRate As Integer
    Public glOffsetL As Integer ' us
    Public glOffsetR As Integer
    Public glExpType As Integer
    Public glElectrodeL As Integer ' from 1
    Public glElectrodeR As Integer
    Public glRepetition As Integer
    Public glPreStimBreak As Integer ' ms
    Public glPreStimVisu As Integer
    Public glInterStimBreak As Integer
    Public glPostStimVisu As Integer
    Public gblnExpOnTop As Boolean
    ''' <summary>
    ''' Filled by ReadFreqPar, which grows the array to the highest electrode read, so electrodes
    ''' missing from the file stay all zero.
    ''' </summary>
    Public gfreqParL() As STIM.FreqParameters ' index = electrode - 1
    Public gfreqParR() As STIM.FreqParameters
    Public gstLeft As STIM.StimParameters
    Public gstRight As STIM.StimParameters
    ''' <summary>
    ''' Set by Load to the settings file's folder combined with mszStimDir; an absolute StimDir
    ''' replaces the folder, as Path.Combine returns a rooted second part unchanged.
    ''' </summary>
    Public gszStimDir As String = ""
    Public gszSettingsFile As String = ""

    ' StimDir as the file gives it, relative to the settings file's folder.
    Private mszStimDir As String = "stimuli"

    ''' <summary>
    ''' Reads the file: "" or the error. Constants and variables missing from it keep their defaults.
    ''' </summary>
    Public Function Load(ByVal szFile As String) As String
        ' The full path is kept so Save writes the same file even if the current directory changes
        ' later.
        gszSettingsFile = Path.GetFullPath(szFile)
        ' Electrode tables come only from this file; if the read fails they stay Nothing.
        gfreqParL = Nothing
        gfreqParR = Nothing
        ' The defaults are restored before the read, so a file that cannot be read leaves the
        ' defaults, not the previous file's values.
        For i As Integer = 0 To GetUbound(gconstExp)
            gconstExp(i).varValue = gconstExp(i).varDefault
        Next i
        For i As Integer = 0 To GetUbound(gvarExp)
            gvarExp(i).szValue = gvarExp(i).szDefault
        Next i
        Dim szLines() As String
        Try
            szLines = File.ReadAllLines(gszSettingsFile)
        Catch ex As Exception
            Return "Settings file " & gszSettingsFile & ": " & ex.Message
        End Try

        ' Until the first header the section is "", which matches no Case, so key lines before any
        ' section are ignored.
        Dim szSection As String = ""
        For Each szLine As String In szLines
            szLine = Trim(szLine)
            ' "[Left]" gives Mid from position 2 for 4 characters, "Left", then "LEFT"; upper case
            ' lets headers match in any case.
            If szLine.StartsWith("[") And szLine.EndsWith("]") Then
                szSection = UCase(Mid(szLine, 2, Len(szLine) - 2))
                Continue For
            End If
            ' InStr is 1-based and gives 0 without "=": lEq < 2 skips blank lines, lines without
            ' "=" and lines with an empty key. For "Repetition=3", lEq is 11, the key is the first
            ' 10 characters and the value starts at 12; only the first "=" splits, so a value may
            ' contain "=".
            Dim lEq As Integer = InStr(szLine, "=")
            If szLine.StartsWith(";") Or lEq < 2 Then Continue For
            Dim szKey As String = Trim(Left(szLine, lEq - 1))
            Dim szValue As String = Trim(Mid(szLine, lEq + 1))
            Select Case szSection
                Case "SETTINGS"
                    ' Keys are upper-cased to match ReadSetting's Case labels.
                    ReadSetting(UCase(szKey), szValue)
                Case "CONSTANTS"
                    For i As Integer = 0 To GetUbound(gconstExp)
                        ' Without an exit the loop gives the value to every entry of that name,
                        ' and a later line overwrites an earlier one.
                        If String.Equals(gconstExp(i).szName, szKey, StringComparison.OrdinalIgnoreCase) Then gconstExp(i).varValue = szValue
                    Next i
                Case "VARIABLES"
                    For i As Integer = 0 To GetUbound(gvarExp)
                        If String.Equals(gvarExp(i).szName, szKey, StringComparison.OrdinalIgnoreCase) Then gvarExp(i).szValue = szValue
                    Next i
                Case "LEFT"
                    ReadFreqPar(gfreqParL, szKey, szValue)
                Case "RIGHT"
                    ReadFreqPar(gfreqParR, szKey, szValue)
            End Select
        Next szLine
        ' Done after the loop so a StimDir line anywhere in the file counts; mszStimDir is not
        ' reset in Load, so a file without StimDir keeps the previous Load's value (at first
        ' "stimuli").
        gszStimDir = Path.Combine(Path.GetDirectoryName(gszSettingsFile), mszStimDir)
        Return ""
    End Function

    ''' <summary>
    ''' Val reads the leading number with "." as decimal sign and gives 0 for text that starts with
    ''' none; a fraction is rounded when assigned to an Integer. Unknown keys are ignored.
    ''' </summary>
    Private Sub ReadSetting(ByVal szKey As String, ByVal szValue As String)
        Select Case szKey
            Case "EXPTYPE" : glExpType = Val(szValue)
            Case "STIMOUTPUT" : gStimOutput = Val(szValue)
            Case "SAMPLINGRATE" : glSamplingRate = Val(szValue)
            Case "ELECTRODEL" : glElectrodeL = Val(szValue)
            Case "ELECTRODER" : glElectrodeR = Val(szValue)
            Case "OFFSETL" : glOffsetL = Val(szValue)
            Case "OFFSETR" : glOffsetR = Val(szValue)
            Case "TIMEBASEL" : gstLeft.sTimeBase = Val(szValue)
            Case "TIMEBASER" : gstRight.sTimeBase = Val(szValue)
            Case "REPETITION" : glRepetition = Val(szValue)
            Case "PRESTIMBREAK" : glPreStimBreak = Val(szValue)
            Case "PRESTIMVISU" : glPreStimVisu = Val(szValue)
            Case "INTERSTIMBREAK" : glInterStimBreak = Val(szValue)
            Case "POSTSTIMVISU" : glPostStimVisu = Val(szValue)
            Case "EXPONTOP" : gblnExpOnTop = Val(szValue) <> 0
            Case "SHOWSTIMULUS" : gblnShowStimulus = Val(szValue) <> 0
            ' Kept as written; Load resolves it against the file's folder after the loop.
            Case "STIMDIR" : mszStimDir = szValue
        End Select
    End Sub

    ' electrode=range;phase duration;THR;MCL, electrodes numbered from 1
    Private Sub ReadFreqPar(ByRef freqPar() As STIM.FreqParameters, ByVal szKey As String, ByVal szValue As String)
        ' A key that is not a number gives 0, so the line is skipped.
        Dim lEl As Integer = Val(szKey)
        If lEl < 1 Then Exit Sub
        ' The array is grown to reach the electrode: a first line "4=..." on Nothing gives entries
        ' 0 to 3, with 0 to 2 left zero.
        If GetUbound(freqPar) < lEl - 1 Then ReDim Preserve freqPar(lEl - 1)
        ' The three extra separators ensure at least four parts: "5;25" becomes "5;25;;;", so THR
        ' and MCL get Val("") = 0.
        Dim szPar() As String = Split(szValue & ";;;", ";")
        freqPar(lEl - 1).lRange = Val(szPar(0))
        freqPar(lEl - 1).lPhDur = Val(szPar(1))
        freqPar(lEl - 1).sTHR = Val(szPar(2))
        freqPar(lEl - 1).sMCL = Val(szPar(3))
    End Sub

    ''' <summary>
    ''' Writes the settings back to gszSettingsFile in the form Load reads: "" or the error.
    ''' </summary>
    Public Function Save() As String
        ' Keys are written in mixed case; Load upper-cases sections and keys, and TStr writes "."
        ' as decimal sign, which Val reads back.
        Dim sz As New List(Of String) From {
            "[Settings]",
            "ExpType=" & TStr(glExpType),
            "StimOutput=" & TStr(CInt(gStimOutput)),
            "SamplingRate=" & TStr(glSamplingRate),
            "ElectrodeL=" & TStr(glElectrodeL),
            "ElectrodeR=" & TStr(glElectrodeR),
            "OffsetL=" & TStr(glOffsetL),
            "OffsetR=" & TStr(glOffsetR),
            "TimeBaseL=" & TStr(gstLeft.sTimeBase),
            "TimeBaseR=" & TStr(gstRight.sTimeBase),
            "Repetition=" & TStr(glRepetition),
            "PreStimBreak=" & TStr(glPreStimBreak),
            "PreStimVisu=" & TStr(glPreStimVisu),
            "InterStimBreak=" & TStr(glInterStimBreak),
            "PostStimVisu=" & TStr(glPostStimVisu),
            "ExpOnTop=" & IIf(gblnExpOnTop, "1", "0"),
            "ShowStimulus=" & IIf(gblnShowStimulus, "1", "0"),
            "StimDir=" & mszStimDir,
            "[Constants]"}
        For i As Integer = 0 To GetUbound(gconstExp)
            ' TStr passes a string from the file through unchanged.
            sz.Add(gconstExp(i).szName & "=" & TStr(gconstExp(i).varValue))
        Next i
        sz.Add("[Variables]")
        For i As Integer = 0 To GetUbound(gvarExp)
            ' Values are written as stored; a ";"-separated list survives because Load splits only
            ' at the first "=".
            sz.Add(gvarExp(i).szName & "=" & gvarExp(i).szValue)
        Next i
        ' The headers are written even for empty tables, which Load reads as sections without
        ' lines.
        SaveFreqPar(sz, "[Left]", gfreqParL)
        SaveFreqPar(sz, "[Right]", gfreqParR)
        Try
            ' The whole file is overwritten, so lines and comments Load ignored are not kept.
            File.WriteAllLines(gszSettingsFile, sz)
        Catch ex As Exception
            Return "Settings file " & gszSettingsFile & ": " & ex.Message
        End Try
        Return ""
    End Function

    Private Sub SaveFreqPar(ByVal sz As List(Of String), ByVal szSection As String, ByVal freqPar() As STIM.FreqParameters)
        sz.Add(szSection)
        For i As Integer = 0 To GetUbound(freqPar)
            ' Electrode i + 1 makes ReadFreqPar's lEl - 1 land on the same entry; the fields
            ' follow ReadFreqPar's order.
            sz.Add(TStr(i + 1) & "=" & TStr(freqPar(i).lRange) & ";" & TStr(freqPar(i).lPhDur) & ";" & TStr(freqPar(i).sTHR) & ";" & TStr(freqPar(i).sMCL))
        Next i
    End Sub
End Module
