' Stand-in for MATLAB's automation server, a host program these machines lack. It computes no
' signal: it keeps the commands it gets and, on FW_AssembleStimulus, writes those commands, one a
' line, into the stimulus file named between the first pair of single quotes. It answers "", as
' MATLAB does for a command ending in ";".
Imports System.Runtime.InteropServices

<ComVisible(True), ProgId("Matlab.Application")> Public Class MLApp
    Private mCommands As New List(Of String)

    Public Function Execute(ByVal szCommand As String) As String
        mCommands.Add(szCommand)
        If szCommand.StartsWith("FW_AssembleStimulus(") Then
            Dim lStart As Integer = szCommand.IndexOf("'"c) + 1
            File.WriteAllLines(szCommand.Substring(lStart, szCommand.IndexOf("'"c, lStart) - lStart), mCommands)
            mCommands.Clear()
        End If
        Return ""
    End Function
End Class
