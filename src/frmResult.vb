Option Strict Off
Option Explicit On

''' <summary>
''' A result view: the table of ResultList, which Save writes beside the settings file.
''' </summary>
Public Class frmResult
    Inherits Form

    Public ResultList As New clsItemList
    Public PostFix As String = ""
    Friend dgvResult As New DataGridView
    Friend WithEvents cmdSave As New Button

    Public Sub New()
        Size = New Size(800, 500)
        dgvResult.Dock = DockStyle.Fill
        dgvResult.ReadOnly = True
        dgvResult.AllowUserToAddRows = False
        dgvResult.AllowUserToDeleteRows = False
        dgvResult.RowHeadersVisible = False
        cmdSave.Text = "&Save"
        cmdSave.Dock = DockStyle.Bottom
        Controls.Add(dgvResult)
        Controls.Add(cmdSave)
    End Sub

    Public Sub Init()
        ResultList.Reset()
    End Sub

    Private Sub frmResult_Load(sender As Object, e As EventArgs) Handles Me.Load
        For i As Integer = 0 To ResultList.ColCount - 1
            dgvResult.Columns.Add("col" & i, ResultList.ColName(i))
        Next i
        For lRow As Integer = 0 To ResultList.ItemCount - 1
            Dim szCells(ResultList.ColCount - 1) As Object
            For i As Integer = 0 To ResultList.ColCount - 1
                szCells(i) = ResultList.Item(lRow, i)
            Next i
            dgvResult.Rows.Add(szCells)
        Next lRow
    End Sub

    Public Sub SetOptimalColWidth()
        dgvResult.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells)
    End Sub

    ' Tab-separated with a header line, to <settings file name>_<PostFix>.txt
    Private Sub cmdSave_Click(sender As Object, e As EventArgs) Handles cmdSave.Click
        Dim szFile As String = Path.Combine(Path.GetDirectoryName(gszSettingsFile), Path.GetFileNameWithoutExtension(gszSettingsFile) & "_" & PostFix & ".txt")
        Dim szLines As New List(Of String)
        For lRow As Integer = -1 To ResultList.ItemCount - 1
            Dim szCells(ResultList.ColCount - 1) As String
            For i As Integer = 0 To ResultList.ColCount - 1
                szCells(i) = IIf(lRow < 0, ResultList.ColName(i), ResultList.Item(Math.Max(lRow, 0), i))
            Next i
            szLines.Add(String.Join(vbTab, szCells))
        Next lRow
        Try
            File.WriteAllLines(szFile, szLines)
            MsgBox("Results saved to " & szFile, MsgBoxStyle.Information, Text)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, Text)
        End Try
    End Sub
End Class
