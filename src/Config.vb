Option Strict Off
Option Explicit On

Module Config
    ' The experiment's settings, filled by EventsSettings.OnSet. An empty variable is Nothing.
    Public gsTrapInterval As Double
    Public glRampOnDuration As Integer
    Public glRampOffDuration As Integer
    Public glTrapNumber As Integer
    Public gl1stIntervalPresentations As Integer
    Public gTrapLength() As Double
    Public gPP() As Double
    Public gAmpL() As Double
    Public gAmpR() As Double
    Public gITDfs() As Double
    Public gITDenv() As Double
    Public gOrder() As Double
    Public gJI() As Double
End Module
