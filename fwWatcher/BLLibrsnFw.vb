Module BLLibrsnFw
    ''' <summary>
    ''' The ANSI form of MoveFileEx: paths are converted to the system code page before the call.
    ''' </summary>
    Private Declare Function MoveFileEx Lib "kernel32" Alias "MoveFileExA" (ByVal lpExistingFileName As String, ByVal lpNewFileName As String, ByVal dwFlags As Integer) As Integer
    '
    Public Function NameChange(ByVal Fnm As String, ByVal Fvn As String) As Boolean
        ' Moves Fnm to Fvn after creating a folder derived from Fnm. &H8 + &H2 is
        ' MOVEFILE_WRITE_THROUGH with MOVEFILE_COPY_ALLOWED: a move to another volume is done as
        ' copy and delete, the call returns only after the data is flushed, and an existing Fvn is
        ' not replaced. True is returned only when MoveFileEx succeeds.
        Dim chk As Boolean
        Dim fractn As String
        Dim drivetn As String
        Dim TdPth As String
        '
        chk = False
        '
        fractn = getFracText(Fnm, "a", "a")
        drivetn = getFracText(Fnm, "a", ":")
        TdPth = drivetn & ":" & fractn
        System.IO.Directory.CreateDirectory(TdPth)
        '
        NameChange = (MoveFileEx(Fnm, Fvn, &H8 + &H2) <> 0)
    End Function
    ''' <summary>
    ''' Keeps FullName up to and including its last backslash; with no backslash the kept text is
    ''' empty. For Mark "a" the result is that kept text; for any other Mark, the text before the
    ''' first ReadMark in that part. For example, "C:\a\b.txt" with ReadMark ":" gives "C".
    ''' </summary>
    Public Function getFracText(ByVal FullName As String, ByVal Mark As String, ByVal ReadMark As String) As String
        Dim iL, [iN], Lpoint As Integer
        Dim sL As String = ""
        Dim FL As Integer
        '
        [iN] = InStr(FullName, "\")
        Lpoint = 0
        Do Until [iN] = 0
            Lpoint = [iN]
            [iN] = InStr([iN] + 1, FullName, "\")
        Loop
        '
        If Lpoint = 0 Then
            sL = ""
        Else
            sL = Left(FullName, Lpoint)
        End If
        '
        If Mark = "a" Then
            FL = Len(sL) + 1
        Else
            iL = Len(sL)
            Lpoint = 0
            Do Until Lpoint = iL
                Lpoint = Lpoint + 1
                '
                [iN] = InStr(sL, ReadMark)
                If [iN] <> 0 Then
                    FL = [iN]
                    Exit Do
                End If
                '
                sL = Right(sL, Len(sL) - 1)
            Loop
        End If
        '
        getFracText = Left(sL, FL - 1)
    End Function
End Module
