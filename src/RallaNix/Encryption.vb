Imports System.Security.Cryptography

''' <summary>
''' Encrypts and decrypts strings and files with a Rijndael cipher, using the module's IV and Key,
''' with an option to store the result as hex text. One shared RijndaelManaged instance is given IV
''' and Key again before each transform, so changes to those fields apply from the next call.
''' Strings and bytes are converted with the system default encoding in both directions.
''' ReadEncryptedFile tries raw ciphertext first and then hex text, so it can read files that
''' WriteEncryptedFile wrote in either mode.
''' </summary>
Module Encryption

    ''' <summary>
    ''' Sixteen bytes match Rijndael's default 128-bit block size, which the IV length must equal.
    ''' </summary>
    Friend IV() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
    ''' <summary>
    ''' Thirty-two bytes select a 256-bit key.
    ''' </summary>
    Friend Key() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}

    ''' <summary>
    ''' Shared by every method, which is why each one reassigns IV and Key before creating a
    ''' transform.
    ''' </summary>
    Dim RManaged As New RijndaelManaged

    Friend Function Encrypt(ByVal Input As String, Optional ByVal ASCIISafe As Boolean = False) As String
        Dim arrInput() As Byte = StringToByteArray(Input)
        RManaged.IV = IV
        RManaged.Key = Key
        Dim CTransform As ICryptoTransform = RManaged.CreateEncryptor
        ' TransformFinalBlock pads up to whole 16-byte blocks, so a 5-byte input gives 16 bytes
        ' and a 16-byte input gives 32.
        Dim arrOutput() As Byte = CTransform.TransformFinalBlock(arrInput, 0, arrInput.Length)
        Encrypt = ByteArrayToString(arrOutput)
        ' Decrypt must be called with the same ASCIISafe flag, because it undoes the hex step
        ' before decrypting.
        If ASCIISafe Then
            Encrypt = General.EncodeHex(Encrypt)
        End If
    End Function

    Friend Function Decrypt(ByVal Input As String, Optional ByVal ASCIISafe As Boolean = False) As String
        ' Any failure, such as bad hex, bad padding or a mismatched key, returns an empty result
        ' instead of raising.
        Try
            If (ASCIISafe) Then
                Input = General.DecodeHex(Input)
            End If
            Dim arrInput() As Byte = StringToByteArray(Input)
            RManaged.IV = IV
            RManaged.Key = Key
            Dim CTransform As ICryptoTransform = RManaged.CreateDecryptor
            Dim arrOutput() As Byte = CTransform.TransformFinalBlock(arrInput, 0, arrInput.Length)
            Decrypt = ByteArrayToString(arrOutput)
        Catch ex As Exception
            Decrypt = ""
        End Try
    End Function

    Private Function StrRev(ByVal Input As String) As String
        Dim i As Integer
        StrRev = ""

        ' Builds the string from the last character back to the first, so "abc" becomes "cba".
        For i = Len(Input) To 1 Step -1
            StrRev = StrRev & Mid(Input, i, 1)
        Next
    End Function

    Private Function ByteArrayToString(ByVal arrInput() As Byte) As String
        ByteArrayToString = System.Text.Encoding.Default.GetString(arrInput)
    End Function

    Private Function StringToByteArray(ByVal Input As String) As Byte()
        StringToByteArray = System.Text.Encoding.Default.GetBytes(Input)
    End Function

    Friend Function ReadEncryptedFile(ByVal Path As String) As Byte()
        ' This read is outside the Try, so a missing or unreadable file raises to the caller and
        ' only decryption errors are caught.
        Dim hexbytes() As Byte = IO.File.ReadAllBytes(Path)
        Try

            Dim Contents() As Byte = hexbytes


            Dim bytesReturned() As Byte = Nothing
            RManaged.IV = IV
            RManaged.Key = Key

            Dim CTransform As ICryptoTransform = RManaged.CreateDecryptor

            Try
                bytesReturned = CTransform.TransformFinalBlock(Contents, 0, Contents.Length)
            Catch ex As Exception
                Try

                    ' Hex text written with ASCIISafe is decoded, and a fresh decryptor is used
                    ' because the failed one is left part-way through.
                    Contents = StringToByteArray(General.DecodeHex(ByteArrayToString(hexbytes)))
                    CTransform = RManaged.CreateDecryptor
                    bytesReturned = CTransform.TransformFinalBlock(Contents, 0, Contents.Length)
                Catch ex2 As Exception
                End Try
            End Try

            ' If both attempts fail, bytesReturned is still Nothing, so an empty array is returned
            ' only for errors outside the inner handlers.
            Return bytesReturned
        Catch ex As Exception
            Return New Byte() {}
        End Try
    End Function

    Friend Function WriteEncryptedFile(ByVal Path As String, ByVal Contents() As Byte, ByVal ASCIISafe As Boolean) As Boolean
        Dim bytesToWrite() As Byte = Contents
        RManaged.IV = IV
        RManaged.Key = Key
        Dim CTransform As ICryptoTransform = RManaged.CreateEncryptor
        Dim bytesReturned() As Byte = CTransform.TransformFinalBlock(bytesToWrite, 0, bytesToWrite.Length)
        If ASCIISafe Then
            ' The hex step runs after encryption, the reverse of the order ReadEncryptedFile uses.
            bytesReturned = StringToByteArray(General.ByteArrayToHexString(bytesReturned))
        End If
        Dim bSuccess As Boolean = False

        ' Only the in-use branch catches write errors and returns False; exceptions from Delete or
        ' WriteAllBytes in the other branch reach the caller.
        If Not General.IsFileInUse(Path) Then
            IO.File.Delete(Path)
            IO.File.WriteAllBytes(Path, bytesReturned)
            bSuccess = True
        Else
            Try
                IO.File.WriteAllBytes(Path, bytesReturned)
                bSuccess = True
            Catch ex As Exception
            End Try
        End If

        Return bSuccess
    End Function

End Module
