Option Strict Off
Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's code on one thread with a message loop, as the program does, and plays a
''' script against its windows: one step a timer tick, whatever modal loop runs then. Message boxes
''' are closed and their texts kept in Messages.
''' </summary>
Friend Module Ui
    Public Messages As New List(Of String)
    Public Console As New StringWriter
    Private mQueue As New BlockingCollection(Of Action)
    Private mThread As Thread
    Private mSteps As New Queue(Of Func(Of Boolean))
    Private mTimer As Windows.Forms.Timer
    Private mBoxTimer As Windows.Forms.Timer
    Private mError As Exception

    Public Sub Run(ByVal body As Action)
        If mThread Is Nothing Then
            mThread = New Thread(Sub()
                                     mTimer = New Windows.Forms.Timer With {.Interval = 20, .Enabled = True}
                                     mBoxTimer = New Windows.Forms.Timer With {.Interval = 20, .Enabled = True}
                                     AddHandler mTimer.Tick, Sub() If mSteps.Count > 0 AndAlso mSteps.Peek()() Then mSteps.Dequeue()
                                     AddHandler mBoxTimer.Tick, AddressOf CloseMessageBox
                                     Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
                                     AddHandler Application.ThreadException, Sub(s, e) mError = e.Exception
                                     For Each a As Action In mQueue.GetConsumingEnumerable()
                                         a()
                                     Next a
                                 End Sub)
            mThread.SetApartmentState(ApartmentState.STA)
            mThread.IsBackground = True
            mThread.Start()
        End If
        Dim err As Exception = Nothing
        Dim done As New ManualResetEventSlim
        mQueue.Add(Sub()
                       Try
                           body()
                           Application.DoEvents() ' a menu job posted by body runs now
                       Catch ex As Exception
                           err = ex
                       End Try
                       mSteps.Clear()
                       If err Is Nothing Then err = mError
                       mError = Nothing
                       done.Set()
                   End Sub)
        If Not done.Wait(120000) Then Throw New TimeoutException("UI thread")
        If err IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(err).Throw()
    End Sub

    ' Menu entries or buttons clicked in turn.
    Public Sub Click(ByVal ParamArray items() As Object)
        Run(Sub()
                For Each item As Object In items
                    item.PerformClick()
                Next item
            End Sub)
    End Sub

    ' Steps run in turn, each on ticks until it returns True.
    Public Sub Script(ByVal ParamArray steps() As Func(Of Boolean))
        For Each s As Func(Of Boolean) In steps
            mSteps.Enqueue(s)
        Next s
    End Sub

    Public Function Act(ByVal a As Action) As Func(Of Boolean)
        Return Function()
                   a()
                   Return True
               End Function
    End Function

    ' A step that opens a message box waits in it: this other timer closes it.
    Private Sub CloseMessageBox(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms
            Dim fi As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If fi IsNot Nothing Then
                Messages.Add(fi.GetValue(f))
                f.Close()
                Exit Sub
            End If
        Next f
    End Sub

    ' A key on the subject's screen.
    Public Sub Press(ByVal k As Keys)
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Exp, {New KeyEventArgs(k)})
    End Sub

    ' The newest result window.
    Public Function ShowResult(ByVal lIndex As Integer) As frmResult
        Run(Sub() Main.mnuResults.DropDownItems(lIndex).PerformClick())
        Return Application.OpenForms.OfType(Of frmResult).LastOrDefault()
    End Function

    ' The program's default instances are per thread: these are the UI thread's.
    Private Function OnUi(Of T)(ByVal f As Func(Of T)) As T
        If Thread.CurrentThread Is mThread Then Return f()
        Dim value As T
        Run(Sub() value = f())
        Return value
    End Function

    ' The program's default instances of its windows.
    Public ReadOnly Property Main As frmMain
        Get
            Return OnUi(Function() ExpSuite.My.MyProject.Forms.frmMain)
        End Get
    End Property

    Public ReadOnly Property Settings As frmSettings
        Get
            Return OnUi(Function() ExpSuite.My.MyProject.Forms.frmSettings)
        End Get
    End Property

    Public ReadOnly Property Exp As frmExp
        Get
            Return OnUi(Function() ExpSuite.My.MyProject.Forms.frmExp)
        End Get
    End Property

    ' A fresh program in a new folder: the shipped settings with no waits, then szLines.
    Public Function Start(ByVal ParamArray szLines() As String) As String
        Dim szDir As String = Path.Combine(Path.GetTempPath(), "expsuite-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(szDir)
        Dim szFile As String = Path.Combine(szDir, "settings.ini")
        File.WriteAllLines(szFile, File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "settings.ini")).Concat(
            {"[Settings]", "PreStimBreak=0", "PreStimVisu=0", "InterStimBreak=0", "PostStimVisu=0"}).Concat(szLines))
        Messages.Clear()
        Console.GetStringBuilder().Clear()
        System.Console.SetOut(Console)
        gblnCancel = False
        Output.Disconnect()
        Run(Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                    If f IsNot Main Then f.Close()
                Next f
                ExpSuite.Events.OnLoad()
                Assert.Equal("", Settings.LoadSettings(szFile))
                Main.Show()
            End Sub)
        Return szFile
    End Function

    ' Two items, channel 0 and 1, of one trap length, pulse period, ITD and order.
    Public ReadOnly SMALL() As String = {"[Variables]", "Trapezoid Length=125", "Pulse Period=20000", "Amplitude Left=0", "Amplitude Right=0", "ITDfs=100", "ITDenv=100", "Order=0"}

    Public Function SmallAnd(ByVal ParamArray szLines() As String) As String()
        Return SMALL.Concat(szLines).ToArray()
    End Function

    Public Function Stimuli(ByVal szSettings As String) As String()
        Return Directory.GetFiles(Path.Combine(Path.GetDirectoryName(szSettings), "stimuli")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    ' Stimulating lines the output device wrote.
    Public Function Played() As String()
        Return Console.ToString().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.StartsWith("Stimulating")).ToArray()
    End Function
End Module
