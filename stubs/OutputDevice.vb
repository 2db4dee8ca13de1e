' Stand-in for the stimulation device (sound card or cochlear-implant research interface), which
' is not attached to these machines. It writes to the console what it is sent, what it loads and
' what it plays; it is ready at once and answers "".
Public Class OutputDevice
    Private mszLeft As String = ""
    Private mszRight As String = ""

    Public Function Send(ByVal szAddress As String, ByVal ParamArray varArgs() As Object) As String
        Console.WriteLine("Send: " & szAddress & " " & String.Join(" ", varArgs))
        Return ""
    End Function

    Public Function Load(ByVal szLeftFile As String, ByVal szRightFile As String) As String
        mszLeft = szLeftFile
        mszRight = szRightFile
        Console.WriteLine("Load: " & szLeftFile & " | " & szRightFile)
        Return ""
    End Function

    Public Function Start() As String
        Console.WriteLine("Stimulating: " & mszLeft & " | " & mszRight)
        Return ""
    End Function

    Public ReadOnly Property Ready As Boolean
        Get
            Return True
        End Get
    End Property
End Class
