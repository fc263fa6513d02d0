' Example: prints the MD5 of each file named on the command line, or why it could not be had.
Module Program

    Sub Main(args As String())
        For Each path As String In args
            Dim str_md5 As String = ""
            Dim err_text As String = ""
            If (ModuleMD5_API.GetMD5_API(path, str_md5, err_text)) Then
                Console.WriteLine($"{str_md5}  {path}")
            Else
                Console.WriteLine($"{path}: {If(err_text = "", "failed", err_text)}")
            End If
        Next
    End Sub

End Module
