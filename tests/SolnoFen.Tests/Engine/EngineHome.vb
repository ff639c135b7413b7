Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports SolnoFen.Engine

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Points the engine's data folders at a fresh temp folder and trusts a key pair made here.
''' </summary>
Friend Module EngineHome

    Friend ReadOnly Relay As RSA = RSA.Create(2048)

    Friend Sub s_fresh()
        Dim root As String = Path.Combine(Path.GetTempPath(), "solnofen-tests", Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(root, "config"))
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(root, "data"))
        Environment.SetEnvironmentVariable(C_Pack.Trust_Setting, f_base64Url(Relay.ExportParameters(False).Modulus))
    End Sub

    Friend Function f_sign(data As Byte(), Optional key As RSA = Nothing) As String
        Return Convert.ToBase64String(If(key, Relay).SignData(data, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1))
    End Function

    ' Seals text to this device as the relay does: [salt 32][IV 16][AES-CBC with C_Pack.f_derive].
    Friend Function f_seal(text As String) As Byte()
        Dim salt(31) As Byte, iv(15) As Byte
        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(salt) : rng.GetBytes(iv)
        End Using
        Using a As Aes = Aes.Create()
            a.Key = New C_Pack().f_derive(New C_Device().f_id(), salt)
            a.IV = iv
            Dim plain As Byte() = Encoding.UTF8.GetBytes(text)
            Return salt.Concat(iv).Concat(a.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)).ToArray()
        End Using
    End Function

    Private Function f_base64Url(data As Byte()) As String
        Return Convert.ToBase64String(data).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

End Module
