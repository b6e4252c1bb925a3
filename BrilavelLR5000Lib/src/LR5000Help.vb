Imports System.IO
Imports System.Runtime.InteropServices

Public Class LR5000Help

    Private StartUpPath As String               '起動ディレクトリ
    Private HelpFileName As String              'ヘルプファイル名
    Private HelpFullPath As String              'ヘルプファイルの絶対パス


    Sub New(ByVal a_StartupPath As String)

        StartUpPath = a_StartupPath
        HelpFileName = "LR5000J.chm"
        ' Path.Combine throws ArgumentNullException for a Nothing startup path.
        HelpFullPath = Path.Combine(a_StartupPath, HelpFileName)

        ' The table is filled here because HelpTopicID and ShowHelp index it directly.
        initTopicIDTable()

    End Sub

#Region "API Declare"
    '
    '* LPCTStr Long 0L フラグ値 (uCommand によって異なる)
    Private Declare Function HTMLHelp_BaseCall Lib "hhctrl.ocx" _
        Alias "HtmlHelpA" (ByVal hWnd As Integer, _
        ByVal lpHelpFile As String, _
        ByVal uCommand As Integer, _
        ByRef dwData As Integer) As Integer


    ''' <summary>
    ''' This String overload is chosen when a topic path is passed, since HH_DISPLAY_TOPIC takes
    ''' the path of the topic inside the .chm in dwData.
    ''' </summary>
    Private Declare Function HTMLHelp_BaseCall Lib "hhctrl.ocx" _
        Alias "HtmlHelpA" (ByVal hWnd As Integer, _
        ByVal lpHelpFile As String, _
        ByVal uCommand As Integer, _
        ByVal dwData As String) As Integer

#Region "UINT"

    Private Const HH_CLOSE_ALL = &H12
    Private Const HH_GET_WIN_HANDLE = 6
    Private Const HH_SET_WIN_TYPE = 4
    Private Const HH_GET_WIN_TYPE = 5
    Private Const HH_DISPLAY_TEXT_POPUP = &HE
    Private Const HH_DISPLAY_TOPIC = &H0
    ' dwData is the topic in the CHM to display
    Private Const HH_HELP_CONTEXT = &HF
    ' dwData is the mapped numeric value of the topic to display
    Private Const HH_TP_HELP_CONTEXTMENU = &H10
    Private Const HH_TP_HELP_WM_HELP = &H11
    Private Const HH_KEYWORD_LOOKUP = &HD
    'The dwData parameter is a pointer to the following structure.
    '構造体が必要なため、キーワード検索は使用不能
    '
    Private Const HH_ALINK_LOOKUP = &H13
    'The dwData parameter is a pointer to the following structure.
    '構造体が必要なため、キーワード検索は使用不能
    '
    Private Const HH_DISPLAY_TOC = &H1
    Private Const HH_DISPLAY_INDEX = &H2
    Private Const HH_DISPLAY_SEARCH = &H3
    Private Const HH_GET_LAST_ERROR = &H14
    ' not currently implemented
    Private Const HH_HELP_FINDER = &H0
    ' WinHelp equivalent
    Private Const HH_ENUM_INFO_TYPE = &H7
    ' Get Info type name, call repeatedly to enumerate, -1 at end
    Private Const HH_SET_INFO_TYPE = &H8
    ' Add Info type to filter.
    Private Const HH_SYNC = &H9
    ' special
    Private Const HH_RESERVED1 = &HA
    ' special
    Private Const HH_RESERVED2 = &HB
    ' special
    Private Const HH_RESERVED3 = &HC
    ' special
    '*
    Private Const HH_ENUM_CATEGORY = &H15
    '* STRING 新規
    '*  インデックスフォルダ名を取得します
    '*
    Private Const HH_ENUM_CATEGORY_IT = &H16
    '* STRING 新規
    '*  インデックスフォルダ内のキー名を取得します
    '*  (dwDataに インデックスフォルダ名または一階層上の
    '*   キー名を指定します)
    '*
    Private Const HH_RESET_IT_FILTER = &H17
    '* NULL 新規
    '*  インデックス検索のためのフィルタ設定を解除し、全インデックスを表示する状態に戻します
    '*  (dwDataは無視されます)
    '*
    Private Const HH_SET_INCLUSIVE_FILTER = &H18
    '* STRING 新規
    '*  インデックスタブに対するインクルージョンフィルタの設定を行います
    '*  (dwDataにキーワードを指定します)
    '*  * wildcard「*」は使用できません
    '*  * WinHelpではキーワード検索を行いますが，HtmlHelpではキーワードに合致する
    '*  「キーの先頭」にジャンプします
    '*
    '* "AAA;BBB" (Default)
    '* フィルタに指定されたキーワードのどれかを含むキーを表示します
    '* "+AAA+BBB"
    '* フィルタに指定されたキーワードをすべて含むキーを表示します
    '*
    Private Const HH_SET_EXCLUSIVE_FILTER = &H19
    '* STRING 新規
    '*  インデックスタブに対するエクスクルージョンフィルタの設定を行います
    '*  (dwDataにキーワードを指定します)
    '*  * wildcard「*」は使用できません
    '*  * WinHelpではキーワード検索を行いますが，HtmlHelpではキーワードに合致する
    '*  「キーの先頭」にジャンプします
    '*
    '* "AAA;BBB" (Default)
    '* フィルタに指定されたキーワードのどれかを含むキーは表示されません
    '* "+AAA+BBB"
    '* フィルタに指定されたキーワードをすべて含むキーは表示されません
    '*
    Private Const HH_INITIALIZE = &H1C
    ' HHCTRL.INI ファイルを検索し，uReserved に該当するインデックスを
    ' dwData によって返します，HH_GET_LAST_ERRORでエラーコードが返されます．
    '
    Private Const HH_UNINITIALIZE = &H1D
    ' HH_INITIALIZE で返された値を dwData とし，オペレーティングシステムの
    ' ヒープから割り当てられた配列を解放します．HH_GET_LAST_ERROR でエラー
    ' コードが返されます．
    '
    Private Const HH_PRETRANSLATEMESSAGE = &HFD
    ' MSG ポインタが渡されます．このAPIは MSG が HTML ヘルプのメッセージで
    ' あれば処理され TRUE を返し，さもなければFALSEを返します．
    '
    Private Const HH_SET_GLOBAL_PROPERTY = &HFC
    '* HH_GPROP 構造体 新規
    '* 全てのHTMLヘルプウィンドウのプロパティを設定します
    '*  (dwDataに構造体へのポインタを指定します)
    '*
    '* typedef struct  {
    '* int cbStruct; - 構造体のバイト数
    '* BOOL fGlobalProperties : 1; - Ignore All Below, use global
    '* BOOL fTitleBar : 1; - hhwin タイトルバーの表示
    '* BOOL fNavBar : 1; - Show the nav bar, overrides nDefWindowType
    '* BOOL fToolBar : 1; - Show the toolbar
    '* BOOL fMenu : 1; - Show the menu
    '* BOOL fStatusBar : 1; - ステータスバーの表示
    '* char rgchStyleSheet[MAX_PATH]; - スタイルシート文字列（使用不可）
    '* char rgchDefFont[MAX_PATH]; - デフォルトフォント名
    '* } HH_GPROP;
    '*

#End Region

#End Region
    ''' <summary>
    ''' Indexed by UtilityScreenKind and filled only by initTopicIDTable.
    ''' </summary>
    Private TopicIDTable() As String


#Region "ヘルプファイルのフルパス"

    Public ReadOnly Property HelpFileFullPath() As String
        Get
            Return HelpFullPath
        End Get
    End Property

#End Region

#Region "ヘルプファイルに記述されたトピックID"
    'ヘルプファイルに記述されたトピックIDを設定する
    Private Sub initTopicIDTable()
        ' Indices 0 to EndOfScreen: kinds 0 to 10 get topics below, and index 11 (EndOfScreen)
        ' stays Nothing.
        ReDim TopicIDTable(UtilityScreenKind.EndOfScreen)
        '固定値
        TopicIDTable(LR5000Help.UtilityScreenKind.Startup) = "_RESOURCE/index.html"

        TopicIDTable(LR5000Help.UtilityScreenKind.SettingLR5000) = "_RESOURCE/Set5000_000.html"

        TopicIDTable(LR5000Help.UtilityScreenKind.SettingLR5092) = "_RESOURCE/Set5092_000.html"

        TopicIDTable(LR5000Help.UtilityScreenKind.SettingSD) = "_RESOURCE/SetSD_000.html"
        '
        TopicIDTable(LR5000Help.UtilityScreenKind.CollectLR5000) = "_RESOURCE/Collect5000_000.html"

        TopicIDTable(LR5000Help.UtilityScreenKind.CollectLR5092) = "_RESOURCE/Collect5092_000.html"

        TopicIDTable(LR5000Help.UtilityScreenKind.CollectSD) = "_RESOURCE/CollectSD_000.html"

        TopicIDTable(LR5000Help.UtilityScreenKind.SeeData) = "_RESOURCE/SeeData.html"

        TopicIDTable(LR5000Help.UtilityScreenKind.CleanUpData) = "_RESOURCE/CleanUpData.html"

        TopicIDTable(LR5000Help.UtilityScreenKind.OptionSetting) = "_RESOURCE/option.html"

        TopicIDTable(LR5000Help.UtilityScreenKind.Viewer) = "_RESOURCE/viewer.html"

    End Sub
#End Region

#Region "HTMLヘルプの起動"

#Region "UIヘルプのから呼び出し"
#Region " 関数／サブルーチン名：TopicIDHelpを表示する"
    ''' <summary>
    ''' The values index TopicIDTable. EndOfScreen only marks the end and has no topic.
    ''' </summary>
    Enum UtilityScreenKind
        Startup = 0
        SettingLR5000 = 1
        SettingLR5092 = 2
        SettingSD = 3
        CollectLR5000 = 4
        CollectLR5092 = 5
        CollectSD = 6
        SeeData = 7
        CleanUpData = 8
        OptionSetting = 9
        Viewer = 10
        EndOfScreen = 11
    End Enum

    Public Function HelpTopicID(ByVal a_ScreenKind As LR5000Help.UtilityScreenKind) As String

        ' Kinds 0 to 10 are accepted. Any other value returns an empty string and shows nothing.
        If (a_ScreenKind < 0 OrElse _
            a_ScreenKind >= UtilityScreenKind.EndOfScreen) Then
            Return ""
        End If
        '
        Dim strTopicID As String = TopicIDTable(a_ScreenKind)
        ' Owner window 0 leaves the help window unowned by the caller's windows. Unlike
        ' ShowHelp, this call has no Try, so a failure to load hhctrl.ocx reaches the caller.
        ' The returned window handle is ignored.
        HTMLHelp_BaseCall(0, HelpFileFullPath, HH_DISPLAY_TOPIC, strTopicID)
        '
        Return TopicIDTable(a_ScreenKind)
        '
    End Function

    Public Sub ShowHelp(ByVal a_ScreenKind As LR5000Help.UtilityScreenKind)

        Dim strTopicID As String = ""

        ' An out-of-range kind falls back to the Startup topic instead of showing nothing.
        If (a_ScreenKind < 0 OrElse _
            a_ScreenKind >= UtilityScreenKind.EndOfScreen) Then
            strTopicID = TopicIDTable(UtilityScreenKind.Startup)
        Else
            strTopicID = TopicIDTable(a_ScreenKind)
        End If
        '
        Try

            ' Errors from the call, such as hhctrl.ocx failing to load, are swallowed, and no
            ' help appears.
            HTMLHelp_BaseCall(0, HelpFileFullPath, HH_DISPLAY_TOPIC, strTopicID)
            '
        Catch ex As Exception

        End Try

    End Sub
#End Region
#End Region
#End Region

End Class
