' Finds or creates the named Inventor ribbon tab, returning Nothing only when no usable tab can be
' obtained. An existing tab is checked first: one whose InternalName can't be read is ignored, one
' with no panels is deleted, and any other is reused. Otherwise a new tab is added under the given
' client id, and if that fails the tab is looked up by name again. Each Inventor call sits in its
' own Try, so a COM error only changes the path taken, and either log delegate may be Nothing.
Imports Inventor

Friend Module M_BMRibbon
    Friend Function f_resolveBMTab(rib As Ribbon, ribbonName As String, addinClientId As String, logPrefix As String, logInfo As Action(Of String), logAlert As Action(Of String)) As RibbonTab
        If rib Is Nothing Then Return Nothing

        Dim tbBM As RibbonTab = Nothing
        Try
            ' Looking up a missing name throws, so that is treated as no tab.
            tbBM = rib.RibbonTabs(ribbonName)
        Catch
            tbBM = Nothing
        End Try

        If tbBM IsNot Nothing Then
            Dim staleInternal As Boolean = False
            Try
                ' Reading InternalName probes the COM object; if it throws, the tab is dropped and
                ' a new one is added below.
                Dim probe = tbBM.InternalName
            Catch
                staleInternal = True
            End Try

            If staleInternal Then
                logAlert?.Invoke($"{logPrefix}: Die '{ribbonName}'-Registerkarte ist als ungültig markiert und wird ignoriert.")
                tbBM = Nothing
            Else
                Dim wasVisible As Boolean = False
                Try
                    ' True when the tab is hidden; if reading fails it stays False, so the tab
                    ' counts as visible.
                    wasVisible = Not tbBM.Visible
                Catch
                    wasVisible = False
                End Try

                Dim panelCount As Integer = 0
                Try
                    panelCount = tbBM.RibbonPanels.Count
                Catch
                End Try

                ' Zero also results when the panel count can't be read; the tab is then recreated
                ' by the Add below, even if Delete failed.
                If panelCount = 0 Then
                    logAlert?.Invoke($"{logPrefix}: Die '{ribbonName}'-Registerkarte ist leer (Visible={wasVisible}) und wird entfernt.")
                    Try
                        tbBM.Delete()
                    Catch ex As Exception
                        logAlert?.Invoke($"{logPrefix}: Konnte leere '{ribbonName}'-Registerkarte nicht entfernen: {ex.Message}")
                    End Try
                    tbBM = Nothing
                Else
                    ' A visible tab is returned untouched, while a hidden one falls through to be
                    ' made visible and reused.
                    If Not wasVisible Then
                        logInfo?.Invoke($"{logPrefix}: Die '{ribbonName}'-Registerkarte existiert bereits mit {panelCount} Panel(s), aber ist nicht sichtbar.")
                        Return tbBM
                    End If

                    Try
                        tbBM.Visible = True
                    Catch ex As Exception
                        logAlert?.Invoke($"{logPrefix}: Konnte die '{ribbonName}'-Registerkarte nicht sichtbar schalten: {ex.Message}")
                    End Try

                    logAlert?.Invoke($"{logPrefix}: Die '{ribbonName}'-Registerkarte existiert bereits (Panels={panelCount}) und wird wiederverwendet.")
                    Return tbBM
                End If
            End If
        End If

        Try
            ' RibbonTab hinzufügen
            tbBM = rib.RibbonTabs.Add("LorlatoAI", ribbonName, addinClientId, String.Empty, False, False)
            Try : tbBM.Visible = True : Catch : End Try
            logInfo?.Invoke($"{logPrefix}: Die '{ribbonName}'-Registerkarte wurde erfolgreich hinzugefügt oder bereits gefunden.")
            Return tbBM
        Catch ex As Exception
            ' Fallback: nochmal probieren, falls bei Doppelaufruf angelegt
            Try
                ' Add fails when a tab of that name already exists, for example after a repeated
                ' call, so the tab is looked up again and reused.
                tbBM = rib.RibbonTabs(ribbonName)
                Try : tbBM.Visible = True : Catch : End Try
                logInfo?.Invoke($"{logPrefix}: Fehler beim Hinzufügen der '{ribbonName}'-Registerkarte: {ex.Message}. Existierender Tab wird genutzt.")
                Return tbBM
            Catch ex2 As Exception
                logAlert?.Invoke($"{logPrefix}: Fehler beim Hinzufügen der '{ribbonName}'-Registerkarte: {ex.Message} -> Fallback: {ex2.Message}")
                Return Nothing
            End Try
        End Try
    End Function
End Module
