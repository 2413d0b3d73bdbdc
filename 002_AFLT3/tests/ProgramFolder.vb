Imports System.Reflection
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs a test body in its own process (this assembly started by Mono) whose program folder is a
''' fresh copy of this output folder, so the program reads and writes its files beside its exe as it
''' does when started, and its shared state starts anew. Message boxes are answered and recorded.
''' </summary>
Public Module ProgramFolder

    ''' <summary>Texts of the message boxes shown so far in this process.</summary>
    Public Messages As New List(Of String)
    ''' <summary>Answers given to the next message boxes, in order; OK (or Yes) when empty.</summary>
    Public Answers As New Queue(Of DialogResult)
    ''' <summary>Texts typed into the next input boxes, in order; an empty queue cancels them.</summary>
    Public Inputs As New Queue(Of String)
    ''' <summary>How long a message box stays open before it is answered, in ms.</summary>
    Public AnswerDelay As Integer = 0
    Private WithEvents tmrDialogs As Timer

    Public Function Main(ByVal args() As String) As Integer
        Try
            Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
            tmrDialogs = New Timer With {.Interval = 50}
            tmrDialogs.Start()
            GetType(ProgramFolder).Assembly.GetType(args(0)).GetMethod(args(1)).Invoke(Nothing, Nothing)
            Return 0
        Catch ex As Exception
            Console.WriteLine(If(ex.InnerException, ex).ToString)
            Return 1
        End Try
    End Function

    Private Sub AnswerDialogs() Handles tmrDialogs.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
            If f.GetType.Name = "MessageBoxForm" Then
                If f.Tag Is Nothing Then f.Tag = Now
                If Now < CDate(f.Tag).AddMilliseconds(AnswerDelay) Then Continue For
                Dim sText As String = CStr(f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                Messages.Add(sText)
                Dim answer As DialogResult = If(Answers.Count > 0, Answers.Dequeue, DialogResult.OK)
                If answer = DialogResult.OK AndAlso Not CStr(f.GetType.GetField("msgbox_buttons", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f).ToString).Contains("OK") Then answer = DialogResult.Yes
                f.DialogResult = answer
            ElseIf f.GetType Is GetType(Form) AndAlso f.Modal AndAlso f.Controls.OfType(Of TextBox).Count = 1 Then
                ' Interaction.InputBox
                f.Controls.OfType(Of TextBox).Single.Text = If(Inputs.Count > 0, Inputs.Dequeue, "")
                f.DialogResult = If(f.Controls.OfType(Of TextBox).Single.Text <> "", DialogResult.OK, DialogResult.Cancel)
            End If
        Next
    End Sub

    ''' <summary>Lets the program run until bDone is true; fails after nSeconds.</summary>
    Public Sub RunUntil(ByVal bDone As Func(Of Boolean), Optional ByVal nSeconds As Integer = 30)
        Dim tEnd As Date = Now.AddSeconds(nSeconds)
        Do Until bDone()
            If Now > tEnd Then Throw New TimeoutException("The program did not get there; messages: " & String.Join(" | ", Messages))
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>Runs act once on the first open form of type T, as soon as it shows.</summary>
    Public Sub WhenShown(Of T As Form)(ByVal act As Action(Of T), Optional ByVal bDone As Func(Of T, Boolean) = Nothing)
        Dim tmr As New Timer With {.Interval = 50}
        AddHandler tmr.Tick, Sub()
                                 Dim f As T = Application.OpenForms.OfType(Of T).FirstOrDefault
                                 If f IsNot Nothing AndAlso f.Visible AndAlso (bDone Is Nothing OrElse bDone(f)) Then
                                     tmr.Stop()
                                     act(f)
                                 End If
                             End Sub
        tmr.Start()
    End Sub

    ''' <summary>Types sText into the box and leaves it, as a user does.</summary>
    Public Sub TypeInto(ByVal tb As Control, ByVal sText As String)
        tb.Text = sText
        GetType(Control).GetMethod("OnLostFocus", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(tb, {EventArgs.Empty})
    End Sub

    ''' <summary>The repository's stubs folder.</summary>
    Public Function StubsFolder() As String
        If Environment.GetEnvironmentVariable("AFLT_STUBS") <> "" Then Return Environment.GetEnvironmentVariable("AFLT_STUBS")
        Dim d As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(d.FullName, "stubs"))
            d = d.Parent
        Loop
        Return Path.Combine(d.FullName, "stubs")
    End Function

    ''' <summary>Where the stand-in simulators lie.</summary>
    Public ReadOnly SimRoot As String = Path.Combine(Path.GetTempPath(), "aflt-sim")

    ''' <summary>Lays out the stand-in simulators under SimRoot.</summary>
    Public Sub StandInSimulators()
        Dim p As Process = Process.Start(New ProcessStartInfo("sh", """" & Path.Combine(StubsFolder(), "simulator", "setup.sh") & """ """ & SimRoot & """ """ & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FS9 Compilers") & """") With {.UseShellExecute = False})
        p.WaitForExit()
    End Sub

    ''' <summary>Starts the main window on the stand-in simulators, without the update check, and
    ''' lets it run through its startup tick.</summary>
    Public Function StartMainPanel() As MainPanel
        StandInSimulators()
        File.WriteAllText("AFLT.ini", "No Check For Update=True")
        Dim f As New MainPanel
        f.Show()
        RunUntil(Function() FSVersion.sPathFS(FSVersion.FSVER_FS9) <> "")
        Return f
    End Function

    ''' <summary>Runs the Public Shared Sub sMethod of tClass in a program folder of its own.</summary>
    Public Sub RunInProgram(ByVal tClass As Type, ByVal sMethod As String)
        Dim sFrom As String = AppDomain.CurrentDomain.BaseDirectory
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "aflt-" & Guid.NewGuid.ToString("N"))
        For Each sFile As String In Directory.GetFiles(sFrom, "*", SearchOption.AllDirectories)
            Dim sTo As String = Path.Combine(sFolder, sFile.Substring(sFrom.Length).TrimStart("/"c))
            Directory.CreateDirectory(Path.GetDirectoryName(sTo))
            File.Copy(sFile, sTo)
        Next
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(sFolder, "AFLT3.Tests.exe") & """ " & tClass.FullName & " " & sMethod) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .WorkingDirectory = sFolder}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        ' A home of its own: Mono's file registry and the file dialog's remembered folder start empty.
        info.EnvironmentVariables("HOME") = sFolder
        info.EnvironmentVariables("AFLT_STUBS") = StubsFolder()
        Dim p As Process
        Dim sOut As String
        Dim nTries As Integer = 0
        Do
            ' A process that finds no X display (Xvfb now and then refuses one) is started again.
            p = Process.Start(info)
            Dim sErr As Threading.Tasks.Task(Of String) = p.StandardError.ReadToEndAsync()
            sOut = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            sOut &= sErr.Result
            nTries += 1
        Loop While p.ExitCode <> 0 AndAlso sOut.Contains("Could not open display") AndAlso nTries < 3
        If p.ExitCode <> 0 Then Throw New Xunit.Sdk.XunitException(sOut)
        Directory.Delete(sFolder, True)
    End Sub

End Module
