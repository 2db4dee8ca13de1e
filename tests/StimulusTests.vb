Option Strict Off

' Item List > Create All Stimuli, through MATLAB's stand-in.
Public Class StimulusTests
    ''' <summary>
    ''' The item list must exist before Create All Stimuli, so both clicks run in one UI job.
    ''' </summary>
    Private Sub CreateAllStimuli()
        Ui.Click(Ui.Main.mnuCreateItemList, Ui.Main.mnuCreateAllStimuli)
    End Sub

    ''' <summary>
    ''' Stimulus files go into a "stimuli" folder beside the settings file.
    ''' </summary>
    Private Function StimFile(ByVal szSettings As String, ByVal szName As String) As String
        Return Path.Combine(Path.GetDirectoryName(szSettings), "stimuli", szName)
    End Function

    <Fact> Public Sub CreateAllStimuli_Type0_WritesReferenceAndItdFilesOnce()
        Dim szFile As String = Ui.Start(Ui.SMALL)
        CreateAllStimuli()
        Assert.Empty(Ui.Messages)
        ' Both items share one reference (Fs0Env0) and one ITD pair (Fs100Env100), each with a _0
        ' and a _1 file. That makes four files, with no duplicates.
        Assert.Equal({"stim_PP20000Fs0Env0Len125Amp0T#1TI80ROn50ROff50_0", "stim_PP20000Fs0Env0Len125Amp0T#1TI80ROn50ROff50_1",
                      "stim_PP20000Fs100Env100Len125Amp0T#1TI80ROn50ROff50_0", "stim_PP20000Fs100Env100Len125Amp0T#1TI80ROn50ROff50_1"}, Ui.Stimuli(szFile))
        Dim szStim As String = StimFile(szFile, "stim_PP20000Fs100Env100Len125Amp0T#1TI80ROn50ROff50_1")
        ' Each file holds the commands that build it, and the last command names the file itself.
        Assert.Equal({"stim=FW_NewStimulus(1,[0 25 -30 0 0]);",
                      "stim=AppendItdSync(stim,0,0,1,25,6,20000,1000,100,100,1,1,2,2,-30,-30,1,80000,0);",
                      "FW_AssembleStimulus(stim,'" & szStim & "',0);"}, File.ReadAllLines(szStim))
        Assert.Equal("All stimuli created.", Ui.Main.lblStatus.Text)
        ' The write times are taken before the second click. Equal times afterwards mean that
        ' files already present are not written again.
        Dim dtWritten = Directory.GetFiles(Path.GetDirectoryName(szStim)).Select(Function(f) File.GetLastWriteTimeUtc(f)).ToArray()
        Ui.Click(Ui.Main.mnuCreateAllStimuli)
        Assert.Equal(dtWritten, Directory.GetFiles(Path.GetDirectoryName(szStim)).Select(Function(f) File.GetLastWriteTimeUtc(f)))
    End Sub

    <Fact> Public Sub CreateAllStimuli_Jittered_BuildsJitterVectorsAndKeepsTheRepIndex()
        Dim szFile As String = Ui.Start(Ui.SmallAnd("Jitter Interval=100", "[Settings]", "ExpType=3"))
        CreateAllStimuli()
        ' REP INDEX keeps which repetition each row used, so that a later create finds the same
        ' files.
        Assert.Equal({"0", "1"}, {ItemList.Item(0, "REP INDEX"), ItemList.Item(1, "REP INDEX")})
        Dim szFiles() As String = Ui.Stimuli(szFile)
        Assert.Equal(6, szFiles.Length)
        Assert.Contains("stim_PP20000Fs100Env100Len125Amp0T#1TI80ROn50ROff50JI100#1_0", szFiles)
        Dim szLeft() As String = File.ReadAllLines(StimFile(szFile, "stim_PP20000Fs100Env100Len125Amp0T#1TI80ROn50ROff50JI100#1_0"))
        ' The left pulse vector is drawn first and the right one is derived from it. The left
        ' file's AppendItdSync then takes PPvecL with ITD 0.
        Assert.Equal({"PPvecL=ItdSyncJitter(6,20000,100);", "PPvecR=round(PPvecL*1/1);"}, szLeft.Take(2))
        Assert.Equal("stim=AppendItdSync(stim,0,0,1,25,6,[PPvecL],1000,0,0,1,1,2,2,-30,-30,1,80000,100);", szLeft(3))
        Assert.Contains("stim=AppendItdSync(stim,0,0,1,25,6,[PPvecR],1000,100,100,1,1,2,2,-30,-30,1,80000,100);",
                        File.ReadAllLines(StimFile(szFile, "stim_PP20000Fs100Env100Len125Amp0T#1TI80ROn50ROff50JI100#1_1")))
        ' the stored index is used again: no new files
        Ui.Click(Ui.Main.mnuCreateAllStimuli)
        ' Because the stored REP INDEX is reused, the folder holds the same files as before.
        Assert.Equal(szFiles, Ui.Stimuli(szFile))
        Assert.Equal("1", ItemList.Item(1, "REP INDEX"))
    End Sub

    <Fact> Public Sub CreateAllStimuli_Noise_WritesFourFilesARow()
        Dim szFile As String = Ui.Start(Ui.SmallAnd("[Settings]", "ExpType=4"))
        CreateAllStimuli()
        Assert.Empty(Ui.Messages)
        Assert.Equal({"0", "1"}, {ItemList.Item(0, "REP INDEX"), ItemList.Item(1, "REP INDEX")})
        Dim szFiles() As String = Ui.Stimuli(szFile)
        ' Two rows with four files each give eight.
        Assert.Equal(8, szFiles.Length)
        ' the bandwidth goes into the stimulus, not into the electrode's settings
        Assert.Equal(0.0, gfreqParR(0).sBandwidth)
        ' The noise names drop the pulse period and carry BW, the rep index after '#', and the _0
        ' or _1 ending.
        Assert.All(szFiles, Sub(f) Assert.Matches("^stim_Fs(0Env0|100Env100)Len125Amp0T#1TI80ROn50ROff50BW20000#[01]_[01]$", f))
        ' the row's noise is drawn before its first file
        Assert.Equal("vecNoise=randn(125000,1);", File.ReadAllLines(StimFile(szFile, "stim_Fs0Env0Len125Amp0T#1TI80ROn50ROff50BW20000#1_0"))(0))
        Assert.Equal({"stim=FW_NewStimulus(1,[0 25 -30 0 20000]);", "stim=AppendItdSyncNoise(stim,0,1,[vecNoise],1000,100,100,1,1,50000,50000,-30,-30,1,80000);"},
                     File.ReadAllLines(StimFile(szFile, "stim_Fs100Env100Len125Amp0T#1TI80ROn50ROff50BW20000#1_1")).Take(2))
    End Sub

    <Fact> Public Sub CreateSilence_WritesTheBreak()
        Dim szFile As String = Ui.Start()
        Dim szName As String = Create.CreateSilenceFileName(0, 2000, 300)
        Dim szResult As String = Nothing
        ' An empty result means success.
        Ui.Run(Sub() szResult = Create.CreateSilence(0, 2000, 300, szName))
        Assert.Equal("", szResult)
        ' The name built here is the one found in the folder: silence02000len0300_00.
        Assert.Equal("stim=FW_AppendBreak(stim,301000);", File.ReadAllLines(StimFile(szFile, "silence02000len0300_00"))(1))
    End Sub

    <Fact> Public Sub Errors_ReachTheUserWithTheirPrefix()
        Dim szFile As String = Ui.Start(Ui.SMALL)
        Dim szResult As String = Nothing
        ' An empty file name is refused with the function's name as a prefix.
        Ui.Run(Sub() szResult = Create.CreateStimulus(1, 0, 0, 0, 20000, 125, 0, "", 80, 1, 50, 50))
        Assert.Equal("CreateStimulus: No stimulus file name", szResult)
        Ui.Run(Sub() szResult = Create.CreateSilence(1, 2000, 300, ""))
        Assert.Equal("CreateSilence: No stimulus file name", szResult)
        ' a stimulus folder that can't be made
        File.WriteAllText(StimFile(szFile, ""), "")
        CreateAllStimuli()
        Assert.StartsWith("CreateStimulus: ", Ui.Messages.Single())
        ' MATLAB's error in the first jitter command is the one that reaches the user
        Ui.Start(Ui.SmallAnd("Jitter Interval=100", "[Settings]", "ExpType=1"))
        ' Reflection swaps STIM's private shared mMatlab for JitterFails. The Finally block resets
        ' it to Nothing, so later tests do not get the failing object.
        Dim fiMatlab As Reflection.FieldInfo = GetType(STIM).GetField("mMatlab", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        fiMatlab.SetValue(Nothing, New JitterFails)
        Try
            CreateAllStimuli()
        Finally
            fiMatlab.SetValue(Nothing, Nothing)
        End Try
        ' The error text reaches the user unchanged and without a prefix, in exactly one message
        ' box.
        Assert.Equal("??? Undefined function 'ItdSyncJitter'", Ui.Messages.Single())
    End Sub

    ' MATLAB's stand-in, but with no ItdSyncJitter.
    Public Class JitterFails
        ''' <summary>
        ''' Every other command passes through to this instance's own MLApp.
        ''' </summary>
        Private mMatlab As New MLApp
        Public Function Execute(ByVal szCommand As String) As String
            ' The left jitter vector is the first jitter command written, so this is the first
            ' failure the create run meets.
            If szCommand.StartsWith("PPvecL=") Then Return "??? Undefined function 'ItdSyncJitter'"
            Return mMatlab.Execute(szCommand)
        End Function
    End Class

    <Fact> Public Sub FileNames_FollowTheirForms()
        ' The ITDs are rounded, 100.4 to 100 and 99.6 to 100, and the negative amplitude keeps its
        ' sign.
        Assert.Equal("stim_PP20000Fs100Env100Len125Amp-6T#1TI80ROn50ROff50_0", Create.CreateStimFileName(0, 100.4, 99.6, 20000, 125, -6, 80, 1, 50, 50))
        ' The jitter form adds JI and the rep index after '#'. The non-integer 80.5 stays as
        ' written.
        Assert.Equal("stim_PP1250Fs100Env0Len125Amp0T#3TI80.5ROn50ROff50JI100#2_1", Create.CreateStimFileName(1, 100, 0, 1250, 125, 0, 80.5, 3, 50, 50, 100, 2))
        ' The noise form has no PP part and adds BW and the rep index.
        Assert.Equal("stim_Fs0Env0Len125Amp0T#1TI80ROn50ROff50BW500#0_0", Create.CreateStimFileName(0, 0, 0, 0, 125, 0, 80, 1, 50, 50, 500, 0))
        ' 12.6 rounds to 13 and is padded to five digits, and 300 is padded to four.
        Assert.Equal("silence00013len0300_01", Create.CreateSilenceFileName(1, 12.6, 300))
        ' Values wider than their padding are written in full.
        Assert.Equal("silence123456len12345_00", Create.CreateSilenceFileName(0, 123456, 12345))
    End Sub
End Class
