' Translates a form and every nested control in place. It uses the dictionary of the module named
' after the form's own assembly, with keys such as "{formName}.{controlName}.Text", ".ToolTip"
' and, for grid columns, ".Header". Combo boxes and grid combo columns are handed to the ComboExt
' routines. After each control text is set, FitText measures it: first it shrinks the font by one
' point, then it turns on an ellipsis and shows the full text as a tooltip. ConditionalWeakTables
' remember each control's designer font, shrunk font and original AutoSize width, plus any extra
' form tooltip, without keeping the controls alive. Because of this, calling s_localizeForm again
' after a language switch starts from the designer state instead of the last result.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms

Partial Friend Module Localizer

    ' ---------------------------------------------------------------------------
    ' Formular-Lokalisierung
    ' ---------------------------------------------------------------------------
#Region "Formular-Lokalisierung"

    ''' <summary>
    ''' Setzt fuer jedes Kind-Control, dessen Schluessel "{formName}.{controlName}.Text"
    ''' im Modul-Dictionary steht, den Control-Text auf den uebersetzten Wert und
    ''' uebernimmt vorhandene ToolTip-Schluessel.
    ''' </summary>
    Friend Sub s_localizeForm(frm As Form)

        ' Any failure ends localization silently and leaves the form partly translated.
        Try
            If frm Is Nothing Then Return

            ' The module id comes from the form type's assembly; an empty id means no change at
            ' all.
            Dim strSrc = GetModuleId(frm.GetType().Assembly)
            If String.IsNullOrEmpty(strSrc) Then Return

            ' Formtitel lokalisieren
            Dim formName = frm.Name
            If Not String.IsNullOrEmpty(formName) Then
                ' A missing key and an empty translation both come back as Nothing or empty, so
                ' the title stays unchanged.
                Dim txt = Translate(strSrc, formName & ".Text", Nothing)
                If Not String.IsNullOrEmpty(txt) Then frm.Text = txt
            End If

            ' A one-element array lets FitText replace the tooltip, and every later control in the
            ' recursion sees the replacement.
            Dim tooltips() As ToolTip = {Nothing}
            tooltips(0) = GetFormToolTip(frm)

            ' ToolTip-Verhalten fuer uebersetzte Texte
            If tooltips(0) IsNot Nothing Then
                Try
                    ' These delays are also forced onto a ToolTip the designer created, which
                    ' overrides its designer values.
                    tooltips(0).ShowAlways = True
                    tooltips(0).InitialDelay = 300
                    tooltips(0).AutoPopDelay = 12000
                    tooltips(0).ReshowDelay = 150
                Catch
                End Try
            End If

            ' Errors from M_FormStyle.s_fitTextSweep are ignored, so the translated texts stay in
            ' place.
            LocalizeControls(frm, strSrc, formName, tooltips)

            ' Text-Truncation detection & compensation
            Try
                M_FormStyle.s_fitTextSweep(frm)
            Catch
            End Try

        Catch
            ' silent
        End Try
    End Sub

    ''' <summary>
    ''' Walks the controls depth-first. Each control runs in its own Try, so one failing control
    ''' doesn't stop its siblings.
    ''' </summary>
    Private Sub LocalizeControls(parent As Control, strSrc As String, formName As String, tooltips() As ToolTip)

        For Each ctl As Control In parent.Controls
            Try
                ' Control Texts & tooltips
                If Not String.IsNullOrEmpty(ctl.Name) Then
                    ' The key uses only the form name and the control's own Name, whatever the
                    ' nesting depth. A button inside a panel is still "Form_Main.btn_Save".
                    Dim strKeyBlock = formName & "." & ctl.Name

                    ' set Text:
                    If TypeOf ctl IsNot TextBoxBase Then
                        ' TextBoxBase enthaelt Benutzereingaben und wird nicht lokalisiert
                        Dim txt = Translate(strSrc, strKeyBlock & ".Text", Nothing)

                        ' Translate returns Nothing both for a missing key and for an empty value,
                        ' so only a non-empty translation replaces the text.
                        If txt IsNot Nothing Then
                            ' The pre-translation text is kept so FitText can measure it as a
                            ' lower bound for the available width.
                            Dim strTextOriginal = ctl.Text
                            Dim autoSizeActive = False
                            Try
                                ' AutoSize is read through reflection. Any failure counts as off.
                                Dim autoSizeProp = ctl.GetType().GetProperty("AutoSize")
                                If autoSizeProp IsNot Nothing Then
                                    autoSizeActive = CBool(autoSizeProp.GetValue(ctl, Nothing))
                                End If
                            Catch
                            End Try

                            If autoSizeActive Then
                                Dim currentSz As Tuple(Of Integer) = Nothing
                                ' The first pass records the current width. Later passes reuse it,
                                ' so the width doesn't carry over from whatever size the previous
                                ' language auto-sized to.
                                If Not buf_sizeLocDer.TryGetValue(ctl, currentSz) Then
                                    currentSz = Tuple.Create(ctl.Width)
                                    buf_sizeLocDer.Add(ctl, currentSz)
                                End If
                                Try
                                    Dim autoSizeProp = ctl.GetType().GetProperty("AutoSize")
                                    If autoSizeProp IsNot Nothing AndAlso autoSizeProp.CanWrite Then
                                        ' Turning AutoSize off before setting Text stops the
                                        ' control from growing to the new text; the width is reset
                                        ' to the recorded value.
                                        autoSizeProp.SetValue(ctl, False, Nothing)
                                    End If
                                Catch
                                End Try
                                ' A recorded width of zero is not applied.
                                If currentSz.Item1 > 0 Then
                                    ctl.Width = currentSz.Item1
                                End If
                            End If
                            ctl.Text = txt
                            FitText(ctl, strTextOriginal, txt, tooltips)
                        End If
                    End If

                    ' set Tooltip
                    Try
                        ' A translated tooltip replaces the existing one. Without one, the text
                        ' already on the control is set again on the same ToolTip.
                        Dim tip = Translate(strSrc, strKeyBlock & ".ToolTip", Nothing)
                        If Not String.IsNullOrEmpty(tip) Then
                            tooltips(0).SetToolTip(ctl, tip)
                        Else
                            ' Vorhandenen ToolTip erneut zuweisen
                            If tooltips(0) IsNot Nothing Then
                                Try
                                    Dim existingToolTip = tooltips(0).GetToolTip(ctl)
                                    If Not String.IsNullOrEmpty(existingToolTip) Then
                                        tooltips(0).SetToolTip(ctl, existingToolTip)
                                    End If
                                Catch
                                End Try
                            End If
                        End If
                    Catch

                    End Try
                End If

                ' Spezielle Container und Listen
                Select Case True

                    Case TypeOf ctl Is TabControl
                        Dim tc = DirectCast(ctl, TabControl)
                        For Each tp As TabPage In tc.TabPages
                            If Not String.IsNullOrEmpty(tp.Name) Then
                                ' Tab pages use the same flat key as controls. If nothing is
                                ' found, the page keeps its text; its children are then localized
                                ' too.
                                Dim resourceKey = Translate(strSrc, formName & "." & tp.Name & ".Text", Nothing)
                                If resourceKey IsNot Nothing Then tp.Text = resourceKey
                            End If
                            LocalizeControls(tp, strSrc, formName, tooltips)
                        Next

                    Case TypeOf ctl Is ToolStrip
                        ' ToolStrip items get Text and ToolTip keys but don't pass through
                        ' FitText.
                        LocalizeToolStrip(DirectCast(ctl, ToolStrip), strSrc, formName)

                    Case TypeOf ctl Is ListView
                        ' ListView Spaltenheader
                        Dim lv = DirectCast(ctl, ListView)
                        For idx As Integer = 0 To lv.Columns.Count - 1
                            Dim col As ColumnHeader = lv.Columns(idx)
                            If Not String.IsNullOrEmpty(col.Name) Then
                                ' Example key: "Form_Main.lv_Files.col_Name.Text". Columns without
                                ' a Name are skipped.
                                Dim resourceKey = Translate(strSrc, formName & "." & lv.Name & "." & col.Name & ".Text", Nothing)
                                If resourceKey IsNot Nothing Then col.Text = resourceKey
                            End If
                        Next

                    Case TypeOf ctl Is DataGridView
                        Dim dgv = DirectCast(ctl, DataGridView)
                        For idx As Integer = 0 To dgv.Columns.Count - 1
                            Dim col As DataGridViewColumn = dgv.Columns(idx)
                            If Not String.IsNullOrEmpty(col.Name) Then
                                ' Grid headers use the suffix ".Header", not ".Text".
                                Dim resourceKey = Translate(strSrc, formName & "." & dgv.Name & "." & col.Name & ".Header", Nothing)
                                If resourceKey IsNot Nothing Then col.HeaderText = resourceKey
                            End If

                            ' DataGridViewComboBoxColumn: Zellwerte uebersetzen
                            Dim colCombo = TryCast(col, DataGridViewComboBoxColumn)
                            If colCombo IsNot Nothing Then
                                ' The column prefix is "{formName}.{gridName}.{columnName}"; the
                                ' cell value is appended to it during formatting.
                                Dim keyPrefix = formName & "." & dgv.Name & "." & col.Name
                                ' The tracking set makes this a no-op for a column already hooked,
                                ' so running the form again adds no duplicate handler.
                                s_localizeDgvComboColumn(dgv, colCombo, keyPrefix)
                            End If
                        Next

                    Case TypeOf ctl Is ComboBox
                        ' DropDownList-ComboBoxen: Items per OwnerDraw lokalisiert anzeigen
                        Dim cmb = DirectCast(ctl, ComboBox)
                        ' Only DropDownList boxes are owner-drawn. Editable combos keep their item
                        ' texts.
                        If cmb.DropDownStyle = ComboBoxStyle.DropDownList Then
                            s_localizeComboItems(cmb, formName & "." & cmb.Name)
                        End If

                    Case TypeOf ctl Is TreeView
                        ' TreeView nodes are translated recursively with flat keys; see
                        ' LocalizeTreeNodes.
                        LocalizeTreeNodes(DirectCast(ctl, TreeView).Nodes, strSrc, formName)

                End Select

                ' Recursive child controls
                If ctl.HasChildren Then
                    ' Child controls are visited after the special cases, with the same form name
                    ' and tooltip slot.
                    LocalizeControls(ctl, strSrc, formName, tooltips)
                End If

            Catch
            End Try
        Next
    End Sub

    Private Sub LocalizeToolStrip(strip As ToolStrip, strSrc As String, formName As String)
        LocalizeToolStripItems(strip.Items, strSrc, formName)
    End Sub

    ''' <summary>
    ''' Prueft, ob der uebersetzte Text in das Control passt; sonst wird die Schrift
    ''' um einen Punkt verkleinert bzw. der Text mit Ellipse gekuerzt und als ToolTip angezeigt.
    ''' </summary>
    ''' <param name="ctl">Das zu pruefende Control</param>
    ''' <param name="strTextOriginal">Text des Controls vor der Uebersetzung</param>
    ''' <param name="strTranslated">Uebersetzter Text (Control.Text)</param>
    ''' <param name="tooltips">ToolTip-Container des Formulars (ggf. neu angelegt).</param>
    Private Sub FitText(ctl As Control, strTextOriginal As String, strTranslated As String, tooltips() As ToolTip)
        ' Called once a translated text has been set. It returns early once the text fits;
        ' otherwise it escalates step by step.
        Try
            If String.IsNullOrEmpty(strTranslated) Then Return

            ' Designer-Schriftart merken bzw. wiederherstellen
            Dim fnt As Font = Nothing
            ' The first call stores the designer font. Later calls restore it, so every pass
            ' measures against the original size, not a font shrunk for a longer text.
            If Not buf_fntLocSource.TryGetValue(ctl, fnt) Then
                fnt = ctl.Font
                buf_fntLocSource.Add(ctl, fnt)
            End If
            If Not Object.ReferenceEquals(ctl.Font, fnt) Then ctl.Font = fnt

            ' 1. Estimate unconstrained text width
            Dim sz = TextRenderer.MeasureText(strTranslated, fnt)
            Dim requiredW = sz.Width

            ' 2. Determine available width — prefer AutoSize stored width, else ClientSize
            Dim availableW As Integer
            Dim autoSizeActive = False
            Try
                Dim autoSizeProp = ctl.GetType().GetProperty("AutoSize")
                If autoSizeProp IsNot Nothing Then
                    autoSizeActive = CBool(autoSizeProp.GetValue(ctl, Nothing))
                End If
            Catch
            End Try

            Dim szLoc As Tuple(Of Integer) = Nothing
            ' The stored-width branch is taken when AutoSize is on now or a width was recorded
            ' earlier, because an earlier pass may already have turned AutoSize off.
            If autoSizeActive OrElse buf_sizeLocDer.TryGetValue(ctl, szLoc) Then
                If Not buf_sizeLocDer.TryGetValue(ctl, szLoc) Then
                    szLoc = Tuple.Create(ctl.Width)
                    buf_sizeLocDer.Add(ctl, szLoc)
                End If
                Dim designerWidth = szLoc.Item1
                ' Breite des Originaltexts separat schaetzen
                Dim captionTextWidth = If(Not String.IsNullOrEmpty(strTextOriginal), TextRenderer.MeasureText(strTextOriginal, fnt).Width, 0)
                ' Example: recorded width 80 and original text measuring 95 give 95. The control
                ' never gets narrower than its untranslated caption.
                availableW = Math.Max(designerWidth, captionTextWidth)
                Try
                    Dim autoSizeProp = ctl.GetType().GetProperty("AutoSize")
                    If autoSizeProp IsNot Nothing AndAlso autoSizeProp.CanWrite Then
                        autoSizeProp.SetValue(ctl, False, Nothing)
                    End If
                Catch
                End Try
                If availableW > 0 Then
                    ' The control is widened to the available width so the measurement below
                    ' matches what will be drawn.
                    ctl.Width = availableW
                End If
            Else
                ' The padding leaves room for the glyph or border: 22 px for check boxes and radio
                ' buttons, 10 for buttons, 4 otherwise. Example: a check box with ClientSize width
                ' 120 has 98 available.
                Dim horizontalPadding = 4
                If TypeOf ctl Is CheckBox OrElse TypeOf ctl Is RadioButton Then
                    horizontalPadding = 22
                ElseIf TypeOf ctl Is Button Then
                    horizontalPadding = 10
                End If
                Dim csz = ctl.ClientSize
                availableW = csz.Width - horizontalPadding
            End If

            ' 3. Passt der Text bereits?
            If availableW <= 0 Then Return

            ' If the text fits in the designer font, nothing else changes.
            If requiredW <= availableW Then Return

            ' 4. One-step font shrink
            Dim szTxtSource = fnt.Size - 1.0F
            Dim szAllOfFont = fnt
            ' The shrink happens only if the result is at least 7 pt. Example: 8.25 becomes 7.25,
            ' but 7.5 is not shrunk to 6.5 and goes straight to the ellipsis step.
            If szTxtSource >= 7.0F AndAlso szTxtSource < fnt.Size Then
                ' The shrunk font is made once per control and reused by later passes.
                Dim tmpFont As Font = Nothing
                ' The shrunk font is cached per control and reused on later passes instead of
                ' creating a new Font each time.
                If Not buf_fntLocShrunk.TryGetValue(ctl, tmpFont) Then
                    tmpFont = New Font(fnt.FontFamily, szTxtSource, fnt.Style)
                    buf_fntLocShrunk.Add(ctl, tmpFont)
                End If
                szAllOfFont = tmpFont
                ctl.Font = tmpFont
            End If

            sz = TextRenderer.MeasureText(strTranslated, szAllOfFont)
            ' If the shrunk font is enough, no ellipsis or tooltip is added. The control keeps the
            ' smaller font until the next pass restores the designer font.
            If sz.Width <= availableW Then Return ' Verkleinerung reicht

            ' 5. ellipse truncation setup
            Try
                ' Only ButtonBase descendants (buttons, check boxes, radio buttons) and labels get
                ' AutoEllipsis. Other controls get only the tooltip below.
                Dim butRef = TryCast(ctl, ButtonBase)
                If butRef IsNot Nothing Then
                    butRef.UseCompatibleTextRendering = False
                    butRef.AutoEllipsis = True
                End If
                Dim lblRef = TryCast(ctl, Label)
                If lblRef IsNot Nothing Then
                    lblRef.UseCompatibleTextRendering = False
                    lblRef.AutoEllipsis = True
                End If
            Catch
            End Try

            ' 6. Vollstaendigen Text als ToolTip anzeigen
            If tooltips(0) Is Nothing Then
                ' A new tooltip is stored in the shared slot, so later controls of the same pass
                ' reuse it.
                tooltips(0) = New ToolTip() With {
                        .AutoPopDelay = 12000,
                        .InitialDelay = 400,
                        .ReshowDelay = 200,
                        .ShowAlways = True
                    }
            End If
            ' The tooltip always carries the full translated text, so a shortened caption can
            ' still be read.
            tooltips(0).SetToolTip(ctl, strTranslated)
        Catch
            ' silent
        End Try
    End Sub

    ''' <summary>
    ''' Node keys are "{formName}.{nodeName}.Text" at every depth. An empty or missing translation
    ''' leaves the node text unchanged.
    ''' </summary>
    Private Sub LocalizeTreeNodes(nodes As TreeNodeCollection, strSrc As String, formName As String)
        For Each nd As TreeNode In nodes
            Try
                If Not String.IsNullOrEmpty(nd.Name) Then
                    Dim resourceKey = Translate(strSrc, formName & "." & nd.Name & ".Text", Nothing)
                    If Not String.IsNullOrEmpty(resourceKey) Then nd.Text = resourceKey
                End If
                If nd.Nodes IsNot Nothing AndAlso nd.Nodes.Count > 0 Then
                    LocalizeTreeNodes(nd.Nodes, strSrc, formName)
                End If
            Catch
            End Try
        Next
    End Sub

    Private Sub LocalizeToolStripItems(items As ToolStripItemCollection, strSrc As String, formName As String)
        For Each itm As ToolStripItem In items
            Try
                ' Text and tooltip each change only if their own key is found, so either one can
                ' be translated alone.
                If Not String.IsNullOrEmpty(itm.Name) Then
                    Dim resourceKey = Translate(strSrc, formName & "." & itm.Name & ".Text", Nothing)
                    If resourceKey IsNot Nothing Then itm.Text = resourceKey
                    Dim toolTipKey = Translate(strSrc, formName & "." & itm.Name & ".ToolTip", Nothing)
                    If toolTipKey IsNot Nothing Then itm.ToolTipText = toolTipKey
                End If
                Dim tsddi = TryCast(itm, ToolStripDropDownItem)
                ' Sub-menus are walked recursively with the same form name.
                If tsddi IsNot Nothing AndAlso tsddi.DropDownItems.Count > 0 Then
                    LocalizeToolStripItems(tsddi.DropDownItems, strSrc, formName)
                End If
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Sucht den vom Designer angelegten ToolTip im Komponenten-Container des Formulars.
    ''' </summary>
    Private Function FindDesignerToolTip(frm As Form) As ToolTip
        Try
            ' Looks up, by reflection and including non-public fields, an instance field whose
            ' name comes from StringDecoder. It is expected to hold the designer's component
            ' container.
            Dim fld = frm.GetType().GetField(StringDecoder.GetString(-703974112), BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
            If fld Is Nothing Then Return Nothing

            Dim container = TryCast(fld.GetValue(frm), IContainer)
            If container Is Nothing Then Return Nothing

            ' The first ToolTip found in the container is used, even if the form has several.
            For Each comp As IComponent In container.Components
                Dim tt = TryCast(comp, ToolTip)
                If tt IsNot Nothing Then Return tt
            Next
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Liefert den ToolTip des Formulars: den des Designers, sonst einen
    ''' zwischengespeicherten bzw. neu angelegten.
    ''' </summary>
    Private Function GetFormToolTip(frm As Form) As ToolTip

        ' The order is: the designer tooltip, then one created by an earlier call for this form,
        ' then a new one.
        Dim designerTip = FindDesignerToolTip(frm)
        If designerTip IsNot Nothing Then Return designerTip

        Dim outTipExisting As ToolTip = Nothing
        ' The table is keyed by form and drops the entry once the form is collected, so repeated
        ' calls on the same form share one tooltip.
        If _formToolTips.TryGetValue(frm, outTipExisting) AndAlso outTipExisting IsNot Nothing Then
            Return outTipExisting
        End If

        Dim newTip = New ToolTip() With {
            .AutoPopDelay = 12000,
            .InitialDelay = 300,
            .ReshowDelay = 150,
            .ShowAlways = True
        }
        ' Add is reached only when TryGetValue failed, so the key is not present yet.
        _formToolTips.Add(frm, newTip)

        Return newTip
    End Function


#End Region

    ' ---------------------------------------------------------------------------
    ' Text-Truncation detection & compensation
    ' ---------------------------------------------------------------------------
#Region "Text-Truncation detection & compensation"

    ''' <summary>Formular -> zusaetzlich angelegter ToolTip.</summary>
    Private ReadOnly _formToolTips As New System.Runtime.CompilerServices.ConditionalWeakTable(Of Form, ToolTip)()

    ''' <summary>Speichert die urspruengliche Schriftart eines Controls.</summary>
    Private ReadOnly buf_fntLocSource As New System.Runtime.CompilerServices.ConditionalWeakTable(Of Control, Font)()

    ''' <summary>Speichert die einmal angelegte verkleinerte Schriftart eines Controls.</summary>
    Private ReadOnly buf_fntLocShrunk As New System.Runtime.CompilerServices.ConditionalWeakTable(Of Control, Font)()

    ''' <summary>Speichert die urspruengliche Breite eines AutoSize-Controls.</summary>
    Private ReadOnly buf_sizeLocDer As New System.Runtime.CompilerServices.ConditionalWeakTable(Of Control, Tuple(Of Integer))()

#End Region

End Module
