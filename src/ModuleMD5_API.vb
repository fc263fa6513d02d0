' Computes the MD5 digest of a file through the Windows CryptoAPI in advapi32 and returns it as an
' uppercase hex string. GetMD5_API acquires a verify-only provider context and creates an MD5 hash
' object on it. It feeds the file in 16384-byte blocks plus a shorter tail, then reads the hash
' size and the hash value back. Every exit after the file check passes through the ReleaseHandles
' label, so the hash is destroyed before the context that owns it is released. Failures are
' reported only through the Boolean result, and err_text is set only for a missing file.
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices

Module ModuleMD5_API

#Region "API described"

    Public Const MS_DEF_PROV As String = "Microsoft Base Cryptographic Provider v1.0"
    Public Const PROV_RSA_FULL As Integer = 1
    Public Const CRYPT_VERIFYCONTEXT As Integer = (-268435456)
    Public Const ALG_TYPE_ANY As Integer = 0
    ''' <summary>
    ''' ALG_CLASS_HASH is 32768, so CALG_MD5 is 32768 Or 0 Or 3 = 32771.
    ''' </summary>
    Public Const ALG_CLASS_HASH As Integer = (4 * 8192)
    Public Const ALG_SID_MD5 As Integer = 3
    Public Const CALG_MD5 As Integer = (ALG_CLASS_HASH Or ALG_TYPE_ANY Or ALG_SID_MD5)
    Public Const HP_HASHVAL As Integer = 2
    Public Const HP_HASHSIZE As Integer = 4

    <DllImport("advapi32", CharSet:=CharSet.Unicode, SetLastError:=True,
     ExactSpelling:=True, EntryPoint:="CryptAcquireContextW")>
    Public Function CryptAcquireContext(ByRef phProv As IntPtr, ByVal pszContainer As String, ByVal pszProvider As String, ByVal dwProvType As Integer, ByVal dwFlags As Integer) As Boolean
    End Function

    <DllImport("advapi32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
    Public Function CryptCreateHash(ByVal hProv As IntPtr, ByVal Algid As Integer, ByVal hKey As IntPtr, ByVal dwFlags As Integer, ByRef phHash As IntPtr) As Boolean
    End Function

    <DllImport("advapi32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
    Public Function CryptDestroyHash(ByVal hHash As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' This overload writes a single Int32 parameter such as HP_HASHSIZE, while the Byte() overload
    ''' below receives the digest bytes.
    ''' </summary>
    <DllImport("advapi32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
    Public Function CryptGetHashParam(ByVal hHash As IntPtr, ByVal dwParam As Integer, ByRef pbData As Integer, ByRef pdwDataLen As Integer, ByVal dwFlags As Integer) As Boolean
    End Function

    <DllImport("advapi32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
    Public Function CryptGetHashParam(ByVal hHash As IntPtr, ByVal dwParam As Integer, ByVal pbData As Byte(), ByRef pdwDataLen As Integer, ByVal dwFlags As Integer) As Boolean
    End Function

    <DllImport("advapi32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
    Public Function CryptHashData(ByVal hHash As IntPtr, ByVal pbData As Byte(), ByVal dwDataLen As Integer, ByVal dwFlags As Integer) As Boolean
    End Function

    <DllImport("advapi32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
    Public Function CryptReleaseContext(ByVal hProv As IntPtr, ByVal dwFlags As Integer) As Boolean
    End Function

#End Region


    ''' <summary>
    ''' Returns True and fills str_md5 on success; on any failure it returns False and leaves
    ''' str_md5 as it was passed in.
    ''' </summary>
    Public Function GetMD5_API(ByVal filePath As String, ByRef str_md5 As String, ByRef err_text As String) As Boolean
        Dim retVal As Boolean = True

        'Check Exists File
        If (Not File.Exists(filePath)) Then
            retVal = False
            err_text = "Error. The specified file does not exist"
            Return retVal
        End If

        ' Both handles start as IntPtr.Zero, which lets the cleanup code tell which ones were
        ' actually obtained when a GoTo reaches it early.
        Dim hProv As IntPtr
        Dim hHash As IntPtr

        If (Not CryptAcquireContext(hProv, Nothing, MS_DEF_PROV, PROV_RSA_FULL, CRYPT_VERIFYCONTEXT)) Then
            retVal = False
            GoTo ReleaseHandles
        End If

        If (Not CryptCreateHash(hProv, CALG_MD5, IntPtr.Zero, 0, hHash)) Then
            retVal = False
            GoTo ReleaseHandles
        End If

        Try
            Using fs As FileStream = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                ' Example: a 40000-byte file gives blockCount 2 and tailSize 40000 - 32768 = 7232.
                Dim blockCount As Long = fs.Length \ 16384
                Dim tailSize As Integer = CInt(fs.Length - (16384 * blockCount))

                Dim data As Byte() = New Byte(16383) {}

                For i As Long = 1 To blockCount

                    fs.Read(data, 0, 16384)
                    ' For a full block the length expression is 16384; each call adds to the same
                    ' hash object, so the blocks must be passed in file order.
                    If (Not CryptHashData(hHash, data, UBound(data) - LBound(data) + 1, 0)) Then
                        retVal = False
                    End If

                Next

                If (tailSize > 0) Then

                    ' The buffer is resized to exactly tailSize so that the length passed below
                    ' covers only the remaining bytes.
                    ReDim data(0 To tailSize - 1)
                    fs.Read(data, 0, tailSize)

                    If (Not CryptHashData(hHash, data, UBound(data) - LBound(data) + 1, 0)) Then
                        retVal = False
                    End If

                End If

            End Using

        Catch
            retVal = False
            GoTo ReleaseHandles

        End Try

        Dim hashSize As Integer
        ' The size is read first into an Integer with a four-byte length, then used to size the
        ' buffer that receives the value.
        Dim dataLen = 4 'Length Int32
        If (Not CryptGetHashParam(hHash, HP_HASHSIZE, hashSize, dataLen, 0)) Then
            retVal = False
        Else

            dataLen = hashSize
            Dim hashVal = New Byte(dataLen - 1) {}

            If (Not CryptGetHashParam(hHash, HP_HASHVAL, hashVal, dataLen, 0)) Then
                retVal = False
            Else

                Try
                    Dim sb As StringBuilder = New StringBuilder

                    For Each b As Byte In hashVal
                        ' Each byte becomes two uppercase hex digits, so a 16-byte MD5 digest
                        ' yields 32 characters.
                        sb.Append($"{b:X2}")
                    Next

                    str_md5 = sb.ToString()

                Catch
                    retVal = False

                End Try

            End If
        End If

ReleaseHandles:
        ' The hash is destroyed before the context it was created from is released.
        If (hHash <> IntPtr.Zero) Then CryptDestroyHash(hHash)
        If (hProv <> IntPtr.Zero) Then CryptReleaseContext(hProv, 0)

        Return retVal
    End Function


End Module
