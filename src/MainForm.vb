Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.Win32

''' <summary>
''' Walks the user through a web install of an Excel-based ordering tool. The Load handler refuses a
''' second instance, offers to force-close Excel and another resident app, reads a JSON install
''' manifest, and picks the x86 or x64 installer URL from the installed Excel. It then starts one
''' download on the shared WebClient: the .NET Framework 4 setup if the registry check fails,
''' otherwise the tool installer. DL1flag tells the completion handler which download just finished.
''' After a .NET download, a timer polls the setup process and starts the second download when it
''' exits.
''' </summary>
Public Class MainForm
    'APIのプロトタイプ宣言
    Private Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As IntPtr
    Private Declare Function GetExitCodeProcess Lib "kernel32" (ByVal hProcess As IntPtr, ByRef lpExitCode As Integer) As Integer
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Integer
    ''' <summary>
    ''' Standard Win32 values: the access right OpenProcess needs before GetExitCodeProcess, and the
    ''' exit code reported while a process is still running.
    ''' </summary>
    Const PROCESS_QUERY_INFORMATION As Long = &H400
    Const STILL_ACTIVE As Long = &H103

    ''' <summary>
    ''' One WebClient serves both downloads in turn; WithEvents routes its progress and completion
    ''' to the handlers below.
    ''' </summary>
    Private WithEvents _WebClient As System.Net.WebClient = New System.Net.WebClient
    ''' <summary>
    ''' Temp file that receives the current download and is then renamed before it is run.
    ''' </summary>
    Private OutputFilePath As String
    Private DownloadUrl As String
    Private WithEvents myTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Set only when the .NET setup is started; the timer handler reads it, so the timer must not
    ''' run before then.
    ''' </summary>
    Private NetFramework4Process As Process
    ''' <summary>
    ''' False while the .NET download or setup is still pending; True once the tool installer is the
    ''' active download.
    ''' </summary>
    Private DL1flag As Boolean = False
    Private DL2flag As Boolean = False

    Private Const apptitle = "ワンクリック一括発注支援ツール"
    Private Const x86Url = "update_url_x86"
    Private Const x64Url = "update_url_x64"

    ''' <summary>
    ''' Tries three XMLHTTP ProgIDs from newest to oldest and returns the first one whose creation
    ''' leaves Err.Number at 0. If none does, it returns Nothing.
    ''' </summary>
    Function CreateHttpObject()
        Err.Clear()

        Dim httpObj = CreateObject("MSXML2.ServerXMLHTTP.6.0")
        If (Err.Number = 0) Then
            CreateHttpObject = httpObj
            Exit Function
        End If
        Err.Clear()

        httpObj = CreateObject("MSXML2.ServerXMLHTTP")
        If (Err.Number = 0) Then
            CreateHttpObject = httpObj
            Exit Function
        End If
        Err.Clear()

        httpObj = CreateObject("MSXML2.XMLHTTP")
        If (Err.Number = 0) Then
            CreateHttpObject = httpObj
            Exit Function
        End If
        CreateHttpObject = Nothing
    End Function
    ''' <summary>
    ''' インストール情報を取得する
    ''' </summary>
    ''' <returns>JSON文字列</returns>
    Function GetInformationJson()
        Dim xmlHttp = CreateHttpObject()
        If (xmlHttp Is Nothing) Then
            GetInformationJson = ""
            Exit Function
        End If

        ' The third argument False makes the GET synchronous, so Send blocks until the reply
        ' arrives and responseText can be read straight after.
        Call xmlHttp.Open("GET", System.Configuration.ConfigurationManager.AppSettings("InformationUrl"), False)

        Try
            Call xmlHttp.Send()
        Catch ex As Exception
            ' A failed request gives an empty string, as a missing HTTP object does, so the
            ' caller's marker check rejects both.
            GetInformationJson = ""
            Exit Function
        End Try

        GetInformationJson = xmlHttp.responseText
    End Function

    'JSONを第１引数にもらって, 第２引数をキーに設定されている値を返却する
    Function GetEnvDataforJson(ByVal json As String, ByVal name As String)
        Dim html
        Dim span
        Dim jscode

        ' Reads one key from the JSON by running script in an htmlfile document. The JSON text
        ' becomes a script literal, and the value of the key is written into a span that the
        ' method then reads back.
        html = CreateObject("htmlfile")
        span = html.createElement("span")
        span.setAttribute("id", "result")
        Call html.appendChild(span)

        jscode = ""
        jscode = jscode & "var ary = " & json & ";"
        jscode = jscode & "function getValue(name) { return ary[name];}"
        jscode = jscode & "document.getElementById('result').innerText = getValue(""" & name & """);"

        ' Script errors are ignored, so bad JSON leaves the span with the text it was created
        ' with.
        On Error Resume Next
        Call html.parentWindow.execScript(jscode, "JScript")
        On Error GoTo 0

        GetEnvDataforJson = span.innerText
    End Function
    ''' <summary>
    ''' プロセスが終了するまで待機するShell()
    ''' </summary>
    ''' <param name="aCommand">実行コマンドライン</param>
    ''' <param name="aWindowstyle">ウィンドウスタイル</param>
    Private Sub ShellEnd(ByVal aCommand As String, Optional ByVal aWindowstyle As Integer = vbNormalFocus)
      Dim ProcID As Long
      Dim ProcHwnd As IntPtr
      Dim exitcode As Integer

        ' The limit allows up to 8191 characters; an 8192-character command is refused before
        ' anything starts.
        If Len(aCommand) > 8191 Then
            MsgBox("実行コマンドの文字数が8192文字を超えているため、実行に失敗しました。", vbOKOnly + vbCritical, "報告")
            Exit Sub
        End If

      ' Shell returns the process ID, and a handle is opened to it so the loop can poll its exit
      ' code.
      ProcID = Shell(aCommand, aWindowstyle)
      ProcHwnd = OpenProcess(PROCESS_QUERY_INFORMATION, 1, ProcID)

      On Error Resume Next
      ' Busy-waits while the exit code equals STILL_ACTIVE, and pumps messages with DoEvents so
      ' the form keeps repainting.
      Do
          GetExitCodeProcess(ProcHwnd, exitcode)
          System.Windows.Forms.Application.DoEvents()
      Loop While exitcode = STILL_ACTIVE
      CloseHandle(ProcHwnd)
      On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Every exit path closes the form. The successful path ends by starting an async download, and
    ''' the WebClient events carry on from there.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '二重起動の防止
        If Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName).Length > 1 Then
            Me.Close()
            Exit Sub
        End If

        'Excelが起動している場合は一旦すべて強制終了させる
        Dim myProcesses As Process() = Process.GetProcesses()

        Me.Text = "ワンクリック一括発注支援ツールWebインストーラー"
        ' Reading MainModule can throw for processes this one cannot inspect; the Catch logs the
        ' error and the loop moves on to the next process.
        For Each Proc In myProcesses
            Try
                If Proc.MainModule.ModuleName.ToLower.IndexOf("excel.exe") <> -1 Then
                    If MsgBoxResult.Yes = MsgBox("Excelが起動しています。プロセスを強制的に終了させてよろしいですか？" + vbCrLf + "(作業中のデータが失われる可能性があります。)", vbInformation + vbYesNo, apptitle + "　インストーラー") Then
                        ' taskkill /IM ends every instance with that image name at once. ShellEnd
                        ' blocks until cmd exits, so the scan resumes only after they are gone.
                        ShellEnd("cmd.exe /c taskkill /F /IM EXCEL.EXE", vbNormalFocus)
                    Else
                        MsgBox("恐れ入りますが、Excelをすべて終了させてから再度実行してください", vbOKOnly + vbCritical, apptitle + "　インストールエラー")
                        Me.Close()
                        Exit Sub
                    End If
                End If
                If Proc.MainModule.ModuleName.ToLower.IndexOf("izarssapp.exe") <> -1 Then
                    If MsgBoxResult.Yes = MsgBox("izaRSS設定アプリが常駐しています。プロセスを強制的に終了させてよろしいですか？" + vbCrLf + "(作業中のデータが失われる可能性があります。)", vbInformation + vbYesNo, apptitle + "　インストーラー") Then
                        ShellEnd("cmd.exe /c taskkill /F /IM izarssapp.EXE", vbNormalFocus)
                    Else
                        MsgBox("恐れ入りますが、izaRSS設定アプリを終了させてから再度実行してください", vbOKOnly + vbCritical, apptitle + "　インストールエラー")
                        Me.Close()
                        Exit Sub
                    End If
                End If
            Catch ex As Exception
                System.Console.WriteLine("インストーラーエラー: {0}", ex.Message)
            End Try
        Next

        '情報を取得
        Dim strMasterData As String = GetInformationJson()
        ' The JSON counts as valid only if it contains this key name as text. An empty string from
        ' a failed fetch fails this test.
        If (strMasterData.IndexOf("izaRSSaddin_required_version_force") = -1) Then
            MsgBox("インストール情報が読み込めませんでした。恐れ入りますが公式サイト(http://www.official-site.example)などの公式情報をご確認下さい。", vbOKOnly + vbCritical, "致命的なエラー")
            Me.Close()
            Exit Sub
        End If

        'Check Excel is installed....
        Dim xlapp
        xlapp = Nothing

        'Case Microsoft Office
        Try
            xlapp = CreateObject("Excel.Application")
        Catch ex As Exception

        End Try

        'Case Kingsoft Office
        If (xlapp Is Nothing) Then
            ' Used only when the plain ProgID fails: tries versioned ProgIDs from 15 upward and
            ' keeps the first that creates an object, e.g. stopping at Excel.Application.16 if .15
            ' throws.
            For i As Integer = 15 To 100
                Try
                    xlapp = CreateObject("Excel.Application." & i)
                Catch ex As Exception
                    Continue For
                End Try
                Exit For
            Next i
        End If

        If (xlapp Is Nothing) Then
            MsgBox("Excelがインストールされていません。Excelをインストールの上、再度インストールしてください。", MsgBoxStyle.Critical)
            Me.Close()
            Exit Sub
        Else
            'Excelが32/64なので情報取得時のdefaultはPC版に設定, さらにx64の場合はURLを差し替える
            Try
                ' A numeric Hinstance selects the x86 key. A non-numeric value or an exception
                ' selects the x64 key.
                If (IsNumeric(xlapp.Hinstance)) Then
                    DownloadUrl = GetEnvDataforJson(strMasterData, x86Url)
                Else
                    DownloadUrl = GetEnvDataforJson(strMasterData, x64Url)
                End If
            Catch ex As Exception
                DownloadUrl = GetEnvDataforJson(strMasterData, x64Url)
            End Try

            ' The Excel instance was needed only for this probe, so it is quit here.
            xlapp.Application.Quit
            xlapp = Nothing
        End If

        ' DownloadUrl is already set in both branches, because the timer path reads it later after
        ' the .NET setup.
        If (Not IsInstalledNetFramework4FromRegistry()) Then
            ''構築したインストール環境にNetFramework4.0がない時
            OutputFilePath = System.IO.Path.GetTempFileName()
            ' Branch with no .NET 4: DL1flag stays False, so the completion handler treats this
            ' file as the .NET setup.
            Dim myUri As System.Uri = New System.Uri(System.Configuration.ConfigurationManager.AppSettings("NetFramework4Url"))
            ''ダウンロード
            Try
                _WebClient.DownloadFileAsync(myUri, OutputFilePath)
            Catch ex As System.Exception
                System.Windows.Forms.MessageBox.Show(ex.Message, "インストーラーエラー", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand)
            End Try
        Else
            ''構築したインストール環境に NetFramework4があるとき
            DL1flag = True
            ' DL1flag is set before the download starts, so its completion handler runs the tool
            ' installer directly.
            OutputFilePath = System.IO.Path.GetTempFileName()
            Dim myUri As System.Uri = New System.Uri(DownloadUrl)
            ''ダウンロード
            Try
                _WebClient.DownloadFileAsync(myUri, OutputFilePath)
            Catch ex As System.Exception
                System.Windows.Forms.MessageBox.Show(ex.Message, "インストーラーエラー", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand)
            End Try
            pgbarDownload.Style = ProgressBarStyle.Continuous
        End If
    End Sub

    Private Sub _WebClient_DownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs) Handles _WebClient.DownloadProgressChanged

        ' ProgressPercentage is 0 to 100, matching the bar's default range; the label shows bytes
        ' received against the total.
        Me.pgbarDownload.Value = e.ProgressPercentage
        Me.MessageLabel.Text = "必要なファイルをダウンロードしています。しばらくお待ち下さい。" & vbCrLf & vbCrLf
        Me.MessageLabel.Text &= e.BytesReceived.ToString() & " / " & e.TotalBytesToReceive.ToString()
    End Sub
    Private Sub TimerEventProcessor(ByVal myObject As Object, ByVal myEventArgs As EventArgs) Handles myTimer.Tick

        ' WaitForExit(1) waits at most 1 ms, so each 100 ms tick only checks whether the setup has
        ' finished. On exit it starts the tool download and stops the timer so that download
        ' starts only once.
        If NetFramework4Process.WaitForExit(1) Then
            Windows.Forms.Cursor.Current = Cursors.Default
            DL1flag = True
            OutputFilePath = System.IO.Path.GetTempFileName()
            Dim myUri As System.Uri = New System.Uri(DownloadUrl)
            'ダウンロード
            Try
                _WebClient.DownloadFileAsync(myUri, OutputFilePath)
            Catch ex As System.Exception
                System.Windows.Forms.MessageBox.Show(ex.Message, "インストーラーエラー", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand)
            End Try
            pgbarDownload.Style = ProgressBarStyle.Continuous
            myTimer.Stop()
        End If
    End Sub
    ''' <summary>
    ''' A cancelled or failed download closes the form. A successful one branches on DL1flag to run
    ''' either the .NET setup or the tool installer.
    ''' </summary>
    Private Sub _WebClient_DownloadFileCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs) Handles _WebClient.DownloadFileCompleted
        '取消の場合の例外の型は、"System.Net.WebException"が入っている
        If e.Cancelled Then
            Me.MessageLabel.Text = "ダウンロードは中止されました"
            Me.Close()
            Exit Sub
        Else
            If e.Error Is Nothing Then
                Me.MessageLabel.Text = "ダウンロードが完了しました。ダウンロードしたインストーラーを実行します。"
            Else
                Me.MessageLabel.Text = e.Error.Message
                MsgBox(e.Error.Message, vbOKOnly + vbCritical, "ダウンロードエラー")
                Me.Close()
                Exit Sub
            End If
        End If
        Me.pgbarDownload.Value = 100
        If (DL1flag = False) Then
            ''NetFrame4のインストール
            Me.MessageLabel.Text = "Microsoft .NET Framework 4のインストールを実行中・・・しばらくお待ち下さい。"
            'インストーラーのファイル名をわかりやすいものに変更
            Dim dest As String = System.IO.Path.GetDirectoryName(OutputFilePath) & "\dotNetFx40_Full_setup.exe"
            ' Deletes any earlier copy so the rename cannot collide; an error here, such as no
            ' existing file, is ignored.
            Try
                My.Computer.FileSystem.DeleteFile(dest)
            Catch ex As System.Exception
            End Try
            Try
                Windows.Forms.Cursor.Current = Cursors.WaitCursor
                My.Computer.FileSystem.RenameFile(OutputFilePath, System.IO.Path.GetFileName(dest))
                ' Runs the .NET setup with /q and does not wait. The timer started below watches
                ' this process.
                NetFramework4Process = System.Diagnostics.Process.Start(dest, "/q")
            Catch exx As System.Exception
                MsgBox("インストールが正常に行われませんでした。" & vbCrLf & "再度インストーラーを実行して下さい。", vbOKOnly + vbInformation, "インストーラーエラー")
                Me.Close()
                Exit Sub
            End Try
            pgbarDownload.Style = ProgressBarStyle.Marquee
            pgbarDownload.MarqueeAnimationSpeed = 50
            ' Marquee style because the setup reports no progress; the timer checks for exit every
            ' 100 ms.
            myTimer.Interval = 100  ' in miliseconds
            myTimer.Start()
        Else
            'ファイル名をわかりやすいものに変更
            Dim dest As String = System.IO.Path.GetDirectoryName(OutputFilePath) & "\" & System.IO.Path.GetFileName(DownloadUrl)
            ' Drops a query string from the file name: a URL ending in setup.exe?v=2 gives
            ' setup.exe.
            If (0 <= dest.IndexOf("?")) Then
                dest = dest.Substring(0, dest.IndexOf("?"))
            End If

            Try
                My.Computer.FileSystem.DeleteFile(dest)
            Catch ex As System.Exception
            End Try
            Try
                My.Computer.FileSystem.RenameFile(OutputFilePath, System.IO.Path.GetFileName(dest))

                System.Diagnostics.Process.Start(dest)
            Catch ex As System.Exception
                MsgBox("インストールが正常に行われませんでした。(" & dest  & ")" & vbCrLf & "再度インストーラーを実行して下さい。", vbOKOnly + vbInformation, "インストーラーエラー")
            End Try
            ' The form closes whether or not the installer started; the launched installer carries
            ' on by itself.
            Me.Close()
        End If

    End Sub

    'レジストリから.NET Framework 4.0の判定
    Private Shared Function IsInstalledNetFramework4FromRegistry() As Boolean
        Dim result As Boolean
        Dim key As RegistryKey

        ' Opened read-only; a missing key counts as not installed.
        key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\1041", False)
        If key Is Nothing Then
            '.NET Framework 4.0はインストールされていない
            result = False
        Else
            ' The key is judged by its Release value: 461308 or higher counts as installed,
            ' anything lower does not.
            If key.GetValue("Release") < 461308 Then
                '.NET Framework 4.0はインストールされていない
                result = False
            Else
                '.NET Framework 4.0がインストールされている
                result = True
            End If
            key.Close()
        End If

        Return result
    End Function
End Class
