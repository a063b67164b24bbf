Imports Microsoft.Win32


Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl

Imports System.Security.Permissions
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Name/value settings are kept in one of two places: per-key .sreg INI files under the common
''' application data folder (GetReg, SetReg, DeleteReg), or the current user's registry (the X
''' variants).
''' </summary>
Module RegAccess7
    ' レジストリを使わずiniファイルを使う

    ' レジストリアクセス用

    ' INIファイルアクセスのためのdll宣言
    ' API関数 GetPrivateProfileString の VB版の定義

    Public Declare Function WritePrivateProfileString Lib "KERNEL32.DLL" Alias _
    "WritePrivateProfileStringA" (ByVal lpAppName As String, _
    ByVal lpKeyName As String, _
    ByVal lpString As String, _
    ByVal lpFileName As String) As Integer

    Public Declare Function GetPrivateProfileString Lib "KERNEL32.DLL" Alias _
     "GetPrivateProfileStringA" (ByVal lpAppName As String, _
                  ByVal lpKeyName As String, _
                  ByVal lpDefault As String, _
                  ByVal lpReturnedString As String, _
                  ByVal nSize As Integer, _
                  ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' The API copies the value into the 255-space buffer and ends it with Chr(0), so the text is
    ''' cut at the first null. For example, for "abc" InStr returns 4 and Left keeps 3 characters.
    ''' Any exception yields the empty string.
    ''' </summary>
    Private Function GetIni(ByVal ApName As String, ByVal KeyName As String, ByVal Defaults As String, ByVal Filename As String) As String
        Dim AA As String = ""
        Try
            Dim BufferString As String

            BufferString = Space(255)

            GetPrivateProfileString(ApName, KeyName, Defaults, BufferString, Len(BufferString), Filename)

            AA = Left(BufferString, InStr(BufferString, Chr(0)) - 1)

        Catch ex As Exception

        End Try
        Return AA
    End Function

    ''' <summary>
    ''' Rslt is set False only when the call throws; the API's integer result is not examined.
    ''' </summary>
    Private Sub PutIni(ByVal ApName As String, ByVal KeyName As String, ByVal Param As String, ByVal Filename As String, ByRef Rslt As Boolean)
        Rslt = True
        Try
            WritePrivateProfileString(ApName, KeyName, Param, Filename)
        Catch ex As Exception
            Rslt = False
        End Try
    End Sub

    ''' <summary>
    ''' sregファイルから値を取り出す 
    ''' </summary>
    Public Function GetReg(ByRef key As String, ByRef nm As String) As String

        Dim R As String = ""

        ' A key containing backslashes becomes a subfolder path. For example,
        ' "Software\FalsificationWatcher" maps to FalsificationWatcher.sreg in a Software folder.
        Dim FN As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + "\" + key + ".sreg"

        If File.Exists(FN) = False Then
            Return R

        End If

        ' Every name is stored in the "REG" section, and a missing name returns the "" default.
        R = GetIni("REG", nm, "", FN)

        Return R

    End Function

    Public Function GetRegX(ByRef key As String, ByRef nm As String) As String
        ' The subkey is opened read-only; a missing subkey gives Nothing and so an empty result.
        Dim R As Microsoft.Win32.RegistryKey = Registry.CurrentUser.OpenSubKey(key, False)

        Dim Res As String = ""

        If R Is Nothing Then
            Return Res
        End If
        Dim SS As String = R.GetValue(nm)
        If SS <> Nothing Then
            Res = SS
        End If


        R.Close()
        Return Res
    End Function
    ''' <summary>
    ''' レジストリへ設定する sreg
    ''' </summary>
    Public Function SetReg(ByRef key As String, ByRef nm As String, ByRef data As String) As Boolean

        ' This builds the same path as GetReg, so both functions address the same file for a given
        ' key.
        Dim SaveFileName As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + "\" + key + ".sreg"


        ' Only on first use are the folder and an empty file created. The file is then opened to
        ' every user, so other accounts can later write it.
        If Not File.Exists(SaveFileName) Then
            If Not Directory.Exists(Directory.GetParent(SaveFileName).ToString) Then
                Directory.CreateDirectory(Directory.GetParent(SaveFileName).ToString)
            End If
            ' The Using block closes the handle before the INI write below.
            Using fs As FileStream = File.Create(SaveFileName)
                ' ファイルへのアクセス権を強制的に変更
                AccessRightChange(SaveFileName)

            End Using
            Application.DoEvents()
        End If

        ' PutIni stores its success flag directly into this function's return value through ByRef.
        PutIni("REG", nm, data, SaveFileName, SetReg)
    End Function


    ' ファイルに すべてのユーザの Everyone アクセスを許可する
    Public Sub AccessRightChange(ByVal Path As String)

        Dim fi As New System.IO.FileInfo(Path)
        Dim ruleEveryoneFull As FileSystemAccessRule
        Dim acl As FileSecurity

        Try

            acl = fi.GetAccessControl()

            ruleEveryoneFull = New FileSystemAccessRule("Everyone", FileSystemRights.FullControl, AccessControlType.Allow)

            acl.AddAccessRule(ruleEveryoneFull)
            fi.SetAccessControl(acl)
        Catch exx As Exception
            MessageBox.Show(exx.Message)
        End Try

        fi = Nothing

    End Sub

    Public Function SetRegX(ByRef key As String, ByRef nm As String, ByRef data As String) As Boolean

        ' CreateSubKey opens the subkey for writing, creating it first if it is absent.
        Dim R As Microsoft.Win32.RegistryKey = Registry.CurrentUser.CreateSubKey(key)
        R.SetValue(nm, data)
        SetRegX = True

        R.Close()
    End Function
    ''' <summary>
    ''' The entry is blanked rather than removed. If it is already empty, or the file is absent,
    ''' nothing is written and True is returned, so no file gets created.
    ''' </summary>
    Public Function DeleteReg(ByRef key As String, ByRef nm As String) As Boolean
        DeleteReg = True
        If GetReg(key, nm) = "" Then Exit Function

        DeleteReg = SetReg(key, nm, "")
    End Function
    Public Function DeleteRegX(ByRef key As String, ByRef nm As String) As Boolean
        Dim R As Microsoft.Win32.RegistryKey = Registry.CurrentUser.OpenSubKey(key, True)
        ' Both calls pass False, so a missing value or a missing same-named subkey raises no
        ' error.
        R.DeleteValue(nm, False)
        R.DeleteSubKey(nm, False)
        DeleteRegX = True
        R.Close()
    End Function
End Module
