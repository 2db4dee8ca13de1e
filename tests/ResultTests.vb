Option Strict Off

' The Results menu.
Public Class ResultTests
    ' Four items, ITD 100 and 200 on channel 0 and 1, with the given CORRECT values.
    Private Function Answered(ByVal lType As Integer, ByVal ParamArray szCorrect() As String) As String
        ' Two ITD values on SMALL's two channels give four items. The jitter interval is set so
        ' that the jittered types have a value to use.
        Dim szFile As String = Ui.Start(Ui.SmallAnd("ITDfs=100;200", "Jitter Interval=100", "[Settings]", "ExpType=" & lType))
        Ui.Click(Ui.Main.mnuCreateItemList)
        ' UBound of an empty ParamArray is -1, so Answered(lType) leaves every CORRECT cell empty.
        ' Only as many rows are filled as values are given.
        For i As Integer = 0 To UBound(szCorrect)
            ItemList.Item(i, "CORRECT") = szCorrect(i)
        Next i
        Return szFile
    End Function

    Private Function Columns(ByVal frm As frmResult) As String
        ' The header is joined into one string so that a whole view can be compared in a single
        ' assert.
        Return String.Join(";", Enumerable.Range(0, frm.ResultList.ColCount).Select(Function(i) frm.ResultList.ColName(i)))
    End Function

    Private Function Row(ByVal frm As frmResult, ByVal lRow As Integer) As String
        Return String.Join(";", Enumerable.Range(0, frm.ResultList.ColCount).Select(Function(i) frm.ResultList.Item(lRow, i)))
    End Function

    <Fact> Public Sub AverageResults_ShowTheViewOfEachTypeAndSave()
        Dim szViews() As String = {
            "Index;Trap Length;Pulse Period;ITD Fs;ITD Env;# of Items;# of Correct;% Correct",
            "Index;ITD Fs;# of Items;# of Correct;% Correct",
            "Index;ITD Fs;ITD Env;# of Items;Median;Mean",
            "Index;ITD Fs;ITD Env;# of Items;Median;Mean",
            "Index;ITD Fs;# of Items;# of Correct;% Correct"}
        ' Each of the five types shows its own columns. Types 2 and 3 show Median and Mean instead
        ' of correct counts.
        For lType As Integer = 0 To 4
            Answered(lType, "1", "0", "1", "1")
            Dim frm As frmResult = Ui.ShowResult(0)
            Assert.Equal(szViews(lType), Columns(frm))
            Assert.True(frm.Visible)
        Next lType
        Dim szFile As String = Answered(0, "1", "0", "1", "1")
        Dim frmSave As frmResult = Ui.ShowResult(0)
        ' Items 0 and 1 share ITD 100 and have CORRECT 1 and 0, so row 0 counts 2 items and 1
        ' correct, which is 50 percent.
        Assert.Equal("1;125;20000;100;100;2;1;50", Row(frmSave, 0))
        Ui.Click(frmSave.cmdSave)
        ' The saved file sits beside the settings file, with the extension dropped and
        ' "_correct.txt" added, so settings.ini becomes settings_correct.txt.
        Dim szSaved As String = Path.ChangeExtension(szFile, Nothing) & "_correct.txt"
        Assert.Equal("Results saved to " & szSaved, Ui.Messages.Single())
        ' The file holds the header and both rows, with tabs where the window's cells are joined
        ' by ';'.
        Assert.Equal({Columns(frmSave).Replace(";", vbTab), Row(frmSave, 0).Replace(";", vbTab), Row(frmSave, 1).Replace(";", vbTab)}, File.ReadAllLines(szSaved))
    End Sub

    <Fact> Public Sub ResponseDistribution_CountsLeftAndRight()
        Answered(0)
        For i As Integer = 0 To 3
            ' Responses 0, 0, 0 and 1 give three left and one right, which is 75 and 25 percent.
            ItemList.Item(i, "RESPONSE") = {"0", "0", "0", "1"}(i)
        Next i
        Ui.ShowResult(1)
        For i As Integer = 0 To 3
            ' With every response empty, the second call finds nothing to count. Both texts land
            ' in Messages in call order.
            ItemList.Item(i, "RESPONSE") = ""
        Next i
        Ui.ShowResult(1)
        Assert.Equal({"Left:" & vbTab & "3 items" & vbTab & "75%" & vbCrLf & "Right:" & vbTab & "1 items" & vbTab & "25%",
                      "Couldn't find any valid response."}, Ui.Messages)
    End Sub

    <Fact> Public Sub AverageResults_WithoutCorrectValues_SaySo()
        For Each lType As Integer In {0, 2}
            Answered(lType)
            ' Ui.Start closed every result window, so Nothing means this call opened none.
            Assert.Null(Ui.ShowResult(0))
            Assert.Equal("There is no item with a valid 'Correct' entry.", Ui.Messages.Single())
        Next lType
    End Sub

    <Fact> Public Sub AverageResults_GroupSumAndRound_LateralizationSignsByChannel()
        ' Discrimination: one group of three items, two correct; the item without CORRECT counts nowhere.
        Answered(0, "1", "1", "0")
        ' Item 2 joins the ITD 100 group. That group then has three items with CORRECT 1, 1 and 0,
        ' so 2 of 3 rounds to 66.67.
        ItemList.Item(2, "ITD FS") = "100"
        Dim frm As frmResult = Ui.ShowResult(0)
        Assert.Equal(1, frm.ResultList.ItemCount)
        Assert.Equal("1;125;20000;100;100;3;2;66.67", Row(frm, 0))
        ' A row with empty parameter cells groups under 0 for them, apart from the others.
        ItemList.ItemCount = 5
        ItemList.Item(4, "CORRECT") = "1"
        frm = Ui.ShowResult(0)
        Assert.Equal("2;0;0;0;0;1;1;100", Row(frm, 1))
        ' Lateralization: ITDs take the sign of the channel, Median of an even count
        Answered(2, "1", "2", "3", "4")
        ItemList.ItemCount = 8
        For i As Integer = 4 To 7
            For Each szCol As String In {"TRAP LENGTH", "PULSE PERIOD", "ITD FS", "ITD ENV", "CHANNEL"}
                ' Copying the parameters of rows 0 to 3 into rows 4 to 7 gives each group two
                ' items.
                ItemList.Item(i, szCol) = ItemList.Item(i - 4, szCol)
            Next szCol
            ' The pairs per group are 1 and 2, 2 and -1, 3 and 4, and 4 and 4. For two values the
            ' median equals the mean: 1.5, 0.5, 3.5 and 4.
            ItemList.Item(i, "CORRECT") = {"2", "-1", "4", "4"}(i - 4)
        Next i
        frm = Ui.ShowResult(0)
        Assert.Equal({"1;-100;-100;2;1.5;1.5", "2;100;100;2;0.5;0.5", "3;-200;-100;2;3.5;3.5", "4;200;100;2;4;4"}, Enumerable.Range(0, 4).Select(Function(i) Row(frm, i)))
    End Sub
End Class
