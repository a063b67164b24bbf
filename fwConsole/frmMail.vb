' Lets the user view and edit the mail notification settings held in ConsoleData.MailInfo, and
' saves them to the MailInfo table. When the form loads, the shared settings are copied into the
' text boxes and option buttons. OK copies them back and checks that sending mail has a server, a
' sender address and at least one receiver. It then builds a column list and a matching value list
' for a single row. It opens the database, counts MailInfo rows, inserts when there are none and
' updates otherwise, then closes the database and the form.
Option Strict On
Option Explicit On 

Public Class frmMail

    Private Sub frmMail_Load(ByVal sender As System.Object, _
                            ByVal e As System.EventArgs) _
                            Handles MyBase.Load

        txtSMTP.Text = ConsoleData.MailInfo.SMTP
        txtSenderAddr.Text = ConsoleData.MailInfo.SenderAddr
        txtSenderName.Text = ConsoleData.MailInfo.SenderName

        ' Defaults to rbY and switches to rbN only when MailSend is False, so the form always
        ' starts with one choice selected.
        rbY.Checked = True
        If ConsoleData.MailInfo.MailSend = False Then
            rbN.Checked = True
        End If

        txtR1.Text = ConsoleData.MailInfo.Receiver1
        txtR2.Text = ConsoleData.MailInfo.Receiver2
        txtR3.Text = ConsoleData.MailInfo.Receiver3
        txtR4.Text = ConsoleData.MailInfo.Receiver4
        txtR5.Text = ConsoleData.MailInfo.Receiver5

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) _
                                Handles btnCancel.Click
        ' Closes without writing anything back, so the shared settings keep their earlier values.
        Me.Close()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, _
                            ByVal e As System.EventArgs) _
                            Handles btnOK.Click

        ' The shared settings are overwritten before validation, so they keep the edited values
        ' even when the check below rejects them and the form stays open.
        ConsoleData.MailInfo.SMTP = txtSMTP.Text
        ConsoleData.MailInfo.SenderAddr = txtSenderAddr.Text
        ConsoleData.MailInfo.SenderName = txtSenderName.Text
        ConsoleData.MailInfo.Receiver1 = txtR1.Text
        ConsoleData.MailInfo.Receiver2 = txtR2.Text
        ConsoleData.MailInfo.Receiver3 = txtR3.Text
        ConsoleData.MailInfo.Receiver4 = txtR4.Text
        ConsoleData.MailInfo.Receiver5 = txtR5.Text
        ' rbY.Checked alone decides MailSend; rbN is not read here.
        ConsoleData.MailInfo.MailSend = rbY.Checked


        Dim lrecColumn As String
        Dim lrecValue As String
        Dim bResult As Boolean

        '*******************************************************************************
        ' 機能      : ＯＫボタンクリック処理
        '
        ' 返り値    : なし
        '
        ' 機能説明  : 入力内容に誤りがないか確認し、誤りがない場合はＤＢに書き込む
        ' 
        '
        ' 備考      : MailInfoテーブルに必ず１件だけ存在する
        '           :
        ' 
        ' 
        '*******************************************************************************
        Dim bErr As Boolean = False
        ' Fields are required only when mail sending is on; with it off, any field may be blank.
        If ConsoleData.MailInfo.MailSend = True Then
            If ConsoleData.MailInfo.SMTP = "" Then
                bErr = True
            End If
            If ConsoleData.MailInfo.SenderAddr = "" Then
                bErr = True
            End If
            ' At least one of the five receivers must be filled in; any one of them is enough.
            If ConsoleData.MailInfo.Receiver1 = "" And _
               ConsoleData.MailInfo.Receiver2 = "" And _
               ConsoleData.MailInfo.Receiver3 = "" And _
               ConsoleData.MailInfo.Receiver4 = "" And _
               ConsoleData.MailInfo.Receiver5 = "" Then
                bErr = True
            End If
        End If

        If bErr = True Then
            MsgBox("必要なパラメータがセットされていません。", MsgBoxStyle.OkOnly, "fwConsole")
            Exit Sub
        End If

        'カラムは固定
        lrecColumn = "SMTP, " & _
                     "SenderAddr, " & _
                     "SenderName, " & _
                     "Receiver1, " & _
                     "Receiver2, " & _
                     "Receiver3, " & _
                     "Receiver4, " & _
                     "Receiver5, " & _
                     "MailSend"
        'バリュー部
        lrecValue = ""
        'パラメータに'記号があるとエラーになるのでエスケープする
        '文字列が空の時にnullをセットするため場合分け(MailSendはnullが入らない)
        '数値はシングルコートで囲わない
        If ConsoleData.MailInfo.SMTP <> "" Then
            ' Each text field becomes a quoted literal with its single quotes doubled, or NULL
            ' when it is empty, followed by a comma and a space. For example, SMTP "s", Receiver1
            ' "a'b", every other field empty and MailSend off give 's', NULL, NULL, 'a''b', NULL,
            ' NULL, NULL, NULL, FALSE, in the same nine-position order as lrecColumn.
            lrecValue = lrecValue & "'" & ConsoleData.MailInfo.SMTP.Replace("'", "''") & "', "
        Else
            lrecValue = lrecValue & "NULL, "
        End If
        If ConsoleData.MailInfo.SenderAddr <> "" Then
            lrecValue = lrecValue & "'" & ConsoleData.MailInfo.SenderAddr.Replace("'", "''") & "', "
        Else
            lrecValue = lrecValue & "NULL, "
        End If
        If ConsoleData.MailInfo.SenderName <> "" Then
            lrecValue = lrecValue & "'" & ConsoleData.MailInfo.SenderName.Replace("'", "''") & "', "
        Else
            lrecValue = lrecValue & "NULL, "
        End If
        If ConsoleData.MailInfo.Receiver1 <> "" Then
            lrecValue = lrecValue & "'" & ConsoleData.MailInfo.Receiver1.Replace("'", "''") & "', "
        Else
            lrecValue = lrecValue & "NULL, "
        End If
        If ConsoleData.MailInfo.Receiver2 <> "" Then
            lrecValue = lrecValue & "'" & ConsoleData.MailInfo.Receiver2.Replace("'", "''") & "', "
        Else
            lrecValue = lrecValue & "NULL, "
        End If
        If ConsoleData.MailInfo.Receiver3 <> "" Then
            lrecValue = lrecValue & "'" & ConsoleData.MailInfo.Receiver3.Replace("'", "''") & "', "
        Else
            lrecValue = lrecValue & "NULL, "
        End If
        If ConsoleData.MailInfo.Receiver4 <> "" Then
            lrecValue = lrecValue & "'" & ConsoleData.MailInfo.Receiver4.Replace("'", "''") & "', "
        Else
            lrecValue = lrecValue & "NULL, "
        End If
        If ConsoleData.MailInfo.Receiver5 <> "" Then
            lrecValue = lrecValue & "'" & ConsoleData.MailInfo.Receiver5.Replace("'", "''") & "', "
        Else
            lrecValue = lrecValue & "NULL, "
        End If

        ' MailSend comes last and is unquoted, which is why the earlier entries carry trailing
        ' commas and this one does not.
        If ConsoleData.MailInfo.MailSend = True Then
            lrecValue = lrecValue & "TRUE"
        Else
            lrecValue = lrecValue & "FALSE"
        End If

        'ＤＢオープン
        If DBOpen(cn1, ServerData.DBName, _
                  ServerData.DBPath, _
                  "100") = False Then
            End
        End If

        'レコードカウント取得
        Dim lrecCount As Integer
        ' The row count, taken with an empty condition, decides between the insert and the update
        ' below.
        bResult = RecordCountGet(cn1, cmd1, dr1, _
                                 ServerData.DBName, _
                                 "MailInfo", "", _
                                 lrecCount, "101")
        ' A False result from any of these database helpers stops the whole application with End
        ' rather than returning to the form.
        If bResult = False Then
            End
        End If

        ' With no row yet, the values are inserted; with one or more rows, the update runs with
        ' the same value list and empty strings in the two arguments before it.
        If lrecCount <= 0 Then
            'レコードインサート
            bResult = RecordInsert(cn1, cmd1, dr1, _
                                   ServerData.DBName, _
                                   "MailInfo", _
                                   lrecColumn, lrecValue, _
                                   "102")
            If bResult = False Then
                End
            End If
        Else
            'レコードアップデート
            bResult = RecordUpdate(cn1, cmd1, dr1, _
                                   ServerData.DBName, _
                                   "MailInfo", _
                                   "", "", lrecValue, _
                                   "103")
            If bResult = False Then
                End
            End If
        End If

        'ＤＢクローズ
        If DBClose(cn1, "104") = False Then
            End
        End If

        '画面クローズ
        Me.Close()

    End Sub

End Class
