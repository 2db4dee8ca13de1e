Option Strict Off
Option Explicit On

''' <summary>
''' A result view: the table of ResultList, which Save writes beside the settings file.
''' </summary>
Public Class frmResult
    Inherits Form

    ''' <summary>
    ''' Load reads this list once, so the caller fills it before showing the form; later changes do
    ''' not reach the grid.
    ''' </summary>
    Public ResultList As New clsItemList
    ''' <summary>
    ''' The postfix names the save file, for example "exp_&lt;PostFix&gt;.txt" for settings file
    ''' exp.ini.
    ''' </summary>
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
        ' Init empties the list so that the form can be filled again for another result.
        ResultList.Reset()
    End Sub

    ' Row lRow's cells of ResultList; -1 gives the column names.
    Private Function Cells(ByVal lRow As Integer) As String()
        ' With no columns this returns an empty array; a row of -1 reads the column names, so the
        ' header and the data share one path.
        Return Enumerable.Range(0, ResultList.ColCount).Select(Function(i) If(lRow < 0, ResultList.ColName(i), ResultList.Item(lRow, i))).ToArray()
    End Function

    Private Sub frmResult_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim szNames() As String = Cells(-1)
        For i As Integer = 0 To UBound(szNames)
            ' The grid takes its columns from ResultList's names, so the two always match in count
            ' and order.
            dgvResult.Columns.Add("col" & i, szNames(i))
        Next i
        For lRow As Integer = 0 To ResultList.ItemCount - 1
            dgvResult.Rows.Add(Cells(lRow))
        Next lRow
    End Sub

    Public Sub SetOptimalColWidth()
        dgvResult.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells)
    End Sub

    ' Tab-separated with a header line, to <settings file name>_<PostFix>.txt
    Private Sub cmdSave_Click(sender As Object, e As EventArgs) Handles cmdSave.Click
        ' For example, the settings file /data/exp.ini with PostFix "avg" gives /data/exp_avg.txt
        ' in the same folder.
        Dim szFile As String = Path.Combine(Path.GetDirectoryName(gszSettingsFile), Path.GetFileNameWithoutExtension(gszSettingsFile) & "_" & PostFix & ".txt")
        Dim szLines As New List(Of String)
        ' Starting at -1 makes the first line the column names.
        For lRow As Integer = -1 To ResultList.ItemCount - 1
            szLines.Add(String.Join(vbTab, Cells(lRow)))
        Next lRow
        Try
            File.WriteAllLines(szFile, szLines)
            MsgBox("Results saved to " & szFile, MsgBoxStyle.Information, Text)
        Catch ex As Exception
            ' A failed write is reported to the user and not thrown, and the form stays open.
            MsgBox(ex.Message, MsgBoxStyle.Critical, Text)
        End Try
    End Sub
End Class
