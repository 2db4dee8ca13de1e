Option Strict Off
Option Explicit On

''' <summary>
''' The experiment's settings: its type, and a row per constant then per variable.
''' </summary>
Public Class frmSettings
    Inherits Form

    Friend WithEvents cmbExpType As New ComboBox
    Friend WithEvents dgvSettings As New DataGridView
    Friend lblDescription As New Label
    Friend WithEvents cmdOK As New Button
    Friend WithEvents cmdCancel As New Button

    ''' <summary>
    ''' Each callback can be Nothing and is checked before every call.
    ''' </summary>
    Private mOnSet As Action
    Private mOnLoad As Action
    Private mOnChange As Action
    Private mOnExpType As Action(Of Integer)
    ''' <summary>
    ''' This flag is True while VisibleChanged fills the controls, so the change events raised by
    ''' filling do not call the callbacks.
    ''' </summary>
    Private mblnFilling As Boolean

    Public Sub New()
        Text = "Settings"
        Size = New Size(720, 520)
        StartPosition = FormStartPosition.CenterParent
        cmbExpType.DropDownStyle = ComboBoxStyle.DropDownList
        cmbExpType.SetBounds(10, 10, 300, 24)
        dgvSettings.SetBounds(10, 44, 685, 320)
        dgvSettings.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        dgvSettings.AllowUserToAddRows = False
        dgvSettings.AllowUserToDeleteRows = False
        dgvSettings.RowHeadersVisible = False
        dgvSettings.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvSettings.Columns.Add("Name", "Name")
        dgvSettings.Columns.Add("Value", "Value")
        dgvSettings.Columns.Add("Unit", "Unit")
        dgvSettings.Columns(0).ReadOnly = True
        dgvSettings.Columns(2).ReadOnly = True
        dgvSettings.Columns(0).Width = 180
        dgvSettings.Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        lblDescription.SetBounds(10, 372, 685, 60)
        lblDescription.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        cmdOK.Text = "OK"
        cmdOK.SetBounds(530, 440, 80, 28)
        cmdCancel.Text = "Cancel"
        cmdCancel.SetBounds(615, 440, 80, 28)
        cmdOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmdCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.AddRange(New Control() {cmbExpType, dgvSettings, lblDescription, cmdOK, cmdCancel})
        AcceptButton = cmdOK
        CancelButton = cmdCancel
    End Sub

    Public Sub SetOnSetCallback(ByVal callback As Action)
        mOnSet = callback
    End Sub

    Public Sub SetOnLoadCallback(ByVal callback As Action)
        mOnLoad = callback
    End Sub

    Public Sub SetOnChangeCallback(ByVal callback As Action)
        mOnChange = callback
    End Sub

    Public Sub SetOnExpTypeCallback(ByVal callback As Action(Of Integer))
        mOnExpType = callback
    End Sub

    ''' <summary>
    ''' Reads the settings file, then calls the OnLoad callback: "" or the error of reading.
    ''' </summary>
    Public Function LoadSettings(ByVal szFile As String) As String
        ' The OnLoad callback runs whether or not the file was read; when it was not, the values
        ' already in the globals remain.
        Dim szError As String = INISettings.Load(szFile)
        If mOnLoad IsNot Nothing Then mOnLoad()
        Return szError
    End Function

    ' Showing: the type and the current values.
    Private Sub frmSettings_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.VisibleChanged
        ' VisibleChanged is also raised on hide, and hiding must not refill the controls.
        If Not Visible Then Exit Sub
        mblnFilling = True
        cmbExpType.Items.Clear()
        cmbExpType.Items.AddRange(gszExpTypeNames)
        ' Because this is set while mblnFilling is True, the SelectedIndexChanged it raises is
        ' ignored.
        cmbExpType.SelectedIndex = glExpType
        dgvSettings.Rows.Clear()
        ' Constants fill rows 0 to GetUbound(gconstExp), and the variables follow. With a constant
        ' upper bound of 2, gvarExp(0) is in row 3; ShowDescription and cmdOK_Click rely on this
        ' layout.
        For i As Integer = 0 To GetUbound(gconstExp)
            dgvSettings.Rows.Add(gconstExp(i).szName, TStr(gconstExp(i).varValue), gconstExp(i).szUnit)
        Next i
        For i As Integer = 0 To GetUbound(gvarExp)
            dgvSettings.Rows.Add(gvarExp(i).szName, gvarExp(i).szValue, gvarExp(i).szUnit)
        Next i
        mblnFilling = False
        ShowDescription()
    End Sub

    Private Sub cmbExpType_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbExpType.SelectedIndexChanged
        If mblnFilling Then Exit Sub
        ' The callback gets the new, unsaved type. It can change the variables' units, so the unit
        ' column is refreshed, while the values typed in the grid stay.
        If mOnExpType IsNot Nothing Then mOnExpType(cmbExpType.SelectedIndex)
        For i As Integer = 0 To GetUbound(gvarExp)
            dgvSettings.Rows(GetUbound(gconstExp) + 1 + i).Cells(2).Value = gvarExp(i).szUnit
        Next i
        ShowDescription()
    End Sub

    Private Sub dgvSettings_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles dgvSettings.CellValueChanged
        If Not mblnFilling And mOnChange IsNot Nothing Then mOnChange()
    End Sub

    Private Sub dgvSettings_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles dgvSettings.SelectionChanged
        ShowDescription()
    End Sub

    Private Sub ShowDescription()
        ' ShowDescription is skipped while the grid is being filled, since the rows are not yet
        ' complete.
        If mblnFilling Or dgvSettings.CurrentRow Is Nothing Then Exit Sub
        Dim lRow As Integer = dgvSettings.CurrentRow.Index
        ' The row is mapped back to its array. With a constant upper bound of 2, row 1 shows
        ' gconstExp(1) and row 4 shows gvarExp(1).
        If lRow <= GetUbound(gconstExp) Then
            lblDescription.Text = gconstExp(lRow).szDescription
        Else
            lblDescription.Text = gvarExp(lRow - GetUbound(gconstExp) - 1).szDescription
        End If
    End Sub

    ''' <summary>
    ''' Checks a value against its flags: "" or the broken rule.
    ''' </summary>
    Private Function CheckValue(ByVal szValue As String, ByVal lFlags As Integer, ByVal dMin As Double, ByVal dMax As Double) As String
        ' An empty value is checked only for vfNonZero. Otherwise each entry is checked in turn
        ' for being numeric, then against the minimum, then against the maximum, and the first
        ' broken rule is returned. For example, "3;12" with vfMax and a maximum of 10 fails on
        ' '12'. A trailing ";" gives an empty entry, which fails the numeric check.
        If Len(szValue) = 0 Then Return IIf(lFlags And VariableFlags.vfNonZero, "must not be empty", "")
        For Each szEntry As String In Split(szValue, ";")
            If (lFlags And VariableFlags.vfNumeric) And Not IsNumeric(szEntry) Then Return "must hold numbers only ('" & szEntry & "')"
            If (lFlags And VariableFlags.vfMin) And Val(szEntry) < dMin Then Return "must be at least " & TStr(dMin) & " ('" & szEntry & "')"
            If (lFlags And VariableFlags.vfMax) And Val(szEntry) > dMax Then Return "must not exceed " & TStr(dMax) & " ('" & szEntry & "')"
        Next szEntry
        Return ""
    End Function

    Private Function CellText(ByVal lRow As Integer) As String
        ' Appending "" turns a cell with no value into an empty string before Trim.
        Return Trim(dgvSettings.Rows(lRow).Cells(1).Value & "")
    End Function

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        ' EndEdit commits the cell still being edited, so its text is checked and stored too.
        dgvSettings.EndEdit()
        Dim lVar As Integer = GetUbound(gconstExp) + 1
        Dim szError As String = ""
        ' Every row is checked before anything is stored, and each broken rule adds a line "name:
        ' rule". One box lists them all, and the dialog stays open with the globals unchanged.
        For i As Integer = 0 To GetUbound(gconstExp)
            Dim szRule As String = CheckValue(CellText(i), gconstExp(i).Flags, gconstExp(i).dMin, gconstExp(i).dMax)
            If Len(szRule) Then szError &= gconstExp(i).szName & ": " & szRule & vbCrLf
        Next i
        For i As Integer = 0 To GetUbound(gvarExp)
            Dim szRule As String = CheckValue(CellText(lVar + i), gvarExp(i).Flags, gvarExp(i).dMin, gvarExp(i).dMax)
            If Len(szRule) Then szError &= gvarExp(i).szName & ": " & szRule & vbCrLf
        Next i
        If Len(szError) Then
            MsgBox(szError, MsgBoxStyle.Critical, "Settings")
            Exit Sub
        End If
        ' The values are written only after all of them pass; the constants take the trimmed text
        ' as their value.
        For i As Integer = 0 To GetUbound(gconstExp)
            gconstExp(i).varValue = CellText(i)
        Next i
        For i As Integer = 0 To GetUbound(gvarExp)
            gvarExp(i).szValue = CellText(lVar + i)
        Next i
        glExpType = cmbExpType.SelectedIndex
        ' A save error is shown, but the set callback still runs and the dialog still closes with
        ' OK.
        szError = INISettings.Save()
        If Len(szError) Then MsgBox(szError, MsgBoxStyle.Critical, "Settings")
        If mOnSet IsNot Nothing Then mOnSet()
        DialogResult = DialogResult.OK
    End Sub

    ' Nothing is stored; the type-dependent texts go back to the stored type.
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        ' The combo box may already have passed an unsaved type to the callback, so the callback
        ' is called again with the stored one.
        If mOnExpType IsNot Nothing Then mOnExpType(glExpType)
        DialogResult = DialogResult.Cancel
    End Sub
End Class
