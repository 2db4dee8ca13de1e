Option Strict Off
Option Explicit On

''' <summary>
''' A table of string cells in named columns, one row per item, each item with a status.
''' </summary>
Public Class clsItemList
    Public Enum ItemListFlags
        ifIndex = 1
        ifString = 2
        ifNumeric = 4
        ifIntegerOnly = 8
    End Enum

    Public Enum Status
        Fresh
        Processing
        FinishedOK
        FinishedError
    End Enum

    Private Structure Column
        Dim szName As String
        Dim lFlags As ItemListFlags
        Dim szUnit As String
        Dim dMin As Double
        Dim dMax As Double
    End Structure

    Private mCols As New List(Of Column)
    Private mRows As New List(Of List(Of String))
    Private mStatus As New List(Of Status)
    Private mlIndex As Integer

    Public Sub Reset()
        mCols.Clear()
        Clear()
    End Sub

    Public Sub Clear()
        mRows.Clear()
        mStatus.Clear()
        mlIndex = 0
    End Sub

    Public Sub AddCol(ByVal szName As String, ByVal lFlags As ItemListFlags, Optional ByVal szUnit As String = "", Optional ByVal dMin As Double = 0, Optional ByVal dMax As Double = 0)
        Dim col As Column
        col.szName = szName
        col.lFlags = lFlags
        col.szUnit = szUnit
        col.dMin = dMin
        col.dMax = dMax
        mCols.Add(col)
    End Sub

    Public ReadOnly Property ColCount As Integer
        Get
            Return mCols.Count
        End Get
    End Property

    Public ReadOnly Property ColName(ByVal lCol As Integer) As String
        Get
            Return mCols(lCol).szName
        End Get
    End Property

    ' varCol is a column name, matched without regard to case, or a 0-based index; -1 if none.
    Private Function ColIndex(ByVal varCol As Object) As Integer
        If Not TypeOf varCol Is String Then Return CInt(varCol)
        Return mCols.FindIndex(Function(c) String.Equals(c.szName, varCol, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Reading a missing column gives ""; writing one adds it as a string column.
    ''' </summary>
    Public Property Item(ByVal lRow As Integer, ByVal varCol As Object) As String
        Get
            Dim lCol As Integer = ColIndex(varCol)
            If lCol < 0 Or lCol >= mRows(lRow).Count Then Return ""
            Return mRows(lRow)(lCol)
        End Get
        Set(ByVal value As String)
            Dim lCol As Integer = ColIndex(varCol)
            If lCol < 0 Then
                AddCol(varCol, ItemListFlags.ifString)
                lCol = mCols.Count - 1
            End If
            Do While mRows(lRow).Count <= lCol
                mRows(lRow).Add("")
            Loop
            mRows(lRow)(lCol) = value
        End Set
    End Property

    ''' <summary>
    ''' Growing adds empty Fresh items, shrinking drops the last ones.
    ''' </summary>
    Public Property ItemCount As Integer
        Get
            Return mRows.Count
        End Get
        Set(ByVal value As Integer)
            Do While mRows.Count < value
                mRows.Add(New List(Of String))
                mStatus.Add(Status.Fresh)
            Loop
            If mRows.Count > value Then
                mRows.RemoveRange(value, mRows.Count - value)
                mStatus.RemoveRange(value, mStatus.Count - value)
            End If
        End Set
    End Property

    Public Property ItemIndex As Integer
        Get
            Return mlIndex
        End Get
        Set(ByVal value As Integer)
            mlIndex = value
        End Set
    End Property

    Public Property ItemStatus(ByVal lIndex As Integer) As Status
        Get
            Return mStatus(lIndex)
        End Get
        Set(ByVal value As Status)
            mStatus(lIndex) = value
        End Set
    End Property

    ''' <summary>
    ''' Moves to the next item; True when there is none.
    ''' </summary>
    Public Function NextItem() As Boolean
        If mlIndex + 1 >= mRows.Count Then Return True
        mlIndex += 1
        Return False
    End Function

    ''' <summary>
    ''' Appends the rows lTimes - 1 more times and numbers the index column 1..n again.
    ''' </summary>
    Public Sub Repeat(ByVal lTimes As Integer)
        Dim lCount As Integer = mRows.Count
        For lRep As Integer = 2 To lTimes
            For lRow As Integer = 0 To lCount - 1
                mRows.Add(New List(Of String)(mRows(lRow)))
                mStatus.Add(Status.Fresh)
            Next lRow
        Next lRep
        Dim lCol As Integer = mCols.FindIndex(Function(c) (c.lFlags And ItemListFlags.ifIndex) <> 0)
        If lCol < 0 Then Exit Sub
        For lRow As Integer = 0 To mRows.Count - 1
            Item(lRow, lCol) = TStr(lRow + 1)
        Next lRow
    End Sub
End Class
