Imports System.Security.Cryptography
Imports System.Text
Imports SolnoFen.Global

''' <summary>
''' Keys and seals of the engine: the relay's signatures, the per-device keys of sealed state, and
''' the device-bound MAC. The trusted relay keys are a deployment setting: the environment variable
''' SOLNOFEN_TRUST_KEY holds one or more RSA moduli (base64url, exponent AQAB) separated by commas.
''' Unset, nothing is authentic.
''' </summary>
Friend Class C_Pack

    Friend Const Trust_Setting As String = "SOLNOFEN_TRUST_KEY"

    ''' <summary>
    ''' RSA PKCS#1 v1.5 SHA-256 over the bytes; the signature is base64 text.
    ''' </summary>
    Friend Function f_authentic(data As Byte(), signature As String) As Boolean
        Try
            If data Is Nothing OrElse f_empty(signature) Then Return False
            Dim keys As String = Environment.GetEnvironmentVariable(Trust_Setting)
            If f_empty(keys) Then Return False
            Dim sig As Byte() = Convert.FromBase64String(signature.Trim())
            For Each modulus As String In keys.Split(","c)
                If f_empty(modulus) Then Continue For
                Try
                    Using rsaKey As RSA = RSA.Create()
                        rsaKey.ImportParameters(New RSAParameters With {.Modulus = f_fromBase64Url(modulus.Trim()), .Exponent = f_fromBase64Url("AQAB")})
                        If rsaKey.VerifyData(data, sig, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1) Then Return True
                    End Using
                Catch
                End Try
            Next
            Return False
        Catch ex As Exception
            s_log(E_Level.Warn, $"Pack: signature check failed {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 32-byte AES key: HMAC-SHA256 of the device id, keyed by the salt.
    ''' </summary>
    Friend Function f_derive(deviceId As String, salt As Byte()) As Byte()
        If f_empty(deviceId) OrElse salt Is Nothing OrElse salt.Length = 0 Then Return Nothing
        Using h As New HMACSHA256(salt)
            Return h.ComputeHash(Encoding.UTF8.GetBytes(deviceId))
        End Using
    End Function

    ''' <summary>
    ''' Opens a payload sealed to this device: [salt 32][IV 16][AES-CBC-PKCS7 with f_derive(deviceId, salt)].
    ''' Nothing when it does not open.
    ''' </summary>
    Friend Function f_open(sealed As Byte(), deviceId As String) As String
        Try
            If sealed Is Nothing OrElse sealed.Length <= 48 Then Return Nothing
            Dim key As Byte() = f_derive(deviceId, sealed.Take(32).ToArray())
            If key Is Nothing Then Return Nothing
            Using a As Aes = Aes.Create()
                a.Key = key
                a.IV = sealed.Skip(32).Take(16).ToArray()
                a.Mode = CipherMode.CBC
                a.Padding = PaddingMode.PKCS7
                Using dec As ICryptoTransform = a.CreateDecryptor()
                    Return Encoding.UTF8.GetString(dec.TransformFinalBlock(sealed, 48, sealed.Length - 48))
                End Using
            End Using
        Catch ex As CryptographicException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' HMAC-SHA256 under a key bound to this device.
    ''' </summary>
    Friend Function f_mac(data As Byte()) As Byte()
        If data Is Nothing Then Return Nothing
        Dim key As Byte() = f_derive(New C_Device().f_id(), Encoding.UTF8.GetBytes("mac"))
        If key Is Nothing Then Return Nothing
        Using h As New HMACSHA256(key)
            Return h.ComputeHash(data)
        End Using
    End Function

    Private Shared Function f_fromBase64Url(value As String) As Byte()
        Dim normalized As String = value.Replace("-"c, "+"c).Replace("_"c, "/"c)
        Select Case normalized.Length Mod 4
            Case 2 : normalized &= "=="
            Case 3 : normalized &= "="
        End Select
        Return Convert.FromBase64String(normalized)
    End Function

End Class
