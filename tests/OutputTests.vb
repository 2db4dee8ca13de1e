Option Strict Off

' Experiment > Connect / Disconnect, Item List > Stimulate Selected Item / Stimulate All Items.
Public Class OutputTests
    ''' <summary>
    ''' Creates the item list and connects the output in one UI job, so that the stimulation menus
    ''' have items and a connected device to work with.
    ''' </summary>
    Private Sub Prepare()
        Ui.Click(Ui.Main.mnuCreateItemList, Ui.Main.mnuConnect)
    End Sub

    ''' <summary>
    ''' Making the row's first cell current selects that item, and the menu click runs in the same
    ''' UI job, so the click sees this selection.
    ''' </summary>
    Private Sub StimulateRow(ByVal lRow As Integer)
        Ui.Run(Sub()
                   Ui.Main.dgvItemList.CurrentCell = Ui.Main.dgvItemList.Rows(lRow).Cells(0)
                   Ui.Main.mnuStimulateSelected.PerformClick()
               End Sub)
    End Sub

    <Fact> Public Sub StimulateSelected_PlaysTheItdPairAndTheReferenceByOrder()
        Ui.Start(Ui.SmallAnd("Order=0;1"))
        Prepare()
        StimulateRow(0)
        StimulateRow(3)
        ' Each stimulated row wrote two Stimulating lines, so two rows give four. Each line names
        ' the _0 file, a bar, and then the _1 file.
        Dim szPlayed() As String = Ui.Played()
        Assert.Equal(4, szPlayed.Length)
        ' order 0, channel 0: the left ear's ITD file with the right reference first
        Assert.Matches("Fs100Env100.*_0 \| .*Fs0Env0.*_1$", szPlayed(0))
        Assert.Matches("Fs0Env0.*_0 \| .*Fs0Env0.*_1$", szPlayed(1))
        ' order 1, channel 1: the reference first
        Assert.Matches("Fs0Env0.*_0 \| .*Fs0Env0.*_1$", szPlayed(2))
        Assert.Matches("Fs0Env0.*_0 \| .*Fs100Env100.*_1$", szPlayed(3))
        ' lateralization plays only the first pair
        Ui.Start(Ui.SmallAnd("[Settings]", "ExpType=2"))
        Prepare()
        StimulateRow(1)
        Assert.Matches("Fs0Env0.*_0 \| .*Fs100Env100.*_1$", Ui.Played().Single())
        ' Neither run raised a message box.
        Assert.Empty(Ui.Messages)
    End Sub

    <Fact> Public Sub StimulateAll_PlaysEveryItemAndCancelStops()
        Ui.Start(Ui.SmallAnd("Order=0;1"))
        Prepare()
        Ui.Click(Ui.Main.mnuStimulateAll)
        Assert.Equal(8, Ui.Played().Length)
        Assert.Equal(100, Ui.Main.prgProgress.Value)
        Assert.Equal("All items stimulated.", Ui.Main.lblStatus.Text)
        ' A pause before each stimulus keeps the second run going long enough for the scripted
        ' cancel to land. The range 9 to 12 allows for the lines written between the ninth one and
        ' the cancel taking hold.
        glPreStimBreak = 200
        Ui.Run(Sub()
                   ' The step is queued before the click because the whole run happens inside
                   ' PerformClick. The step fires on a timer tick once the second run has played
                   ' past the first eight lines.
                   Ui.Script(Function() Ui.Played().Length > 8, Ui.Act(Sub() Ui.Main.mnuCancel.PerformClick()))
                   Ui.Main.mnuStimulateAll.PerformClick()
               End Sub)
        Assert.InRange(Ui.Played().Length, 9, 12)
        Assert.Equal("Stimulation canceled", Ui.Messages.Single())
    End Sub

    <Fact> Public Sub Output_WithoutConnectionOrFile_SaysSo()
        Ui.Start(Ui.SMALL)
        Ui.Click(Ui.Main.mnuCreateItemList)
        StimulateRow(0)
        Assert.Equal("Output not connected", Ui.Messages.Single())
        Prepare()
        ' The error comes back as the returned text, with the path inside the stimuli folder.
        Assert.Matches("^File not found: .*/stimuli/missing$", Output.LoadStimulationFile("missing", ""))
        Ui.Click(Ui.Main.mnuDisconnect)
        Assert.Equal("Output not connected", Output.StartStimulation())
        ' No Stimulating line was written, because nothing was played while connected.
        Assert.Empty(Ui.Played())
    End Sub
End Class
