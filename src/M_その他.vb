' Shared global state for the whole program: on/off flags held as Integer 0/1, -1 sentinels
' meaning "not yet known", capture settings, the playing video's details and comments, the ten
' digit templates and the web-server settings. Other modules read and write these fields directly.
' For example, Get_playTime updates time_leftx, time_y, full_x, full_y, template_lastsec and
' template_lastunixtime on every call and resets them to -1 when a reading fails. XYstructure is a
' point that sorts by x only.
Option Explicit On
Imports OpenCvSharp
Imports OpenCvSharp.Extensions
Imports System.Web
Module M_その他
    Public version_str As String = "Nico2AreX 1.06"
    Public Nico2AreX_started As Integer = 0 'メインフォームのShownでシステム処理が開始しているかどうか判定
    Public min_start As Integer = 0 '最小化起動指令が渡されているかどうかの判定
    Public admin As Integer = 0 '管理者モードならば1
    Public debug_mode As Integer = 0 'デバッグモードならば1
    Public dpi_multiby As Double = 1 'DPI倍率
    Public dpi_multiby_chk As Double = 0 'DPI倍率チェック済みのときは0より大きい値(win10ではアプリごとにDPI設定可)
    Public video_playunixtime As Integer = -1 'ニコニコ動画再生時のunixtime(秒)
    Public ArecX6_IP As String = "" 'ArecX6現在データをセットするIPアドレス
    Public Player_IP As String = "" '再生中動画プレーヤーの現在IPアドレス(IEを起動してアドレス接続する場合、これに値を変えればすぐ切り替わる)
    Public Allow_modify_PlayerIP As Integer = 0 '動的にプレーヤーIPアドレスをセットする場合、オペレーションにIPアドレス鍵入力を許可する場合、1
    Public title_add_str As String = " - Internet Explorer" 'プレーヤーウィンドウタイトル文字列命名規則
    Public font_searched As Integer = 0 '数字フォント検索が済んでいればここが1になる
    Public ruby_cmd As String = "ruby JKCommentGetter.rb" '実行コマンド
    Public r_cmd1 As String = ""
    Public r_cmd2 As String = ""
    Public r_cmd3 As String = ""
    Public r_current As String = "" '動作中のRビファイル名(～1～2～3)
    Public r_working As String = "" 'ブラウザ表示中のRビファイル名(～1～2～3)
    Public closing_vbs As String = "" 'IEを閉じるvbsファイル
    Public IEappl As Object 'IEへのオブジェクト
    Public IEplayer As Object 'IEで動画再生する際のプレーヤーオブジェクト
    Public full_capture As Integer = 0 '0ならプレーヤー画面を直接キャプチャ、1ならばフルスクリーンを指定矩形でキャプチャ
    Public full_capture_multiby As Double = 1 'フルキャプチャの場合の倍率(かなり重くなる。特にウィンドウモードで小さくなると1080などにして比率上げないと数値キャプチャに失敗する恐れ)
    Public full_x As Integer = -1 '動画再生枠左上X座標
    Public full_y As Integer = -1  '動画再生枠左上Y座標
    Public IEappl_old_status As Integer = 0  'IEの 実行中かどうかの状態データ
    Public IEplayer_URL As String = "" '動画再生中のURL
    Public IEplayer_title As String = "" 'プレーヤーウィンドウタイトル文字列
    Public IEplayer_html As String = "" 'IEplayerのhtml本体
    Public IEplayer_jigyousha As String = "" 'ニコニコ動画情報として拾った実況者名
    Public IEplayer_jknum As String = "" 'ニコニコ動画情報として拾った実況者のチャンネルナンバー
    ''' <summary>
    ''' The string literal is converted to a DateTime once, when the module is initialised.
    ''' </summary>
    Public IEplayer_stime As DateTime = "1970/01/01" 'ニコニコ動画情報として拾った動画の開始Unixタイム
    Public IEplayer_duration As Integer = 0 'ニコニコ動画情報として拾った動画の再生秒数
    Public IEplayer_nicoStatus As Integer = -1 'ニコニコ動画コメント取得状況 1:正常に取得中
    Public IEplayer_nicoComment As String = "" 'ニコニコ動画のライブコメント
    Public IEplayer_nicoCount As Integer = 0 'コメントの数
    ''' <summary>
    ''' This default is a one-key JSON object whose value is a one-element string array. It stands
    ''' in until real comment data replaces it.
    ''' </summary>
    Public IEPlayer_nicoJSON As String = "{""2145884400"":[""コメント無し""]}" '動画JSON文字列
    Public IEplayer_lastURL As String = "" '最後に読み込みに使用された動画のURL
    ''' <summary>
    ''' VB array bounds are upper indices, so this holds 601 counters (0 to 600).
    ''' comment_bunpu_count marks the next slot to write.
    ''' </summary>
    Public comment_bunpu(600) As Integer 'コメントヒストリーデータ
    Public comment_bunpu_count As Integer = 0 '上記配列の追加場所プレースホルダー
    Public comment_gif_filename As String = "cbar_none.gif" 'コメントバーgifファイル
    Public timer1using As Integer = 0 'Timer1が処理中であれば1
    Public timer1temp As Integer = 0 'Timer1の再生時間(秒)
    Public nico_status_str As String = ""
    ''' <summary>
    ''' This is the last successful time reading in seconds, or -1 when there is none. Get_playTime
    ''' extrapolates from it for up to 5 seconds after a failed read.
    ''' </summary>
    Public template_lastsec As Integer = -1
    ''' <summary>
    ''' This is the Unix second at which template_lastsec was read. It is 0 when no reading is held.
    ''' </summary>
    Public template_lastunixtime As Integer = 0
    Public jk_warning As Integer = 0
    ''' <summary>
    ''' Ten grayscale templates, where the index is the digit shown (0 to 9). F_set_font fills them.
    ''' nMat(0).Height also sets the height of the strip cropped around the time display.
    ''' </summary>
    Public nMat(9) As Mat
    ''' <summary>
    ''' time_leftx and time_y hold the leftmost matched zero and its row inside the capture. They
    ''' stay -1 until found and are reset to -1 whenever a read fails.
    ''' </summary>
    Public time_leftx As Integer = -1
    Public time_y As Integer = -1
    Public number_bmp_folder As String = ""
    Public font_search_counter As Integer = 0
    Public S_wwwroot As String = ""
    Public S_wwwport As Integer = 0
    Public S_MIME_TYPE As String()
    Public S_MIME_TYPE_DEFAULT As String = ""
    Public HTML_IN_CHARACTER_CODE As String = "UTF-8" 'HTMLを読み込む際の文字コード
    Public HTML_OUT_CHARACTER_CODE As String = "UTF-8" 'HTMLの編集文字コード
    Public html_publish_method As Integer = 1 '1は旧方式:index.shtml一枚で済ます方法。 2は新方式:index.shtml一枚から、ライブコメントを分離した方法
    Public C_DAY2038 As DateTime = "2038/01/01 23:59"
    ''' <summary>
    ''' This equals Integer.MaxValue.
    ''' </summary>
    Public C_INTMAX As Integer = 2147483647
    ''' <summary>
    ''' CompareTo casts its argument, so sorting an array that holds any other type throws
    ''' InvalidCastException. Points with the same x compare equal whatever their y, so for example
    ''' (5,1) and (5,9) keep no guaranteed order after Array.Sort.
    ''' </summary>
    Public Structure XYstructure
        Implements IComparable
        Dim x As Integer 'x座標
        Dim y As Integer 'y座標
        'xが昇順に並ぶよう設定
        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            Return Me.x.CompareTo(CType(obj, XYstructure).x)
        End Function
    End Structure
End Module
