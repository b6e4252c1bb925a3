' Starts LR5000Viewer.exe from the given startup folder for one record file, and can limit the
' viewer to a table view. Run checks the input and that the viewer exists, resolves the record
' path, builds a quoted command line and launches it without waiting. It returns False at each
' failed step.
Imports System.IO

Public Class LR5000Viewer

    Private StartUpPath As String
    Private ViewerFileName As String = ""
    Private ViewerFullPath As String

    'コンストラクタ
    Public Sub New(ByVal a_StartupPath As String)
        StartUpPath = a_StartupPath
        ViewerFileName = "LR5000Viewer.exe"
        ViewerFullPath = Path.Combine(StartUpPath, ViewerFileName)
    End Sub
    'プロセスを開始する
    Public Function Run(ByVal a_RecordDataFolderPath As String, ByVal a_fViewGraph As Boolean) As Boolean

        'ファイルパスがnullならダメ
        If (a_RecordDataFolderPath Is Nothing) Then
            Return False
        End If

        'ファイルパスが空文字ならダメ
        If (String.IsNullOrEmpty(a_RecordDataFolderPath)) Then
            Return False
        End If

        'Viewer本体がない場合はダメ　フルパス
        If (File.Exists(ViewerFullPath) = False) Then
            Return False
        End If

        'Ｖｉｅｗｅｒの実行ファイルがパラメータ付きで実行される
        Dim ParamFilePath As String = a_RecordDataFolderPath

        'ディレクトリ指定の場合、hrp2ファイル名を決定
        If (File.Exists(ParamFilePath) = False) Then
            ' A path that is not an existing file, such as a folder, gets ".hrp2" appended:
            ' "D:\Data\Rec01" becomes "D:\Data\Rec01.hrp2", which must then exist.
            ParamFilePath = ParamFilePath + ".hrp2"

            If (File.Exists(ParamFilePath) = False) Then
                Return False
            End If

        End If

        Dim param As New Text.StringBuilder
        ' Both paths are wrapped in double quotes (Chr(34)) so that each stays one argument even
        ' when it contains spaces.
        param.Append(Chr(34))
        param.Append(ViewerFullPath)
        param.Append(Chr(34))

        param.Append(" """)
        param.Append(ParamFilePath)
        param.Append(Chr(34))

        'グラフを表示しない(テーブルのみとし、ビューアの拡張機能を減らす)
        If (a_fViewGraph = False) Then
            param.Append(" /table")
        End If

        Try
            ' With Wait set to False, Shell returns once the process starts. True therefore means
            ' the viewer was launched, not that it opened the file.
            Shell(param.ToString, AppWinStyle.NormalFocus, False)
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

End Class
