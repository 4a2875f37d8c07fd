''' <summary>
''' The program started by ms_main.Main, as its user starts it, in a folder and an application
''' domain of its own, so that each test meets a fresh start. Commands are typed into the command
''' box and entered; the answer line is read back.
''' </summary>
Public Class Running
    Inherits MarshalByRefObject

    Public Folder As String
    Private Failure As String
    Private Main As Thread

    ''' <summary>
    ''' Starts the program on an M_SYSTEM.INI holding these lines; with no Version line the start is
    ''' a first start.
    ''' </summary>
    Public Shared Function Start(ByVal ParamArray IniLines() As String) As Running
        Return Start(Path.Combine(Path.GetTempPath(), "run" & Guid.NewGuid.ToString("N")), IniLines)
    End Function

    ''' <summary>
    ''' Starts the program again in a folder where it ran before, or in a new one.
    ''' </summary>
    Public Shared Function Start(ByVal dir As String, ByVal IniLines() As String) As Running
        ' Started from the program's folder, as its user would.
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        Directory.CreateDirectory(dir)
        If IniLines.Length > 0 Then File.WriteAllLines(Path.Combine(dir, "M_SYSTEM.INI"), IniLines)
        Dim setup As AppDomainSetup = AppDomain.CurrentDomain.SetupInformation
        setup.ShadowCopyFiles = "false"
        Dim domain As AppDomain = AppDomain.CreateDomain(dir, Nothing, setup)
        Dim r As Running = CType(domain.CreateInstanceAndUnwrap(GetType(Running).Assembly.FullName, GetType(Running).FullName), Running)
        r.Boot(dir)
        Return r
    End Function

    ''' <summary>
    ''' The INI lines of a program that has started before, at this version.
    ''' </summary>
    Public Shared ReadOnly Property Started As String
        Get
            Return "[SYSTEM]" & vbCrLf & "Version=1.0"
        End Get
    End Property

    Private Sub Boot(ByVal dir As String)
        Folder = dir
        ' The module's window and balloon are made on the program's own thread, as when it starts.
        Dim ready As New ManualResetEvent(False)
        Dim t As New Thread(Sub()
                                Try
                                    Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(ms_main).TypeHandle)
                                    ready.Set()
                                    ms_main.Main(New String() {Win(Path.Combine(dir, "M_SYSTEM.INI"))})
                                Catch ex As Exception
                                    Failure = ex.ToString
                                End Try
                            End Sub)
        Main = t
        t.SetApartmentState(ApartmentState.STA)
        t.IsBackground = True
        t.Start()
        ready.WaitOne()
        WaitStarted(True)
    End Sub

    ''' <summary>
    ''' Waits until the main window has polled once (its first tick checks the timer for this
    ''' minute), or until a message box waits for its user.
    ''' </summary>
    Public Sub WaitStarted(Optional ByVal OrDialog As Boolean = False)
        Dim until As Date = Now.AddSeconds(20)
        Do Until Now > until
            If Failure IsNot Nothing Then Throw New Exception(Failure)
            If OrDialog AndAlso Dialog() IsNot Nothing Then Exit Sub
            If ms_main.Form1 IsNot Nothing AndAlso ms_main.Form1.Timer1.Enabled AndAlso ms_main.Form1.IsHandleCreated AndAlso ms_main.Tmr_C IsNot Nothing Then
                Ui(Sub() Application.DoEvents())
                Exit Sub
            End If
            Thread.Sleep(50)
        Loop
        Throw New TimeoutException("the program did not start")
    End Sub

    ''' <summary>
    ''' Waits for the program to end: its Main has returned.
    ''' </summary>
    Public Function Ended() As Boolean
        Return Main.Join(10000)
    End Function

    ''' <summary>
    ''' A path as the program writes it, with backslashes.
    ''' </summary>
    Public Shared Function Win(ByVal p As String) As String
        Return p.Replace("/", "\")
    End Function

    ''' <summary>
    ''' A window open beside the main window and the balloon: a message box.
    ''' </summary>
    Private Function DialogForm() As Form
        Dim forms(Application.OpenForms.Count - 1) As Form
        CType(Application.OpenForms, ICollection).CopyTo(forms, 0)
        Return forms.FirstOrDefault(Function(f) f IsNot Nothing AndAlso Not TypeOf f Is Form1_0 AndAlso Not TypeOf f Is Form2_0)
    End Function

    Public Function Dialog() As String
        Dim f As Form = DialogForm()
        Return If(f Is Nothing, Nothing, f.Text)
    End Function

    Public Sub CloseDialog()
        Dim f As Form = DialogForm()
        f.Invoke(New MethodInvoker(AddressOf f.Close))
    End Sub

    Public Sub Ui(ByVal a As MethodInvoker)
        ms_main.Form1.Invoke(a)
    End Sub

    Public Sub Key(ByVal k As Keys, Optional ByVal Wait As Boolean = True)
        Dim press As MethodInvoker = Sub() GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(ms_main.Form1.TextBox1, New Object() {New KeyEventArgs(k)})
        If Wait Then Ui(press) Else ms_main.Form1.BeginInvoke(press)
    End Sub

    ''' <summary>
    ''' Types and enters a command that opens a message box, and gives its title.
    ''' </summary>
    Public Function TypeToDialog(ByVal Cmd As String) As String
        Ui(Sub() ms_main.Form1.TextBox1.Text = Cmd)
        Key(Keys.Enter, False)
        Dim until As Date = Now.AddSeconds(10)
        Do While Dialog() Is Nothing And Now < until
            Thread.Sleep(50)
        Loop
        Return Dialog()
    End Function

    ''' <summary>
    ''' Types the command into the command box and enters it; gives the answer line.
    ''' </summary>
    Public Function Type(ByVal Cmd As String) As String
        Ui(Sub() ms_main.Form1.TextBox1.Text = Cmd)
        Key(Keys.Enter)
        Return Answer
    End Function

    Public ReadOnly Property Answer As String
        Get
            Dim a As String = Nothing
            If Not ms_main.Form1.IsDisposed Then Ui(Sub() a = ms_main.Form1.TextBox2.Text)
            Return a
        End Get
    End Property

    ''' <summary>
    ''' Text that another program copies to the clipboard.
    ''' </summary>
    Public Sub Copy(ByVal Text As String)
        Ui(Sub() Clipboard.SetDataObject(Text))
    End Sub

    Public Function Clip() As String
        Dim a As String = Nothing
        Ui(Sub() a = CStr(Clipboard.GetDataObject().GetData(GetType(String))))
        Return a
    End Function

    ''' <summary>
    ''' Files dropped on the command box.
    ''' </summary>
    Public Sub Drop(ByVal Files() As String)
        Dim e As New DragEventArgs(New DataObject(DataFormats.FileDrop, Files), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)
        Ui(Sub() GetType(Control).GetMethod("OnDragDrop", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(ms_main.Form1.TextBox1, New Object() {e}))
    End Sub

    ''' <summary>
    ''' The message that the system sends to the window when its hot key is pressed.
    ''' </summary>
    Public Sub HotKey()
        Ui(Sub() GetType(Form1_0).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(ms_main.Form1, New Object() {Message.Create(ms_main.Form1.Handle, &H312, New IntPtr(&H3E8), IntPtr.Zero)}))
    End Sub

    ''' <summary>
    ''' Keys held down together on the X display, then let go.
    ''' </summary>
    Public Shared Sub Press(ByVal Keys As String)
        Process.Start("xdotool", "keydown " & Keys).WaitForExit()
        Thread.Sleep(400)
        Process.Start("xdotool", "keyup " & Keys).WaitForExit()
        Thread.Sleep(300)
    End Sub

    ''' <summary>
    ''' The main window, reached from the test's own domain.
    ''' </summary>
    Public ReadOnly Property Window As Form1_0
        Get
            Return ms_main.Form1
        End Get
    End Property

    ''' <summary>
    ''' The answer balloon beside the skinned window.
    ''' </summary>
    Public ReadOnly Property Balloon As Form2_0
        Get
            Return ms_main.Form2
        End Get
    End Property

    Public ReadOnly Property BalloonText As String
        Get
            Return ms_main.Form2.TextBox1.Text
        End Get
    End Property

    Public Sub DoubleClickBalloon()
        Ui(Sub() GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(ms_main.Form2, New Object() {EventArgs.Empty}))
    End Sub

    Public ReadOnly Property CommandBox As String
        Get
            Dim a As String = Nothing
            Ui(Sub() a = ms_main.Form1.TextBox1.Text)
            Return a
        End Get
    End Property

    ''' <summary>
    ''' A message as M_SYSTEM.MSG gives it, #A to #J filled in.
    ''' </summary>
    Public Function Msg(ByVal Key As String, ByVal ParamArray Defs() As String) As String
        Dim w() As String = Key.Split("_"c)
        Dim m As String = IniFile.Gini(w(0), Key.Substring(w(0).Length + 1), "", ms_main.MSGini)
        For i As Integer = 0 To Defs.Length - 1
            m = m.Replace("#" & Chr(65 + i), Defs(i))
        Next
        Return m
    End Function

    <Runtime.InteropServices.DllImport("libc")> Private Shared Function dup(ByVal fd As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("libc")> Private Shared Function dup2(ByVal fd As Integer, ByVal fd2 As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("libc")> Private Shared Function close(ByVal fd As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("libc", CharSet:=Runtime.InteropServices.CharSet.Ansi)> Private Shared Function open(ByVal path As String, ByVal flags As Integer, ByVal mode As Integer) As Integer
    End Function

    ''' <summary>
    ''' Types the command, and gives what the stand-ins in stubs/ report of it on stderr.
    ''' </summary>
    Public Function Reports(ByVal Cmd As String) As String
        Dim log As String = Path.Combine(Folder, "stderr.log")
        Dim fd As Integer = open(log, &H241, &H1A4)
        Dim saved As Integer = dup(2)
        dup2(fd, 2)
        close(fd)
        Try
            Type(Cmd)
        Finally
            dup2(saved, 2)
            close(saved)
        End Try
        Return File.ReadAllText(log)
    End Function

    Public Function Ini(ByVal Sec As String, ByVal Key As String) As String
        Return IniFile.Gini(Sec, Key, "", ms_main.MSini)
    End Function
End Class
