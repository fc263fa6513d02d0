Imports System.IO
Imports System.Security.Cryptography
Imports Xunit

Public Class ModuleMD5_APITests

    ' 0 bytes; a tail only; exactly one 16384-byte block; two blocks and a 7232-byte tail.
    <Theory>
    <InlineData(0)>
    <InlineData(3)>
    <InlineData(16384)>
    <InlineData(40000)>
    Public Sub GetMD5_API_GivesTheFilesMD5InUppercaseHex(size As Integer)
        ' Size 0 gives upper bound -1, an empty array.
        Dim data = New Byte(size - 1) {}
        ' Seeding with size makes each case's bytes repeatable.
        Call New Random(size).NextBytes(data)
        Dim filePath = Path.GetTempFileName()
        Try
            File.WriteAllBytes(filePath, data)
            Dim str_md5 As String = Nothing
            Dim err_text As String = Nothing

            Assert.True(GetMD5_API(filePath, str_md5, err_text))
            ' The expected hash comes independently from MD5.HashData, and Convert.ToHexString
            ' gives uppercase hex.
            Assert.Equal(Convert.ToHexString(MD5.HashData(data)), str_md5)
            Assert.Null(err_text)
        Finally
            ' Runs even after a failed assertion, removing the temp file.
            File.Delete(filePath)
        End Try
    End Sub

    <Fact>
    Public Sub GetMD5_API_ReportsAMissingFile()
        ' This sentinel checks that a failed call leaves str_md5 untouched.
        Dim str_md5 = "unchanged"
        Dim err_text As String = Nothing

        ' A fresh GUID name under the temp folder points at no existing file.
        Assert.False(GetMD5_API(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")), str_md5, err_text))
        Assert.Equal("Error. The specified file does not exist", err_text)
        Assert.Equal("unchanged", str_md5)
    End Sub

End Class
