Option Strict Off
Option Explicit On

''' <summary>
''' Der Bildschirm der Versuchsperson: Aufforderung, Intervall-Anzeigen und Antworttasten.
''' Responses: 0.. the answers, 256 Start, 257 Weiter (next), 258 Escape.
''' </summary>
Public Class frmExp
    Inherits Form

    ''' <summary>
    ''' Init passes the flags on to ShowStimScreen, which does not read them.
    ''' </summary>
    Public Enum EXPFLAGS
        efNone = 0
    End Enum

    ''' <summary>
    ''' Response buttons sit in 12 equal slots across the width.
    ''' </summary>
    Private Const SLOTS As Integer = 12

    Friend lblRequest As New Label
    Friend lblFeedback As New Label
    Friend WithEvents cmdStart As New Button
    Friend WithEvents cmdNext As New Button
    Friend prgProgress As New ProgressBar
    ''' <summary>
    ''' Empty arrays rather than Nothing, so the UBound loops in LayoutScreen and ShowOnly run zero
    ''' times before Init.
    ''' </summary>
    Friend lblVisu() As Label = {}
    Friend cmdResponse() As Button = {}

    ''' <summary>
    ''' Runs parallel to cmdResponse; -1 marks a button that is not placed.
    ''' </summary>
    Private mlPos() As Integer = {}
    ''' <summary>
    ''' The key code at index i gives response i.
    ''' </summary>
    Private mlKeys() As Integer = {}
    Private mlKeyStart As Integer
    Private mlKeyNext As Integer
    Private mblnEnabled As Boolean
    Private mblnAnswers As Boolean
    ''' <summary>
    ''' -1 means no response is waiting; a taken response stays until GetResponse fetches it.
    ''' </summary>
    Private mlResponse As Integer = -1
    ''' <summary>
    ''' Remembers whether the indicators show, so SetResponseButtons keeps the buttons in step with
    ''' the current screen.
    ''' </summary>
    Private mblnVisu As Boolean

    Public Sub New()
        Text = "Experiment"
        FormBorderStyle = FormBorderStyle.None
        BackColor = Color.White
        ' The form's KeyDown then sees keys even while a button has focus.
        KeyPreview = True
        lblRequest.Font = New Font(FontFamily.GenericSansSerif, 20)
        lblRequest.TextAlign = ContentAlignment.MiddleCenter
        lblFeedback.Font = New Font(FontFamily.GenericSansSerif, 28, FontStyle.Bold)
        lblFeedback.TextAlign = ContentAlignment.MiddleCenter
        cmdStart.Text = "Start"
        cmdNext.Text = "Weiter"
        For Each c As Control In New Control() {cmdStart, cmdNext}
            c.Font = New Font(FontFamily.GenericSansSerif, 16)
            c.TabStop = False
            c.BackColor = SystemColors.Control
        Next c
        Controls.AddRange(New Control() {lblRequest, lblFeedback, cmdStart, cmdNext, prgProgress})
        ' The form starts with everything hidden and not topmost.
        ShowBlankScreen(False)
    End Sub

    ''' <summary>
    ''' lAFC response buttons (hidden until placed) and lIFC interval indicators: "" or the error.
    ''' </summary>
    Public Function Init(ByVal lMode As Integer, ByVal lAFC As Integer, ByVal lIFC As Integer, ByVal lFlags As EXPFLAGS) As String
        If lAFC < 1 Then Return "Experiment screen: at least one response needed (AFC = " & TStr(lAFC) & ")"
        If lIFC < 1 Then Return "Experiment screen: at least one interval needed (IFC = " & TStr(lIFC) & ")"
        ' The old controls are removed so Init can be called again with other counts.
        For Each c As Control In lblVisu
            Controls.Remove(c)
        Next c
        For Each c As Control In cmdResponse
            Controls.Remove(c)
        Next c
        ' mlKeys(-1) leaves an empty key table, so SetResponseKeys must be called after Init.
        ReDim lblVisu(lIFC - 1), cmdResponse(lAFC - 1), mlPos(lAFC - 1), mlKeys(-1)
        For i As Integer = 0 To lIFC - 1
            lblVisu(i) = New Label With {.Text = TStr(i + 1), .TextAlign = ContentAlignment.MiddleCenter, .BorderStyle = BorderStyle.FixedSingle, .Font = New Font(FontFamily.GenericSansSerif, 28, FontStyle.Bold)}
        Next i
        For i As Integer = 0 To lAFC - 1
            ' A fresh variable each pass, so each handler captures its own response number and not
            ' the shared loop counter.
            Dim lResponse As Integer = i
            cmdResponse(i) = New Button With {.TabStop = False, .BackColor = SystemColors.Control, .Font = New Font(FontFamily.GenericSansSerif, 16)}
            ' Clicks count as answers, so they are taken only after EnableResponse(True).
            AddHandler cmdResponse(i).Click, Sub() TakeResponse(lResponse, True)
            ' Hidden until SetResponseButtons gives a slot.
            mlPos(i) = -1
        Next i
        Controls.AddRange(lblVisu)
        Controls.AddRange(cmdResponse)
        ' 256 matches no indicator index, so none is lit.
        ShowStimScreen(256, lFlags)
        Return ""
    End Function

    Public Sub SetResponseNames(ByVal szNames() As String)
        ' Math.Min ignores extra names or extra buttons; an empty array gives no pass.
        For i As Integer = 0 To Math.Min(UBound(szNames), UBound(cmdResponse))
            cmdResponse(i).Text = szNames(i)
        Next i
    End Sub

    ' Response i's button goes to slot lPos(i) of a row of 12; -1: no button (keys only).
    Public Sub SetResponseButtons(ByVal lPos() As Integer)
        ' Buttons beyond lPos keep -1 and stay hidden.
        For i As Integer = 0 To Math.Min(UBound(lPos), UBound(mlPos))
            mlPos(i) = lPos(i)
        Next i
        ShowResponseButtons()
        LayoutScreen()
    End Sub

    Public Sub SetResponseKeys(ByVal lKeys() As Integer, ByVal lKeyStart As Integer, ByVal lKeyNext As Integer)
        mlKeys = lKeys
        mlKeyStart = lKeyStart
        mlKeyNext = lKeyNext
    End Sub

    Public Sub SetVisuCaption(ByVal szCaptions() As String)
        For i As Integer = 0 To Math.Min(UBound(szCaptions), UBound(lblVisu))
            lblVisu(i).Text = szCaptions(i)
        Next i
    End Sub

    Public Sub SetRequestText(ByVal sz As String)
        lblRequest.Text = sz
    End Sub

    Public Sub SetSize(ByVal lLeft As Integer, ByVal lWidth As Integer, ByVal lTop As Integer, ByVal lHeight As Integer)
        SetBounds(lLeft, lTop, lWidth, lHeight)
        LayoutScreen()
    End Sub

    Public Sub SetProgress(ByVal lPercent As Integer)
        ' The ProgressBar accepts only 0 to 100 by default, so 120 becomes 100 and -5 becomes 0.
        prgProgress.Value = Math.Max(0, Math.Min(100, lPercent))
    End Sub

    Private Sub LayoutScreen()
        Dim w As Integer = ClientSize.Width, h As Integer = ClientSize.Height
        lblRequest.SetBounds(20, 20, w - 40, h \ 4)
        lblFeedback.SetBounds(20, h \ 4 + 40, w - 40, h \ 5)
        cmdStart.SetBounds(w \ 2 - 90, h \ 2, 180, 60)
        cmdNext.SetBounds(w \ 2 - 90, h \ 2 + 80, 180, 60)
        prgProgress.SetBounds(20, h - 30, w - 40, 16)
        For i As Integer = 0 To UBound(lblVisu)
            ' Left edge is w/2 + (2i - n) * 70 + 10: with w 1000 and two indicators they span
            ' 370-490 and 510-630, centred on 500.
            lblVisu(i).SetBounds(w \ 2 + (i * 2 - lblVisu.Length) * 70 + 10, h \ 2 - 10, 120, 120)
        Next i
        ' With w 1000 a slot is 960 \ 12 = 80, so slot 3 gives a button at left 260, 70 wide.
        Dim lSlot As Integer = (w - 40) \ SLOTS
        For i As Integer = 0 To UBound(cmdResponse)
            ' Unplaced buttons are not moved.
            If mlPos(i) >= 0 Then cmdResponse(i).SetBounds(20 + mlPos(i) * lSlot, h - 130, lSlot - 10, 80)
        Next i
    End Sub

    Private Sub frmExp_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        LayoutScreen()
    End Sub

    Private Sub ShowOnly(ByVal blnVisu As Boolean, ByVal ParamArray cShown() As Control)
        mblnVisu = blnVisu
        For Each c As Control In New Control() {lblRequest, lblFeedback, cmdStart, cmdNext}
            ' Only the controls passed are shown; the indicators follow blnVisu.
            c.Visible = cShown.Contains(c)
        Next c
        For Each c As Label In lblVisu
            c.Visible = blnVisu
        Next c
        ShowResponseButtons()
    End Sub

    ' The placed response buttons show with the indicators.
    Private Sub ShowResponseButtons()
        For i As Integer = 0 To UBound(cmdResponse)
            ' A button shows only on the stimulus screen and only if placed.
            cmdResponse(i).Visible = mblnVisu And mlPos(i) >= 0
        Next i
    End Sub

    Public Sub ShowBlankScreen(ByVal blnOnTop As Boolean)
        ShowOnly(False)
        ' TopMost changes only here; the other screens keep it.
        TopMost = blnOnTop
    End Sub

    Public Sub ShowStartScreen()
        ShowOnly(False, lblRequest, cmdStart)
    End Sub

    ' lInterval's indicator is lit; 256: none.
    Public Sub ShowStimScreen(ByVal lInterval As Integer, ByVal lFlags As EXPFLAGS)
        ShowOnly(True, lblRequest)
        For i As Integer = 0 To UBound(lblVisu)
            ' The lit interval is yellow, the rest light gray.
            lblVisu(i).BackColor = IIf(i = lInterval, Color.Yellow, Color.LightGray)
        Next i
        ' Repaints at once instead of waiting for the message loop, so the change shows before the
        ' caller goes on.
        Refresh()
    End Sub

    Public Sub ShowNextScreen(ByVal szText As String, ByVal color As Color)
        lblFeedback.Text = szText
        lblFeedback.ForeColor = color
        ShowOnly(False, lblFeedback, cmdNext)
    End Sub

    ' From now responses are taken: with True the answers too, with False only start, next and Escape.
    Public Sub EnableResponse(ByVal blnAnswers As Boolean)
        ' A response left from before is dropped.
        mlResponse = -1
        mblnEnabled = True
        mblnAnswers = blnAnswers
    End Sub

    Public Sub DisableResponse()
        ' mlResponse is kept, so a response taken before disabling can still be fetched.
        mblnEnabled = False
        mblnAnswers = False
    End Sub

    ' Hands over the response taken since the last call, if any.
    Public Sub GetResponse(ByRef lResponse As Integer)
        ' With nothing waiting, lResponse keeps the caller's value, so the caller must preset it.
        If mlResponse < 0 Then Exit Sub
        lResponse = mlResponse
        mlResponse = -1
    End Sub

    Private Sub TakeResponse(ByVal lResponse As Integer, ByVal blnAnswer As Boolean)
        ' Answers need EnableResponse(True); start, next and Escape need only enabling. A newer
        ' response overwrites one not yet fetched.
        If mblnEnabled And (mblnAnswers Or Not blnAnswer) Then mlResponse = lResponse
    End Sub

    Private Sub cmdStart_Click(sender As Object, e As EventArgs) Handles cmdStart.Click
        TakeResponse(256, False)
    End Sub

    Private Sub cmdNext_Click(sender As Object, e As EventArgs) Handles cmdNext.Click
        TakeResponse(257, False)
    End Sub

    Private Sub frmExp_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Keys are swallowed unless the Else below hands them back.
        e.SuppressKeyPress = True
        If e.KeyCode = Keys.Escape Then
            ' Cancel is set even while responses are disabled, ending WaitHP's waits.
            gblnCancel = True
            TakeResponse(258, False)
        ElseIf e.KeyCode = mlKeyStart And cmdStart.Visible Then
            TakeResponse(256, False)
        ElseIf e.KeyCode = mlKeyNext And cmdNext.Visible Then
            TakeResponse(257, False)
        ElseIf Array.IndexOf(mlKeys, CInt(e.KeyCode)) >= 0 Then
            TakeResponse(Array.IndexOf(mlKeys, CInt(e.KeyCode)), True)
        Else
            e.SuppressKeyPress = False
        End If
    End Sub
End Class
