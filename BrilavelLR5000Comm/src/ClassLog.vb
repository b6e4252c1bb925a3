''' <summary>
''' Appends exception reports to a daily CSV-named text file and deletes old log files month by
''' month. By default the file goes in a Log folder under the current directory and is named after
''' the date when the instance was created, in yyyyMMdd.csv form. Passing an ExceptionEA to the
''' constructor can override the folder and file name, and writes that exception immediately.
''' ClearLog works only from remainMonth and deleteMonthPeriod, so a fixed range of past months is
''' removed on each call.
''' </summary>
Public Class ClassLog
    ''' <summary>対象拡張子</summary>
    ''' <remarks>ログファイル生成関数で使用するファイル拡張子(ドットはいらない)</remarks>
    Private Const extString As String = "csv"

    ''' <summary>例外情報</summary>
    ''' <remarks></remarks>
    Private ea As ExceptionEA = New ExceptionEA
    ''' <summary>ログフォルダ</summary>
    ''' <remarks>ログ出力するためのフォルダ(カレントディレクトリのサブフォルダ)</remarks>
    Private Const LogFolderName As String = "Log"
    ''' <summary>ログフォルダ</summary>
    ''' <remarks></remarks>
    Private LogOutFolder As String = IO.Path.Combine(IO.Directory.GetCurrentDirectory, LogFolderName)
    ''' <summary>ログファイル名</summary>
    ''' <remarks></remarks>
    Private LogOutFileName As String = String.Format("{0:D4}{1:D2}{2:D2}.{3}", _
                                                     Date.Now.Year, _
                                                     Date.Now.Month, _
                                                     Date.Now.Day, _
                                                     extString)
    ''' <summary>最新情報を保持する残存月数</summary>
    ''' <remarks>この値以前の月データは次回のクリア処理で削除される</remarks>
    Private remainMonth As Integer = -12
    ''' <summary>削除月数</summary>
    ''' <remarks>前回の削除処理から現在の削除すべき月数</remarks>
    Private deleteMonthPeriod As Integer = 6
    Public Sub New()
    End Sub
    ''' <summary>
    ''' A blank folder or file name in the argument keeps the default value. The argument's
    ''' exception is logged as soon as the instance is built.
    ''' </summary>
    Public Sub New(ByVal _ea As ExceptionEA)
        ea = _ea
        If Not String.IsNullOrWhiteSpace(ea.LogFolder) Then
            LogOutFolder = ea.LogFolder
        End If
        If Not String.IsNullOrWhiteSpace(ea.LogFileName) Then
            LogOutFileName = ea.LogFileName
        End If
        OutLogMessage()
    End Sub
    ''' <summary>ログメッセージ出力</summary>
    ''' <remarks></remarks>
    Public Sub OutLogMessage()
        OutLogMessage(ea)
    End Sub
    ''' <summary>ログメッセージ出力</summary>
    ''' <remarks></remarks>
    Public Sub OutLogMessage(ByVal exea As ExceptionEA)
        Dim dt As Date = Date.Now
        ' Each entry records the time to the millisecond, then the exception source, message and
        ' stack trace, with each on its own line.
        Dim strTime As String = String.Format("{0:D4}/{1:D2}/{2:D2} {3:D2}:{4:D2}:{5:D2}.{6:D3}", _
                dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, dt.Second, dt.Millisecond)
        Dim Message As String = String.Format("{0} {1}:{2}{3}", _
                                              strTime, _
                                              exea.excpt.Source, _
                                              exea.excpt.Message & vbNewLine, _
                                              exea.excpt.StackTrace & vbNewLine)
        ' The folder is created on demand, so the first write also works when the Log folder does
        ' not exist yet.
        If Not IO.Directory.Exists(LogOutFolder) Then IO.Directory.CreateDirectory(LogOutFolder)
        WriteLogMessage(Message)

    End Sub
    ''' <summary>ログメッセージ書き込み</summary>
    ''' <param name="Message"></param>
    ''' <remarks></remarks>
    Private Sub WriteLogMessage(ByVal Message As String)
        Try
            Dim f As String = IO.Path.Combine(LogOutFolder, LogOutFileName)
            Dim enc As Text.Encoding = Text.Encoding.GetEncoding("shift_jis")
            ' Appends in Shift_JIS and creates the file if it is missing.
            IO.File.AppendAllText(f, Message, enc)
        Catch ex As Exception
            Dim msg As String = Reflection.Assembly.GetExecutingAssembly.Location & ":" & _
                                "WriteLogMessage():" & _
                                ex.Message & vbNewLine & _
                                ex.TargetSite.ToString & vbNewLine & _
                                ex.StackTrace

        End Try
    End Sub
    ''' <summary>古いログファイルを削除する</summary>
    ''' <remarks>非同期処理は行わないため、equeで実行すること</remarks>
    Public Sub ClearLog()
        Dim nowDate As Date = Date.Now	'現月
        nowDate = nowDate.AddMonths(remainMonth)	'残す月数前の月データ(※前回の実行時にはここまでは削除するデータが存在する)

        Dim i As Integer
        '今回削除を期待する開始月数から削除月数分まで削除処理を行う
        For i = 0 To deleteMonthPeriod - 1
            Call DeleteMonthLogFile(nowDate.AddMonths(i * -1))	'実際にログファイルを削除するのは、このプロシージャのみ
        Next
    End Sub
    ''' <summary>指定された年月のログファイルをすべて削除する</summary>
    ''' <param name="d">削除対象月を含む任意の日付</param>
    ''' <remarks></remarks>
    Private Sub DeleteMonthLogFile(ByVal d As Date)
        Try
            ' The "*" argument ignores the D2 format, so the pattern becomes year and month
            ' followed by "*" and ".csv", which matches every day of that month.
            Dim globPattern As String = String.Format("{0:D4}{1:D2}{2:D2}.{3}", d.Year, d.Month, "*", extString)
            ' A missing log folder makes GetFiles throw, and the Catch below skips the deletion.
            Dim files() As String = IO.Directory.GetFiles(LogOutFolder, globPattern)
            If files Is Nothing Then Exit Sub

            Dim i As Integer
            For i = 0 To files.Length - 1
                Call IO.File.Delete(files(i))
            Next
        Catch ex As Exception
            'ファイルの削除ができない場合は見送る
        End Try
    End Sub
End Class
''' <summary>
''' Carries an exception to ClassLog together with an optional log folder and file name. Empty
''' strings mean the defaults are used.
''' </summary>
Public Class ExceptionEA
    Inherits EventArgs
    ''' <summary>例外情報オブジェクト</summary>
    ''' <remarks></remarks>
    Public excpt As Exception = New Exception
    ''' <summary>ログファイルを準備する場合のディレクトリ名</summary>
    ''' <remarks></remarks>
    Public LogFolder As String = ""
    ''' <summary>ログファイルを準備する場合のファイル名</summary>
    ''' <remarks></remarks>
    Public LogFileName As String = ""
End Class
