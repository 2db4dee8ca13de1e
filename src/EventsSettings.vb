Option Strict Off
Option Explicit On

''' <summary>
''' The experiment's settings handlers, registered with frmSettings by Events.OnLoad.
''' </summary>
Module EventsSettings
    ' Events.OnLoad's texts of the type-dependent variables, kept to give them back.
    Private mszPPDescription As String
    Private mszPPUnit As String
    Private mszJIDescription As String

    Private Const NOT_USED As String = " Not used in this experiment type."

    ''' <summary>
    ''' Takes the values over into Config; an empty variable becomes Nothing.
    ''' </summary>
    Public Sub OnSet()
        glRampOnDuration = Val(gconstExp(0).varValue)
        glRampOffDuration = Val(gconstExp(1).varValue)
        glTrapNumber = Val(gconstExp(2).varValue)
        gsTrapInterval = Val(gconstExp(3).varValue)
        gl1stIntervalPresentations = Val(gconstExp(4).varValue)
        gTrapLength = ToArray(gvarExp(0).szValue)
        gPP = ToArray(gvarExp(1).szValue)
        gAmpL = ToArray(gvarExp(2).szValue)
        gAmpR = ToArray(gvarExp(3).szValue)
        gITDfs = ToArray(gvarExp(4).szValue)
        gITDenv = ToArray(gvarExp(5).szValue)
        gOrder = ToArray(gvarExp(6).szValue)
        gJI = ToArray(gvarExp(7).szValue)
    End Sub

    Private Function ToArray(ByVal szValue As String) As Double()
        If Len(Trim(szValue)) = 0 Then Return Nothing
        Dim szEntries() As String = Split(szValue, ";")
        Dim dValues(UBound(szEntries)) As Double
        For i As Integer = 0 To UBound(szEntries)
            dValues(i) = Val(szEntries(i))
        Next i
        Return dValues
    End Function

    ''' <summary>
    ''' The settings file has been read.
    ''' </summary>
    Public Sub OnLoad()
        OnExpTypeChange(glExpType)
        OnSet()
    End Sub

    ''' <summary>
    ''' Fits the texts of the type-dependent variables to lType: in type 4 Pulse Period holds the
    ''' noise bandwidths, and only the jittered types 1 and 3 use the Jitter Interval.
    ''' </summary>
    Public Sub OnExpTypeChange(ByVal lType As Integer)
        If mszPPUnit Is Nothing Then
            mszPPDescription = gvarExp(1).szDescription
            mszPPUnit = gvarExp(1).szUnit
            mszJIDescription = gvarExp(7).szDescription
        End If
        If lType = 4 Then
            gvarExp(1).szDescription = "Sets the bandwidths of the noise."
            gvarExp(1).szUnit = "Hz"
        Else
            gvarExp(1).szDescription = mszPPDescription
            gvarExp(1).szUnit = mszPPUnit
        End If
        If (lType And &H1) = &H1 Then
            gvarExp(7).szDescription = Replace(mszJIDescription, NOT_USED, "")
        Else
            gvarExp(7).szDescription = mszJIDescription
        End If
    End Sub

    ''' <summary>
    ''' A value was edited in the dialog; this experiment needs nothing then.
    ''' </summary>
    Public Sub OnChange()
    End Sub
End Module
