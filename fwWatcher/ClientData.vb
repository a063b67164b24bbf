' Process-wide settings, status flags and mutexes that other modules read and write directly, with
' no logic of their own.
Option Strict Off
Option Explicit On 
Imports System.Threading

Module ClientData

    'クライアントデータ定義
    'クライアントマシンで参照するイニシャルデータ定義

    Public Const Title As String = "Falsification Watcher"
    Public Const Ext As String = "fw"
    ''' <summary>
    ''' Each New Mutex here is unnamed and starts unowned, so it synchronizes threads only within
    ''' this process, and the separate instances never block one another.
    ''' </summary>
    Public FlagMtx As New Mutex

    Public Title1 As String        'メニューバータイトル
    Public RegWk As String
    Public ApPath As String
    Public DBPath As String
    Public DBFullPath As String
    Public DBName As String
    Public PortNo As String
    Public Mode As String       'ドライブ監視モード
    Public LogfileName As String
    Public Intvl As Integer
    Public ThreadMtx As New Mutex
    Public SaveMtx As New Mutex
    Public DBMtx As New System.Threading.Mutex
    Public P_ExeMtx As New System.Threading.Mutex
    Public DBAccessMtx As New System.Threading.Mutex

    Public ExpireFlag As Boolean    'アプリ使用期限満了フラグ
    Public EndReqFlag As Boolean     '終了要求フラグ Trueで終了指示
    Public RegFlag As Boolean        'ドライブ情報レジストリセーブフラグ
    Public CurrentStatus As String
    ''' <summary>
    ''' Because this is a String, assigning a Boolean under Option Strict Off stores "True" or
    ''' "False".
    ''' </summary>
    Public Watchreq As String        '監視要求フラグ true:begin false:stop
    Public ParamGet As Boolean
    Public ParamReady As Boolean    'パラメータ設定
    Public Param As String
    Public SelfWatchFlag As Boolean     '自己書き込み時true
    ''' <summary>
    ''' DL is Nothing until it is ReDimmed.
    ''' </summary>
    Public DL() As String
    Public DriveCnt As Integer
    Public Drive As String

    'データベースアクセスフラグ 監視スレッドのアクセスは低
    Public DBAccess As Boolean  'True:DB高 false:DB低
    Public DBAccessAllow As Boolean     'True未使用 False使用中
    Public Kansizumi As Boolean
End Module
