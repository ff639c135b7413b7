Imports System.Text
Imports SolnoFen.Engine
Imports Xunit

Public Class PassportTests

    Private Shared Function f_wire(certId As String, Optional signer As Security.Cryptography.RSA = Nothing) As String
        Dim cert As String = $"{{""cert_id"":""{certId}"",""license_key"":""K-1"",""device_id"":""{New C_Device().f_id()}"",""expires_at"":""{Date.UtcNow.AddDays(30):o}""}}"
        Dim d As String = Convert.ToBase64String(EngineHome.f_seal(cert))
        Return $"{{""d"":""{d}"",""s"":""{EngineHome.f_sign(Encoding.UTF8.GetBytes(d), signer)}"",""v"":""1""}}"
    End Function

    <Fact>
    Public Sub OfflineLicenceIsImportedLoadedAndReturned()
        EngineHome.s_fresh()
        Dim passport As New C_Passport(New C_Pack(), New C_Device())
        Assert.Equal("Passport.Missing", passport.f_load(Nothing).Reason)

        Dim wire As Byte() = Encoding.UTF8.GetBytes(f_wire("C-1"))
        Assert.True(passport.f_install(wire, Nothing).Ok)
        Dim loaded = passport.f_load(Nothing)
        Assert.True(loaded.Ok)
        Assert.Equal("K-1", loaded.Cert.LicenseKey)
        Assert.Equal("Passport.Revoked", passport.f_load(New List(Of String) From {"c-1"}).Reason)

        passport.f_markReturned("C-1")
        Assert.True(New C_Passport(New C_Pack(), New C_Device()).f_wasReturned("C-1"))
        Assert.Equal("Passport.WasReturned", passport.f_install(wire, Nothing).Reason)
        Assert.NotNull(passport.f_buildReceipt(loaded.Cert))
    End Sub

    <Fact>
    Public Sub ForgedOrAlteredLicenceIsRefused()
        EngineHome.s_fresh()
        Dim passport As New C_Passport(New C_Pack(), New C_Device())
        Using forger As Security.Cryptography.RSA = Security.Cryptography.RSA.Create(2048)
            Assert.Equal("Passport.BadSignature", passport.f_install(Encoding.UTF8.GetBytes(f_wire("C-2", forger)), Nothing).Reason)
        End Using
        Dim altered As String = f_wire("C-3")
        Dim at As Integer = altered.IndexOf("""d"":""") + 10
        altered = altered.Substring(0, at) & If(altered(at) = "A"c, "B", "A") & altered.Substring(at + 1)
        Assert.Equal("Passport.BadSignature", passport.f_install(Encoding.UTF8.GetBytes(altered), Nothing).Reason)
        Assert.False(C_Passport.f_exists())
    End Sub

End Class
