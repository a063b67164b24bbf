Imports System.Runtime.InteropServices
Imports fwWatcherEndReq.RegAccess7
Imports System.IO

''' <summary>
''' Requests that a running fwWatcher end by writing a marker under REG27, then polls until the
''' request is answered or the process is gone. It then clears the value, deletes the .sreg file and
''' exits.
''' </summary>
Public Class frmrnmClientEndReq
    Dim EndRequestStab As String = "EndRequestStab"
    Dim ProcID As Int32
    Private Sub frmrnmClientEndReq_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' UBound is 0 only when exactly one process matches this program's name; otherwise the app
        ' ends at once.
        If UBound(Array.FindAll(System.Diagnostics.Process.GetProcesses(), Function(P) ProgramName(P) = System.Diagnostics.Process.GetCurrentProcess.ProcessName)) <> 0 Then
            End
        End If
        ApPath = System.Windows.Forms.Application.StartupPath
        Label1.Left = (Me.Width - Label1.Width) / 2
        ' The marker is written only if a watcher process is found. Timer1 starts either way, so
        ' with no watcher the first tick moves straight to cleanup.
        If ProcessAliveCheck("fwWatcher.exe", Len("fwWatcher.exe"), ProcID) = True Then
            SetReg("Software\FalsificationWatcher", "REG27", "12546780")
        End If
        Timer1.Enabled = True
    End Sub
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' A watcher that ended without answering leaves the request set: its process is gone.
        If GetReg("Software\FalsificationWatcher", "REG27") <> "12546780" OrElse ProcessAliveCheck("fwWatcher.exe", Len("fwWatcher.exe"), ProcID) = False Then
            Timer1.Enabled = False
            Label1.Text = "fwWatcherを終了しました。"
            Label1.Left = (Me.Width - Label1.Width) / 2
            System.Threading.Thread.Sleep(1000)
            Timer2.Enabled = True
        End If
    End Sub
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick

        ' This path is the same file SetReg created for this key, so it is removed after being
        ' blanked.
        DeleteReg("Software\FalsificationWatcher", "REG27")

        Dim SaveFileName2 As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + "\Software\FalsificationWatcher.sreg"

        File.Delete(SaveFileName2)

        End
    End Sub
    ''' <summary>
    ''' ExeLength minus 4 strips the extension: "fwWatcher.exe" has 13 characters, and Mid keeps the
    ''' first 9, "fwWatcher". The first matching process's Id is returned through ProcessID.
    ''' </summary>
    Function ProcessAliveCheck(ByRef myName As String, ByVal ExeLength As Int32, ByRef ProcessID As Int32) As Boolean
        Dim psc(), ps As Process

        psc = Process.GetProcesses()
        ProcessAliveCheck = False
        For Each ps In psc
            If ProgramName(ps) = Mid(myName, 1, ExeLength - 4) Then
                ProcessID = ps.Id
                ProcessAliveCheck = True
                Exit For
            End If
        Next
    End Function
    Public Shared Sub Main()
        Application.Run(My.Forms.frmrnmClientEndReq)
    End Sub
End Class
