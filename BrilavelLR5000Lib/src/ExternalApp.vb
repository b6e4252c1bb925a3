' Starts, watches and ends one external program through a Process it owns, and offers shared
' helpers that open files through ShellExecute, find a running program by name and bring its
' window forward. An instance keeps a folder and a file name from its constructor. OpenApp starts
' the program and holds it in hProcess until CloseApp, Dispose, a failed start or the program's
' own exit passes through CloseProcess, which clears it. While hProcess is set, OpenApp returns
' True without starting anything and GetAppExist reports True. When the program exits by itself,
' the Exited handler releases the Process first and then raises ApplicationExited.
Imports System.IO
Imports System.Runtime.InteropServices

''' --------------------------------------------------------------
''' <Summary>
''' 外部アプリケーションを操作するためのクラス。 
''' 操作したいアプリケーションの実行ファイルのパスと名前を
'''  与えて初期化する。
''' </Summary>
''' <remarks>
''' </remarks>
''' 
''' --------------------------------------------------------------
Public Class ExternalApp
    ''' <summary>
    ''' Raised from the Exited handler only after CloseProcess has run, so handlers already see
    ''' GetAppExist return False. No SynchronizingObject is set, so Process raises Exited on a
    ''' thread-pool thread, and handlers that touch forms must marshal to the UI thread.
    ''' </summary>
    Event ApplicationExited(ByVal sender As ExternalApp)

    ''' <summary>
    ''' These default to empty strings, so a Nothing argument to either constructor leaves "" rather
    ''' than Nothing. OpenApp uses AppPath as the working folder and AppName as the file to start.
    ''' </summary>
    Private AppPath As String = ""
    Private AppName As String = ""

    ''' <summary>
    ''' The one program this instance owns; Nothing means none is held. WithEvents binds
    ''' hProcess_Exited to whichever Process is assigned here, and assigning Nothing detaches that
    ''' handler.
    ''' </summary>
    Private WithEvents hProcess As Process

    '------------------------------------
    ' 外部アプリケーション起動時に 
    ' API ShowWindow に渡す定数を定義します
    '------------------------------------
    Private Const SW_HIDE = 0
    ''' <summary>
    ''' The short FileOpen overload passes this to ShellExecute as the show command.
    ''' </summary>
    Private Const SW_SHOWNORMAL = 1
    '
    Private Const ERROR_memory = 0                  ' メモリ不足
    Private Const ERROR_FILE_NOT_FOUND = 2          ' ファイルが見つからない
    Private Const ERROR_PATH_NOT_FOUND = 3          ' パスが見つからない
    Private Const ERROR_BAD_FORMAT = 11
    Private Const SE_ERR_ACCESSDENIED = 5           ' オペレーティングシステムが指定されたファイルへのアクセスを拒否しました。
    Private Const SE_ERR_ASSOCINCOMPLETE = 27       ' ファイル名の関連付けが不完全または無効です。
    Private Const SE_ERR_DDEBUSY = 30               ' 他の DDE トランザクションの処理中のため、DDE トランザクションを完了できませんでした。
    Private Const SE_ERR_DDEFAIL = 29               ' DDE トランザクションが失敗しました。
    Private Const SE_ERR_DDETIMEOUT = 28            ' 要求がタイムアウトしたので、DDE トランザクションを完了できませんでした。
    Private Const SE_ERR_DLLNOTFOUND = 32           ' 指定されたダイナミックリンク ライブラリが見つかりませんでした。
    Private Const SE_ERR_FNF = 2                    ' 指定されたファイルが見つかりませんでした。
    Private Const SE_ERR_NOASSOC = 31               ' 指定されたファイル拡張子に関連付がない、または印刷できません。
    Private Const SE_ERR_OOM = 8                    ' 操作を完了するのに十分なメモリがありません。
    Private Const SE_ERR_PNF = 3                    ' 指定されたパスが見つかりませんでした。
    Private Const SE_ERR_SHARE = 26                 ' 共有違反が発生しました。
    '
    Private Const SW_RESTORE = 9
    '

#Region "Declare"

#Region "API関数のstatic"

#Region "コメント"
    '
    ' Win32 API の定数宣言とモジュールレベル関数の宣言
    '
    ' UNICODE と ANSI バージョンの GetWindowText API は
    ' stdcall 呼び出し規約を使用するため、
    '
    '     Declare [Function | Sub]
    '    [Ansi | Unicode | Auto] _
    '     [CallingConvention : [Cdecl | StdCall]] _
    '     Lib "libname" [Alias "aliasname"] _
    '     [([arglist])] [As DataType]
    '
    ' EntryPoint 修飾子を使用する必要があります。
    ' 
#End Region
    '
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Integer, _
                                                                                   <MarshalAs(UnmanagedType.LPStr)> ByVal lpOperation As String, _
                                                                                   <MarshalAs(UnmanagedType.LPStr)> ByVal lpFile As String, _
                                                                                   <MarshalAs(UnmanagedType.LPStr)> ByVal lpParameters As String, _
                                                                                   <MarshalAs(UnmanagedType.LPStr)> ByVal lpDirectory As String, _
                                                                                   ByVal nShowCmd As Integer) As Integer

    ''' <summary>
    ''' WakeupProcessWindow uses these three calls: IsIconic tests whether a window is minimized,
    ''' ShowWindowAsync restores it, and SetForegroundWindow activates it.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SetForegroundWindow")> _
    Private Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean '実行中ファイルに飛ぶ
    End Function

    <DllImport("user32.dll", EntryPoint:="ShowWindowAsync")> _
    Private Shared Function ShowWindowAsync(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean     '実行中ファイルに飛ぶ
    End Function

    <DllImport("user32.dll", EntryPoint:="IsIconic")> _
    Private Shared Function IsIconic(ByVal hWnd As IntPtr) As Integer                                        '実行中ファイルに飛ぶ
    End Function

    <DllImport("user32.dll", EntryPoint:="OpenIcon")> _
    Private Shared Function OpenIcon(ByVal hWnd As IntPtr) As Integer                                        '最小化状態を開く
    End Function

    <DllImport("user32.dll", EntryPoint:="SendMessage")> _
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal wMsg As Integer, _
                                        ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean        '実行中のアプリケーションを終了させる
    End Function

#End Region

#End Region

#Region "コンストラクタ"
    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' 外部アプリケーションを操作するためのコンストラクタ。
    ''' </summary>
    ''' <param name="app_path">       実行fileのパス </param>
    ''' <param name="app_name">       実行file名 </param>
    ''' <remarks>
    ''' </remarks>
    ''' -------------------------------------------------------------------------
    Sub New(ByVal app_path As String, ByVal app_name As String)

        ' Values are stored as given, with no separator added. OpenApp uses app_path as the
        ' working folder and app_name as the file to start.
        If (app_path IsNot Nothing) Then
            AppPath = app_path
        End If

        If (app_name IsNot Nothing) Then
            AppName = app_name
        End If

    End Sub

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' 外部アプリケーションを操作するためのコンストラクタ。
    ''' </summary>
    ''' <param name="app_name">       実行file名 </param>
    ''' <remarks>
    ''' </remarks>
    ''' -------------------------------------------------------------------------
    Sub New(ByVal app_name As String)

        ' A Nothing argument leaves both fields as "". A later OpenApp then has an empty file
        ' name, Process.Start throws, and OpenApp's catch rethrows the error.
        If (app_name IsNot Nothing) Then

            ' Splits a full path into folder and file name. Example: "C:\Tools\app.exe" gives
            ' AppPath "C:\Tools\" and AppName "app.exe". A bare "app.exe" has an empty folder,
            ' so AppPath stays "" and the current folder is used.
            AppPath = Path.GetDirectoryName(app_name)
            If (AppPath <> "") Then AppPath &= "\"
            AppName = Path.GetFileName(app_name)
        End If
    End Sub
#End Region

#Region "インスタンスの破棄"
    ''' <summary>
    ''' This class does not implement IDisposable, so callers must call this method themselves. If a
    ''' program is held, CloseProcess kills it when it is still running.
    ''' </summary>
    Public Overridable Sub Dispose()

        If (hProcess IsNot Nothing) Then
            CloseProcess()
        End If

    End Sub
#End Region

#Region "起動・終了"
    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' 外部アプリケーションを起動する関数。
    ''' </summary>
    ''' <param name="strCommanLine"> 起動時のコマンドライン  </param>
    ''' <returns> 起動できればtrueを返す</returns>
    ''' <remarks>
    '''        起動するアプリケーションのパス＝AppPath
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Overridable Function OpenApp(ByVal strCommanLine As String, _
                    ByVal fWait As Boolean) As Boolean

        ' Once a program is held, a second call returns True without starting another one, and the
        ' new command line and fWait are ignored.
        If (hProcess IsNot Nothing) Then
            Return True
        End If

        hProcess = New Process
        '
        With hProcess.StartInfo
            .FileName = AppName
            .CreateNoWindow = True
            .Arguments = strCommanLine
            .ErrorDialog = False    ' エラー発生時にはException発生とする
            .WorkingDirectory = AppPath
            .WindowStyle = ProcessWindowStyle.Normal
        End With

        ' Process raises Exited only when this is set. Without it, hProcess_Exited never runs and
        ' hProcess stays set after the program ends on its own.
        hProcess.EnableRaisingEvents = True

        Try
            hProcess.Start()
            If (fWait) Then

                ' Blocks until the program's message loop is waiting for input. If the program has
                ' no message loop, WaitForInputIdle throws, and the catch below ends the
                ' just-started program through CloseProcess.
                hProcess.WaitForInputIdle()

            End If

        Catch ex As Exception

            ' Callers receive a plain Exception carrying only the message. The original
            ' exception type and stack trace are not kept, and no program is held.
            CloseProcess()
            Throw New Exception(ex.Message)

        End Try
        '
        Return True

    End Function

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' 外部アプリケーションを正常終了させる関数
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Public Sub CloseApp()
        '
        If (hProcess Is Nothing) Then
            ' With no program held, CloseApp does nothing. Otherwise CloseMainWindow asks for a
            ' normal close; it returns False when there is no main window or the request cannot be
            ' posted, and then the program is killed.
            Return
        End If
        '
        If (hProcess.CloseMainWindow() = False) Then
            '
            hProcess.Kill()

        Else
            ' The program accepted the close request, and hProcess_Exited releases it when it ends.
            Return
        End If

        '外部アプリケーションのインスタンス hProcess の不要となったリソースを解放し、
        'アプリケーションをガベージコレクションに登録します
        CloseProcess()

    End Sub
#End Region

#Region "プロセスの破棄"
    ''' <summary>
    ''' This always ends with hProcess cleared, whether or not the program was still running. It
    ''' runs from CloseApp, Dispose, a failed OpenApp and the Exited handler.
    ''' </summary>
    Private Sub CloseProcess()

        'プロセスを停止
        If (hProcess Is Nothing) Then
            ' Returning here makes repeated calls harmless once hProcess has been cleared.
            Return
        End If

        Try
            ' Kill throws when the program has already ended, as on the path from the Exited
            ' handler or after CloseApp's own Kill. The empty catch lets Finally release the
            ' Process anyway.
            hProcess.Kill()

        Catch ex As Exception


        Finally
            '外部アプリケーションのインスタンス hProcess の不要となったリソースを解放し、
            'アプリケーションをガベージコレクションに登録します

            Try
                ' Close and Dispose free the Process object's resources. Errors from either are
                ' ignored so that the next line still runs.
                hProcess.Close()
                hProcess.Dispose()

            Catch exp As Exception

            End Try

            ' Assigning Nothing through the WithEvents field also removes the Exited handler from
            ' the released Process. It lets OpenApp start a new program.
            hProcess = Nothing

        End Try

    End Sub
#End Region

#Region "アプリケーション存否チェック"
    ''' <summary>
    ''' Reflects only the hProcess field, not a live query of the operating system.
    ''' </summary>
    Public Function GetAppExist() As Boolean
        '
        Return hProcess IsNot Nothing

    End Function

    '
    Private Sub hProcess_Exited(ByVal sender As Object, ByVal e As System.EventArgs) Handles hProcess.Exited
        '
        '外部アプリケーションプロセスの終了
        CloseProcess()
        ' Raised after the release, so a handler may call OpenApp again to restart the program.
        RaiseEventAppExited()
    End Sub

#End Region

#Region "イベント"
    Private Sub RaiseEventAppExited()

        RaiseEvent ApplicationExited(Me)

    End Sub
#End Region

#Region "プロパティ"
    Public ReadOnly Property ApplicationPath() As String
        Get

            ' With the one-argument constructor this ends in "\", or is "" for a bare file name.
            ' The two-argument form returns the folder as it was given.
            Return AppPath
        End Get
    End Property

    ''' <summary>
    ''' 外部アプリケーションのWindowハンドル
    ''' </summary>
    Public ReadOnly Property ApplicationWindowHandle() As IntPtr
        Get
            ' Requires a held program; with hProcess set to Nothing, this access throws
            ' NullReferenceException. The value is IntPtr.Zero when the program has no main
            ' window.
            Return hProcess.MainWindowHandle
        End Get

    End Property
#End Region

#Region "スタティックメソッド"

#Region "ファイルを関連付けられたアプリケーションで開く"
#Region " 関数／サブルーチン名：FileOpen"
    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' ファイルを関連付けられたアプリケーションで開く
    ''' </summary>
    ''' <param name="a_handle"></param>
    ''' <param name="file_name"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    '''
    ''' ------------------------------------------------------------------------
    Public Shared Sub FileOpen(ByVal a_handle As Integer, _
                                ByVal file_name As String)

        Try

            ' Uses the "OPEN" verb with no parameters and a normally shown window. The catch
            ' rewraps errors and keeps only their message.
            FileOpen(a_handle, file_name, Nothing, SW_SHOWNORMAL)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Sub

    Public Shared Sub FileOpen(ByVal a_handle As Integer, _
                        ByVal file_name As String, _
                        ByVal command_line_option As String, _
                        ByVal showCmd As Integer)

        ' The -1 start value never reaches the check below, because a throwing call rethrows
        ' first.
        Dim ret As Integer = -1

        Try
            '
            ret = ShellExecute(a_handle, "OPEN", file_name, command_line_option, Nothing, showCmd)
            '
        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

        ' Success values are above 32. For example, 42 passes; 31 (SE_ERR_NOASSOC) throws with the
        ' no-association message; a failure code not listed in GetFileOpenError, such as 1, throws
        ' with an empty message.
        If (ret <= SE_ERR_DLLNOTFOUND) Then
            '
            Throw New Exception(ExternalApp.GetFileOpenError(ret))
            '
        End If
        ''
    End Sub


    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' アプリケーションファイルのOpen error 内容出力処理
    ''' </summary>
    ''' <param name="err_num">Open関数からのError code</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' ------------------------------------------------------------------------
    Public Shared Function GetFileOpenError(ByVal err_num As Integer) As String

        ' Unknown codes fall to Case Else and return "".
        Dim errMessage As String = ""

        ' Codes 2 and 3 are matched by the ERROR_ constants, whose values SE_ERR_FNF and
        ' SE_ERR_PNF share.
        Select Case err_num
            Case ERROR_memory
                errMessage = "メモリ不足です。"

            Case ERROR_FILE_NOT_FOUND
                errMessage = "指定されたファイルが見つかりませんでした。"

            Case ERROR_PATH_NOT_FOUND
                errMessage = "指定されたパスが見つかりませんでした。"

            Case ERROR_BAD_FORMAT
                errMessage = "exe ファイルが無効です。Win32 の .exe ではないか、" & _
                            ".exe イメージ内にエラーがあります。"

            Case SE_ERR_ACCESSDENIED
                errMessage = "オペレーティングシステムが、指定されたファイルへのアクセスを" & _
                "拒否しました。"

            Case SE_ERR_ASSOCINCOMPLETE
                errMessage = "ファイル名の関連付けが不完全または無効です。"

            Case SE_ERR_DDEBUSY
                errMessage = "ほかの DDE トランザクションが現在処理中なので、DDE トランザ" & _
                "クションを完了できませんでした。"

            Case SE_ERR_DDEFAIL
                errMessage = "DDE トランザクションが失敗しました。"

            Case SE_ERR_DDETIMEOUT
                errMessage = "要求がタイムアウトしたので、DDE トランザクションを完了できません" & _
                "でした。"

            Case SE_ERR_DLLNOTFOUND
                errMessage = "指定されたダイナミックリンクライブラリ（DLL）が見つかりませんでし" & _
                "た。"

            Case SE_ERR_NOASSOC
                errMessage = "指定されたファイル拡張子に関連付けられたアプリケーションがありません。" & _
                "印刷可能ではないファイルを印刷しようとした場合も、このエラーが返ります。"

            Case SE_ERR_OOM
                errMessage = "操作を完了するのに十分なメモリがありません。"

            Case SE_ERR_SHARE
                errMessage = "共有違反が発生しました。"

            Case Else

        End Select
        '

        Return errMessage

    End Function

#End Region
#End Region

#Region "既に起動しているか調べて、既に起動していればWindowをアクティブ表示する"

    ''' <summary>
    ''' GetProcessesByName takes a process name without the ".exe" extension. A lookup error or no
    ''' match returns Nothing; with several matches, the first array entry is returned.
    ''' </summary>
    Public Shared Function GetPreviousProcess(ByVal a_ProcessName As String) As Diagnostics.Process

        Dim processList() As Diagnostics.Process

        Try
            processList = Process.GetProcessesByName(a_ProcessName)

        Catch ex As Exception
            '
            Return Nothing
            '
        End Try

        If (processList.Length < 1) Then

            Return Nothing

        End If
        '
        Return processList(0)

    End Function

    ''' <summary>
    ''' Uses the same lookup as GetPreviousProcess but only reports whether a match exists. A lookup
    ''' error reports False.
    ''' </summary>
    Public Shared Function ProcessExists(ByVal a_ProcessName As String) As Boolean

        Dim processList() As Diagnostics.Process

        Try
            processList = Process.GetProcessesByName(a_ProcessName)

        Catch ex As Exception
            '
            Return False
            '
        End Try

        Return (processList.Length > 0)

    End Function


    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' 外部アプリケーションプロセスの開始メソッド
    ''' </summary>
    ''' <param name="ExeFileName">実行ファイル名</param>
    ''' <param name="strCommandLine">起動時のコマンドライン</param>
    ''' <remarks></remarks>
    ''' ------------------------------------------------------------------------
    Public Shared Sub OpenProcess(ByVal ExeFileName As String, ByVal strCommandLine As String)

        ' Errors from Process.Start are swallowed, so the caller gets no signal when the start
        ' fails.
        Try
            System.Diagnostics.Process.Start(ExeFileName, strCommandLine)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Activates a program already running under a_processName. If none is found, it starts
    ''' ExeFilePath with strCommandLine; the arguments are used only on that path.
    ''' </summary>
    Public Shared Sub WakeupProcessWindow(ByVal a_processName As String, _
                                          ByVal ExeFilePath As String, _
                                          ByVal strCommandLine As String)

        Dim proc As System.Diagnostics.Process = GetPreviousProcess(a_processName)

        If (proc Is Nothing) Then
            OpenProcess(ExeFilePath, strCommandLine)
            '
            Return
        End If
        '
        Try
            '
            Dim hWnd As IntPtr = proc.MainWindowHandle

            ' IsIconic returns nonzero for a minimized window, which is restored to its normal
            ' size before it is activated.
            If (IsIconic(hWnd) <> 0) Then
                ShowWindowAsync(hWnd, SW_RESTORE)
            End If

            SetForegroundWindow(hWnd)

        Catch ex As Exception

        End Try

    End Sub
#End Region

#End Region

End Class
