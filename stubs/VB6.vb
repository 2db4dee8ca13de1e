' Stand-in for the VB6 compatibility library (Microsoft.VisualBasic.Compatibility), which no
' registry serves: only the Format that Create.vb calls, handed on to the runtime's Strings.Format.
Namespace Global.Microsoft.VisualBasic.Compatibility.VB6
    Module Support
        Public Function Format(ByVal expression As Object, Optional ByVal style As String = "") As String
            Return Strings.Format(expression, style)
        End Function
    End Module
End Namespace
