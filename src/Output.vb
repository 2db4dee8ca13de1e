Option Strict Off
Option Explicit On

''' <summary>
''' The stimulation output: loads stimulus files into the device and plays them.
''' </summary>
Module Output
    ' The channels that get a file (Events.OnConnect sets them).
    Public gblnConnectLeft As Boolean
    Public gblnConnectRight As Boolean

    ''' <summary>
    ''' Nothing means not connected: each public function but Connect checks it first and returns
    ''' "Output not connected".
    ''' </summary>
    Private mDevice As OutputDevice

    Public Function Connect() As String
        ' Replaces any earlier device and always succeeds.
        mDevice = New OutputDevice
        Return ""
    End Function

    Public Sub Disconnect()
        mDevice = Nothing
    End Sub

    Public Function Send(ByVal szAddress As String, ByVal ParamArray varArgs() As Object) As String
        If mDevice Is Nothing Then Return "Output not connected"
        Return mDevice.Send(szAddress, varArgs)
    End Function

    ' A connected channel's file must exist in gszStimDir; a channel not connected gets "".
    Private Function StimFilePath(ByVal blnConnected As Boolean, ByVal szName As String, ByRef szPath As String) As String
        ' Cleared first so a channel that is not connected, or one whose file is missing, hands
        ' back no path.
        szPath = ""
        If Not blnConnected Then Return ""
        szPath = Path.GetFullPath(Path.Combine(gszStimDir, szName))
        ' Checks szName in gszStimDir, the same folder szPath was built from.
        If Not STIM.CheckStimulationFile(szName) Then Return "File not found: " & szPath
        Return ""
    End Function

    Public Function LoadStimulationFile(ByVal szLeft As String, ByVal szRight As String) As String
        If mDevice Is Nothing Then Return "Output not connected"
        Dim szL As String = "", szR As String = ""
        ' The right channel is checked only if the left one passed, so just the first error is
        ' returned.
        Dim szError As String = StimFilePath(gblnConnectLeft, szLeft, szL)
        If Len(szError) = 0 Then szError = StimFilePath(gblnConnectRight, szRight, szR)
        ' Under Option Strict Off a nonzero length counts as True.
        If Len(szError) Then Return szError
        Return mDevice.Load(szL, szR)
    End Function

    Public Function StartStimulation() As String
        If mDevice Is Nothing Then Return "Output not connected"
        Return mDevice.Start()
    End Function

    Public Function WaitForReady(ByVal lTimeout As Integer) As String
        If mDevice Is Nothing Then Return "Output not connected"
        ' Polls Ready with DoEvents so the form keeps handling input, such as Escape, while
        ' waiting; with lTimeout 5000 it gives up once more than 5000 ms have passed.
        Dim sw As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Do Until mDevice.Ready
            If sw.ElapsedMilliseconds > lTimeout Then Return "Timeout"
            Application.DoEvents()
        Loop
        Return ""
    End Function
End Module
