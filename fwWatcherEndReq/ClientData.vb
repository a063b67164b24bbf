''' <summary>
''' Holds the program's shared state as module-level fields: two constants, string settings, an
''' interval, Boolean flags and four mutexes. Of these fields, the shown code only ever assigns
''' ApPath, which the end-request form sets from the startup folder.
''' </summary>
Module ClientData
    Public Const Title As String = "Falsification Watcher"
    Public Const Ext As String = "fw"
    Public Title1 As String
    Public RegWk As String
    Public ApPath As String
    Public DBPath As String
    Public DBFullPath As String
    Public DBName As String
    Public PortNo As String
    Public Mode As String
    Public LogfileName As String
    Public Intvl As Int32
    Public ExpireFlag As Boolean
    Public EndReqFlag As Boolean
    Public RegFlag As Boolean
    Public CurrentStatus As String
    Public Watchreq As String
    Public FlagMtx As New System.Threading.Mutex()
    Public ThreadMtx As New System.Threading.Mutex()
    Public SaveMtx As New System.Threading.Mutex()
    Public DBMtx As New System.Threading.Mutex()
    Public ParamGet As Boolean
End Module
