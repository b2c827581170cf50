Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports izaRSSWebinstaller
Imports Microsoft.Win32
Imports Xunit

' Run by ./run.sh test: the stub server on 127.0.0.1:8731, the stand-ins and a registry folder of the run's own.
Public Class MainFormTests
    Private Const NetFramework4Key = "SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\1041"
    ''' <summary>
    ''' Being shared, this one message thread serves every test in the class and starts before the
    ''' class is first used.
    ''' </summary>
    Private Shared ReadOnly ui As Control = StartUiThread()
    Private ReadOnly ranLog As String = Path.Combine(Path.GetTempPath(), "installers-ran.log")

    <Fact>
    Public Sub MainFormIsMadeWithItsTitleAndIcon()
        ' The form is only constructed and never shown, so its Load event does not fire.
        Using form As New MainForm()
            Assert.Equal("ワンクリック一括発注支援ツールWebインストーラー", form.Text)
            Assert.Equal(New Drawing.Size(1, 1), form.Icon.Size)
        End Using
    End Sub

    <Fact>
    Public Sub SecondCopyClosesAtOnce()
        Environment.SetEnvironmentVariable("EXCEL_STUB", "none")
        Dim program = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "izaRSSWebinstaller")
        Dim exe = """" & program & ".exe"""
        Using first = Process.Start(program, exe)
            Try
                ' This gives the first copy three seconds to start up before the second one is
                ' launched.
                Thread.Sleep(3000)
                Using second = Process.Start(program, exe)
                    ' The second copy must exit by itself within 20 seconds with code 0, while the
                    ' first is still running.
                    Assert.True(second.WaitForExit(20000))
                    Assert.Equal(0, second.ExitCode)
                End Using
                Assert.False(first.HasExited)
            Finally
                ' Kill runs in Finally so that a failed assertion does not leave the first copy
                ' running.
                If Not first.HasExited Then first.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub GetInformationJsonReadsTheConfiguredUrl()
        Assert.Contains("""izaRSSaddin_required_version_force""", New MainForm().GetInformationJson())
        ' An unreachable server gives no information, for which Load shows its message.
        Dim config = Path.GetTempFileName()
        ' This points InformationUrl at port 1 on the local machine, where the test counts on
        ' nothing listening.
        File.WriteAllText(config, "<configuration><appSettings><add key=""InformationUrl"" value=""http://127.0.0.1:1/info.json"" /></appSettings></configuration>")
        ' A new AppDomain reads its own configuration file, so here MainForm sees this file
        ' instead of the test's configuration.
        Dim offline = AppDomain.CreateDomain("offline", Nothing, New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = config})
        ' The lambda runs in the other domain, so the result comes back through SetData as a
        ' string.
        offline.DoCallBack(Sub() AppDomain.CurrentDomain.SetData("json", New MainForm().GetInformationJson()))
        ' The result must be an empty string, not Nothing.
        Assert.Equal("", offline.GetData("json"))
    End Sub

    <Fact>
    Public Sub GetEnvDataforJsonGivesTheValueOfTheKey()
        Dim json = "{""update_url_x86"": ""http://host/x86.exe?v=1"", ""update_url_x64"": ""http://host/x64.exe?v=1""}"
        Dim form As New MainForm()
        Assert.Equal("http://host/x86.exe?v=1", form.GetEnvDataforJson(json, "update_url_x86"))
        Assert.Equal("http://host/x64.exe?v=1", form.GetEnvDataforJson(json, "update_url_x64"))
        ' A key missing from the JSON passes whether it gives Nothing or an empty string.
        Assert.True(String.IsNullOrEmpty(form.GetEnvDataforJson(json, "izaRSSaddin_required_version_force")))
    End Sub

    <Fact>
    Public Sub ShellEndReturnsAfterTheCommandHasEnded()
        ' ShellEnd is private, so it is reached by reflection.
        Dim shellEnd = GetType(MainForm).GetMethod("ShellEnd", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim watch = Stopwatch.StartNew()
        shellEnd.Invoke(New MainForm(), New Object() {"cmd.exe /c sleep 1", 1})
        ' The test passes only if ShellEnd blocks until the command has ended, which takes at
        ' least 1000 ms.
        Assert.True(watch.ElapsedMilliseconds >= 1000, watch.ElapsedMilliseconds & " ms")
    End Sub

    <Fact>
    Public Sub LoadWithNetFrameworkStartsTheAddinInstallerForExcel32()
        ' With Release present, .NET 4 counts as installed, so only the add-in installer should
        ' run and one log line is expected.
        Registry.LocalMachine.CreateSubKey(NetFramework4Key).SetValue("Release", 528040)
        Dim ran = RunInstaller("32", 1)
        Assert.True(File.Exists(Path.Combine(Path.GetTempPath(), "izaRSS_setup_x86.exe")))
        Assert.EndsWith("izaRSS_setup_x86.exe ", ran(0))
    End Sub

    <Fact>
    Public Sub LoadWithoutNetFrameworkInstallsItFirstForExcel64()
        ' Passing False means no exception is thrown when the key is already missing.
        Registry.LocalMachine.DeleteSubKeyTree(NetFramework4Key, False)
        Dim ran = RunInstaller("64", 2)
        Assert.EndsWith("dotNetFx40_Full_setup.exe /q", ran(0))
        Assert.EndsWith("izaRSS_setup_x64.exe ", ran(1))
    End Sub

    ' Shows the installer's window, as the program does, on the one thread that pumps messages for
    ' all tests, waits until it closes and for the stand-in installers that it started to report.
    Private Function RunInstaller(excel As String, installers As Integer) As String()
        ' Deleting the log first means only this run's lines are counted.
        File.Delete(ranLog)
        Environment.SetEnvironmentVariable("EXCEL_STUB", excel)
        Dim closed As New ManualResetEventSlim()
        ' Invoke returns once the form is shown on the UI thread, and the form then runs there by
        ' itself.
        ui.Invoke(New MethodInvoker(Sub()
                                        Dim form As New MainForm()
                                        AddHandler form.FormClosed, Sub() closed.Set()
                                        form.Show()
                                    End Sub))
        Assert.True(closed.Wait(60000))
        Dim watch = Stopwatch.StartNew()
        ' AndAlso binds tighter than OrElse, so the loop polls every 100 ms until the log holds
        ' the expected number of lines or 20 seconds have passed.
        Do Until File.Exists(ranLog) AndAlso File.ReadAllLines(ranLog).Length >= installers OrElse watch.ElapsedMilliseconds > 20000
            Thread.Sleep(100)
        Loop
        Return File.ReadAllLines(ranLog)
    End Function

    ' Windows Forms posts the download's events to the thread that first used it: that is this one.
    Private Shared Function StartUiThread() As Control
        Dim ready As New ManualResetEventSlim()
        Dim host As Control = Nothing
        Dim thread As New Thread(Sub()
                                     host = New Control()
                                     ' Creating the control here ties its handle to this thread,
                                     ' so Invoke on it runs code on this thread.
                                     host.CreateControl()
                                     ready.Set()
                                     ' Application.Run pumps messages for as long as the process
                                     ' lives, and IsBackground keeps this thread from holding the
                                     ' test process open.
                                     Application.Run()
                                 End Sub)
        thread.IsBackground = True
        thread.Start()
        ' Waiting here ensures host is assigned before it is returned.
        ready.Wait()
        Return host
    End Function
End Class
