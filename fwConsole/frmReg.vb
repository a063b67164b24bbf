' Registers the user once the password box matches a fixed value. If REG26 holds a set value, it
' writes REG15 and waits until REG26 changes and fwWatcher.exe is no longer running, then
' remembers to restart it. It then writes the registration fields to the Control table, restarts
' fwWatcher.exe if it was paused, and sets ConsoleData.Touroku.
Option Strict Off
Option Explicit On
Public Class frmReg
    Inherits System.Windows.Forms.Form
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        End
    End Sub

    Private Sub cmdReg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReg.Click
        Dim Idm, LF As String
        Dim Buf1, Buf2 As String
        Dim FlagProcess As Boolean
        Dim PID As Integer
        Dim WkStr As String
        Idm = "" : LF = "" : FlagProcess = False
        If txtPwd.Text = "" Then
            MsgBox("パスワードを入力してください。", , "fwConsole")
            Exit Sub
        End If
        ' A wrong entry clears the box so the user retypes it from scratch.
        If txtPwd.Text <> "43Fe4sn9" Then
            MsgBox("パスワードが正しくありません。", , "fwConsole")
            txtPwd.Text = ""
            Exit Sub
        End If
        '***
TheAgain:
        ServerData.RegWk = GetReg("Software\FalsificationWatcher", "REG26")
        Select Case ServerData.RegWk
            Case "85705432"
                MsgBox("登録処理のため、監視を一時中止します。", , "fwConsole")
                SetReg("Software\FalsificationWatcher", "REG15", "25823764")
                ' Polls every 100 ms, with DoEvents keeping the form responsive, and leaves only
                ' when both conditions hold at once.
                Do
                    System.Threading.Thread.Sleep(100)
                    System.Windows.Forms.Application.DoEvents()
                Loop Until (GetReg("Software\FalsificationWatcher", "REG26") <> "85705432") And _
                        (ProcessAliveCheck("fwWatcher.exe", "fwWatcher.exe".Length, PID) = False)
                ' Remembers that monitoring was paused, so it is resumed after the database write.
                FlagProcess = True
            Case Else
        End Select
        '***
        ConsoleData.ControlTbl.PWD = "43Fe4sn9"
        ConsoleData.ControlTbl.UName = "Proper User"
        ConsoleData.ControlTbl.RegFlag = True
        '***template14***ADO経由でDB操作
        If DBOpen(cn1, ServerData.DBName, ServerData.DBPath, "996") = False Then End
        'template11
        Buf1 = "FirstAccessDate, RegFlag, UName, PWD, ExpireFlag"
        'template21
        Buf2 = "'" & Format(ConsoleData.ControlTbl.FirstAccessDate, "") & "', TRUE, "
        ' Buf2's values follow Buf1's column order: date, TRUE, name, password, FALSE.
        Buf2 = Buf2 & "'" & ConsoleData.ControlTbl.UName & "', "
        Buf2 = Buf2 & "'" & ConsoleData.ControlTbl.PWD & "', FALSE"
        'template2
        If RecordUpdate(cn1, cmd1, dr1, ServerData.DBName, "Control", "", "", Buf2, "997") = False Then End
        'template16
        If DBClose(cn1, "998") = False Then End
        '***
        If FlagProcess Then
            ' REG16 is written before fwWatcher.exe is relaunched from ApPath.
            SetReg("Software\FalsificationWatcher", "REG16", "21368954") 'Ver1.1.0で追加　再開OK
            WkStr = System.IO.Path.Combine(ServerData.ApPath, "fwWatcher.exe")
            Call ProcessFork(True, WkStr, "fwWatcher.exe")
            MsgBox("登録処理終了しましたので監視を再開します。", , "fwConsole")
        End If
        ConsoleData.Touroku = True
        MsgBox("ユーザー登録をして頂き有難うございました。", , "fwConsole")
        Me.Close()
        '***        
    End Sub

    Private Sub ButtonaTry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonaTry.Click
        Me.Close()
    End Sub
End Class
