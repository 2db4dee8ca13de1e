Option Strict Off
Option Explicit On

Module Proc
    Public Structure RECT
        Dim Left As Integer
        Dim Top As Integer
        Dim Width As Integer
        Dim Height As Integer
    End Structure

    Private mClock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()

    ''' <summary>
    ''' Without lMs, ts becomes now (in ms). With lMs, waits until ts + lMs and sets ts to that
    ''' time. Returns gblnCancel, which ends the wait early.
    ''' </summary>
    Public Function WaitHP(ByRef ts As Long, Optional ByVal lMs As Integer = 0) As Boolean
        If lMs = 0 Then
            ts = mClock.ElapsedMilliseconds
        Else
            ts += lMs
            Do While mClock.ElapsedMilliseconds < ts And Not gblnCancel
                Application.DoEvents()
                Threading.Thread.Sleep(1)
            Loop
        End If
        Return gblnCancel
    End Function

    ' Numbers with "." as decimal sign whatever the culture: MATLAB commands and file names carry it.
    Public Function TStr(ByVal value As Object) As String
        Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function GetUbound(ByVal varArray As Array) As Integer
        If varArray Is Nothing Then Return -1
        Return UBound(varArray)
    End Function

    Public Function Median(ByVal lList() As Integer) As Double
        Dim lSorted() As Integer = CType(lList.Clone(), Integer())
        Array.Sort(lSorted)
        Dim n As Integer = lSorted.Length
        If n Mod 2 = 1 Then Return lSorted(n \ 2)
        Return (lSorted(n \ 2 - 1) + lSorted(n \ 2)) / 2
    End Function
End Module
