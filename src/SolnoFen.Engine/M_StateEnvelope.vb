Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports SolnoFen.[Global]

Friend Module M_StateEnvelope

    ' Layout: [Salt:32][IV:16][EncryptedBlob]
    Friend Const C_SALT_SIZE As Integer = 32
    Friend Const C_IV_SIZE As Integer = 16
    ''' <summary>
    ''' Smallest blob that can hold salt, IV and at least one ciphertext byte: 32 + 16 + 1 = 49.
    ''' Anything shorter is rejected before it is split.
    ''' </summary>
    Private Const C_MIN_BLOB As Integer = C_SALT_SIZE + C_IV_SIZE + 1

    ' Wrapper inside the encrypted blob: [Version:1][Counter:8 LE][PlainUtf8]
    ' Version byte lets the format change without breaking existing files.
    Private Const C_ENVELOPE_V2 As Byte = 2
    Private Const C_VERSION_SIZE As Integer = 1
    Private Const C_COUNTER_SIZE As Integer = 8
    ''' <summary>
    ''' Header is 9 bytes. The counter is written and read with BitConverter, so both sides must
    ''' keep using it.
    ''' </summary>
    Private Const C_HDR_SIZE As Integer = C_VERSION_SIZE + C_COUNTER_SIZE

    ' Outcome classification. Missing is distinct from DecryptFail so callers
    ' can bootstrap cleanly instead of treating a deleted file as tampering.
    Friend Enum E_Unpack
        Ok = 0
        Missing = 1
        DecryptFail = 2
        Rollback = 3
    End Enum

    Friend Class C_UnpackResult
        Public Property Status As E_Unpack
        Public Property Plain As String
        Public Property Counter As ULong
    End Class

    ' PACK PIPELINE:
    '   wrap the plaintext in the versioned envelope with the next counter value,
    '   then AES-CBC with a key derived via C_Pack from the device id and a random salt.
    Friend Function f_pack(ByVal plainText As String, ByVal fileName As String,
                            ByVal deviceId As String, ByVal pack As C_Pack,
                            ByRef counter As ULong) As Byte()
        ' Reset first so that every failure path hands the caller a counter of 0.
        counter = 0UL
        Try
            If pack Is Nothing OrElse LorlatoLib.f_empty(deviceId) Then
                Return Nothing
            End If
            If plainText Is Nothing Then plainText = String.Empty
            If LorlatoLib.f_empty(fileName) Then Return Nothing

            ' Advance the monotonic counter using the sidecar so that every
            ' write of the file carries a strictly increasing version.
            counter = M_StateCounter.f_get(fileName) + 1UL

            ' The sidecar is only read here. Advancing it is left to the caller, so a failed write
            ' does not consume a counter value.
            Dim plainBytes As Byte() = Encoding.UTF8.GetBytes(plainText)
            ' Example: 5 UTF-8 bytes give a 14-byte envelope, which PKCS7 pads to 16 bytes of
            ' ciphertext.
            Dim envelope As Byte() = New Byte(C_HDR_SIZE + plainBytes.Length - 1) {}
            envelope(0) = C_ENVELOPE_V2
            Array.Copy(BitConverter.GetBytes(counter), 0,
                       envelope, C_VERSION_SIZE, C_COUNTER_SIZE)
            Array.Copy(plainBytes, 0, envelope, C_HDR_SIZE, plainBytes.Length)

            ' A fresh salt and IV on every write mean each write uses a new derived key. The sizes
            ' must stay equal to C_SALT_SIZE and C_IV_SIZE, because f_unpack splits the blob using
            ' those constants.
            Dim salt As Byte() = LorlatoLib.f_random(32)
            Dim iv As Byte() = LorlatoLib.f_random(16)

            Dim chachaKey As Byte() = pack.f_derive(deviceId, salt)
            If chachaKey Is Nothing Then Return Nothing

            Dim cipherText As Byte() = k_encryptAes(envelope, chachaKey, iv)
            If cipherText Is Nothing Then Return Nothing

            ' Example: empty plaintext gives 32 + 16 + 16 = 64 bytes.
            Return salt.Concat(iv).Concat(cipherText).ToArray()
        Catch ex As Exception
            LorlatoLib.s_log(E_Level.Error, String.Format(My.Resources.S_StateEnvelopePackFail, fileName, ex.Message))
            Return Nothing
        End Try
    End Function

    ' UNPACK PIPELINE:
    '   AES-CBC with derived key, then strip envelope and verify counter
    '   against the current counter sidecar, then advance sidecar.
    '   Rollback if counter regresses; DecryptFail on a short blob or any
    '   crypto or format error.
    Friend Function f_unpack(ByVal blob As Byte(),
                              ByVal fileName As String,
                              ByVal deviceId As String,
                              ByVal pack As C_Pack,
                              Optional ByVal quiet As Boolean = False) As C_UnpackResult
        ' Defaults to DecryptFail so any early return reports failure. Missing is only assigned by
        ' f_readVerified.
        Dim res As New C_UnpackResult With {.Status = E_Unpack.DecryptFail}
        Try
            If blob Is Nothing OrElse blob.Length < C_MIN_BLOB Then
                res.Status = E_Unpack.DecryptFail
                Return res
            End If
            If pack Is Nothing OrElse LorlatoLib.f_empty(deviceId) OrElse LorlatoLib.f_empty(fileName) Then
                res.Status = E_Unpack.DecryptFail
                Return res
            End If

            Dim salt As Byte() = New Byte(C_SALT_SIZE - 1) {}
            Dim iv As Byte() = New Byte(C_IV_SIZE - 1) {}
            Array.Copy(blob, 0, salt, 0, C_SALT_SIZE)
            Array.Copy(blob, C_SALT_SIZE, iv, 0, C_IV_SIZE)

            Dim encLen As Integer = blob.Length - (C_SALT_SIZE + C_IV_SIZE)
            Dim encData As Byte() = New Byte(encLen - 1) {}
            Array.Copy(blob, C_SALT_SIZE + C_IV_SIZE, encData, 0, encLen)

            Dim chachaKey As Byte() = pack.f_derive(deviceId, salt)
            If chachaKey Is Nothing Then
                res.Status = E_Unpack.DecryptFail
                Return res
            End If

            Dim decrypted As Byte()
            ' Padding or key errors return DecryptFail without a log line, even when quiet is
            ' False. Other exceptions reach the outer catch and are logged.
            Try
                decrypted = k_decryptAes(encData, chachaKey, iv)
            Catch cex As CryptographicException
                res.Status = E_Unpack.DecryptFail
                Return res
            End Try
            If decrypted Is Nothing Then
                res.Status = E_Unpack.DecryptFail
                Return res
            End If

            ' Strip envelope and verify the embedded counter against the
            ' counter sidecar. Older v1 files without an envelope are
            ' accepted for backwards compatibility and seed the sidecar.
            Dim embeddedCounter As ULong = 0UL
            Dim jsonStart As Integer = 0
            ' Any decrypted payload of at least 9 bytes that starts with byte 2 is read as an
            ' envelope. Everything else takes the legacy path.
            If decrypted.Length >= C_HDR_SIZE AndAlso decrypted(0) = C_ENVELOPE_V2 Then
                embeddedCounter = BitConverter.ToUInt64(decrypted, C_VERSION_SIZE)
                jsonStart = C_HDR_SIZE

                Dim current As ULong = M_StateCounter.f_get(fileName)
                ' Only a strictly lower counter is a rollback. Example: with sidecar 5, a file
                ' carrying 4 is Rollback and a file carrying 5 is Ok.
                If embeddedCounter < current Then
                    If Not quiet Then
                        LorlatoLib.s_log(E_Level.Critical,
                            String.Format(My.Resources.S_StateEnvelopeRollback, fileName, embeddedCounter, current))
                    End If
                    res.Status = E_Unpack.Rollback
                    Return res
                End If
                ' Reached only after the check passes, so a rejected file leaves the sidecar
                ' unchanged.
                M_StateCounter.s_advance(fileName, embeddedCounter)
            Else
                ' Legacy v1 file (no envelope). Accept once and seed the
                ' sidecar so future regressions can be caught.
                M_StateCounter.s_advance(fileName, 1UL)
                embeddedCounter = 0UL
            End If

            Dim jsonLen As Integer = decrypted.Length - jsonStart
            If jsonLen < 0 Then jsonLen = 0
            ' When jsonLen is 0, this creates an empty array, and Plain becomes String.Empty
            ' rather than Nothing.
            Dim jsonBytes As Byte() = New Byte(jsonLen - 1) {}
            If jsonLen > 0 Then Array.Copy(decrypted, jsonStart, jsonBytes, 0, jsonLen)

            res.Status = E_Unpack.Ok
            res.Plain = If(jsonLen > 0, Encoding.UTF8.GetString(jsonBytes), String.Empty)
            res.Counter = embeddedCounter
            Return res
        Catch ex As Exception
            LorlatoLib.s_log(E_Level.Warn, String.Format(My.Resources.S_StateEnvelopeUnpackFail, fileName, ex.Message))
            res.Status = E_Unpack.DecryptFail
            Return res
        End Try
    End Function

    ' READ VERIFIED PIPELINE:
    '   single primitive for every state file that uses the envelope. Under the
    '   vault lock, reads the blob and makes a quiet attempt. If that fails, the
    '   blob is read again and unpacked once more with logging. Missing when a
    '   read yields no usable blob.
    Friend Function f_readVerified(ByVal readBlob As Func(Of Byte()),
                                   ByVal fileName As String,
                                   ByVal deviceId As String,
                                   ByVal pack As C_Pack) As C_UnpackResult
        Dim res As New C_UnpackResult With {.Status = E_Unpack.DecryptFail}
        Try
            ' A missing delegate reports DecryptFail, not Missing.
            If readBlob Is Nothing Then Return res

            ' The lock is held across both reads and both unpacks, including the sidecar advance
            ' inside f_unpack.
            Using vl As New C_VaultLock()
                Dim curBlob As Byte() = readBlob()
                ' An absent or too-short blob is Missing, so callers can bootstrap instead of
                ' reporting tampering.
                If curBlob Is Nothing OrElse curBlob.Length < C_MIN_BLOB Then
                    res.Status = E_Unpack.Missing
                    Return res
                End If
                ' Fast path: quiet attempt.
                Dim curAttempt As C_UnpackResult = f_unpack(curBlob, fileName, deviceId, pack, quiet:=True)
                If curAttempt IsNot Nothing AndAlso curAttempt.Status = E_Unpack.Ok Then
                    Return curAttempt
                End If

                ' First attempt failed - read again and retry with logging.
                Dim prevBlob As Byte() = readBlob()
                If prevBlob Is Nothing OrElse prevBlob.Length < C_MIN_BLOB Then
                    res.Status = E_Unpack.Missing
                    Return res
                End If
                Dim prevAttempt As C_UnpackResult = f_unpack(prevBlob, fileName, deviceId, pack)
                If prevAttempt IsNot Nothing AndAlso prevAttempt.Status = E_Unpack.Ok Then
                    LorlatoLib.s_log(E_Level.Info, String.Format(My.Resources.S_StateEnvelopeRecovered, fileName))
                    Return prevAttempt
                End If

                ' Returns the second attempt's own status (Rollback or DecryptFail). res is used
                ' only if that attempt is Nothing.
                Return If(prevAttempt, res)
            End Using
        Catch ex As Exception
            LorlatoLib.s_log(E_Level.Warn, String.Format(My.Resources.S_StateEnvelopeReadFail, fileName, ex.Message))
            Return res
        End Try
    End Function

    ' PACK AND WRITE: compose f_pack + f_write_b with the monotonic counter
    ' advance inside the vault lock, only after the write succeeded, so a write
    ' failure does not leave the counter advanced. Returns True only if the
    ' envelope landed on disk and the counter sidecar was advanced.
    Friend Function f_packAndWrite(ByVal plainText As String, ByVal filePath As String,
                                   ByVal deviceId As String, ByVal pack As C_Pack) As Boolean
        Try
            If LorlatoLib.f_empty(filePath) Then Return False
            ' The counter sidecar is keyed by file name alone, so paths sharing a file name share
            ' one counter.
            Dim fileName As String = Path.GetFileName(filePath)

            Using vl As New C_VaultLock()
                Dim newCounter As ULong = 0UL
                Dim blob As Byte() = f_pack(plainText, fileName, deviceId, pack, newCounter)
                If blob Is Nothing Then Return False
                ' On a failed write the sidecar is untouched, and the next pack reuses the same
                ' counter value.
                If Not LorlatoLib.f_write_b(filePath, blob) Then Return False
                M_StateCounter.s_advance(fileName, newCounter)
            End Using

            Return True
        Catch ex As Exception
            LorlatoLib.s_log(E_Level.Error, String.Format(My.Resources.S_StateEnvelopePackWriteFail, filePath, ex.Message))
            Return False
        End Try
    End Function

    ' PURGE: delete the state file under the vault lock, then its counter sidecar.
    Friend Sub s_purge(ByVal filePath As String)
        Try
            If LorlatoLib.f_empty(filePath) Then Return
            Using vl As New C_VaultLock()
                ' If deleting throws, the sidecar purge below is skipped. If the file is absent,
                ' the sidecar is still purged.
                If File.Exists(filePath) Then File.Delete(filePath)
            End Using
            M_StateCounter.s_purge(Path.GetFileName(filePath))
        Catch ex As Exception
            LorlatoLib.s_log(E_Level.Warn, String.Format(My.Resources.S_StateEnvelopePurgeFail, filePath, ex.Message))
        End Try
    End Sub

    ' AES-CBC working cipher, module private.
    Private Function k_encryptAes(ByVal plain As Byte(), ByVal key As Byte(), ByVal iv As Byte()) As Byte()
        ' The key length must be a valid AES size and the IV must be 16 bytes. Otherwise the
        ' setters throw into the caller's catch.
        Using aesAlg As Aes = Aes.Create()
            aesAlg.Key = key
            aesAlg.IV = iv
            aesAlg.Mode = CipherMode.CBC
            aesAlg.Padding = PaddingMode.PKCS7
            Using enc As ICryptoTransform = aesAlg.CreateEncryptor()
                Return enc.TransformFinalBlock(plain, 0, plain.Length)
            End Using
        End Using
    End Function

    Private Function k_decryptAes(ByVal cipher As Byte(), ByVal key As Byte(), ByVal iv As Byte()) As Byte()
        Using aesAlg As Aes = Aes.Create()
            aesAlg.Key = key
            aesAlg.IV = iv
            aesAlg.Mode = CipherMode.CBC
            aesAlg.Padding = PaddingMode.PKCS7
            Using dec As ICryptoTransform = aesAlg.CreateDecryptor()
                ' A wrong key or altered data usually fails the PKCS7 check with
                ' CryptographicException, which f_unpack maps to DecryptFail.
                Return dec.TransformFinalBlock(cipher, 0, cipher.Length)
            End Using
        End Using
    End Function

End Module
