' A WinForms dialog for building a text template in a rich text box out of document properties
' (iProperties, parameters or BOM entries) read from an Inventor document or a document type. The
' radio buttons pick the source, which f_Form_SetTemplateDocument turns into _DocToUse and a type
' name in cmbTemplateDocuments. f_Form_SetPropertyTypes then rescans through the schema scanner
' into _oAllPropsList and fills the property-set combo and then the property combo. Each added
' property becomes a block in rtbTemplate and in _oTemplateTextBlocks. Select resolves text and
' blocks into _SelectedTemplateSegments and closes with DialogResult.OK.
' f_PropertyComposer_FormStart must run before the form loads, because the load path can already
' call the scanner.
Imports Inventor

Public Class fPropertyComposer
#Region "_Props"
    ''' <summary>
    ''' Last item taken from cmbProperty when a property was added; kept as Object because the
    ''' descriptors are read through late binding.
    ''' </summary>
    Property SelectedDescriptor As Object
    ''' <summary>
    ''' Source of all property descriptors; set only in f_PropertyComposer_FormStart, so it is
    ''' Nothing until that has run.
    ''' </summary>
    Private _oC_InventorSchemaScanner As C_InventorSchemaScanner
    Private _oAllPropsList As List(Of Object)

    ''' <summary>
    ''' Document whose properties are scanned; Nothing in template-type mode, where only the type
    ''' name in cmbTemplateDocuments drives the scan.
    ''' </summary>
    Public _DocToUse As Document = Nothing


    ''' <summary>
    ''' Maps the display name shown in cmbOpendDocuments to its document, because the combo only
    ''' holds strings; rebuilt each time open-document mode is entered or reloaded.
    ''' </summary>
    Private _DocToUseDict As New Dictionary(Of String, Document)
    ''' <summary>
    ''' Every block inserted into rtbTemplate, in insertion order; it is only appended to, so blocks
    ''' stay listed after their text is deleted from the box.
    ''' </summary>
    Private _oTemplateTextBlocks As New List(Of InventorHelpers.C_RichTextBox_TemplateBlock)
    ''' <summary>
    ''' Result handed back to the caller; filled on Select and cleared on Exit.
    ''' </summary>
    Friend _SelectedTemplateSegments As New List(Of InventorHelpers.C_RichTextBox_ResolvedTemplateSegment)
    Friend _oSelectedText As String = ""
    ''' <summary>
    ''' Set only by the Select path, so a caller can tell an accepted template from a cancelled one.
    ''' </summary>
    Friend _Select_Clicked As Boolean = False
#End Region 'variable declarations


#Region "Events and overrides"

    Public Sub New()
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Load handler; the real work is in the function of the same name so
    ''' f_PropertyComposer_GetProperty can rerun it without the event.
    ''' </summary>
    Private Sub fPropertyComposer_New(sender As Object, e As EventArgs) Handles Me.Load


        Call fPropertyComposer_Load()
    End Sub

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        ' Window chrome is applied once the handle exists; any styling failure is ignored so the
        ' form still opens.
        Try : M_FormStyle.s_applyWindowChrome(Me) : Catch : End Try
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' Full styling waits until the form is shown, when all child controls exist.
        Try : M_FormStyle.s_apply(Me) : Catch : End Try
    End Sub


#End Region 'Form events



#Region "Methodes"
    ''' <summary>
    ''' Order matters: the type combo must hold enum names before any Enum.Parse on its text, and
    ''' the template document must be set before the property lists are scanned.
    ''' </summary>
    Private Function fPropertyComposer_Load() As Boolean

        'Position on active Inventor program          
        Call f_Form_SetMid_ActiveView()
        Call Me.f_Form_SetIcon()
        ' Assigning a DataSource can raise SelectedIndexChanged, which reruns
        ' f_Form_SetPropertyTypes; with the template combo still empty the scan returns Nothing
        ' and the combos stay disabled.
        Me.cmbType.DataSource = [Enum].GetNames(GetType(InventorHelpers.Enum_PropertySource)).ToList()
        Me.cmbTemplateDocuments.DataSource = QuaneRia.GuiFactory.m_Document_TypeNames.ToList()
        Call Me.f_Form_SetTemplateDocument()
        Call Me.f_Form_SetPropertyTypes()
    End Function

    ''' <summary>
    ''' Sets the window icon, swaps the help picture for a link and gives the two document buttons
    ''' icon-only looks; any exception is swallowed and reported as False.
    ''' </summary>
    Private Function f_Form_SetIcon() As Boolean
        Try
            Dim IconString As String = GuiFactory.f_PIC_GetExtensionFromFormat(Imaging.ImageFormat.Icon)
            Dim IconOUT As Drawing.Icon = GuiFactory.f_PIC_Resources_GetIconFromName(GuiFactory.f_String_Resources_AddAssemblyNameToResourceName("Fenster.ico", IconString))
            If IconOUT IsNot Nothing Then Me.Icon = IconOUT


            Call Me.f_Form_ButtonCommandChange_Reload_enabled()
            M_FormStyle.s_iconOnlyButton(btnReloadOpendDocs, "Aktualisieren.ico")
            M_FormStyle.s_iconOnlyButton(btnSelOpendDocs, "FunktionAktion2.ico")
            Return True
        Catch
            Call Err.Clear() : Return False
        End Try
    End Function


    ''' <summary>
    ''' Called by the host before showing: it supplies the scanner (a new one if omitted), an
    ''' optional descriptor list and earlier segments to prefill the template.
    ''' </summary>
    Friend Function f_PropertyComposer_FormStart(Optional oC_InventorSchemaScanner As Object = Nothing,
                                         Optional _
                                         oAllPropsList As List(Of Object) = Nothing,
                                         Optional _
                                         oC_RichTextBox_ResolvedTemplateSegment As _
                                         List(Of InventorHelpers.C_RichTextBox_ResolvedTemplateSegment) = Nothing,
                                         Optional _
                                         oSingleSelect As Boolean = False) As Boolean


        'create stuff:
        If oC_InventorSchemaScanner Is Nothing Then
            Me._oC_InventorSchemaScanner = New C_InventorSchemaScanner
        Else
            Me._oC_InventorSchemaScanner = oC_InventorSchemaScanner
        End If


        If Not GuiFactory.f_List_CheckListIsNothingOrEmpty(oAllPropsList) Then
            Me._oAllPropsList = GuiFactory.f_List_CopyListToAnotherList(oAllPropsList)
        End If


        ' Single-select mode blocks adding properties and editing the template, leaving only the
        ' prefilled text to accept.
        If oSingleSelect = True Then
            Me.btnAddProperty.Enabled = False
            Me.rtbTemplate.Enabled = False
        End If

        If GuiFactory.f_List_CheckListIsNothingOrEmpty(oC_RichTextBox_ResolvedTemplateSegment) = False Then


            ' Rebuilds earlier segments as text in rtbTemplate and as entries in
            ' _oTemplateTextBlocks, so a later Select sees them like freshly added blocks.
            GuiFactory.f_RichTextBox_ResolveTemplateSegments(oC_RichTextBox_ResolvedTemplateSegment, Me.rtbTemplate, Me._oTemplateTextBlocks)

        End If

    End Function

    ''' <summary>
    ''' Runs the whole dialog flow without user input: default start, load, add whatever cmbProperty
    ''' currently selects, then resolve and close, returning the resulting segments.
    ''' </summary>
    Friend Function f_PropertyComposer_GetProperty() As List(Of InventorHelpers.C_RichTextBox_ResolvedTemplateSegment)
        Call Me.f_PropertyComposer_FormStart()
        Call Me.fPropertyComposer_Load()
        Call Me.f_Form_SetSelectedProperty()
        Call Me.f_PropertyComposer_Get_TextTemplate()
        Return Me._SelectedTemplateSegments

    End Function
    Private Function f_PropertyComposer_CloseBTN_Click(_SelectedDescriptor As List(Of InventorHelpers.C_RichTextBox_ResolvedTemplateSegment)) As Boolean

        Return Nothing

    End Function

    ''' <summary>
    ''' Moves the form to the two values returned for the active view (index 0 and 1); a zero in
    ''' either leaves the default position.
    ''' </summary>
    Private Sub f_Form_SetMid_ActiveView()

        If g_inventorApplication Is Nothing = False Then

            'set mid:
            Dim oWidth As Double = GuiFactory.f_App_ActiveView_PositionValues(0, Nothing)
            Dim oHeight As Double = GuiFactory.f_App_ActiveView_PositionValues(1, Nothing)

            Try
                If oWidth = 0 Or oHeight = 0 Then Exit Sub
                Me.Location = New System.Drawing.Point(oWidth, oHeight)
            Catch
                Call Err.Clear()
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Rescans properties for the current type and source, then refreshes set and property combos
    ''' in that order, because the property list is filtered by the selected set.
    ''' </summary>
    Private Sub f_Form_SetPropertyTypes()

        Call Me.f_Form_Get_idw_RawText()
        Call Me.f_Form_ButtonCommandChange_cmbPropertySet()
        Call Me.f_Form_ButtonCommandChange_cmbProperty()
        ' Custom entries are only offered for iProperties; the box is always unchecked here, which
        ' through its handler also disables the custom text box and button.
        If CType([Enum].Parse(GetType(InventorHelpers.Enum_PropertySource), cmbType.Text), InventorHelpers.Enum_PropertySource) = InventorHelpers.Enum_PropertySource.iProperty Then
            Me.chkAddCustom.Checked = False
            Me.chkAddCustom.Enabled = True
        Else
            Me.chkAddCustom.Checked = False
            Me.chkAddCustom.Enabled = False
        End If


    End Sub

    Private Sub f_Form_Get_idw_RawText()
        ' The old list goes to f_List_Clear_listOfObject before rescanning and is replaced only
        ' when the scan returns entries.
        Call GuiFactory.f_List_Clear_listOfObject(Me._oAllPropsList)
        Dim oiPropertyDescriptor As List(Of Object) = Me.f_Form_Get_iProperty_FromDoc()
        If GuiFactory.f_List_CheckListIsNothingOrEmpty(oiPropertyDescriptor) = False Then
            Me._oAllPropsList = oiPropertyDescriptor
        End If

    End Sub

    ''' <summary>
    ''' Throws if cmbType text is not an enum name; returns Nothing when no template type is chosen,
    ''' otherwise passes type name, source kind and _DocToUse (Nothing in template mode) to the
    ''' scanner.
    ''' </summary>
    Private Function f_Form_Get_iProperty_FromDoc() As List(Of Object)
        Dim oPropTpye As InventorHelpers.Enum_PropertySource = [Enum].Parse(GetType(InventorHelpers.Enum_PropertySource), Me.cmbType.Text)

        If GuiFactory.f_String_IsNotEmptyAndNotNothing(Me.cmbTemplateDocuments.Text) = False Then
            Return Nothing
        Else
            Return _
                _oC_InventorSchemaScanner.f_IVSchemaInput(Me.cmbTemplateDocuments.Text, oPropTpye, _DocToUse)

        End If

    End Function


    Private Sub f_Form_ButtonCommandChange_Reload_enabled(sender As Object, e As EventArgs)
        f_Form_SetPropertyTypes()
    End Sub

    ''' <summary>
    ''' Distinct set names for the set combo, read late-bound from each descriptor (PropSet for
    ''' iProperties, ParasetName for parameters); any other source kind, such as BOM, yields
    ''' Nothing, which disables the set combo.
    ''' </summary>
    Private Function f_PropertyComposer_Get_cmbPropertiesSet_DataSource() As List(Of Object)
        If GuiFactory.f_List_CheckListIsNothingOrEmpty(Me._oAllPropsList) = True Then
            Return Nothing

        Else

            Dim oEnumType As InventorHelpers.Enum_PropertySource = CType([Enum].Parse(GetType(InventorHelpers.Enum_PropertySource), Me.cmbType.Text), InventorHelpers.Enum_PropertySource)
            Dim oListToReturn As List(Of Object) = Nothing
            Select Case oEnumType

                Case InventorHelpers.Enum_PropertySource.iProperty
                    oListToReturn = Me._oAllPropsList.Select(Function(x) x.PropSet). _
                                    Distinct _
                                    .ToList()
                Case InventorHelpers.Enum_PropertySource.Parameter

                    oListToReturn = Me._oAllPropsList.Select(Function(x) x.ParasetName). _
                                    Distinct _
                                    .ToList()

            End Select
            Return oListToReturn


        End If
    End Function

    ''' <summary>
    ''' Entries for the property combo: iProperties and parameters are filtered by the set name
    ''' currently in cmbPropertySet, BOM entries by their Prop.Source matching the chosen kind, so
    ''' BOM needs no set.
    ''' </summary>
    Private Function f_PropertyComposer_Get_cmbProductPropDataSource() As List(Of Object)
        'refresh listBoxes

        If GuiFactory.f_List_CheckListIsNothingOrEmpty(Me._oAllPropsList) = True Then Return Nothing

        Dim oEnumType As InventorHelpers.Enum_PropertySource = Me.f_Form_get_PropTypeCmb()
        Dim oListToReturn As List(Of Object) = Nothing

        Select Case oEnumType

            Case InventorHelpers.Enum_PropertySource.iProperty
                oListToReturn = Me._oAllPropsList.Where(Function(g) g.PropSet = Me.cmbPropertySet.Text).ToList()
            Case InventorHelpers.Enum_PropertySource.Parameter

                oListToReturn = Me._oAllPropsList.Where(Function(g) g.ParasetName = Me.cmbPropertySet.Text).Distinct.ToList()
            Case InventorHelpers.Enum_PropertySource.BOM

                oListToReturn = Me._oAllPropsList.Where(Function(g) g.Prop.Source = oEnumType).ToList()

        End Select
        Return oListToReturn

    End Function
    ''' <summary>
    ''' Only the iProperty kind adds a custom entry, built from the template type name and the typed
    ''' text; other kinds just refresh both combos.
    ''' </summary>
    Private Sub btnAddCustom_Click(sender As Object, e As EventArgs) Handles btnAddCustom.Click

        Dim oEnumType As InventorHelpers.Enum_PropertySource = Me.f_Form_get_PropTypeCmb()
        Select Case oEnumType
            Case InventorHelpers.Enum_PropertySource.iProperty
                If Me._oAllPropsList Is Nothing Then Me._oAllPropsList = New List(Of Object)
                Call Me._oAllPropsList.Add(GuiFactory.f_iPropertyDescriptor_Iproperty_Create_Custom(Me.cmbTemplateDocuments.Text, Me.txtAddCustom.Text))
        End Select
        Call Me.f_Form_ButtonCommandChange_cmbPropertySet()
        Call Me.f_Form_ButtonCommandChange_cmbProperty()

        'change current PropertySet selection
        Me.cmbPropertySet.Text = GuiFactory.f_PropertySetNameAndIName(4)(0)
        Me.chkAddCustom.Checked = False

    End Sub
    Private Function f_Form_get_PropTypeCmb() As InventorHelpers.Enum_PropertySource
        Return GuiFactory.f_Enum_ConvertTextToEnum(Of InventorHelpers.Enum_PropertySource)(Me.cmbType.Text)
    End Function
    Private Sub cmbType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbType.SelectedIndexChanged
        f_Form_SetPropertyTypes()
    End Sub

    ''' <summary>
    ''' An empty or missing set list disables the combo so no stale set can be picked.
    ''' </summary>
    Private Sub f_Form_ButtonCommandChange_cmbPropertySet()

        Dim oCombosSetSource As List(Of Object) = Me.f_PropertyComposer_Get_cmbPropertiesSet_DataSource()

        Me.cmbPropertySet.DataSource = oCombosSetSource
        If GuiFactory.f_List_CheckListIsNothingOrEmpty(oCombosSetSource) = True Then
            Me.cmbPropertySet.Enabled = False
        Else
            Me.cmbPropertySet.Enabled = True
        End If

    End Sub

    Private Sub f_Form_ButtonCommandChange_cmbProperty()

        'properties:
        Dim oCombosSource As List(Of Object) = Me.f_PropertyComposer_Get_cmbProductPropDataSource()
        Me.cmbProperty.DataSource = oCombosSource
        If GuiFactory.f_List_CheckListIsNothingOrEmpty(oCombosSource) = True Then
            Me.cmbProperty.Enabled = False
        Else
            Me.cmbProperty.Enabled = True

        End If

    End Sub

    Private Sub cmbTemplateDocuments_SelectedIndexChanged(sender As Object, e As EventArgs)
        Call Me.f_Form_SetTemplateDocument()

    End Sub


    ''' <summary>
    ''' Resolves _DocToUse from the checked source and aligns cmbTemplateDocuments with its type;
    ''' returns False when the open-document name is unknown or no longer resolves, leaving
    ''' _DocToUse as it was.
    ''' </summary>
    Private Function f_Form_SetTemplateDocument() As Boolean
        Dim oCurrentTemplateDocument As String = String.Empty


        'active document or others
        If Me.rdbActiveDoc.Checked = True Then
            _DocToUse = QuaneRia.GuiFactory.f_Document_ActiveDocument()
        ElseIf Me.rdbTempDocs.Checked = True Then


            _DocToUse = Nothing
        ElseIf Me.rdbOpendDocs.Checked = True Then


            'determine document type from already opend documents(documents is the ietight selection link to the doc)
            Dim oCurrentDocName As String = Me.cmbOpendDocuments.Text

            'important to set... hold the doc link direct document type by dic as no acces to doc type frm inventor
            Dim oCurrentSetDoc As Document = Nothing
            'get Doc from Dic
            If Me._DocToUseDict.TryGetValue(oCurrentDocName, oCurrentSetDoc) = False Then Return False

            ' The dictionary entry is looked up again through the application, and a Nothing
            ' result is treated as a document that is no longer available.
            oCurrentSetDoc = QuaneRia.GuiFactory.f_App_Documents_GetDocument(oCurrentSetDoc)
            If oCurrentSetDoc Is Nothing = True Then Return False

            'set doc to use in class:
            _DocToUse = oCurrentSetDoc

        End If

        If _DocToUse Is Nothing = False Then

            oCurrentTemplateDocument = QuaneRia.GuiFactory.f_Document_GetDocumentTypeName(_DocToUse)

        End If


        If GuiFactory.f_String_IsNotEmptyAndNotNothing(oCurrentTemplateDocument) Then


            ' Setting the type combo raises its SelectedIndexChanged, which calls this method
            ' again; that nested call stops here because the names then match.
            If QuaneRia.GuiFactory.f_String_Compare_2Value(Me.cmbTemplateDocuments.Text, oCurrentTemplateDocument,
                                                       False) =
               False Then
                'update document cmb, is done by activeDocument change
                Me.cmbTemplateDocuments.Text = oCurrentTemplateDocument
            End If
        End If
        Return True

    End Function

    Private Sub btnAddProperty_Click(sender As Object, e As EventArgs) Handles btnAddProperty.Click
        f_Form_SetSelectedProperty()
    End Sub

    ''' <summary>
    ''' Records the chosen descriptor and inserts it into the template at once.
    ''' </summary>
    Private Function f_Form_SetSelectedProperty() As Boolean

        'Has to be set, setProp in this class is just a "hidden(Matching to property set)" holder of the selection in ja cmbProperties
        SelectedDescriptor = cmbProperty.SelectedItem
        Call f_Form_SetPreview()


        Return True

    End Function

    Private Sub cmbProperties_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbPropertySet.SelectedIndexChanged

        f_Form_ButtonCommandChange_cmbProperty()

    End Sub

    ''' <summary>
    ''' Builds a block from the selected descriptor, its ToString text and the current source kind,
    ''' records it, then inserts its display text into rtbTemplate; Nothing from the builder adds
    ''' nothing and returns False.
    ''' </summary>
    Private Function f_Form_SetPreview() As Boolean
        If Me.cmbProperty.SelectedItem Is Nothing = True Then Return False
        'oProp von typ unnötig, muss aber aufruf hier übernehmen

        Dim oProp As String = Me.cmbProperty.Text

        Dim oSetProperty As Object = Me.cmbProperty.SelectedItem


        Dim oTextBlock As InventorHelpers.C_RichTextBox_TemplateBlock = GuiFactory.f_RichTextBox_CreatePropertyAsBlock(oSetProperty.ToString(), oSetProperty, Me.f_Form_get_PropTypeCmb())


        If oTextBlock Is Nothing = True Then Exit Function
        _oTemplateTextBlocks.Add(oTextBlock)
        Return GuiFactory.f_RichTextBox_InsertBlock(rtbTemplate, oTextBlock.kDisplayText)
    End Function

    Private Function f_Form_Preview_ResetFormattigRTB() As Boolean

        Return GuiFactory.f_RichTextBox_ResetFormatting(Me.rtbTemplate, Drawing.FontStyle.Regular)
    End Function
    ''' <summary>
    ''' Key handling is delegated so edits inside property blocks follow GuiFactory's rules.
    ''' </summary>
    Private Sub RichTextBox1_KeyDown(sender As Object, e As KeyEventArgs) Handles rtbTemplate.KeyDown
        GuiFactory.S_RichTextBox_KeyDown(sender, e)
    End Sub


    Private Sub rdbActiveDoc_CheckedChanged(sender As Object, e As EventArgs) Handles rdbActiveDoc.CheckedChanged
        f_Form_CopyFrom_CheckedChanged()

    End Sub


    ''' <summary>
    ''' Despite its name this handles SelectedIndexChanged: it realigns the document and then
    ''' rescans.
    ''' </summary>
    Private Sub cmbTemplateDocuments_TextChanged(sender As Object, e As EventArgs) Handles cmbTemplateDocuments.SelectedIndexChanged

        Call Me.f_Form_SetTemplateDocument()
        Call Me.f_Form_SetPropertyTypes()

    End Sub

    ''' <summary>
    ''' Runs for both radio buttons involved in a switch, so it works only from the current Checked
    ''' states and repeating it is harmless.
    ''' </summary>
    Private Function f_Form_CopyFrom_CheckedChanged() As Boolean

        If Me.rdbActiveDoc.Checked = True Then

            ' Active-document mode locks both combos; the type is then taken from the active
            ' document by f_Form_SetTemplateDocument.
            Me.cmbTemplateDocuments.Enabled = False
            Me.cmbTemplateDocuments.Text = Nothing

            Me.cmbOpendDocuments.Enabled = False
            Me.cmbOpendDocuments.Text = Nothing


            Me.btnReloadOpendDocs.Enabled = False
            btnSelOpendDocs.Enabled = False

            Call Me.f_Form_SetTemplateDocument()

        End If

        If Me.rdbTempDocs.Checked = True Then

            Me.cmbTemplateDocuments.Enabled = True

            Me.cmbOpendDocuments.Enabled = False
            Me.cmbOpendDocuments.Text = Nothing
            Me.btnReloadOpendDocs.Enabled = False
            btnSelOpendDocs.Enabled = False

        End If

        If Me.rdbOpendDocs.Checked = True Then
            ' Rebuilds the name-to-document map from all open documents, skipping empty names,
            ' names already present and documents already stored under another name, so combo
            ' items and keys stay one to one.
            QuaneRia.GuiFactory.f_List_Clear(Me._DocToUseDict)
            Call Me.cmbOpendDocuments.Items.Clear()

            'HC check if ocument is already added:
            For Each oDoc As Document In QuaneRia.GuiFactory.f_App_Documents()
                Dim DocKey As String = QuaneRia.GuiFactory.f_Document_Name(oDoc, False)
                If QuaneRia.GuiFactory.f_String_IsNotEmptyAndNotNothing(DocKey) = True _
                    AndAlso Me._DocToUseDict.ContainsKey(DocKey) = False _
                    AndAlso Me._DocToUseDict.ContainsValue(oDoc) = False Then
                    Call _DocToUseDict.Add(DocKey, oDoc)
                    Call Me.cmbOpendDocuments.Items.Add(DocKey)
                End If

            Next

            Me.cmbOpendDocuments.Enabled = True
            Me.btnReloadOpendDocs.Enabled = True
            ' Picking an occurrence needs an assembly, so the pick button is enabled only when the
            ' active document is one.
            If QuaneRia.GuiFactory.f_Is_Doc_an_Assembly(QuaneRia.GuiFactory.f_Document_ActiveDocument()) = True Then
                btnSelOpendDocs.Enabled = True
            Else
                btnSelOpendDocs.Enabled = False
            End If

            Me.cmbTemplateDocuments.Enabled = False
            Me.cmbTemplateDocuments.Text = Nothing
        End If

    End Function


    Private Sub rdbTempDocs_CheckedChanged(sender As Object, e As EventArgs) Handles rdbTempDocs.CheckedChanged
        f_Form_CopyFrom_CheckedChanged()
    End Sub

    Private Sub rdbOpendDocs_CheckedChanged(sender As Object, e As EventArgs) Handles rdbOpendDocs.CheckedChanged

        f_Form_CopyFrom_CheckedChanged()
    End Sub

    Private Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click

        ' An empty template shows a message asking for text first and keeps the dialog open.
        If GuiFactory.f_String_IsNotEmptyAndNotNothing(Me.rtbTemplate.Text) = False Then
            GuiFactory.S_Msgbox("Bitte erst einen Text eingeben", MsgBoxStyle.Information, Nothing)
            Exit Sub
        End If

        Call Me.f_PropertyComposer_Get_TextTemplate()


    End Sub
    ''' <summary>
    ''' The old segment list is cleared before being replaced by a new one, so a caller still
    ''' holding the earlier list sees it emptied.
    ''' </summary>
    Private Sub f_PropertyComposer_Get_TextTemplate()

        _SelectedTemplateSegments.Clear()
        Me._oSelectedText = String.Empty


        Me._SelectedTemplateSegments = GuiFactory.f_RichTextBox_PropertyComp_GetCurrentTemplateState(Me.rtbTemplate.Text, Me._oTemplateTextBlocks)
        Me._oSelectedText = Me.rtbTemplate.Text
        ' DialogResult.OK plus _Select_Clicked mark acceptance before closing; Exit sets neither.
        Me.DialogResult = DialogResult.OK

        Me._Select_Clicked = True

        Me.Close()

    End Sub

    Private Sub chkAddCustom_CheckedChanged(sender As Object, e As EventArgs) Handles chkAddCustom.CheckedChanged
        If Me.chkAddCustom.Checked = True Then
            Me.txtAddCustom.Enabled = True
            Me.btnAddCustom.Enabled = True
        Else
            Me.txtAddCustom.Enabled = False
            Me.btnAddCustom.Enabled = False
        End If
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        Try

            ' Exit discards any earlier result so the caller gets an empty list.
            Me._SelectedTemplateSegments.Clear()

        Catch
            Call Err.Clear()
        End Try
        Me.Close()

    End Sub

    Private Sub btnReloadOpendDocs_Click(sender As Object, e As EventArgs) Handles btnReloadOpendDocs.Click
        f_Form_CopyFrom_CheckedChanged()

    End Sub

    ''' <summary>
    ''' Switching the open document retargets _DocToUse, sets the matching type name (its own
    ''' handler may already rescan) and then rescans properties.
    ''' </summary>
    Private Sub cmbOpendDocuments_IndexChanged(sender As Object, e As EventArgs) Handles cmbOpendDocuments.SelectedIndexChanged
        Dim oCurrentDocName As String = Me.cmbOpendDocuments.Text

        Dim oCurrentSetDoc As Document = Nothing

        If Me._DocToUseDict.TryGetValue(oCurrentDocName, oCurrentSetDoc) = True Then

            oCurrentSetDoc = QuaneRia.GuiFactory.f_App_Documents_GetDocument(oCurrentSetDoc)
            If oCurrentSetDoc Is Nothing = False Then


                'set global used doc 
                _DocToUse = oCurrentSetDoc
                'change PRopsourceType to in combo selected doc
                Me.cmbTemplateDocuments.Text = QuaneRia.GuiFactory.f_Document_GetDocumentTypeName(_DocToUse)

                'reload all stuff:
                Call Me.f_Form_SetPropertyTypes()
            End If
        End If

    End Sub

    ''' <summary>
    ''' The form is hidden so the user can pick in the Inventor window, and shown again whatever the
    ''' pick returns.
    ''' </summary>
    Private Sub btnSelOpendDocs_Click(sender As Object, e As EventArgs) Handles btnSelOpendDocs.Click
        Call GuiFactory.f_Form_Visible(Me, False)
        Dim oPickedOCC = GuiFactory.f_App_CommandManager_Pick(CType(16643, SelectionFilterEnum), _
                                                     "Anzeigeblock(en) wählen")
        If oPickedOCC Is Nothing = False Then
            ' The picked occurrence is replaced by its referenced document; a pick returning
            ' Nothing leaves _DocToUse unchanged.
            _DocToUse = GuiFactory.f_Assembly_OCCS_OCC_REF_Doc(oPickedOCC)

            If _DocToUse Is Nothing = False Then
                Dim oCurrentDocName As String = QuaneRia.GuiFactory.f_Document_Name(_DocToUse, False)

                ' Only names already in the map move the combo, whose handler then reloads;
                ' otherwise _DocToUse changes without refreshing the lists.
                If GuiFactory.f_String_IsNotEmptyAndNotNothing(oCurrentDocName) = True AndAlso Me._DocToUseDict.ContainsKey(oCurrentDocName) = True Then
                    Me.cmbOpendDocuments.Text = oCurrentDocName

                End If
            End If
        End If

        Call GuiFactory.f_Form_Visible(Me, True)
    End Sub
    ''' <summary>
    ''' Hides picBM and puts a bold link in the same parent, centred on the picture: a picture at
    ''' Left 10, Width 40 gives centre 30, and a link 100 wide then starts at -20.
    ''' </summary>
    Private Sub f_Form_ButtonCommandChange_Reload_enabled()
        Try
            If picBM Is Nothing Then Exit Sub
            picBM.Visible = False

            Dim host As System.Windows.Forms.Control = picBM.Parent : If host Is Nothing Then host = Me
            Dim lnk As New LinkLabel With {.Text = "Im Web - Hilfe anzeigen", .AutoSize = True, .LinkBehavior = LinkBehavior.HoverUnderline, .Anchor = picBM.Anchor, .TextAlign = System.Drawing.ContentAlignment.MiddleCenter, .Font = New Drawing.Font(Me.Font.FontFamily, Me.Font.Size, Drawing.FontStyle.Bold)}
            Dim mid = New System.Drawing.Point(picBM.Left + picBM.Width \ 2, picBM.Top + picBM.Height \ 2)
            host.Controls.Add(lnk)
            lnk.Location = New System.Drawing.Point(mid.X - lnk.PreferredSize.Width \ 2, mid.Y - lnk.PreferredSize.Height \ 2)
            ' The click handler opens the help website; any failure is ignored.
            AddHandler lnk.LinkClicked, Sub(s As Object, args As LinkLabelLinkClickedEventArgs)
                                             Try : lnk.LinkVisited = True : QuaneRia.GuiFactory.S_Start_website("https://help.example/wiki/")
                                             Catch
                                             End Try
                                         End Sub
        Catch : End Try
    End Sub
    ''' <summary>
    ''' Opens the same help website as the link that replaces this picture.
    ''' </summary>
    Private Sub picBM_Click(sender As Object, e As EventArgs) Handles picBM.Click
        QuaneRia.GuiFactory.S_Start_website("https://help.example/wiki/")
    End Sub

    Private Sub fPropertyComposer_Load(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed

    End Sub

#End Region 'Methodes

End Class
