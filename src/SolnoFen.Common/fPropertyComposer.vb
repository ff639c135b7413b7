#Region "Imports"


Imports SolnoFen.Common.QuaneRia
Imports Newtonsoft.Json

#End Region

''' <summary>
''' This dialog returns its result through _SelectedTemplateSegments, _oSelectedText and
''' _Select_Clicked. These are filled only by p_ComposeTemplate.
''' </summary>
Public Class fPropertyComposer


#Region "Form Style"

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        ' Chrome needs a window handle. Styling failures are swallowed, so they never block
        ' opening.
        Try : M_FormStyle.s_applyWindowChrome(Me) : Catch : End Try
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' Styling runs after the first show, once all controls exist.
        Try : M_FormStyle.s_apply(Me) : Catch : End Try
    End Sub
#End Region

#Region "Properties"


    ''' <summary>
    ''' Selected descriptor
    ''' </summary>
    ''' <returns></returns>
    Property SelectedDescriptor As Object


    ''' <summary>
    ''' All properties
    ''' </summary>
    ''' <remarks></remarks>
    Dim oAllProperties As List(Of Object)

    ''' <summary>
    ''' the schema scanner to use
    ''' </summary>
    ''' <remarks></remarks>
    Dim oC_InventorSchemaScanner As C_InventorSchemaScanner

    ''' <summary>
    ''' Document, typed as Inventor.Document, to get properties or information from.
    ''' </summary>
    ''' <remarks></remarks>
    Public _DocToUse As Inventor.Document = Nothing


    ''' <summary>
    ''' Saves the name as key and the Inventor.document as value
    ''' </summary>
    ''' <remarks></remarks>
    Dim oInventorDocNames As New Dictionary(Of String, Inventor.Document)

    ''' <summary>
    ''' Backing field for the text blocks in the rich textbox
    ''' </summary>
    ''' <remarks></remarks>
    Dim oAllRichTextBox_TemplateBlocks As New List(Of GF.C_RichTextBox_TemplateBlock)


    ''' <summary>
    ''' selected seg
    ''' </summary>
    ''' <remarks></remarks>
    Friend _SelectedTemplateSegments As New List(Of GF.C_RichTextBox_ResolvedTemplateSegment)



    ''' <summary>
    ''' Text of the template when it was composed
    ''' </summary>
    ''' <remarks></remarks>
    Friend _oSelectedText As String = String.Empty

    ''' <summary>
    ''' Set when the template was composed
    ''' </summary>
    ''' <remarks></remarks>
    Friend _Select_Clicked As Boolean = False


#End Region

#Region "Form load"

    Private Sub FormLoad(sender As Object, e As EventArgs) Handles Me.Load
        Me.f_PropertyComposer_InitializeForm()
    End Sub

    ''' <summary>
    ''' Initializes and setup the form
    ''' </summary>
    ''' <remarks></remarks>
    Private Function f_PropertyComposer_InitializeForm() As Boolean

        'set position
        Me.p_PropertyComposer_SetFormPosition()

        'setup format
        Me.p_PropertyComposer_FormatSetup()


        'populate the types
        Me.cmbType.DataSource = [Enum].GetNames(GetType(GF.Enum_PropertySource)).ToList


        ' The template type names must be bound before p_DetermineDocument runs, because that
        ' method selects the matching type name by writing Text, which only works for an entry
        ' already in the list.
        Me.cmbTemplateDocuments.DataSource = oGF.m_Document_TypeNames.ToList


        'determine the document to use
        Me.p_DetermineDocument()

        'call the comobox change event
        Me.p_ShowProperties()

    End Function

    Private Function p_PropertyComposer_FormatSetup() As Boolean

        Try
            'set the same icon as bricksmith to the form
            'get the icon from resources
            Dim sIcoExtension As String = oGF.f_PIC_GetExtensionFromFormat(Imaging.ImageFormat.Icon)
            ' The resource name is the icon base name plus the assembly name and the icon
            ' extension. The form icon is replaced only if the resource is found.
            Dim icoUsing As System.Drawing.Icon = oGF.f_PIC_Resources_GetIconFromName(oGF.f_String_Resources_AddAssemblyNameToResourceName("FO_BRICKSMITH", sIcoExtension))

            If icoUsing Is Nothing = False Then
                Me.Icon = icoUsing
            End If

            p_SelectDirectoryButton()

            ' These glyph codes are the only visible content of these buttons; the designer gives
            ' them no Text.
            M_FormStyle.s_iconOnlyButton(Me.btnReloadOpendDocs, ChrW(945))
            M_FormStyle.s_iconOnlyButton(Me.btnSelOpendDocs, ChrW(61482))

            Return True
        Catch
            ' Any setup failure is swallowed, and False is returned.
            Err.Clear()
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Start method to start the form with options
    ''' </summary>
    ''' <param name="oC_InventorSchemaScanner">optional scanner to display the properties from the template and optional document</param>
    ''' <param name="oC_RichTextBox_ResolvedTemplateSegment">optional, list with resolved template segments to preload in the RichTextBox element</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function f_PropertyComposer_FormStart(Optional oC_InventorSchemaScanner As Object = Nothing,
                                                 Optional oAllPropsList As List(Of Object) = Nothing,
                                                 Optional oC_RichTextBox_ResolvedTemplateSegment As List(Of GF.C_RichTextBox_ResolvedTemplateSegment) = Nothing,
                                                 Optional oSingleSelect As Boolean = False) As Boolean

        If oC_InventorSchemaScanner Is Nothing Then
            Me.oC_InventorSchemaScanner = New C_InventorSchemaScanner
        Else
            ' The scanner parameter is typed Object and converted here at run time. Passing any
            ' other type throws InvalidCastException.
            Me.oC_InventorSchemaScanner = oC_InventorSchemaScanner
        End If

        'copy the list to the inner list
        If oGF.f_List_CheckListIsNothingOrEmpty(oAllPropsList) = False Then
            ' The list is copied only when it is non-empty. p_UpdateAllProperties clears and
            ' replaces it on every reload, so a preloaded list lasts only until the first reload.
            Me.oAllProperties = oGF.f_List_CopyListToAnotherList(Of Object)(oAllPropsList)
        End If

        ' In single-select mode the template cannot be edited or extended. It can still be
        ' preloaded below.
        If oSingleSelect = True Then
            Me.btnAddProperty.Enabled = False
            Me.rtbTemplate.Enabled = False
        End If

        'populate the richtextbox
        If oGF.f_List_CheckListIsNothingOrEmpty(oC_RichTextBox_ResolvedTemplateSegment) = False Then
            'populate the richtextbox with the previously defined
            oGF.f_RichTextBox_ResolveTemplateSegments(oC_RichTextBox_ResolvedTemplateSegment, Me.rtbTemplate, Me.oAllRichTextBox_TemplateBlocks)
        End If

    End Function

    ''' <summary>
    ''' Start method, initialize the composer and compose the template from the selected property
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function f_PropertyComposer_GetProperty() As List(Of GF.C_RichTextBox_ResolvedTemplateSegment)

        'init the form with 1 item
        Me.f_PropertyComposer_FormStart(Nothing, Nothing, Nothing, False)

        'Init the form
        Me.f_PropertyComposer_InitializeForm()

        'take over the selected property
        Me.p_DetermineProperty()

        'compose the template
        Me.p_ComposeTemplate()

        Return Me._SelectedTemplateSegments

    End Function

    Private Function p_PropertyComposer_SetRtbTemplate(oC_RichTextBox_ResolvedTemplateSegment As List(Of GF.C_RichTextBox_ResolvedTemplateSegment)) As Boolean

    End Function

    Private Sub p_PropertyComposer_SetFormPosition()

        'Check if the inventor application is nothing
        If g_inventorApplication Is Nothing Then : Exit Sub : End If

        Dim iCreateX As Double = oGF.f_App_ActiveView_PositionValues(0, Nothing)
        Dim iCreateY As Double = oGF.f_App_ActiveView_PositionValues(1, Nothing)

        Try
            'set position
            If iCreateX = Nothing Or iCreateY = Nothing Then
                Exit Sub
            Else
                Me.Location = New Point(iCreateX, iCreateY)
            End If

        Catch
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' shows the properties in the ComposerForm
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub p_ShowProperties()

        'update all properties
        Me.p_UpdateAllProperties()

        'populate the DropDown property set
        Me.p_UpdatePropertySet()

        'reset the property
        Me.p_UpdateProperty()

        'check
        If CType([Enum].Parse(GetType(GF.Enum_PropertySource), Me.cmbType.Text), GF.Enum_PropertySource) = GF.Enum_PropertySource.iProperty Then

            'In case of 'Custom selected chk is false
            Me.chkAddCustom.Checked = False
            ' Custom entries exist only for iProperties, so the checkbox is enabled only for that
            ' type. It is always unchecked here, so the custom text box and Add button are
            ' disabled after every reload.
            Me.chkAddCustom.Enabled = True

        Else

            Me.chkAddCustom.Checked = False
            Me.chkAddCustom.Enabled = False

        End If

    End Sub

#End Region

#Region "Update all properties"

    ''' <summary>
    ''' Use the selected Type.BOM, iProperty, Parameter to obtain the properties, based on the selected ComboBox item
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub p_UpdateAllProperties()

        'Clear if not null
        oGF.f_List_Clear_listOfObject(Me.oAllProperties)

        'Obtain when type.text is not empty
        Dim oResult As List(Of Object) = Me.p_ObtainTemplate_PropertySetList()

        'output
        If oGF.f_List_CheckListIsNothingOrEmpty(oResult) = False Then Me.oAllProperties = oResult

    End Sub

    ''' <summary>
    ''' return the selected type.BOM, iProperty, Parameter, based on the selected ComboBox item
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function p_ObtainTemplate_PropertySetList() As List(Of Object)

        'Create the Inv document needed, remove or can be used later for property documents
        Dim oEnumType As GF.Enum_PropertySource = [Enum].Parse(GetType(GF.Enum_PropertySource), Me.cmbType.Text)

        ' Without a template type name, Nothing is returned and oAllProperties stays cleared.
        ' _DocToUse is Nothing when the defaults are chosen.
        If oGF.f_String_IsNotEmptyAndNotNothing(Me.cmbTemplateDocuments.Text) = False Then Return Nothing
        Return Me.oC_InventorSchemaScanner.f_IVSchemaInput(Me.cmbTemplateDocuments.Text, oEnumType, Me._DocToUse)

    End Function

    ''' <summary>
    ''' ComboBox Type selection
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmbType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbType.SelectedIndexChanged

        'update the properties
        Me.p_ShowProperties()

    End Sub

    ''' <summary>
    ''' return Me.oAllPropertySet based on the selected BOM element, add a new method in case a seperate list for BOM is needed
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function p_ObtainTemplate_PropertySet_PropertySet() As List(Of Object)
        ' iProperties are grouped by property-set name and parameters by parameter type. BOM has no case and
        ' returns Nothing, so the property-set box is disabled for BOM.
        If oGF.f_List_CheckListIsNothingOrEmpty(Me.oAllProperties) Then Return Nothing

        Select Case CType([Enum].Parse(GetType(GF.Enum_PropertySource), Me.cmbType.Text), GF.Enum_PropertySource)

            Case GF.Enum_PropertySource.iProperty
                Return Me.oAllProperties.Select(Function(x) x.PropSetName).Distinct.ToList

            Case GF.Enum_PropertySource.Parameter
                Return Me.oAllProperties.Select(Function(x) x.ParameterTypeDisplayName).Distinct.ToList

        End Select

    End Function

    ''' <summary>
    ''' return Me.oAllPropertySet based on the selected BOM element, add a new method in case a seperate list for BOM is needed
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function p_ObtainTemplate_Property() As List(Of Object)
        If oGF.f_List_CheckListIsNothingOrEmpty(Me.oAllProperties) Then Return Nothing

        'create a copied list
        Dim oReturn As List(Of Object) = Nothing

        'get the type
        Dim oCmbListType As GF.Enum_PropertySource = Me.p_GetPropertySetType

        Select Case oCmbListType

            Case GF.Enum_PropertySource.iProperty
                'Filter according to the selected item in cmbPropertySet, which is the iProperty set name
                oReturn = Me.oAllProperties.Where(Function(x) x.PropSetName = Me.cmbPropertySet.Text).ToList

            Case GF.Enum_PropertySource.Parameter

                'Filter the oallproperties
                'Filter according to the selected item in cmbPropertySet, which is the parameter type name
                oReturn = Me.oAllProperties.Where(Function(x) x.ParameterTypeDisplayName = Me.cmbPropertySet.Text).Distinct.ToList

            ' BOM is filtered only by the descriptor's source, not by cmbPropertySet.
            Case GF.Enum_PropertySource.BOM

                'Filter according to the property source of the descriptor
                oReturn = Me.oAllProperties.Where(Function(x) x.Enum_PropertySource = oCmbListType).ToList

        End Select

        'Return the filtered list
        Return oReturn


    End Function

    ''' <summary>
    ''' add iproperty object to the list
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnAddCustom_Click(sender As Object, e As EventArgs) Handles btnAddCustom.Click

        ' oAllProperties is created here if no load filled it. The custom entry is created
        ' under the current template type name.
        Dim oEnumType As GF.Enum_PropertySource = Me.p_GetPropertySetType
        If Me.oAllProperties Is Nothing Then Me.oAllProperties = New List(Of Object)

        'is Iproperty
        If oEnumType = GF.Enum_PropertySource.iProperty Then
            'add the property from the template as C_IVProperty object to list of properties, 
            Me.oAllProperties.Add(oGF.f_iPropertyDescriptor_Iproperty_Create_Custom(Me.cmbTemplateDocuments.Text, Me.txtAddCustom.Text))
        End If

        'update property set
        Me.p_UpdatePropertySet()

        'update property
        Me.p_UpdateProperty()

        ' set on iproperty, 
        Me.cmbPropertySet.Text = oGF.f_PropertySetNameAndIName(4)(0)

        'Disable Add custom property
        Me.chkAddCustom.Checked = False

    End Sub

    Private Function p_GetPropertySetType() As GF.Enum_PropertySource
        Return oGF.f_Enum_ConvertTextToEnum(Of GF.Enum_PropertySource)(Me.cmbType.Text)
    End Function

    Private Sub cmbTemplateDocuments_SelectedIndexChanged(sender As Object, e As EventArgs)
        Me.p_ShowProperties()
    End Sub

#End Region

#Region "Setup comboxBox: Select PropertySet"

    ''' <summary>
    ''' Updates the cmbPropertySet dropdown with the right items and populates it with property sets
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub p_UpdatePropertySet()

        'obtain the propertyset set according to the current Type.text selection
        Dim oObtain_PropertySet_List As List(Of Object) = Me.p_ObtainTemplate_PropertySet_PropertySet

        'populate the PropertyComboBox
        Me.cmbPropertySet.DataSource = oObtain_PropertySet_List

        'disable if empty
        If oGF.f_List_CheckListIsNothingOrEmpty(oObtain_PropertySet_List) Then

            ' A Nothing data source empties the box, and the box is disabled whenever there is
            ' nothing to pick.
            Me.cmbPropertySet.Enabled = False


        Else

            Me.cmbPropertySet.Enabled = True


        End If


    End Sub

    ''' <summary>
    ''' cmbPropertySet must be bound first, because the filter reads its Text.
    ''' </summary>
    Private Sub p_UpdateProperty()

        'obtain the property set according to the current Type.text selection
        Dim oObtain_Property_List As List(Of Object) = Me.p_ObtainTemplate_Property


        'populate the PropertyComboBox
        Me.cmbProperty.DataSource = oObtain_Property_List


        'disable if empty
        If oGF.f_List_CheckListIsNothingOrEmpty(oObtain_Property_List) Then

            Me.cmbProperty.Enabled = False


        Else

            Me.cmbProperty.Enabled = True

        End If


    End Sub

#End Region

#Region "Setup comboxBox: Select Document and properties to import"


    ''' <summary>
    ''' when selected, update the list of properties in the set with properties from the selected document
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmbOpendDocuments_SelectedIndexChanged(sender As Object, e As EventArgs)

        Me.p_DetermineDocument()

    End Sub

    Private Function p_DetermineDocument() As Boolean
        Dim strDocName As String = String.Empty

        If Me.rdbActiveDoc.Checked Then
            'load the active document
            Me._DocToUse = oGF.f_Document_ActiveDocument
        ElseIf Me.rdbTempDocs.Checked Then
            'set to default Inventor standard
            Me._DocToUse = Nothing
        ElseIf Me.rdbOpendDocs.Checked Then

            'save the name
            Dim strSelectedDoc As String = Me.cmbOpendDocuments.Text

            Dim invDoc As Inventor.Document = Nothing

            'try to get the doc based on the selected name 
            If Not Me.oInventorDocNames.TryGetValue(strSelectedDoc, invDoc) = True Then Return False

            'reload the document
            invDoc = oGF.f_App_Documents_GetDocument(invDoc)


            'if it is nothing the close event was triggered
            If invDoc Is Nothing Then Return False

            'set the docToUse
            Me._DocToUse = invDoc

        End If

        'get the name of the doc
        If Me._DocToUse Is Nothing = False Then strDocName = oGF.f_Document_GetDocumentTypeName(Me._DocToUse)


        'if success, then set the name in the combobox
        If oGF.f_String_IsNotEmptyAndNotNothing(strDocName) Then
            ' Writing Text raises SelectedIndexChanged, which calls p_DetermineDocument and
            ' p_ShowProperties again, so the value is written only when it differs. Without this
            ' check the handler would re-enter itself. On a DropDownList the write takes effect
            ' only if the name exists in the template-type list.
            If oGF.f_String_Compare_2Value(Me.cmbTemplateDocuments.Text, strDocName, False) = False Then Me.cmbTemplateDocuments.Text = strDocName
        End If

        Return True


    End Function

    ''' <summary>
    ''' Add the selected property to the template
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnAddProperty_Click(sender As Object, e As EventArgs) Handles btnAddProperty.Click

        Me.p_DetermineProperty()

    End Sub

    Private Function p_DetermineProperty() As Boolean

        'set the selected property accordint to the current selection
        Me.SelectedDescriptor = Me.cmbProperty.SelectedItem

        'insert the property
        Me.p_InsertProperty()

        Return True

    End Function

    Private Sub cmbPropertySet_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbPropertySet.SelectedIndexChanged
        Me.p_UpdateProperty()
    End Sub

    Private Function p_InsertProperty() As Boolean

        'Check if the combobox item is not nothing
        If Me.cmbProperty.SelectedItem Is Nothing Then Return False

        'save the selected text from the cmb
        Dim sDisplayText As String = Me.cmbProperty.Text

        'Create the object from it
        Dim oResultFromObject As Object = Me.cmbProperty.SelectedItem

        'Add property, Create new text block
        Dim oCreatedC_RichTextBox_TemplateBlock As GF.C_RichTextBox_TemplateBlock = oGF.f_RichTextBox_CreatePropertyAsBlock(oResultFromObject.ToString, oResultFromObject, Me.p_GetPropertySetType)

        ' A Nothing block is added to neither the list nor the text box.
        If oCreatedC_RichTextBox_TemplateBlock Is Nothing Then
            'no item selected, do nothing
            Return False
        End If

        'add the C_RichTextBox_TemplateBlock 
        Me.oAllRichTextBox_TemplateBlocks.Add(oCreatedC_RichTextBox_TemplateBlock)

        'insert the block in the RichTextbox
        Return oGF.f_RichTextBox_InsertBlock(Me.rtbTemplate, oCreatedC_RichTextBox_TemplateBlock.kDisplayText)

    End Function

    Private Function p_ResetFormattiung() As Boolean
        Return oGF.f_RichTextBox_ResetFormatting(Me.rtbTemplate, FontStyle.Regular)
    End Function
#End Region

#Region "Sub methods"

    ''' <summary>
    ''' Reset all formatting, backstyle, underline
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub rtbTemplate_KeyDown(sender As Object, e As KeyEventArgs) Handles rtbTemplate.KeyDown
        oGF.S_RichTextBox_KeyDown(sender, e)
    End Sub

    Private Sub rbdActiveDoc_CheckedChanged(sender As Object, e As EventArgs) Handles rdbActiveDoc.CheckedChanged

        ' CheckedChanged fires for the radio being unchecked and for the one being checked, so
        ' this routine runs twice per switch. It reads only the current Checked states, so both
        ' calls give the same result.
        Me.p_CheckRadio_Updates()

    End Sub

    Private Sub cmbTemplateDocuments_SelectedIndexChanged_1(sender As Object, e As EventArgs) Handles cmbTemplateDocuments.SelectedIndexChanged

        'Update the doc loaded
        Me.p_DetermineDocument()

        'Update the properties
        Me.p_ShowProperties()

    End Sub

    ''' <summary>
    ''' Check the radio buttons and update controls
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function p_CheckRadio_Updates() As Boolean

        'In case of default document
        If Me.rdbActiveDoc.Checked = True Then

            ' After clearing, p_DetermineDocument selects the active document's type name, and
            ' that selection reloads the properties.
            Me.cmbTemplateDocuments.Enabled = False
            Me.cmbTemplateDocuments.Text = Nothing

            Me.cmbOpendDocuments.Enabled = False
            Me.cmbOpendDocuments.Text = Nothing

            Me.btnReloadOpendDocs.Enabled = False
            Me.btnSelOpendDocs.Enabled = False

            'Obtain
            Me.p_DetermineDocument()

        End If


        ' p_DetermineDocument is not called here, so _DocToUse keeps its previous value until a
        ' template type is next selected.
        If Me.rdbTempDocs.Checked = True Then

            Me.cmbTemplateDocuments.Enabled = True

            Me.cmbOpendDocuments.Enabled = False
            Me.cmbOpendDocuments.Text = Nothing

            Me.btnReloadOpendDocs.Enabled = False
            Me.btnSelOpendDocs.Enabled = False


        End If


        If Me.rdbOpendDocs.Checked = True Then


            'Clear the list with openend documents
            oGF.f_List_Clear(Me.oInventorDocNames)

            'Create list with openend documents
            Me.cmbOpendDocuments.Items.Clear()
            For Each oInvDoc As Inventor.Document In oGF.f_App_Documents()

                Dim strDocname As String = oGF.f_Document_Name(oInvDoc, False)
                If oGF.f_String_IsNotEmptyAndNotNothing(strDocname) = False Then Continue For


                ' On a duplicate name the first document wins, and a document object is never
                ' mapped under two names. Documents with an empty name never appear in the combo.
                If Me.oInventorDocNames.ContainsKey(strDocname) = False AndAlso
                Me.oInventorDocNames.ContainsValue(oInvDoc) = False Then
                    'add the document name as key and the document as value
                    Me.oInventorDocNames.Add(strDocname, oInvDoc)

                    'add to the combobox
                    Me.cmbOpendDocuments.Items.Add(strDocname)
                End If
            Next

            'make enabled
            Me.cmbOpendDocuments.Enabled = True
            Me.btnReloadOpendDocs.Enabled = True

            'set the btnSelectDoc
            If oGF.f_Is_Doc_an_Assembly(oGF.f_Document_ActiveDocument) Then
                ' The pick uses a leaf-occurrence filter, so it is offered only when the active
                ' document is an assembly.
                Me.btnSelOpendDocs.Enabled = True
            Else
                Me.btnSelOpendDocs.Enabled = False
            End If

            ' In this mode the template type follows the chosen open document, not the user.
            Me.cmbTemplateDocuments.Enabled = False
            Me.cmbTemplateDocuments.Text = Nothing

        End If

    End Function



    ''' <summary>
    ''' update the openend documents list
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub rdbTempDocs_CheckedChanged(sender As Object, e As EventArgs) Handles rdbTempDocs.CheckedChanged
        Me.p_CheckRadio_Updates()
    End Sub

    ''' <summary>
    ''' update the openend documents collection list
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub rdbOpendDocs_CheckedChanged(sender As Object, e As EventArgs) Handles rdbOpendDocs.CheckedChanged
        Me.p_CheckRadio_Updates()
    End Sub

    ''' <summary>
    ''' add properties to the list
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click

        ''Check if the template is not empty
        If oGF.f_String_IsNotEmptyAndNotNothing(Me.rtbTemplate.Text) = False Then

            ' An empty template keeps the dialog open and sets no result.
            oGF.S_Msgbox("Please add at least one property.", vbInformation, Nothing)
            Exit Sub

        Else
            'Compose the template
            Me.p_ComposeTemplate()
            Exit Sub


        End If


    End Sub

    ''' <summary>
    ''' The segments are rebuilt from the current text and the stored blocks together. Blocks whose
    ''' text was edited away are resolved by the helper, not by this form.
    ''' </summary>
    Private Sub p_ComposeTemplate()

        'Check the current properties, replace and add text based on the status of the properties in the Properties list

        'first clear the completed segments list 
        Me._SelectedTemplateSegments.Clear()
        Me._oSelectedText = String.Empty

        'process the segments, and store in the list
        Me._SelectedTemplateSegments = oGF.f_RichTextBox_PropertyComp_GetCurrentTemplateState(Me.rtbTemplate.Text, Me.oAllRichTextBox_TemplateBlocks)


        'Save what text to be replaced with what other text
        Me._oSelectedText = Me.rtbTemplate.Text


        'close with dialogresult ok
        Me.DialogResult = DialogResult.OK
        ' _Select_Clicked lets a caller tell Apply from Close even when the form was opened with
        ' Show instead of ShowDialog.
        Me._Select_Clicked = True
        Me.Close()

    End Sub

    ''' <summary>
    ''' When checked then enable add custom element
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub chkAddCustom_CheckedChanged(sender As Object, e As EventArgs) Handles chkAddCustom.CheckedChanged

        ' The custom text box and Add button are enabled only while the checkbox is checked.
        If Me.chkAddCustom.Checked = True Then

            Me.txtAddCustom.Enabled = True
            Me.btnAddCustom.Enabled = True

        Else

            Me.txtAddCustom.Enabled = False
            Me.btnAddCustom.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Close the form
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click

        Try
            ' Close leaves the segment list empty, and a modal caller gets DialogResult.Cancel
            ' because DialogResult was never set.
            Me._SelectedTemplateSegments.Clear()
        Catch
            ' clearing the list is best-effort on close
            Err.Clear()
        End Try

        Me.Close()

    End Sub

    Private Sub btnReloadOpendDocs_Click(sender As Object, e As EventArgs) Handles btnReloadOpendDocs.Click
        Me.p_CheckRadio_Updates()
    End Sub

    Private Sub cmbOpendDocuments_SelectedIndexChanged_1(sender As Object, e As EventArgs) Handles cmbOpendDocuments.SelectedIndexChanged
        'save the name
        Dim strSelectedDoc As String = Me.cmbOpendDocuments.Text

        Dim invDoc As Inventor.Document = Nothing

        'try to get the doc based on the selected name 
        If Not Me.oInventorDocNames.TryGetValue(strSelectedDoc, invDoc) = True Then Return

        'reload the document
        invDoc = oGF.f_App_Documents_GetDocument(invDoc)

        'if it is nothing the close event was triggered
        If invDoc Is Nothing Then Return

        'set the docToUse
        Me._DocToUse = invDoc

        'Set the text in the cmbTemplateDocuments
        Me.cmbTemplateDocuments.Text = oGF.f_Document_GetDocumentTypeName(Me._DocToUse)

        'update the properties
        Me.p_ShowProperties()
    End Sub


    Private Sub btnSelectOpendDocs(sender As Object, e As EventArgs) Handles btnSelOpendDocs.Click
        'set Form as invisible	
        oGF.f_Form_Visible(Me, False)

        ' The form is hidden during the pick and shown again afterward, whether or not anything
        ' was picked.
        Dim oResult As Object = oGF.f_App_CommandManager_Pick(Inventor.SelectionFilterEnum.kAssemblyLeafOccurrenceFilter, "s_CreateOCCProps")

        If oResult IsNot Nothing Then
            'set the Documemnt
            Me._DocToUse = oGF.f_Assembly_OCCS_OCC_REF_Doc(oResult)

            If Me._DocToUse Is Nothing = False Then
                'set doc name
                Dim strDocName As String = oGF.f_Document_Name(Me._DocToUse, False)

                'Check the name against the collection
                If oGF.f_String_IsNotEmptyAndNotNothing(strDocName) = True AndAlso Me.oInventorDocNames.ContainsKey(strDocName) Then
                    ' The name is shown only if it is already in the map. Setting Text raises
                    ' SelectedIndexChanged, which resolves _DocToUse again from the map. If the
                    ' name is not found, _DocToUse keeps the picked document but the combo stays
                    ' unchanged.
                    Me.cmbOpendDocuments.Text = strDocName
                End If

            End If

        End If

        'set Form as visible again	
        oGF.f_Form_Visible(Me, True)

    End Sub

#End Region

#Region "Form Style"

    Private Sub p_SelectDirectoryButton()

        Try
            Dim picBMUsing As PictureBox = Me.picBM
            If picBMUsing Is Nothing Then Exit Sub

            ' The picture is hidden and the link label takes its place.
            picBMUsing.Visible = False

            Dim p_ctrlParent As Control = picBMUsing.Parent
            If p_ctrlParent Is Nothing Then p_ctrlParent = Me

            ' The label copies the picture's anchor, so it follows the bottom-right corner on
            ' resize just as the picture did.
            Dim linklabel As LinkLabel = New System.Windows.Forms.LinkLabel With {
                .Text = "Click for more information!",
                .AutoSize = True,
                .LinkBehavior = LinkBehavior.HoverUnderline,
                .Anchor = picBMUsing.Anchor,
                .TextAlign = ContentAlignment.MiddleCenter,
                .Font = New Font(Me.Font.FontFamily, Me.Font.Size, FontStyle.Bold)
            }
            ' The label is centred on the picture's midpoint. The picture at (315,244) with size
            ' 40x40 gives a midpoint of (335,264); a label 160 by 15 would go to (255,257).
            Dim cLb_MIDPOINT As Point = New Point((picBMUsing.Left + (picBMUsing.Width \ 2)), (picBMUsing.Top + (picBMUsing.Height \ 2)))
            p_ctrlParent.Controls.Add(linklabel)
            linklabel.Location = New Point(((cLb_MIDPOINT.X) - (linklabel.PreferredSize.Width \ 2)), ((cLb_MIDPOINT.Y) - (linklabel.PreferredSize.Height \ 2)))

            AddHandler linklabel.LinkClicked, Sub(s, args)
                                                  Try
                                                      linklabel.LinkVisited = True
                                                      ' Failures opening the website are swallowed.
                                                      oGF.S_Start_website("https://vendor.example/products/")
                                                  Catch : End Try
                                              End Sub
        Catch
        End Try
    End Sub
    Private Sub picBM_Click(sender As Object, e As EventArgs) Handles picBM.Click
        oGF.S_Start_website("https://vendor.example/products/")

    End Sub

#End Region

    Private Sub fPropertyComposer_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

    End Sub
End Class
