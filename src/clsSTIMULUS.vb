Option Strict Off
Option Explicit On

''' <summary>
''' Holds one pulse's values in public fields, with no code of its own.
''' </summary>
Public Class clsSTIMULUS
    Public lElectrode As Integer
    Public lRange As Integer
    Public lPhDur As Integer
    Public lPulsePeriod As Integer
    Public sAmp As Double
End Class
