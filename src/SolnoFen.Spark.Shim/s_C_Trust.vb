Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace [Global]

    ''' <summary>
    ''' Decides whether a version DLL may be loaded by checking two fixed files in its version
    ''' folder. f_check reads a manifest and a Base64 RSA signature token, verifies the raw manifest
    ''' bytes against each trusted public key in turn, then finds the DLL's SHA-256 entry in the
    ''' manifest by plain string search and compares it with a fresh hash of the DLL. The outcome is
    ''' one of three E_TrustResult values plus a readable detail message, which f_mayLoad reduces to
    ''' yes or no. All members are shared, and nothing is kept between calls except the key list
    ''' filled by the shared constructor.
    ''' </summary>
    Public Enum E_TrustResult As Integer
        Verified = 0
        NoManifest = 1
        Failed = 2
    End Enum

    ''' <summary>
    ''' vT_Trust: Signaturprüfung der Bord-Binaries.
    '''
    ''' Neben der Version-DLL liegen ein Manifest (Datei-SHAs) und ein
    ''' RSA-Signatur-Token. Vor dem Laden der Version-DLL werden die Signatur
    ''' gegen die vertrauten öffentlichen Schlüssel und der DLL-Hash gegen
    ''' das Manifest geprüft.
    ''' </summary>
    Public NotInheritable Class C_Trust
        Public Const k_requireManifest As Boolean = False
        ''' <summary>
        ''' Each entry is a Base64Url modulus, and f_verifySignature accepts a signature if any one
        ''' of these keys verifies it.
        ''' </summary>
        Private Shared ReadOnly k_trustedPublicKeyModulusBase64Url() As String

        Shared Sub New()

            k_trustedPublicKeyModulusBase64Url = {
            "REPLACE_WITH_TRUSTED_PUBLIC_KEY_MODULUS"
            }

        End Sub

        Private Sub New()
            ' Utility-Klasse — nicht instanzierbar.
        End Sub

        ''' <summary>
        ''' Collapses the three-way result to a boolean: Verified and NoManifest both give True and
        ''' only Failed gives False, while detail passes through unchanged from f_check so the
        ''' caller can log the reason.
        ''' </summary>
        Public Shared Function f_mayLoad(ByVal versionFolder As String, ByVal dllPath As String, ByRef detail As String) As Boolean

            Dim trustResult As E_TrustResult

            trustResult = f_check(versionFolder, dllPath, detail)

            Select Case trustResult
                Case E_TrustResult.Verified
                    Return True
                Case E_TrustResult.NoManifest
                    Return True
                Case Else
                    Return False
            End Select

        End Function

        ''' <summary>
        ''' Prüft Manifest und Signatur der Produktversion und gibt den Trust-Status zurück.
        ''' </summary>
        Public Shared Function f_check(ByVal versionFolder As String, ByVal dllPath As String, ByRef detail As String) As E_TrustResult

            ' Both files are looked up in versionFolder, not beside dllPath; only the file name
            ' part of dllPath is used for the manifest lookup.
            Const tokenFileName As String = "FRUECHTE_Token.txt"
            Const manifestFileName As String = "FRUECHTE_Manifest.txt"
            Dim manifestBytes() As Byte
            Dim tokenText As String
            Dim manifestHash As String
            Dim actualDllHash As String
            Dim dllFileName As String

            ' Clearing detail first means every return path, including the exception path, leaves
            ' a fresh message rather than the caller's old value.
            detail = Nothing

            Try

                If String.IsNullOrEmpty(versionFolder) OrElse String.IsNullOrEmpty(dllPath) Then
                    detail = "Ungültige Pfadangabe"
                    Return E_TrustResult.Failed
                End If

                Dim tokenPath As String = Path.Combine(versionFolder, tokenFileName)
                Dim manifestPath As String = Path.Combine(versionFolder, manifestFileName)

                ' Fehlen die Dateien, gilt NoManifest.
                If Not File.Exists(tokenPath) OrElse Not File.Exists(manifestPath) Then
                    detail = "Benötigte Manifest datei und/oder Signature-Token-Datei nicht vorhanden"
                    Return E_TrustResult.NoManifest
                End If

                ' The raw bytes are kept because the signature covers exactly these bytes;
                ' decoding to text only after verification keeps an encoding round trip from
                ' changing what is checked.
                manifestBytes = File.ReadAllBytes(manifestPath)
                ' Trimming drops surrounding whitespace and trailing line breaks in the token file
                ' before Base64 decoding.
                tokenText = Encoding.UTF8.GetString(File.ReadAllBytes(tokenPath)).Trim()

                ' The signature is checked before any manifest content is used, so entry lookup
                ' and hash comparison only ever run on a verified manifest.
                If Not f_verifySignature(manifestBytes, tokenText) Then
                    detail = "Manifest-Signatur ungültig"
                    Return E_TrustResult.Failed
                End If

                ' Die harte Prüfung geschieht erst, sobald die DLL selbst vorliegt und geladen werden soll.
                Dim manifestText As String = Encoding.UTF8.GetString(manifestBytes)

                ' Matching uses the bare file name, case-insensitively; for example, a dllPath
                ' ending in "\Foo.dll" looks up the entry "foo.dll" as well as "Foo.dll".
                dllFileName = Path.GetFileName(dllPath)
                manifestHash = f_readManifestHash(manifestText, dllFileName)

                If String.IsNullOrEmpty(manifestHash) Then
                    detail = String.Format("Manifest enthält keinen Eintrag für '{0}'", dllFileName)
                    Return E_TrustResult.Failed
                End If

                ' The manifest entry is resolved before the DLL's existence is checked, so a
                ' missing entry is reported even when the DLL is also absent.
                If Not File.Exists(dllPath) Then
                    detail = "Versions-DLL nicht vorhanden"
                    Return E_TrustResult.Failed
                End If

                ' f_hashFile yields lowercase hex, and the ignore-case comparison lets manifests
                ' written in uppercase hex match too.
                actualDllHash = f_hashFile(dllPath)

                If Not String.Equals(actualDllHash, manifestHash, StringComparison.OrdinalIgnoreCase) Then
                    detail = String.Format("DLL-Hash widerspricht Manifest für '{0}'", dllFileName)
                    Return E_TrustResult.Failed
                End If

                detail = "Produktintegrität bestätigt"
                Return E_TrustResult.Verified

            Catch ex As Exception
                ' Any I/O, decoding or crypto exception maps to Failed with its message, never to
                ' NoManifest.
                detail = "Prüfung fehlgeschlagen: " & ex.Message
                Return E_TrustResult.Failed
            End Try

        End Function

        ''' <summary>
        ''' Verifiziert den Manifest-RSA-Token gegen die Liste vertrauenswürdiger Public Keys.
        ''' </summary>
        Private Shared Function f_verifySignature(ByVal data() As Byte, ByVal signature As String) As Boolean

            Dim signatureBytes() As Byte
            Dim keyParameters As RSAParameters
            Dim verified As Boolean

            Try
                ' A token that is not valid standard Base64 fails at once without trying any key.
                signatureBytes = Convert.FromBase64String(signature)
            Catch
                Return False
            End Try

            ' Mehrere vertraute Keys aufnehmen: erlaubt Rotation ohne Bruch älterer Versionen.
            For Each modulus As String In k_trustedPublicKeyModulusBase64Url
                Try
                    keyParameters = New RSAParameters()
                    keyParameters.Modulus = f_fromBase64Url(modulus)
                    ' Every key shares this fixed exponent string; only the modulus varies per
                    ' list entry.
                    keyParameters.Exponent = f_fromBase64Url("AQAB")

                    Using rsaKey = RSA.Create()
                        rsaKey.ImportParameters(keyParameters)
                        ' Verification uses PKCS#1 v1.5 padding over a SHA-256 digest of the whole
                        ' manifest, and the first key that verifies ends the search with True.
                        verified = rsaKey.VerifyData(data, signatureBytes, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
                        If verified Then Return True
                    End Using
                Catch
                    ' Ungültiger Key: nächsten versuchen.
                End Try
            Next

            ' Reached when the key list is empty, every key failed to import, or no key verified
            ' the signature.
            Return False

        End Function

        ''' <summary>
        ''' Returns the SHA-256 of the file content as 64 lowercase hex characters with no
        ''' separators; for example, bytes AB 01 become "ab01".
        ''' </summary>
        Private Shared Function f_hashFile(ByVal filePath As String) As String

            Using sha = SHA256.Create()
                Using fs = File.OpenRead(filePath)
                    Return BitConverter.ToString(sha.ComputeHash(fs)).Replace("-", String.Empty).ToLowerInvariant()
                End Using
            End Using

        End Function

        Private Shared Function f_fromBase64Url(ByVal value As String) As Byte()

            ' Swapping the URL-safe characters back and restoring stripped padding turns Base64Url
            ' into standard Base64.
            Dim normalized As String = value.Replace("-"c, "+"c).Replace("_"c, "/"c)

            ' A remainder of 2 needs "==" and 3 needs "=", so a 22-character value becomes 24; a
            ' remainder of 0 needs nothing, and 1 is never valid, so FromBase64String throws.
            Select Case normalized.Length Mod 4
                Case 2 : normalized &= "=="
                Case 3 : normalized &= "="
            End Select

            Return Convert.FromBase64String(normalized)

        End Function

        ''' <summary>
        ''' Liest den Hash einer DLL aus dem Manifest (JSON-Auszug per String-Suche).
        ''' </summary>
        Private Shared Function f_readManifestHash(ByVal manifestText As String, ByVal dllFileName As String) As String

            ' Each pass resumes just after the previous fileName value, so the loop always
            ' advances and ends once no further "fileName" key remains.
            Try
                Dim searchStart As Integer = 0
                Dim fileName As String = Nothing
                Dim nameIndex As Integer
                Dim markerIndex As Integer
                Dim hash As String = Nothing

                Do
                    fileName = Nothing
                    nameIndex = f_indexOfManifestValue(manifestText, "fileName", searchStart, fileName)
                    If nameIndex < 0 Then Exit Do

                    searchStart = nameIndex

                    If String.Equals(fileName, dllFileName, StringComparison.OrdinalIgnoreCase) Then
                        hash = Nothing
                        ' The search takes the next "sha256" key after the matched file name, so
                        ' fileName is expected to come before sha256; if none follows, the loop
                        ' moves on to the next fileName.
                        markerIndex = f_indexOfManifestValue(manifestText, "sha256", searchStart, hash)
                        If markerIndex >= 0 Then
                            Return hash
                        End If
                    End If
                Loop

                Return Nothing

            Catch
                ' Unexpected text yields Nothing, which f_check reports as a missing entry.
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Finds the quoted key from startIndex, then the next colon, then the next pair of double
        ''' quotes, and returns their contents as value; it returns -1 if any part is missing,
        ''' otherwise the index just past the closing quote.
        ''' </summary>
        Private Shared Function f_indexOfManifestValue(ByVal manifestText As String,
                                                       ByVal key As String,
                                                       ByVal startIndex As Integer,
                                                       ByRef value As String) As Integer

            Dim marker As String
            Dim markerIndex As Integer
            Dim colonIndex As Integer
            Dim openQuote As Integer
            Dim closeQuote As Integer

            value = Nothing

            ' Including the quotes keeps the key from matching inside a longer key such as
            ' "myfileName".
            marker = """" & key & """"
            markerIndex = manifestText.IndexOf(marker,
                                               startIndex,
                                               StringComparison.Ordinal)
            If markerIndex < 0 Then Return -1

            colonIndex = manifestText.IndexOf(":"c, markerIndex + marker.Length)
            If colonIndex < 0 Then Return -1

            openQuote = manifestText.IndexOf(""""c, colonIndex + 1)
            If openQuote < 0 Then Return -1

            closeQuote = manifestText.IndexOf(""""c, openQuote + 1)
            If closeQuote < 0 Then Return -1

            value = manifestText.Substring(openQuote + 1,
                                           closeQuote - openQuote - 1)
            ' For {"fileName":"a.dll"} from index 0, the marker is at 1, the colon at 11 and the
            ' quotes at 12 and 18, so value is "a.dll" and 19 is returned.
            Return closeQuote + 1

        End Function

    End Class

End Namespace
