Option Strict Off
Option Explicit On

''' <summary>
''' Stimulus files, made by MATLAB through its automation server.
''' </summary>
Module STIM
    ''' <summary>
    ''' Members are 0 to 3 in this order; the settings file stores StimOutput as that number, so the
    ''' order fixes the file's meaning.
    ''' </summary>
    Public Enum GENMODE
        genAcoustical
        genElectricalNIC
        genElectricalRIB
        genElectricalRIB2
    End Enum

    ' One electrode's signal.
    Public Structure FreqParameters
        Dim lRange As Integer
        Dim lPhDur As Integer ' us
        Dim sTHR As Double
        Dim sMCL As Double
        ''' <summary>
        ''' NewStimulus sends it to MATLAB as the fifth number of each electrode's row.
        ''' </summary>
        Dim sBandwidth As Double
    End Structure

    Public Structure StimParameters
        Dim szStimFile As String
        Dim freqPar() As FreqParameters
        Dim sTimeBase As Double ' us
    End Structure

    ''' <summary>
    ''' Created on the first Matlab call and reused; if creation fails it stays Nothing and the next
    ''' call tries again.
    ''' </summary>
    Private mMatlab As Object
    ''' <summary>
    ''' Set by NewStimulus, read by AssembleStimulus for the file name, cleared by CloseStimulus.
    ''' </summary>
    Private mstCurrent As StimParameters

    ''' <summary>
    ''' Runs a command in MATLAB: "" or the error text.
    ''' </summary>
    Public Function Matlab(ByVal szCommand As String) As String
        Dim szOut As String
        Try
            If mMatlab Is Nothing Then mMatlab = CreateObject("Matlab.Application")
            szOut = mMatlab.Execute(szCommand)
        Catch ex As Exception
            Return ex.Message
        End Try
        ' Output starting with "???" or "Error" is returned whole as the error; any other output
        ' is dropped.
        If Left(szOut, 3) = "???" Or Left(szOut, 5) = "Error" Then Return szOut
        Return ""
    End Function

    Public Function NewStimulus(ByRef stPar As StimParameters) As String
        If Len(stPar.szStimFile) = 0 Then Return "No stimulus file name"
        Try
            ' CreateDirectory does nothing if the folder already exists.
            Directory.CreateDirectory(gszStimDir)
        Catch ex As Exception
            Return ex.Message
        End Try
        ' Stored before the MATLAB call, so even a failed call leaves these parameters current.
        mstCurrent = stPar
        Dim szRows As New List(Of String)
        If Not IsNothing(stPar.freqPar) Then
            For Each fp As FreqParameters In stPar.freqPar
                ' One row per electrode of five space-separated numbers; rows joined by ";" form a
                ' MATLAB matrix such as "[1 25 100 200 0;2 25 110 210 0]", or "[]" without
                ' electrodes.
                szRows.Add(TStr(fp.lRange) & " " & TStr(fp.lPhDur) & " " & TStr(fp.sTHR) & " " & TStr(fp.sMCL) & " " & TStr(fp.sBandwidth))
            Next fp
        End If
        ' The MATLAB variable stim carries the stimulus to MatlabStimulus and AssembleStimulus, so
        ' NewStimulus must run first.
        Return Matlab("stim=FW_NewStimulus(" & TStr(stPar.sTimeBase) & ",[" & String.Join(";", szRows) & "]);")
    End Function

    ''' <summary>
    ''' Appends to the current stimulus: numbers go through TStr, strings (MATLAB expressions) as given.
    ''' </summary>
    Public Function MatlabStimulus(ByVal szFunction As String, ByVal ParamArray varArgs() As Object) As String
        Dim szArgs As String = ""
        For Each varArg As Object In varArgs
            ' TStr leaves strings unchanged, so MatlabStimulus("f", 2.5, "x") sends
            ' "stim=f(stim,2.5,x);".
            szArgs &= "," & TStr(varArg)
        Next varArg
        Return Matlab("stim=" & szFunction & "(stim" & szArgs & ");")
    End Function

    Public Function AssembleStimulus(ByVal blnShow As Boolean) As String
        Dim szFile As String = Path.GetFullPath(Path.Combine(gszStimDir, mstCurrent.szStimFile))
        Dim szError As String = Matlab("FW_AssembleStimulus(stim,'" & szFile & "'," & IIf(blnShow, "1", "0") & ");")
        ' Success needs both no error text from MATLAB and the file on disk.
        If Len(szError) = 0 And Not File.Exists(szFile) Then szError = "Stimulus file not written: " & szFile
        Return szError
    End Function

    Public Sub CloseStimulus()
        mstCurrent = New StimParameters
    End Sub

    Public Function CheckStimulationFile(ByVal szName As String) As Boolean
        ' szName is taken relative to gszStimDir.
        Return File.Exists(Path.Combine(gszStimDir, szName))
    End Function
End Module
