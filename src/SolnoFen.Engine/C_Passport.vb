Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports SolnoFen.Global

''' <summary>
''' Handles the installed passport file and the list of returned certificate ids. Public methods
''' log errors instead of throwing them.
''' </summary>
Friend Class C_Passport

#Region "Properties"

#End Region

#Region "Declarations"

	Private ReadOnly m_Pack As C_Pack

	Private ReadOnly m_Device As C_Device

#End Region

#Region "Constructors"

	Friend Sub New(pack As C_Pack, device As C_Device)
		Me.m_Pack = pack
		Me.m_Device = device
	End Sub

#End Region

#Region "Methods"

	''' <summary>
	''' Every failure comes back as Ok False with a Reason. An exception becomes
	''' Passport.LoadError.
	''' </summary>
	Friend Function f_load(revokedIds As List(Of String)) As C_PassportResult

		Dim v_Result As New C_PassportResult With {.Ok = False}

		Try

			Dim v_FilePath As String = C_Passport.f_PassportFile()

			If (Not File.Exists(v_FilePath)) Then
				v_Result.Reason = "Passport.Missing"

				Return v_Result
			End If

			Dim v_WireJson As String = LorlatoLib.f_read(v_FilePath)

			If (LorlatoLib.f_empty(v_WireJson)) Then
				LorlatoLib.s_log(E_Level.L_Warn, "Passport is empty.")
				v_Result.Reason = "Passport.Empty"

				Return v_Result
			End If

			Return Me.f_validate(v_WireJson, revokedIds)

		Catch ex As Exception
			LorlatoLib.s_log(E_Level.L_Warn, $"Passport.f_load failure: {ex.Message}")
			v_Result.Reason = "Passport.LoadError"

			Return v_Result
		End Try

	End Function

	''' <summary>
	''' The checks run in a fixed order: shape, signature, device id, decrypt, parse, device
	''' match, expiry, revocation. The first failure sets Reason and returns.
	''' </summary>
	Friend Function f_validate(wireJson As String, revokedIds As List(Of String)) As C_PassportResult

		Dim v_Result As New C_PassportResult With {.Ok = False}

		Try

			If (LorlatoLib.f_empty(wireJson)) Then
				v_Result.Reason = "Passport.Empty"

				Return v_Result
			End If

			Dim v_Wire As C_PassportWire = LorlatoLib.f_parse(Of C_PassportWire)(wireJson)

			If (v_Wire Is Nothing OrElse LorlatoLib.f_empty(v_Wire.D) OrElse LorlatoLib.f_empty(v_Wire.S)) Then
				LorlatoLib.s_log(E_Level.L_Warn, "Passport wire is malformed.")
				v_Result.Reason = "Passport.Malformed"

				Return v_Result
			End If

			' The signature covers the base64 text before it is decoded, so decryption only
			' ever sees signed input.
			If (Not Me.m_Pack.f_authentic(Encoding.UTF8.GetBytes(v_Wire.D), v_Wire.S)) Then
				LorlatoLib.s_log(E_Level.L_Warn, "Passport signature rejected.")
				v_Result.Reason = "Passport.BadSignature"

				Return v_Result
			End If

			Dim v_DeviceId As String = Me.m_Device.f_id()

			' The device id goes into f_open and into the match below, so an empty id stops
			' here.
			If (LorlatoLib.f_empty(v_DeviceId)) Then
				v_Result.Reason = "Passport.NoDevice"

				Return v_Result
			End If

			Dim v_DocBytes As Byte() = Convert.FromBase64String(v_Wire.D)
			Dim v_DocJson As String = Me.m_Pack.f_open(v_DocBytes, v_DeviceId)

			If (LorlatoLib.f_empty(v_DocJson)) Then
				LorlatoLib.s_log(E_Level.L_Warn, "Passport cert failed to decrypt.")
				v_Result.Reason = "Passport.BadDecrypt"

				Return v_Result
			End If

			Dim v_Cert As C_PassportCert = LorlatoLib.f_parse(Of C_PassportCert)(v_DocJson)

			If (v_Cert Is Nothing OrElse LorlatoLib.f_empty(v_Cert.CertId)) Then
				LorlatoLib.s_log(E_Level.L_Warn, "Passport cert parse failed.")
				v_Result.Reason = "Passport.CertParse"

				Return v_Result

			End If

			' A certificate with no DeviceId never matches, because the current id is known to
			' be non-empty here.
			If (Not String.Equals(v_Cert.DeviceId, v_DeviceId, StringComparison.OrdinalIgnoreCase)) Then
				LorlatoLib.s_log(E_Level.L_Warn, $"Passport cert device mismatch: {v_Cert.DeviceId} vs {v_DeviceId}")
				v_Result.Reason = "Passport.DeviceMismatch"

				Return v_Result
			End If

			' A certificate with no expiry never expires.
			If (v_Cert.ExpiresAt.HasValue) Then

				' ToUniversalTime treats a value whose kind is unspecified as local time.
				Dim v_Expires As DateTime = v_Cert.ExpiresAt.Value.ToUniversalTime()

				' The comparison is strict, so a certificate is still valid at exactly its
				' expiry instant.
				If (LorlatoLib.f_now() > v_Expires) Then
					LorlatoLib.s_log(E_Level.L_Debug, $"Passport cert expired: {v_Cert.CertId} ({v_Expires})")
					v_Result.Reason = "Passport.Expired"

					Return v_Result
				End If

			End If

			' A null list means nothing is revoked. Blank entries are skipped, and ids match
			' ignoring case.
			If (revokedIds IsNot Nothing) Then
				For Each v_Revoked As String In revokedIds
					If (Not LorlatoLib.f_empty(v_Revoked) AndAlso String.Equals(v_Revoked, v_Cert.CertId, StringComparison.OrdinalIgnoreCase)) Then
						LorlatoLib.s_log(E_Level.L_Warn, $"Passport cert revoked: {v_Cert.CertId}")
						v_Result.Reason = "Passport.Revoked"

						Return v_Result
					End If
				Next
			End If

			v_Result.Ok = True
			v_Result.Cert = v_Cert

			Return v_Result

		Catch ex As Exception
			LorlatoLib.s_log(E_Level.L_Warn, $"Passport.f_validate failure: {ex.Message}")
			v_Result.Reason = "Passport.LoadError"

			Return v_Result
		End Try

	End Function

	''' <summary>
	''' Validates the exact bytes it will write, so a later f_load re-checks the same signature.
	''' </summary>
	Friend Function f_install(wireBytes As Byte(), revokedIds As List(Of String)) As C_PassportResult

		Dim v_Result As New C_PassportResult With {.Ok = False}

		Try

			If (wireBytes Is Nothing OrElse wireBytes.Length = 0) Then
				v_Result.Reason = "Passport.NoBytes"

				Return v_Result
			End If

			Dim v_Utf8 As String = Encoding.UTF8.GetString(wireBytes)
			Dim v_Validated As C_PassportResult = Me.f_validate(v_Utf8, revokedIds)

			If (Not v_Validated.Ok) Then
				Return v_Validated
			End If

			' A returned certificate stays blocked even though its signature is still valid.
			If (Me.f_wasReturned(v_Validated.Cert.CertId)) Then
				LorlatoLib.s_log(E_Level.L_Warn, $"Passport cert was returned and cannot be installed: {v_Validated.Cert.CertId}")
				v_Validated.Ok = False
				v_Validated.Reason = "Passport.WasReturned"

				Return v_Validated
			End If

			Dim v_FilePath As String = C_Passport.f_PassportFile()

			LorlatoLib.f_folder(Path.GetDirectoryName(v_FilePath))

			' The lock covers both the backup move and the write.
			Using v_Lock As New C_VaultLock

				If (File.Exists(v_FilePath)) Then

					' A failed backup is only logged. The write below still goes ahead and
					' overwrites the existing file.
					Try
						Dim v_Backup As String = $"{v_FilePath}.bak"

						' File.Move throws if the destination exists, so the old backup is
						' deleted first.
						If (File.Exists(v_Backup)) Then
							File.Delete(v_Backup)
						End If

						File.Move(v_FilePath, v_Backup)

					Catch ex As Exception
						LorlatoLib.s_log(E_Level.L_Debug, $"Passport backup failed: {ex.Message}")
					End Try

				End If

				File.WriteAllBytes(v_FilePath, wireBytes)

			End Using

			LorlatoLib.s_log(E_Level.L_Info, $"Passport cert installed: {v_Validated.Cert.CertId} to ({v_FilePath})")

			Return v_Validated

		Catch ex As Exception
			LorlatoLib.s_log(E_Level.L_Error, $"Passport.f_install error: {ex.Message}")
			v_Result.Reason = "Passport.LoadError"

			Return v_Result
		End Try

	End Function

	''' <summary>
	''' Idempotent: an id that is already present, ignoring case, is not stored again. A blank
	''' id is ignored.
	''' </summary>
	Friend Sub f_markReturned(certId As String)

		Try

			If (LorlatoLib.f_empty(certId)) Then
				Return
			End If

			Dim v_Ids As List(Of String) = Me.m_Ids()

			For Each v_Existing As String In v_Ids
				If (String.Equals(v_Existing, certId, StringComparison.OrdinalIgnoreCase)) Then
					Return
				End If
			Next

			v_Ids.Add(certId)
			Me.f_StoreIds(v_Ids)

			LorlatoLib.s_log(E_Level.L_Info, $"Passport cert marked as returned: {certId}")

		Catch ex As Exception
			LorlatoLib.s_log(E_Level.L_Error, $"Passport.f_markReturned error: {ex.Message}")
		End Try

	End Sub

	''' <summary>
	''' Any read error counts as not returned.
	''' </summary>
	Friend Function f_wasReturned(certId As String) As Boolean

		Try

			If (LorlatoLib.f_empty(certId)) Then
				Return False
			End If

			For Each v_Existing As String In Me.m_Ids()
				If (String.Equals(v_Existing, certId, StringComparison.OrdinalIgnoreCase)) Then
					Return True
				End If
			Next

			Return False

		Catch ex As Exception
			LorlatoLib.s_log(E_Level.L_Debug, $"Passport.f_wasReturned error: {ex.Message}")

			Return False
		End Try

	End Function

	''' <summary>
	''' Returns Nothing on any failure. The MAC covers the UTF-8 bytes of the base64 body, and
	''' the result has the same d/v layout as the wire, with h holding the hex MAC.
	''' </summary>
	Friend Function f_buildReceipt(cert As C_PassportCert) As Byte()

		Try

			If (cert Is Nothing OrElse LorlatoLib.f_empty(cert.CertId)) Then
				Return Nothing
			End If

			Dim v_DeviceId As String = Me.m_Device.f_id()

			If (LorlatoLib.f_empty(v_DeviceId)) Then
				Return Nothing
			End If

			' A fresh random nonce makes each receipt for the same certificate distinct.
			Dim v_Nonce As Byte() = LorlatoLib.f_random(16)
			Dim v_Body As String = LorlatoLib.f_json(New Dictionary(Of String, String) From {
				{"v", "1"},
				{"cert_id", cert.CertId},
				{"license_key", If(cert.LicenseKey, String.Empty)},
				{"device_id", v_DeviceId},
				{"returned_at", LorlatoLib.f_iso(LorlatoLib.f_now())},
				{"nonce", LorlatoLib.f_hex(v_Nonce)}
			})

			Dim v_Doc As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(v_Body))
			Dim v_Sig As Byte() = Me.m_Pack.f_mac(Encoding.UTF8.GetBytes(v_Doc))

			If (v_Sig Is Nothing) Then
				Return Nothing
			End If

			Dim v_Wire As String = LorlatoLib.f_json(New Dictionary(Of String, String) From {
				{"d", v_Doc},
				{"h", LorlatoLib.f_hex(v_Sig)},
				{"v", "1"}
			})

			Return Encoding.UTF8.GetBytes(v_Wire)

		Catch ex As Exception
			LorlatoLib.s_log(E_Level.L_Error, $"Passport.f_buildReceipt error: {ex.Message}")

			Return Nothing
		End Try

	End Function

	''' <summary>
	''' Any error counts as absent.
	''' </summary>
	Friend Shared Function f_exists() As Boolean

		Try
			Return File.Exists(C_Passport.f_PassportFile())

		Catch
			Return False
		End Try

	End Function

	''' <summary>
	''' Moves the passport to .bak, replacing any earlier backup, so f_load then reports
	''' Passport.Missing.
	''' </summary>
	Friend Sub f_archive()

		Try

			Dim v_FilePath As String = C_Passport.f_PassportFile()

			If (Not File.Exists(v_FilePath)) Then
				Return
			End If

			Dim v_Backup As String = $"{v_FilePath}.bak"

			Using v_Lock As New C_VaultLock
				If (File.Exists(v_Backup)) Then
					File.Delete(v_Backup)
				End If

				File.Move(v_FilePath, v_Backup)
			End Using

			LorlatoLib.s_log(E_Level.L_Info, "Passport file archived (install rejected).")

		Catch ex As Exception
			LorlatoLib.s_log(E_Level.L_Error, $"Passport.f_archive failure: {ex.Message}")
		End Try

	End Sub

#End Region

#Region "Private Methods"

	Private Shared Function f_PassportFile() As String
		Return Path.Combine(LorlatoLib.f_statePath(), "passport.json")
	End Function

	Private Shared Function f_receiptsFile() As String
		Return Path.Combine(LorlatoLib.f_statePath(), "passport.returns")
	End Function

	''' <summary>
	''' File layout: a 4-byte big-endian MAC length, then the MAC, then the envelope blob. Every
	''' failure, including a detected rollback, yields an empty list.
	''' </summary>
	Private Function m_Ids() As List(Of String)

		Try

			Dim v_DeviceId As String = Me.m_Device.f_id()

			If (LorlatoLib.f_empty(v_DeviceId)) Then
				Return New List(Of String)
			End If

			Dim v_Render As Func(Of Byte()) = Function()

												  Dim v_Bytes As Byte() = LorlatoLib.f_read_b(C_Passport.f_receiptsFile())

												  If (v_Bytes Is Nothing OrElse v_Bytes.Length < 4) Then
													  Return Nothing
												  End If

												  ' A first byte of 0x80 or more gives a negative
												  ' length, which the check below rejects.
												  Dim v_MacLen As Integer = (CInt(v_Bytes(0)) << 24) Or (CInt(v_Bytes(1)) << 16) Or (CInt(v_Bytes(2)) << 8) Or CInt(v_Bytes(3))

												  ' The MAC length must be 1 to 512 and the blob at
												  ' least 49 bytes. With a 32-byte MAC the blob starts
												  ' at offset 36 and the file needs at least 85 bytes.
												  If (v_MacLen <= 0 OrElse v_MacLen > 512 OrElse v_Bytes.Length < 4 + v_MacLen + 49) Then
													  LorlatoLib.s_log(E_Level.L_Warn, "Passport returns file blob is malformed.")

													  Return Nothing
												  End If

												  Dim v_StoredMac(v_MacLen - 1) As Byte

												  Array.Copy(v_Bytes, 4, v_StoredMac, 0, v_MacLen)

												  Dim v_BlobLen As Integer = v_Bytes.Length - 4 - v_MacLen
												  Dim v_Blob(v_BlobLen - 1) As Byte

												  Array.Copy(v_Bytes, 4 + v_MacLen, v_Blob, 0, v_BlobLen)

												  Dim v_ExpectedMac As Byte() = Me.m_Pack.f_mac(v_Blob)

												  ' The MAC is verified before the blob reaches the
												  ' envelope reader.
												  If (v_ExpectedMac Is Nothing OrElse Not C_Passport.f_constantEquals(v_ExpectedMac, v_StoredMac)) Then
													  LorlatoLib.s_log(E_Level.L_Warn, "Passport returns file MAC mismatch (tampered).")

													  Return Nothing
												  End If

												  Return v_Blob
											  End Function

			Dim v_Unpacked As M_StateEnvelope.C_UnpackResult = M_StateEnvelope.f_readVerified(v_Render, Path.GetFileName(C_Passport.f_receiptsFile()), v_DeviceId, Me.m_Pack)

			If (v_Unpacked Is Nothing) Then
				Return New List(Of String)
			End If

			Select Case v_Unpacked.Status

				Case M_StateEnvelope.E_Unpack.Missing
					Return New List(Of String)

				Case M_StateEnvelope.E_Unpack.Rollback
					LorlatoLib.s_log(E_Level.L_Warn, "Passport returns envelope tampered (rollback detected).")
					' Deletes the rolled-back file, so the next store starts fresh.
					M_StateEnvelope.s_purge(C_Passport.f_receiptsFile())

					Return New List(Of String)

				Case M_StateEnvelope.E_Unpack.Ok

					If (LorlatoLib.f_empty(v_Unpacked.Plain)) Then
						Return New List(Of String)
					End If

					Dim v_Parsed As List(Of String) = LorlatoLib.f_parse(Of List(Of String))(v_Unpacked.Plain)

					If (v_Parsed Is Nothing) Then
						Return New List(Of String)
					End If

					Return v_Parsed

				Case Else
					Return New List(Of String)
			End Select

		Catch ex As Exception
			LorlatoLib.s_log(E_Level.L_Warn, $"Passport returns read error: {ex.Message}")

			Return New List(Of String)
		End Try

	End Function

	''' <summary>
	''' Writes the same layout m_Ids reads. Any failed step returns without writing or advancing
	''' the counter.
	''' </summary>
	Private Sub f_StoreIds(ids As List(Of String))

		Try

			Dim v_DeviceId As String = Me.m_Device.f_id()

			If (LorlatoLib.f_empty(v_DeviceId)) Then
				Return
			End If

			Dim v_Plain As String = LorlatoLib.f_json(ids)

			If (LorlatoLib.f_empty(v_Plain)) Then
				Return
			End If

			Dim v_Path As String = C_Passport.f_receiptsFile()
			Dim v_StateName As String = Path.GetFileName(v_Path)

			LorlatoLib.f_folder(Path.GetDirectoryName(v_Path))

			Using v_Lock As New C_VaultLock

				Dim v_Revision As ULong = 0

				Dim v_Blob As Byte() = M_StateEnvelope.f_pack(v_Plain, v_StateName, v_DeviceId, Me.m_Pack, v_Revision)

				If (v_Blob Is Nothing) Then
					Return
				End If

				Dim v_Mac As Byte() = Me.m_Pack.f_mac(v_Blob)

				If (v_Mac Is Nothing) Then
					Return
				End If

				' Example: a 32-byte MAC gives the header 00 00 00 20, then the MAC, then the
				' blob.
				Dim v_File As Byte() = New Byte() {CByte((v_Mac.Length >> 24) And &HFF), CByte((v_Mac.Length >> 16) And &HFF), CByte((v_Mac.Length >> 8) And &HFF), CByte(v_Mac.Length And &HFF)}.Concat(v_Mac).Concat(v_Blob).ToArray()

				If (Not LorlatoLib.f_write_b(v_Path, v_File)) Then
					Return
				End If

				' Runs only after a successful write, inside the lock, so a failed write
				' leaves the counter unchanged.
				M_StateCounter.s_advance(v_StateName, v_Revision)
			End Using

		Catch ex As Exception
			LorlatoLib.s_log(E_Level.L_Error, $"Passport returns write error: {ex.Message}")
		End Try

	End Sub

	''' <summary>
	''' AES-CBC with PKCS7 padding. The encrypt flag picks the direction. The key must be 16, 24
	''' or 32 bytes and the IV 16.
	''' </summary>
	Private Shared Function f_decrypt(data As Byte(), key As Byte(), iv As Byte(), encrypt As Boolean) As Byte()

		Using v_Aes As Aes = Aes.Create()
			v_Aes.Key = key
			v_Aes.IV = iv
			v_Aes.Mode = CipherMode.CBC
			v_Aes.Padding = PaddingMode.PKCS7

			Using v_Transform As ICryptoTransform = If(encrypt, v_Aes.CreateEncryptor(), v_Aes.CreateDecryptor())
				Return v_Transform.TransformFinalBlock(data, 0, data.Length)
			End Using
		End Using

	End Function

	''' <summary>
	''' A null input or a length mismatch returns False at once. Otherwise every byte is
	''' compared, wherever the first difference lies.
	''' </summary>
	Private Shared Function f_constantEquals(a As Byte(), b As Byte()) As Boolean

		If (a Is Nothing OrElse b Is Nothing OrElse a.Length <> b.Length) Then
			Return False
		End If

		Dim v_Diff As Integer = 0

		For i As Integer = 0 To a.Length - 1
			v_Diff = v_Diff Or (a(i) Xor b(i))
		Next

		Return (v_Diff = 0)

	End Function


#End Region

End Class
