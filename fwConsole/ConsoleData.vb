Option Strict Off
Option Explicit On
''' <summary>
''' Holds shared state and message text for the whole console: prompt and error strings, Public
''' fields that any code can read or change without qualification, and structures for file access
''' events, control information, list view rows and mail settings. Nothing here assigns the
''' variables, so the unbounded arrays stay Nothing until ReDim'd and the other fields keep their
''' type defaults until other code sets them.
''' </summary>
Module ConsoleData

    Public Const Title As String = "fwConsole"
    '''<summary>コントロール情報ファイル</summary>
    Public ClientInstall As String

    ''' <summary>
    ''' Msg2 and Msg3 both say that data beyond the warning count may overflow the system and ask
    ''' whether to go on; Msg2 is worded for after the count has been passed, Msg3 for before.
    ''' </summary>
    Public Const Msg2 As String = "データ数が警告表示数を上回りました。" + vbCrLf + "システムがオーバーフローする危険性があります。" + vbCrLf + "継続しますか？"
    Public Const Msg3 As String = "データ数が警告表示数を上回る場合、システムがオーバーフローする危険性があります。" + vbCrLf + "その場合でも処理を継続しますか？"
    ''' <summary>
    ''' Unlike Msg2 and Msg3, Msg4 only reports that processing was halted, and it counts duplicates
    ''' that are not displayed.
    ''' </summary>
    Public Const Msg4 As String = "データ数(表示されない重複データを含む)が" + vbCrLf + "警告表示数を上回りましたので処理をそこで中止しました。"
    Public Const Msg8 As String = "データは表示されていません。"
    Public Const Msg9 As String = "ファイル出力中にエラーが発生しました。"
    Public Const Msg10 As String = "削除したデータは戻せません。削除しますか？"
    Public Const Msg20 As String = "指定したパスは固定ハードディスクではありません。"
    Public Const Msg21 As String = "必要なパラメータがセットされていません。"
    ''' <summary>
    ''' Msg22 covers a missing control information file, while Msg220 covers a broken one; both
    ''' offer to initialise and recreate it.
    ''' </summary>
    Public Const Msg22 As String = "コントロール情報ファイルが存在しません。" + vbCrLf + "初期化して作成しますか？"
    Public Const Msg23 As String = "登録処理のため、監視を一時中止します。"
    Public Const Msg24 As String = "登録処理終了しましたので監視を再開します。"
    Public Const Msg25 As String = "を監視対象から削除します。よろしいですか？"
    ''' <summary>
    ''' Msg26 cancels the start of watching for either cause: a missing or broken control file, or
    ''' no watch target existing.
    ''' </summary>
    Public Const Msg26 As String = "コントロール情報ファイルが存在しない、或は壊れている。" + vbCrLf + "又は、監視対象のファイル（フォルダ）が一つも存在しない為、監視開始を取りやめます。"

    Public Const Msg220 As String = "コントロール情報ファイルが壊れています。" + vbCrLf + "初期化して作成しますか？"
    ''' <summary>
    ''' Msg221 is the exit notice for when the user declines to recreate the control file.
    ''' </summary>
    Public Const Msg221 As String = "コントロール情報ファイルを再作成しませんでしたのでプログラムを終了します。"

    Public Const Msg27 As String = "監視対象のバックアップを取りますか？"
    Public Const Msg28 As String = "バックアップ先が監視対象と重複しています。"
    Public Const Msg29 As String = "バックアップ先ディレクトリ名が既に存在しています。"

    Public WarningCount As Integer '警告数
    Public StopSw As Boolean 'log書込み停止スイッチ

    Public StopFlag As Boolean '登録処理中はTrue

    Public Touroku As Boolean
    Public DispIndex As Integer
    Public DispToY As Integer
    Public DispToM As Integer
    Public DispFromY As Integer
    Public DispFromM As Integer
    Public IchiranDisp As Integer

    Public SectionAssign As String
    Public MemberAssign As String
    Public UserIchiranDisp As Integer

    Public DispDataS As Integer    '表示データのソースを保存する

    Public PrintData As String
    Public MemberEntryF As Integer


    'filewatcher用
    Public ControlTbl As Control_STR
    Public ListSw As Boolean

    ''' <summary>
    ''' Declared without bounds, so the table is Nothing until ReDim'd; AccessInfoTblCount is a
    ''' separate counter and has to be kept in step with the array by whoever fills it.
    ''' </summary>
    Public AccessInfoTbl() As AccessInfo_Str '--ファイルアクセス情報テーブル--受信した情報を保存---DBのOPEN数を考慮に入れるとキャッシュにしたほうが良いかもしれないが、
    '---------------------------------------- '---このバージョンではDBをヒット数分OPENさせる
    Public AccessInfoTblCount As Integer     '---アクセスリストテーブルの件数
    Public AccessInfoWk As AccessInfo_Str    '--ファイルアクセス情報テーブル(ワークエリア)
    Public HelpPath As String                '--ヘルプディレクトリ
    Public DataCount As Integer              '-データ件数

    'ファイルイベントで使用される変数の宣言
    Public Structure AccessInfo_Str
        Public Kind As String         '--アクセスの種類(ADD,DEL,CHG)
        Public CreateDate As System.DateTime   '--ファイル作成日時
        Public UpdateDate As System.DateTime   '--ファイル更新日時
        Public DeleteDate As System.DateTime   '--ファイル削除日時
        Public FileName As String     '--発生したフォルダ
        ''' <summary>
        ''' FileSize is an Integer, so it is limited to Integer.MaxValue (about 2 GB).
        ''' </summary>
        Public FileSize As Integer '--ファイルサイズ
        Public NewFileName As String  '名前が変更された (新しいファイル名)
        Public TargetPath As String   '--ディレクトリ
        Public WatchTarget As Boolean '-監視対象(T-F)
        Public TargetKind As Boolean

        Public IR As Integer          '[DBInsert]-Integer型フィールドデータ保存用
        Public DR As Date             '[DBInsert]-Date   型フィールドデータ保存用
        Public BR As Boolean          '[DBInsert]-Boolean型フィールドデータ保存用
        Public SR1 As String         '[DBInsert]-String  型フィールドデータ保存用1
        Public SR2 As String         '[DBInsert]-String  型フィールドデータ保存用2
        Public OperationDate As Date  '--処理日付
    End Structure

    Public ListInfo() As ListInfo_STR '--リストビューテーブル
    Public ListInfoWk As ListInfo_STR '--リストビューテーブル(ワークエリア)
    Public ListInfoCnt As Integer     '-データ件数
    Public Sts As Boolean
    Public EditMode As Boolean            '編集モードと追加モードの区別
    Public FileName As String
    Public DirName As String
    Public EDitSet As Boolean
    Public Sindex As Integer

    'コントロールファイル情報の定義
    Public Structure Control_STR

        ''' <summary>
        ''' Because this is a Structure, a fresh ControlTbl has FirstAccessDate at
        ''' DateTime.MinValue, both flags False and both strings Nothing until loaded.
        ''' </summary>
        Public FirstAccessDate As System.DateTime '--不正コピー防止処理を行った日付
        Public RegFlag As Boolean     '共有／固定フラグ
        Public UName As String        '登録者名
        Public PWD As String          'パスワード
        Public ExpireFlag As Boolean  '有効期限切れフラグ(有料サービス使用期間)

    End Structure

    'リストビュー情報の定義
    Public Structure ListInfo_STR

        ''' <summary>
        ''' ListInfo, like AccessInfoTbl, is unbounded and paired with its own counter, ListInfoCnt.
        ''' </summary>
        Public TargetPath As String
        Public Status As Boolean
        Public Kind As Boolean
        Public YB As Boolean
        Public YI As Integer
        Public YS As String
        Public Tno As Integer

    End Structure


    ''' <summary>
    ''' MailInfo starts with every address field Nothing and MailSend False until assigned.
    ''' </summary>
    Public MailInfo As Mail_Str
    Public P_Path As String
    Public P_Exe As Boolean

    Public Structure Mail_Str
        Public SMTP As String
        Public SenderAddr As String
        Public SenderName As String
        Public Receiver1 As String
        Public Receiver2 As String
        Public Receiver3 As String
        Public Receiver4 As String
        Public Receiver5 As String
        Public MailSend As Boolean
    End Structure

    '--各セクションごとに退避する。
    Public DispIndexFp(10) As Integer
    ''' <summary>
    ''' Each of these five arrays has upper bound 10, giving 11 slots (0 to 10), and each mirrors
    ''' one of the single display fields DispIndex, DispToY, DispToM, DispFromY and DispFromM.
    ''' </summary>
    Public DispToYFp(10) As Integer
    Public DispToMFp(10) As Integer
    Public DispFromYFp(10) As Integer
    Public DispFromMFp(10) As Integer


End Module
