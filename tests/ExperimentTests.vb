Option Strict Off

' Experiment > Show Experiment Screen and Start Experiment, with the subject's screen.
Public Class ExperimentTests
    ' Starts the experiment at lRow; the steps play the subject.
    Private Sub RunExperiment(ByVal lRow As Integer, ByVal ParamArray steps() As Func(Of Boolean))
        Ui.Click(Ui.Main.mnuCreateItemList, Ui.Main.mnuConnect)
        Ui.Run(Sub()
                   ' Making a cell in row lRow current makes SelectedRow return lRow, so the Start
                   ' job sets ItemList.ItemIndex to it.
                   Ui.Main.dgvItemList.CurrentCell = Ui.Main.dgvItemList.Rows(lRow).Cells(0)
                   Ui.Script(Function() Ui.Exp.cmdStart.Visible)
                   Ui.Script(steps)
                   ' PerformClick only raises Click, which posts the job through BeginInvoke; the
                   ' job runs after this lambda returns.
                   Ui.Main.mnuStartExperiment.PerformClick()
               End Sub)
    End Sub

    ' Answers until the feedback shows, and keeps it (the last item's feedback stays on the screen).
    Private Function Answer(ByVal give As Action, ByVal szFeedback As List(Of String)) As Func(Of Boolean)
        ' While no feedback is visible, the step gives its answer and returns False; once feedback
        ' shows, it records the text and returns True.
        Return Function()
                   If Not Ui.Exp.lblFeedback.Visible Then
                       give()
                       Return False
                   End If
                   szFeedback.Add(Ui.Exp.lblFeedback.Text)
                   Return True
               End Function
    End Function

    <Fact> Public Sub ExpScreen_ShowsTheRequestAndResponsesOfTheType()
        Ui.Start()
        Ui.Click(Ui.Main.mnuExpShow)
        Assert.True(Ui.Exp.Visible)
        Assert.Equal("War der zweite Ton links oder rechts vom ersten Ton?", Ui.Exp.lblRequest.Text)
        Assert.Equal({"Links", "Rechts"}, Ui.Exp.cmdResponse.Where(Function(c) c.Visible).Select(Function(c) c.Text))
        Assert.Equal({"1", "2"}, Ui.Exp.lblVisu.Select(Function(c) c.Text))
        ' ShowExpScreen reads glExpType on each call, so setting it directly and showing the
        ' screen again switches to type 2's texts and twelve responses.
        glExpType = 2
        Ui.Click(Ui.Main.mnuExpShow)
        Assert.StartsWith("Drücken eine der Tasten -5 bis +5,", Ui.Exp.lblRequest.Text)
        Assert.Equal("!", Ui.Exp.lblVisu.Single().Text)
        Assert.Equal(12, Ui.Exp.cmdResponse.Length)
    End Sub

    <Fact> Public Sub StartExperiment_PlaysEachItemAndRecordsTheAnswer()
        ' Channel 0 and 1 with order 1: the expected answers are 1 and 0.
        Ui.Start(Ui.SmallAnd("Order=1"))
        Dim szFeedback As New List(Of String)
        RunExperiment(0,
                      Ui.Act(Sub() Ui.Exp.cmdStart.PerformClick()),
                      Answer(Sub() Ui.Exp.cmdResponse(1).PerformClick(), szFeedback),
                      Ui.Act(Sub() Ui.Press(Keys.Add)),
                      Answer(Sub() Ui.Press(Keys.NumPad6), szFeedback))
        ' The feedback left on the screen after the run is read here.
        szFeedback.Add(Ui.Exp.lblFeedback.Text)
        Assert.Equal({"Richtig", "Nicht Richtig"}, szFeedback)
        ' Both answers record 1. Against the expected 1 and 0, the first item is correct and the
        ' second is not.
        Assert.Equal({"1", "1"}, {ItemList.Item(0, "RESPONSE"), ItemList.Item(1, "RESPONSE")})
        Assert.Equal({"1", "0"}, {ItemList.Item(0, "CORRECT"), ItemList.Item(1, "CORRECT")})
        Assert.Equal(clsItemList.Status.FinishedOK, ItemList.ItemStatus(1))
        Assert.Equal(4, Ui.Played().Length)
        Assert.Equal("Experiment finished.", Ui.Main.lblStatus.Text)
    End Sub

    <Fact> Public Sub StartExperiment_EscapeOrCancel_EndsTheRunAsCanceled()
        Ui.Start(Ui.SMALL)
        ' Escape is pressed before Start, so the run is canceled with nothing played.
        RunExperiment(0, Ui.Act(Sub() Ui.Press(Keys.Escape)))
        Assert.Equal("Experiment Canceled", Ui.Main.lblStatus.Text)
        Assert.Empty(Ui.Played())
        ' The second run is canceled through the menu after two plays. Item 0 is left Processing,
        ' with no response recorded.
        RunExperiment(0,
                      Ui.Act(Sub() Ui.Exp.cmdStart.PerformClick()),
                      Function() Ui.Played().Length = 2,
                      Ui.Act(Sub() Ui.Main.mnuCancel.PerformClick()))
        Assert.Equal("Experiment Canceled", Ui.Main.lblStatus.Text)
        Assert.Equal(clsItemList.Status.Processing, ItemList.ItemStatus(0))
        Assert.Equal("", ItemList.Item(0, "RESPONSE"))
    End Sub

    <Fact> Public Sub StartExperiment_Lateralization_ReplaysAndRecordsThePosition()
        Ui.Start(Ui.SmallAnd("[Settings]", "ExpType=2"))
        RunExperiment(1,
                      Ui.Act(Sub() Ui.Press(Keys.Space)),
                      Function() Ui.Played().Length = 1,
                      Ui.Act(Sub() Ui.Press(Keys.NumPad0)),
                      Function() Ui.Played().Length = 2,
                      Ui.Act(Sub() Ui.Press(Keys.D3)))
        Assert.Equal("Antwort: -2", Ui.Exp.lblFeedback.Text)
        ' The second item records 3 as its response and -2 in its CORRECT column, matching the
        ' feedback text.
        Assert.Equal({"3", "-2"}, {ItemList.Item(1, "RESPONSE"), ItemList.Item(1, "CORRECT")})
        Assert.Equal("Experiment finished.", Ui.Main.lblStatus.Text)
    End Sub
End Class
