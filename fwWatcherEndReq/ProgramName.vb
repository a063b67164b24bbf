Imports System.IO

Module ProgramNames
    ''' <summary>
    ''' The name a program's process goes by on Windows, the .exe name without its extension. Under
    ''' Mono every program's process is the runtime's (mono-sgen), so for a process that is the runtime
    ''' it is the name of the first .exe on the process's command line. Any other process, such as
    ''' xvfb-run or timeout starting a program, keeps its own name.
    ''' </summary>
    Public Function ProgramName(ByVal P As Process) As String
        Try
            If P.ProcessName.StartsWith("mono") = False Then
                Return P.ProcessName
            End If
            Dim Exe As String = Array.Find(File.ReadAllText("/proc/" & P.Id & "/cmdline").Split(Chr(0)), Function(A) A.EndsWith(".exe"))
            If Exe IsNot Nothing Then
                Return Path.GetFileNameWithoutExtension(Exe)
            End If
            Return P.ProcessName
        Catch ex As Exception
            ' The process has ended meanwhile.
            Return ""
        End Try
    End Function
End Module
