Option Strict Off

' The start and Item List > Create Item List.
Public Class ItemListTests
    Private Sub CreateItemList()
        Ui.Click(Ui.Main.mnuCreateItemList)
    End Sub

    ''' <summary>
    ''' The main window is hidden and Main is run again with the written file, so the argument path
    ''' replaces settings.ini. The results menu is read once the new window is visible, and then the
    ''' window is closed.
    ''' </summary>
    <Fact> Public Sub Start_ShowsMainWindowWithResultsMenuAndReadsSettings()
        Dim szFile As String = Ui.Start("Repetition=3")
        Dim szMenu As String = ""
        Ui.Run(Sub()
                   Ui.Main.Hide()
                   Ui.Script(Function()
                                 If Not Ui.Main.Visible Then Return False
                                 ' The texts are joined with ";", the same separator SetResultList
                                 ' splits on.
                                 szMenu = String.Join(";", Ui.Main.mnuResults.DropDownItems.Cast(Of ToolStripItem).Select(Function(m) m.Text))
                                 Ui.Main.Close()
                                 Return True
                             End Function)
                   frmMain.Main({szFile})
               End Sub)
        Assert.Equal("Show Average Results;Show Response Distribution", szMenu)
        ' These assertions show the values read from the file and the values derived from its
        ' folder.
        Assert.Equal(3, glRepetition)
        Assert.Equal(-30.0, gfreqParL(0).sTHR)
        Assert.Equal(Path.Combine(Path.GetDirectoryName(szFile), "stimuli"), gszStimDir)
        Assert.Equal({125.0, 250.0, 375.0}, Config.gTrapLength)
        Assert.Empty(Ui.Messages)
    End Sub

    ''' <summary>
    ''' A path that does not exist makes LoadSettings return an error. Main shows it once and still
    ''' starts, with the default values kept.
    ''' </summary>
    <Fact> Public Sub Start_WithoutSettingsFile_ShowsTheErrorAndKeepsDefaults()
        Ui.Start()
        Ui.Run(Sub()
                   Ui.Main.Hide()
                   Ui.Script(Function()
                                 If Ui.Messages.Count = 0 Or Not Ui.Main.Visible Then Return False
                                 Ui.Main.Close()
                                 Return True
                             End Function)
                   frmMain.Main({"/nonexistent/settings.ini"})
               End Sub)
        ' The single message names the path that could not be read.
        Assert.Contains("/nonexistent/settings.ini", Ui.Messages.Single())
        Assert.Equal({20000.0, 10000.0, 5000.0, 2500.0, 1250.0}, Config.gPP)
    End Sub

    <Fact> Public Sub CreateItemList_Type0Defaults_Gives1500Rows()
        Ui.Start()
        CreateItemList()
        Assert.Empty(Ui.Messages)
        Assert.Equal(1500, ItemList.ItemCount)
        ' The grid's row count matches the list because the job refreshes the grid after creating
        ' it.
        Assert.Equal(1500, Ui.Main.dgvItemList.RowCount)
        ' Row 0 is checked across its first 11 columns, by index; the rows after it are checked by
        ' column name.
        Assert.Equal({"1", "125", "20000", "100", "100", "0", "0", "", "", "0", "0"}, Enumerable.Range(0, 11).Select(Function(i) ItemList.Item(0, i)))
        Assert.Equal("1", ItemList.Item(1, "CHANNEL"))
        Assert.Equal({"375", "1250", "500", "500", "1", "-24"}, {"TRAP LENGTH", "PULSE PERIOD", "ITD FS", "ITD ENV", "ORDER", "AMP R"}.Select(Function(c) ItemList.Item(1499, c)))
        Assert.Equal("", ItemList.Item(0, "TRAP INTERVAL"))
    End Sub

    <Fact> Public Sub CreateItemList_Jittered_CarriesJIAndSkipsPeriodsNotAboveTheirJI()
        ' Type 1 with periods 20000 and 1250 and jitters 100 and 2000: only the pairs whose period
        ' stays above its jitter interval survive.
        Ui.Start("ExpType=1", "[Variables]", "Pulse Period=20000;1250", "Jitter Interval=100;2000", "Amplitude Left=0;-6", "Amplitude Right=0;-6")
        CreateItemList()
        ' once for each trap length
        Assert.Equal(String.Concat(Enumerable.Repeat("All items with Pulse Period 1250µs skipped. Reason: JI > PP." & vbCrLf, 3)), Ui.Messages.Single())
        ' After the skip, every remaining row carries period 20000 and jitter interval 100.
        Assert.Equal(300, ItemList.ItemCount)
        For i As Integer = 0 To ItemList.ItemCount - 1
            Assert.Equal({"20000", "100", "80", "1", "50"}, {"PULSE PERIOD", "JI", "TRAP INTERVAL", "TRAP NR", "RAMP ON"}.Select(Function(c) ItemList.Item(i, c)))
        Next i
    End Sub

    <Fact> Public Sub CreateItemList_Noise_WritesBandwidths()
        Ui.Start("ExpType=4")
        CreateItemList()
        Assert.Equal(1500, ItemList.ItemCount)
        ' The noise type fills BANDWIDTH and leaves PULSE PERIOD empty.
        Assert.Equal({"20000", "", "80"}, {"BANDWIDTH", "PULSE PERIOD", "TRAP INTERVAL"}.Select(Function(c) ItemList.Item(0, c)))
        Assert.Equal("1250", ItemList.Item(1499, "BANDWIDTH"))
    End Sub

    <Fact> Public Sub CreateItemList_Repetition_RepeatsAndNumbersTheList()
        ' The small list of two items is repeated twice. Index is renumbered 1 to 4, and the
        ' channels repeat in the same order.
        Ui.Start(Ui.SmallAnd("ITDenv=-1", "[Settings]", "Repetition=2"))
        CreateItemList()
        Assert.Equal({"1", "2", "3", "4"}, Enumerable.Range(0, 4).Select(Function(i) ItemList.Item(i, "Index")))
        Assert.Equal({"0", "1", "0", "1"}, Enumerable.Range(0, 4).Select(Function(i) ItemList.Item(i, "Channel")))
        Assert.Equal("100", ItemList.Item(3, "ITD ENV"))
    End Sub

    <Fact> Public Sub CreateItemList_MissingOrInvalidValues_ShowTheErrorAndKeepTheList()
        Dim cases As New Dictionary(Of String, Action) From {
            {"No Pulse Period specified", Sub() gvarExp(1).szValue = ""},
            {"Left Channel: Signal not specified for electrode 2", Sub() glElectrodeL = 2},
            {"ITDfs (=400) must not exceed Offset Right / 2 (=300).", Sub() glOffsetR = 600},
            {"Amplitude Left (=6) must not exceed MCL (=0).", Sub() gvarExp(2).szValue = "0;-6;-12;6;-24"},
            {"Number of Pulse Periods must match the number of Jitter Intervals", Sub() glExpType = 3},
            {"Number of Amplitudes Left must not be less than the number of Pulse Periods", Sub() gvarExp(2).szValue = "0"},
            {"Number of Amplitudes Right must not be less than the number of bandwidths", Sub()
                                                                                            glExpType = 4
                                                                                            gvarExp(3).szValue = "0"
                                                                                        End Sub}}
        ' Each case starts fresh and builds the default list of 1500 rows. It then breaks one
        ' setting, applies the settings through EventsSettings.OnSet without the dialog, and
        ' creates the list again.
        For Each c As KeyValuePair(Of String, Action) In cases
            Ui.Start()
            CreateItemList()
            c.Value.Invoke()
            EventsSettings.OnSet()
            CreateItemList()
            ' A failed create shows exactly one message holding the case's error line, and the
            ' earlier 1500 rows must stay.
            Assert.Contains(c.Key & vbCrLf, Ui.Messages.Single())
            Assert.Equal(1500, ItemList.ItemCount)
        Next c
    End Sub
End Class
