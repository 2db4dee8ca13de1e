Option Strict Off
Option Explicit On

Module FWintern
    ''' <summary>
    ''' One table shared by the whole program, created with the module.
    ''' </summary>
    Public ItemList As New clsItemList
    ''' <summary>
    ''' Set from the ShowStimulus key by INISettings.ReadSetting and written back by
    ''' INISettings.Save as 1 or 0.
    ''' </summary>
    Public gblnShowStimulus As Boolean
    ' Set by the main window's Cancel and by Escape on the subject's screen.
    Public gblnCancel As Boolean

    ' Experiment types, filled by Events.OnLoad.
    Public gszExpTypeNames(4) As String
    ''' <summary>
    ''' Each array has five entries (indexes 0 to 4), one per experiment type, in the order of
    ''' gszExpTypeNames.
    ''' </summary>
    Public glExpAFC(4) As Integer
    Public glExpIFC(4) As Integer
    Public glExpMode(4) As Integer
    Public gszExpResponseNames(4) As String
    Public gszExpRequestText(4) As String

    ''' <summary>
    ''' Each member is a single bit, so they combine with Or in the Flags fields and are tested with
    ''' And.
    ''' </summary>
    Public Enum VariableFlags
        vfNumeric = &H1
        vfNonZero = &H2
        vfMin = &H200
        vfMax = &H400
    End Enum

    ''' <summary>
    ''' INISettings.Load stores the file's text in varValue, so it can hold a string where the
    ''' default held another type; OnSet reads it through Val and Save through TStr.
    ''' </summary>
    Public Structure ExpConstant
        Dim szName As String
        Dim szDescription As String
        Dim szUnit As String
        Dim Flags As Integer
        Dim dMax As Double
        Dim dMin As Double
        Dim varDefault As Object
        Dim varValue As Object
    End Structure

    Public Structure ExpVariable
        Dim szName As String
        Dim szDescription As String
        Dim szUnit As String
        Dim Flags As Integer
        Dim dMax As Double
        Dim dMin As Double
        Dim szDefault As String
        Dim szValue As String
    End Structure

    ''' <summary>
    ''' Both may be Nothing; GetUbound then gives -1, so the loops in Load and Save do nothing.
    ''' </summary>
    Public gconstExp() As ExpConstant
    Public gvarExp() As ExpVariable
End Module
