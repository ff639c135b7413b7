Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json.Nodes
Imports SolnoFen.Engine
Imports Xunit

''' <summary>The offline licence file from its refusals: no test makes a licence that the engine accepts.</summary>
Public Class PassportTests

    <Fact>
    Public Sub OfflineLicenceMissingForgedAlteredOrNoCertificateIsRefusedAndReturnedOnesAreRemembered()
        EngineHome.s_fresh()
        Dim passport As New C_Passport(New C_Pack(), New C_Device())
        Assert.Equal("Passport.Missing", passport.f_load(Nothing).Reason)

        Using relay = HostTests.f_relay(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName)
            ' The relay stand-in's signed answer, sealed to this device: authentic, but it holds no certificate.
            Dim answer As String = Encoding.UTF8.GetString(New C_Courier(New C_Pack()).f_send("/passport", New Dictionary(Of String, String) From {{"deviceId", New C_Device().f_id()}}))
            Assert.Equal("Passport.CertParse", passport.f_install(Encoding.UTF8.GetBytes(answer), Nothing).Reason)

            Dim wire As JsonObject = JsonNode.Parse(answer).AsObject()
            Dim d As String = wire("d").ToString()
            Using forger As RSA = RSA.Create(2048)
                wire("s") = Convert.ToBase64String(forger.SignData(Encoding.UTF8.GetBytes(d), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1))
            End Using
            Assert.Equal("Passport.BadSignature", passport.f_install(Encoding.UTF8.GetBytes(wire.ToJsonString()), Nothing).Reason)
            wire = JsonNode.Parse(answer).AsObject()
            wire("d") = If(d(0) = "A"c, "B", "A") & d.Substring(1)
            Assert.Equal("Passport.BadSignature", passport.f_install(Encoding.UTF8.GetBytes(wire.ToJsonString()), Nothing).Reason)
        End Using
        Environment.SetEnvironmentVariable(C_Courier.Relay_Setting, Nothing)
        Assert.False(C_Passport.f_exists())

        passport.f_markReturned("C-1")
        Assert.True(New C_Passport(New C_Pack(), New C_Device()).f_wasReturned("c-1"))
        Assert.False(passport.f_wasReturned("C-2"))
    End Sub

End Class
