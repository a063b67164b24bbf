Imports fwWatcherEndReq.RegAccess7

''' <summary>The .sreg control file, through RegAccess7 as the programs use it.</summary>
Public Class ControlFileTests
    Private Const Key As String = "Software\fwTests"
    ''' <summary>
    ''' Key's backslash path maps to this file under Share.
    ''' </summary>
    Private ReadOnly FileName As String = Share & "/Software/fwTests.sreg"

    <Fact>
    Public Sub SetRegWritesWhatGetRegReadsAndDeleteRegEmptiesOneKey()
        ' With the file gone, GetReg answers "".
        File.Delete(FileName)
        Assert.Equal("", GetReg(Key, "REG1"))
        ' The first SetReg makes the file, and any box it shows is answered.
        Using New Answers()
            Assert.True(SetReg(Key, "REG1", "one"))
        End Using
        Assert.True(SetReg(Key, "REG2", "two"))
        Assert.True(SetReg(Key, "REG1", "uno"))
        Assert.Equal("uno", GetReg(Key, "REG1"))
        Assert.Equal("", GetReg(Key, "REG3"))
        Assert.True(DeleteReg(Key, "REG1"))
        Assert.Equal("", GetReg(Key, "REG1"))
        Assert.Equal("two", GetReg(Key, "REG2"))
        ' DeleteReg leaves REG1 in place with an empty value, and the order of the lines is kept.
        Assert.Equal({"[REG]", "REG1=", "REG2=two"}, File.ReadAllLines(FileName))
        File.Delete(FileName)
    End Sub
End Class
