Imports System.IO
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Builds DownloadForm as AppHost.Main does, from the shipped settings and language files with a
''' storage folder of its own, shows it, and drives it: message boxes are answered while they are
''' open and their captions kept, and the message loop is pumped.
''' </summary>
Friend NotInheritable Class Harness
    Implements IDisposable

    ''' <summary>
    ''' Loaded from the settings.json beside the test binaries. Its StoragePath is then pointed at
    ''' Folder, so the tests never touch the shipped storage location.
    ''' </summary>
    Public ReadOnly Settings As SettingsStore
    ''' <summary>
    ''' A new temp directory for each harness, named with a GUID without dashes, so repeated or
    ''' parallel tests never share a Security.log. Dispose deletes it.
    ''' </summary>
    Public ReadOnly Folder As String
    Public ReadOnly Logger As Logger
    Public ReadOnly Localizer As Localizer
    Public ReadOnly Form As DownloadForm
    Public ReadOnly Captions As New List(Of String)
    ''' <summary>The button pressed in a Yes/No message box.</summary>
    Public YesNoAnswer As String = "Yes"
    ''' <summary>
    ''' A Windows Forms timer ticks on the thread that owns it. It only fires while messages are
    ''' pumped, either by a modal message box's own loop or by PumpUntil's DoEvents. That is when
    ''' open boxes get answered.
    ''' </summary>
    Private ReadOnly _boxTimer As New System.Windows.Forms.Timer() With {.Interval = 50}

    Public Sub New(Optional configure As Action(Of SettingsStore) = Nothing)
        ' Installed before any form exists, so work posted through SynchronizationContext.Current
        ' comes back to this thread whenever the loop is pumped.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim exeFolder As String = AppDomain.CurrentDomain.BaseDirectory
        Settings = SettingsStore.Load(Path.Combine(exeFolder, "settings.json"))
        Folder = Path.Combine(Path.GetTempPath(), "security-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        ' StoragePath is set before configure runs, so a test's callback sees the temp folder and
        ' may still replace it. The Logger below reads the value left after both.
        Settings.StoragePath = Folder
        If configure IsNot Nothing Then configure(Settings)
        Logger = New Logger(Settings.StoragePath)
        Localizer = New Localizer(Path.Combine(exeFolder, "language.json"))
        AppHost.Current = New AppHost(Logger)
        Logger.LogWindow.Show()
        ' The bucket handed to the form is the one whose Name equals Settings.CurrentBucket.
        ' List.Find gives Nothing when none matches, and that Nothing is passed on as is.
        Form = New DownloadForm(Logger, Localizer, Settings.CacheEntries, Settings.Buckets, Settings.Buckets.Find(Function(b) b.Name = Settings.CurrentBucket), New Object(), False)
        Form.Show()
        ' The handler is attached after the form is shown. Boxes raised during construction are
        ' therefore not answered by this timer.
        AddHandler _boxTimer.Tick, AddressOf AnswerBoxes
        _boxTimer.Start()
    End Sub

    Private Sub AnswerBoxes(sender As Object, e As EventArgs)
        ' OpenForms is copied first, because clicking a box closes it and would change the
        ' collection while it is being walked.
        For Each box As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            ' Boxes are recognised by a type name containing "MessageBox", and only while visible.
            ' A box already closing is therefore not clicked twice.
            If box.GetType().FullName.Contains("MessageBox") AndAlso box.Visible Then
                Dim buttons = box.Controls.OfType(Of Button)().ToList()
                ' OK wins when present. Otherwise the button whose text equals YesNoAnswer is
                ' clicked, so setting YesNoAnswer to "No" answers No. First throws when neither
                ' exists. The caption is stored before the click, so it is recorded even if the
                ' click leads to a further box.
                Dim answer = buttons.FirstOrDefault(Function(b) b.Text = "OK")
                If answer Is Nothing Then answer = buttons.First(Function(b) b.Text = YesNoAnswer)
                Captions.Add(box.Text)
                answer.PerformClick()
            End If
        Next
    End Sub

    Public Function Caption(entry As Integer) As String
        Return Localizer.GetEntry(entry).Caption
    End Function

    Public ReadOnly Property State As DownloadState
        Get
            Return CType(Field("ProgressView"), DownloadState)
        End Get
    End Property

    Public Function Field(name As String) As Object
        Return GetType(DownloadForm).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form)
    End Function

    Public Sub SetField(name As String, value As Object)
        GetType(DownloadForm).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Form, value)
    End Sub

    Public Function CallPrivate(name As String, ParamArray args() As Object) As Object
        ' Private instance methods declared on DownloadForm itself are matched by name and
        ' parameter count only, and the first match is taken. Exceptions thrown inside arrive
        ' wrapped in a TargetInvocationException.
        Dim method = GetType(DownloadForm).GetMethods(BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly).First(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length)
        Return method.Invoke(Form, args)
    End Function

    ''' <summary>Raises an event of a control as the user's click or mouse would.</summary>
    Public Shared Sub Raise(control As Control, onEvent As String, args As EventArgs)
        ' onEvent names a protected On* method of Control, such as "OnClick" or "OnMouseDown".
        ' Calling it raises the event to the control's handlers without focus or a real pointer.
        GetType(Control).GetMethod(onEvent, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {args})
    End Sub

    Public Sub Check(ParamArray rows() As Integer)
        For Each row In rows
            ' Rows are indexes into the list's current items. Setting Checked raises the same
            ' check events as a user's tick.
            Form.ListViewFiles.Items(row).Checked = True
        Next
    End Sub

    ''' <summary>
    ''' The condition is tested before each pump, so an already-true condition returns at once.
    ''' Between tests, DoEvents lets the box timer and queued work run. Past the limit (15 s unless
    ''' given) a TimeoutException ends the test.
    ''' </summary>
    Public Sub PumpUntil(done As Func(Of Boolean), Optional seconds As Double = 15)
        Dim watch = Stopwatch.StartNew()
        Do Until done()
            If watch.Elapsed.TotalSeconds > seconds Then Throw New TimeoutException("The window did not get there in time.")
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>Lines of the log file that hold the text, after the time stamp.</summary>
    Public Function LogLines(text As String) As Integer
        ' The whole log is reread on every call. Only lines ending in two spaces followed by the
        ' exact text count, so a message that merely contains the text is not counted.
        Return File.ReadAllLines(Path.Combine(Folder, "Security.log")).Count(Function(l) l.EndsWith("  " & text))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The timer is stopped first so no box is clicked during teardown. DoEvents lets close
        ' messages run before the folder is removed. A failed delete is swallowed so it cannot
        ' fail the test.
        _boxTimer.Dispose()
        Form.Dispose()
        Logger.LogWindow.Dispose()
        Application.DoEvents()
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub
End Class
