' Wraps Inventor and Apprentice calls in small helpers that catch exceptions and return Nothing,
' False, an empty string or zero on failure, so callers test results instead of handling errors. A
' shared Apprentice component in g_apprentice is created on first use by f_Apprentice. The open,
' reference-scan and drawing-report routines reuse it, closing each document they open while
' leaving the component open. Parameter and iProperty descriptor lists are built from a supplied
' document or a loaded template, sorted, and later resolved back to values against a document,
' with the active document as fallback. A template-text splitter turns text into literal and
' property segments.
Imports Inventor

Partial Friend Class InventorHelpers

#Region "App"
    ''' <summary>
    ''' Runs an interactive pick through the command manager with the given filter and prompt. Any
    ''' exception thrown by Pick gives Nothing, so callers treat a failed pick the same as no
    ''' selection.
    ''' </summary>
    Friend Function f_App_CommandManager_Pick_WithoutCancel(ByVal oFilter As SelectionFilterEnum, ByVal oText As String) As Object
        Try
            Return GetCommandManager().Pick(oFilter, oText)
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Inserts _buttonDefinition into the supplied command controls without a large icon and with
    ''' text shown. It is placed before the first existing control, found at index 1 because
    ''' Inventor collections are one-based. The activity handle, selection device and context
    ''' arguments are not read.
    ''' </summary>
    Private Sub AddCommandButton(ByVal oActivityHandle As ObjectsEnumerator, ByVal oSelectionDevice As SelectionDeviceEnum, ByVal oCommandControls As CommandControls, ByVal oContext As NameValueMap)
        oCommandControls.AddButton(_buttonDefinition, False, True, oCommandControls(1).InternalName, True)
    End Sub
#End Region
#Region "Assembly Doc"
    ''' <summary>
    ''' Returns the assembly's design view info, or an empty string if reading it throws.
    ''' </summary>
    Friend Function f_AI_Vis_GetAssemblyDesignViewInfo(ByVal oAsmDoc As AssemblyDocument) As String
        Try
            Return oAsmDoc.DesignViewInfo
        Catch ex As Exception : Err.Clear() : End Try
        Return String.Empty
    End Function

#Region "Assembly Occ"
    ''' <summary>
    ''' Reads the flag through late binding, so any object exposing the property named by
    ''' StringLookup can be passed. A missing property, or a value CBool cannot convert, gives
    ''' False.
    ''' </summary>
    Friend Function f_AI_Vis_GetOverrideVisible(ByVal oComp As Object) As Boolean
        Try
            Return CBool(CallByName(oComp, StringLookup.GetString(-703979829), CallType.Get))
        Catch ex As Exception : Err.Clear() : End Try
        Return False
    End Function
    ''' <summary>
    ''' Late-bound setter paired with f_AI_Vis_GetOverrideVisible. Failures are swallowed, so the
    ''' caller gets no indication when the object lacks the property.
    ''' </summary>
    Friend Sub f_AI_Vis_SetOverrideVisible(ByVal oComp As Object, ByVal oVisible As Boolean)
        Try
            CallByName(oComp, StringLookup.GetString(-703979829), CallType.Let, oVisible)
        Catch ex As Exception : Err.Clear() : End Try
    End Sub
#End Region

#End Region

#Region "AssemblyComponentDefinition"
#End Region
#Region "Drawing"
#Region "DrawingDoc"
#End Region
#End Region
#Region "Part Doc"

#Region "SubDoc"
#End Region

#End Region

#Region "Doc"
    ''' <summary>
    ''' Makes two chained late-bound property reads, the second on the result of the first, and
    ''' casts the final value to Document. A failure at either read or in the cast returns Nothing.
    ''' </summary>
    Friend Function f_AI_Obj_GetReferencedDocument(ByVal oObj As Object) As Document
        Try
            Return CType(CallByName(CallByName(oObj, StringLookup.GetString(-703979787), CallType.Get), StringLookup.GetString(-703981716), CallType.Get), Document)
        Catch ex As Exception : Err.Clear() : End Try
        Return Nothing
    End Function

#End Region

#Region "General_Functions"
#End Region

#Region "Apprentice"

    ''' <summary>
    ''' Returns the shared component. If construction throws, g_apprentice stays Nothing and the
    ''' next call tries again.
    ''' </summary>
    Friend Function f_Apprentice() As ApprenticeServerComponent
        Try
            ' Without a cached instance, a new component is built once and stored in
            ' g_apprentice.
            If g_apprentice Is Nothing Then g_apprentice = New ApprenticeServerComponent
            Return g_apprentice
        Catch ex As Exception : Err.Clear() : End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens each drawing path with Apprentice and keeps the paths whose referenced document
    ''' descriptors point at oModelDoc. File names must match, and unless oOnlyFileCheck is True the
    ''' full document names must match too, so a reference to the same file under another document
    ''' name is rejected. Returns Nothing when no path matches, when oDrawPaths is Nothing, or on
    ''' any exception.
    ''' </summary>
    Friend Function f_Document_ChooseRef_UsingRefDocs_UsingApprentice(ByVal oModelDoc As Document, ByVal oDrawPaths() As String, Optional ByVal oOnlyFileCheck As Boolean = False) As String()
        Try
            Dim vFilePaths() As String = Nothing
            For Each FilePath As String In oDrawPaths
                Dim oApprenticeDoc As ApprenticeServerDocument = f_Apprentice_Open(FilePath, Nothing)
                If oApprenticeDoc IsNot Nothing Then
                    For Each oDescriptor As DocumentDescriptor In f_Apprentice_Document_ReferencedDocumentDescriptors(oApprenticeDoc)
                        If f_String_Compare_2Value(oDescriptor.ReferencedFileDescriptor.FullFileName, oModelDoc.FullFileName, False) Then
                            If oOnlyFileCheck OrElse f_String_Compare_2Value(oDescriptor.FullDocumentName, oModelDoc.FullDocumentName, False) Then
                                ' Grows vFilePaths before writing so its last slot is free. A
                                ' drawing with several matching descriptors is added once per
                                ' match.
                                f_Array_String_ArrayReSize(vFilePaths, True, 0)
                                vFilePaths(vFilePaths.Length - 1) = FilePath
                            End If
                        End If
                    Next
                    ' Each opened drawing is closed before the next path is opened, so only one
                    ' Apprentice document is held at a time.
                    f_Apprentice_Document_Close(oApprenticeDoc)
                End If
            Next FilePath
            Return vFilePaths
        Catch ex As Exception : Err.Clear() : End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens the file with the supplied component, or with the shared one when none is given.
    ''' Returns Nothing when Open throws.
    ''' </summary>
    Friend Function f_Apprentice_Open(ByVal oFullFileName As String, Optional ByVal oApprentice As ApprenticeServerComponent = Nothing) As ApprenticeServerDocument
        Try
            If oApprentice Is Nothing Then
                ' With no component supplied, f_Apprentice supplies the shared one, creating it once.
                Return f_Apprentice().Open(oFullFileName)
            Else
                Return oApprentice.Open(oFullFileName)
            End If
        Catch ex As Exception : Err.Clear() : End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the document's referenced document descriptors, or Nothing if the read throws.
    ''' </summary>
    Friend Function f_Apprentice_Document_ReferencedDocumentDescriptors(ByVal oTDoc As ApprenticeServerDocument) As DocumentDescriptorsEnumerator
        Try
            Return oTDoc.ReferencedDocumentDescriptors
        Catch ex As Exception : Err.Clear() : End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' True only when Close completes without throwing.
    ''' </summary>
    Friend Function f_Apprentice_Document_Close(ByVal oTDoc As ApprenticeServerDocument) As Boolean
        Try
            oTDoc.Close()
            Return True
        Catch ex As Exception : Err.Clear() : End Try
        Return False
    End Function
    ''' <summary>
    ''' Writes to the console a property read from a named property set, the full file name of each
    ''' referenced file and, for drawings, the sheet count. Any exception is reported with its
    ''' message instead of being rethrown.
    ''' </summary>
    Friend Sub ReadDrawingInfo(ByVal filePath As String)
        Dim oAppServerComp As ApprenticeServerComponent = f_Apprentice()
        If oAppServerComp IsNot Nothing Then
            Try
                Dim oApprenticeDoc As ApprenticeServerDocument = f_Apprentice_Open(filePath)
                Dim oAuthorProp As [Property] = oApprenticeDoc.PropertySets(StringLookup.GetString(-703983015))(StringLookup.GetString(-703980774))
                Console.WriteLine(StringLookup.GetString(-703979798) + oAuthorProp.Value.ToString())

                Console.WriteLine(StringLookup.GetString(-703979884))
                For Each oRefFileDesc As ReferencedFileDescriptor In oApprenticeDoc.ReferencedFileDescriptors
                    Console.WriteLine(StringLookup.GetString(-703979844) & oRefFileDesc.FullFileName)
                Next
                ' The cast to the drawing type happens only after the type check, because other
                ' Apprentice documents would fail it.
                If oApprenticeDoc.DocumentType = DocumentTypeEnum.kDrawingDocumentObject Then
                    Dim oAppDrawDoc As ApprenticeServerDrawingDocument = CType(oApprenticeDoc, ApprenticeServerDrawingDocument)
                    Console.WriteLine(StringLookup.GetString(-703979854) & oAppDrawDoc.Sheets.Count)
                End If

                ' The document is closed here; the shared component stays open.
                oApprenticeDoc.Close()

            Catch ex As Exception
                Console.WriteLine(StringLookup.GetString(-703979682) + ex.Message)
            Finally
                ' The shared component in g_apprentice is left open for later use.
                If oAppServerComp IsNot g_apprentice Then oAppServerComp.Close()
            End Try
        End If
    End Sub

#Region "Apprentice_Sets"

#End Region

#Region "Document"
#Region "PropertySets"
#End Region
#Region "Parameters"
    ''' <summary>
    ''' Builds the parameter descriptor list from oTDoc or, when none is given, from a template
    ''' loaded for om_Document_TypeNames. bool_f is filled by the loader, and when it stays False
    ''' the template is closed after reading. Deactive_Silent_IV(False) runs on the template path
    ''' whether or not a template loaded. The result is sorted by name with string order, so d2, d10
    ''' and Length come back as d10, d2, Length.
    ''' </summary>
    Friend Function f_ParameterDescriptor_ListOfAllParams(ByVal om_Document_TypeNames As String, Optional ByVal oTDoc As Document = Nothing) As List(Of InventorParameterDescriptor)
        Try
            Dim vList As New List(Of InventorParameterDescriptor)
            If oTDoc Is Nothing Then
                Dim bool_f As Boolean = False
                oTDoc = f_FileManager_LoadTemplate(om_Document_TypeNames, bool_f, False)
                If Not oTDoc Is Nothing Then
                    vList = f_ParameterDescriptor_Parameters_Get(oTDoc)
                    If Not bool_f Then f_close_Doc(oTDoc, True)
                End If
                Deactive_Silent_IV(False)
            Else
                vList = f_ParameterDescriptor_Parameters_Get(oTDoc)
            End If
            If f_List_CheckListIsNothing(vList) Then Return Nothing
            Return vList.OrderBy(Function(x) x.Name).ToList
        Catch ex As Exception : Err.Clear() : End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Turns each parameter into a descriptor tagged with the document type name, skipping
    ''' parameters whose descriptor creation fails. An empty or missing collection returns Nothing.
    ''' An exception inside the loop discards the partial list and also returns Nothing.
    ''' </summary>
    Friend Function f_ParameterDescriptor_Parameters_Get(ByVal oTDoc As Document) As List(Of InventorParameterDescriptor)
        Dim vList As New List(Of InventorParameterDescriptor)
        Dim vParams As ObjectCollection
        Dim vParameterDoc As InventorParameterDescriptor
        Dim vDocTypeName As String = f_Document_GetDocumentTypeName(oTDoc)
        vParams = f_Document_Parameters_OBJColl(oTDoc)
        If f_OBJColl_IsNothingOrEmpty(vParams) Then Return Nothing
        Try
            For Each oParam As Parameter In vParams
                vParameterDoc = f_ParameterDescriptor_Create_Item(oParam, vDocTypeName)
                If Not vParameterDoc Is Nothing Then vList.Add(vParameterDoc)
            Next
            Return vList
        Catch ex As Exception : Err.Clear() : End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies the type, its display text, the name and the precision from the parameter. Any
    ''' property read that throws drops the whole item.
    ''' </summary>
    Friend Function f_ParameterDescriptor_Create_Item(ByVal oParameter As Parameter, ByVal oSourceDocumentType As String) As InventorParameterDescriptor
        Try
            Return New InventorParameterDescriptor With {
                                                        .SourceDocumentType = oSourceDocumentType,
                                                        .ParameterType = oParameter.ParameterType,
                                                        .ParameterTypeDisplayName = f_Enum_ConvertEnumToString(oParameter.ParameterType, StringLookup.GetString(-703975328)),
                                                        .Name = oParameter.Name,
                                                        .Precision = oParameter.Precision}
        Catch ex As Exception : Err.Clear() : End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the descriptor's parameter by name in oTDoc or the active document. Numeric values are
    ''' not returned raw. Instead the parameter's expression is evaluated in its units,
    ''' locale-corrected and parsed to a double by FormatUnitExpression, so the result follows the
    ''' expression rather than Value. Non-numeric values are returned unchanged. A missing document,
    ''' parameter collection or parameter gives Nothing.
    ''' </summary>
    Friend Function f_ParameterDescriptor_GetValue(ByVal oIProp_Item As InventorParameterDescriptor, Optional ByVal oTDoc As Document = Nothing, Optional ByVal oPrecision As Integer = 3) As Object
        Try
            If oTDoc Is Nothing Then oTDoc = f_Document_ActiveDocument()
            If oTDoc Is Nothing Then Return Nothing
            Dim vParams As Parameters = f_Document_Parameters(oTDoc)
            If f_OBJColl_IsNothingOrEmpty(vParams) Then Return Nothing
            Dim vParam As Parameter = f_Parameters_Get_Param(vParams, oIProp_Item.Name)
            If vParam Is Nothing Then Return Nothing

            Dim vObj As Object = vParam.Value
            If f_Math_IsNumeric(vObj) Then
                Return FormatUnitExpression(f_UOM_UnitOfMeasure(oTDoc), vParam.Units, vParam.Expression, oPrecision)
            End If
            Return vObj
        Catch ex As Exception : Err.Clear() : End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Evaluates the expression in oUnits, applies locale correction, removes every occurrence of
    ''' the unit text and converts the rest to a double. For example, a corrected string "25 mm"
    ''' with units "mm" becomes "25 " before conversion. An empty oUnits makes Replace throw, which
    ''' yields Nothing.
    ''' </summary>
    Private Function FormatUnitExpression(ByVal oUOM As UnitsOfMeasure, ByVal oUnits As String, ByVal oExpression As String, ByVal oPrecision As Integer) As Object
        Try
            Dim vUnitExpr As String = f_UOM_GetCalculatedExpression(oUOM, oExpression, oUnits)
            Dim vCorrectedExpr As String = f_UOM_GetLocaleCorrectedExpression(oUOM, vUnitExpr, oUnits)
            Return f_Convert_string_to_double(vCorrectedExpr.Replace(oUnits, Nothing))
        Catch ex As Exception : Err.Clear() : End Try
        Return Nothing
    End Function

#End Region

#Region "iProperty"
    ''' <summary>
    ''' Resolves the synthetic properties. File name and file path come from the document. Model
    ''' state is parsed from the full document name, unless a BOM row with occurrences is given;
    ''' then a late-bound property of the row's first occurrence is returned instead. Any other enum
    ''' value gives Nothing. Nothing here catches exceptions, so a Nothing oTDoc in the path or
    ''' model-state cases throws to the caller.
    ''' </summary>
    Friend Function f_Enum_Property_Value(ByVal oEnum_Property As InventoriPropertyDescriptor.Enum_Property, Optional ByVal oTDoc As Document = Nothing, Optional ByVal oBOMRow As BOMRow = Nothing) As Object
        Select Case oEnum_Property
            Case InventoriPropertyDescriptor.Enum_Property.kFileName
                Return f_Document_Name(oTDoc, True)
            Case InventoriPropertyDescriptor.Enum_Property.kFilePath
                Return f_File_Path(oTDoc.FullFileName, False)
            Case InventoriPropertyDescriptor.Enum_Property.kModelState
                Dim vModelStateName As String = f_FileManager_GetModelStateName(oTDoc.FullDocumentName)
                If oBOMRow Is Nothing Then Return vModelStateName
                Dim vOccs As ObjectCollection = CType(f_BOM_BOMRowComp_oCCs(oBOMRow, Nothing), ObjectCollection)
                If f_OBJColl_IsNothingOrEmpty(vOccs) Then Return vModelStateName
                Return CallByName(vOccs(1), StringLookup.GetString(-703977004), CallType.Get)
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Follows the same template-or-document flow as f_ParameterDescriptor_ListOfAllParams. Results
    ''' are sorted by property set name, then display name, so the synthetic extras, which share one
    ''' set name, end up adjacent.
    ''' </summary>
    Friend Function f_iPropertyDescriptor_ListOfAllIprops(ByVal om_Document_TypeNames As String, Optional ByVal oTDoc As Document = Nothing) As List(Of InventoriPropertyDescriptor)

        Try
            Dim vList As List(Of InventoriPropertyDescriptor) = Nothing
            If oTDoc Is Nothing Then
                Dim bool_f As Boolean = False
                oTDoc = f_FileManager_LoadTemplate(om_Document_TypeNames, bool_f, False)
                If Not oTDoc Is Nothing Then
                    vList = f_iPropertyDescriptor_Get_IProperty(oTDoc)
                    If Not bool_f Then f_close_Doc(oTDoc, True)
                End If
                Deactive_Silent_IV(False)
            Else
                vList = f_iPropertyDescriptor_Get_IProperty(oTDoc)
            End If
            If f_List_CheckListIsNothing(vList) Then Return Nothing
            Return vList.OrderBy(Function(x) x.PropSetName).ThenBy(Function(x) x.PropertyDisplayName).ToList


        Catch ex As Exception : Err.Clear() : End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Walks every property of every property set, then appends one synthetic descriptor per
    ''' Enum_Property value. Properties that fail to convert are skipped, but an exception elsewhere
    ''' returns Nothing and drops the whole list.
    ''' </summary>
    Friend Function f_iPropertyDescriptor_Get_IProperty(ByVal oTDoc As Document) As List(Of InventoriPropertyDescriptor)
        Dim vList As New List(Of InventoriPropertyDescriptor)
        Dim vDocTypeName As String = f_Document_GetDocumentTypeName(oTDoc)
        Try
            For Each oSet As PropertySet In oTDoc.PropertySets
                Dim vProp As InventoriPropertyDescriptor
                For Each oProp As [Property] In oSet
                    vProp = f_iPropertyDescriptor_IProprty_Create_Item(oProp, vDocTypeName)
                    If Not vProp Is Nothing Then vList.Add(vProp)
                Next
            Next

            vList.AddRange(f_iPropertyDescriptor_IProperty_AddExtras(vDocTypeName))
            Return vList
        Catch ex As Exception : Err.Clear() : End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Produces one descriptor per Enum_Property member with empty set internal and display names,
    ''' the shared set name from StringLookup, and C_BMAddedProp set to that member.
    ''' f_iPropertyDescriptor_GetValue uses C_BMAddedProp to route these descriptors to
    ''' f_Enum_Property_Value.
    ''' </summary>
    Friend Function f_iPropertyDescriptor_IProperty_AddExtras(ByVal oSourceDocumentType As String) As List(Of InventoriPropertyDescriptor)
        Dim vList As New List(Of InventoriPropertyDescriptor)
        Dim vEnumList As List(Of InventoriPropertyDescriptor.Enum_Property) = f_List_GetEnumList(Of InventoriPropertyDescriptor.Enum_Property)()
        Dim vProp As InventoriPropertyDescriptor
        For Each Enum_Property As InventoriPropertyDescriptor.Enum_Property In vEnumList
            vProp = New InventoriPropertyDescriptor With {
                        .SourceDocumentType = oSourceDocumentType,
                        .PropSetInternalName = System.String.Empty,
                        .PropSetDisplayName = System.String.Empty,
                        .PropSetName = StringLookup.GetString(-703979696),
                        .PropertyDisplayName = f_Enum_ConvertEnumToString(Enum_Property, StringLookup.GetString(-703975328)),
                        .C_BMAddedProp = Enum_Property}

            vList.Add(vProp)
        Next
        Return vList
    End Function

    ''' <summary>
    ''' Builds a descriptor for a caller-named custom property. The list from
    ''' f_PropertySetNameAndIName(4) supplies the set display name at index 0 and the internal name
    ''' at index 1.
    ''' </summary>
    Friend Function f_iPropertyDescriptor_Iproperty_Create_Custom(ByVal oSourceDocumentType As String, ByVal oPropName As String) As InventoriPropertyDescriptor
        Dim vSetNames As List(Of String) = f_PropertySetNameAndIName(4)
        Return New InventoriPropertyDescriptor With {
                          .SourceDocumentType = oSourceDocumentType,
                          .PropSetInternalName = vSetNames(1),
                          .PropSetDisplayName = vSetNames(0),
                          .PropSetName = vSetNames(0),
                          .PropertyDisplayName = oPropName,
                          .CustomAdded = True
        }
    End Function

    ''' <summary>
    ''' Reads identifiers from the property and its parent set. The set internal name and the
    ''' property internal name are the keys f_iPropertyDescriptor_GetValue later uses; the display
    ''' names are only carried along.
    ''' </summary>
    Friend Function f_iPropertyDescriptor_IProprty_Create_Item(ByVal prop As [Property], ByVal oSourceDocumentType As String) As InventoriPropertyDescriptor
        Try
            Dim oPropSetInfo As PropertySet = prop.Parent
            Return New InventoriPropertyDescriptor With {
                .SourceDocumentType = oSourceDocumentType,
                .PropSetInternalName = oPropSetInfo.InternalName,
                .PropSetDisplayName = oPropSetInfo.DisplayName,
                .PropSetName = oPropSetInfo.Name,
                .PropertyDisplayName = prop.DisplayName,
                .PropertyID = prop.PropId,
                .PropertyInternalName = prop.Name}
        Catch ex As Exception : Err.Clear() : End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' A non-negative C_BMAddedProp marks a synthetic descriptor, resolved through
    ''' f_Enum_Property_Value. Other descriptors are looked up by set internal name and property
    ''' internal name in oTDoc or the active document, and a miss at either step gives Nothing.
    ''' </summary>
    Friend Function f_iPropertyDescriptor_GetValue(ByVal oIProp_Item As InventoriPropertyDescriptor, Optional ByVal oTDoc As Document = Nothing,
                                                   Optional ByVal oBOMRow As BOMRow = Nothing) As Object
        If oTDoc Is Nothing Then oTDoc = f_Document_ActiveDocument()
        If oTDoc Is Nothing Then Return Nothing

        If oIProp_Item.C_BMAddedProp >= 0 Then
            Dim vEnumPropVal As Object = f_Enum_Property_Value(oIProp_Item.C_BMAddedProp, oTDoc, oBOMRow)
            If vEnumPropVal Is Nothing Then
                Return Nothing
            Else
                Return vEnumPropVal
            End If
        End If
        Dim oPropSet As PropertySet = f_Doc_PropertySet(oTDoc, oIProp_Item.PropSetInternalName)
        If oPropSet Is Nothing Then Return Nothing
        Dim oProp As [Property] = f_PropertySet_Property(oPropSet, oIProp_Item.PropertyInternalName)
        If oProp Is Nothing Then Return Nothing
        Return f_PropertySet_Property_Value_GetOrSet(oProp, Nothing)
    End Function
#End Region

#Region "BetterClasses"

    ''' <summary>
    ''' Splits oText into ordered segments: text between regex matches becomes literal segments, and
    ''' each match becomes a property segment. A property segment carries the first active block
    ''' whose ModelBrowserNodeMatchCompare accepts it, or Nothing if none does. With matches at 4–9
    ''' and 15–20 in 25 characters, the segments cover 0–3, 4–9, 10–14, 15–20 and 21–24, so joining
    ''' them rebuilds oText. On an exception, the segments built so far are still returned.
    ''' </summary>
    Friend Function f_RichTextBox_PropertyComp_GetCurrentTemplateState(
    ByVal oText As String,
    ByVal _activeBlocks As List(Of C_RichTextBox_TemplateBlock)
) As List(Of C_RichTextBox_ResolvedTemplateSegment)

        Dim result As New List(Of C_RichTextBox_ResolvedTemplateSegment)

        Try
            Dim cursor As Integer = 0
            Dim oRegex As New System.Text.RegularExpressions.Regex(StringLookup.GetString(-703979658))
            Dim matches = oRegex.Matches(oText)

            For Each m As System.Text.RegularExpressions.Match In matches
                Dim Text As String
                ' Back-to-back matches leave no gap, so no empty literal segment is added between
                ' them.
                If m.Index > cursor Then
                    Dim textBefore = oText.Substring(cursor, m.Index - cursor)
                    result.Add(New C_RichTextBox_ResolvedTemplateSegment() With {
                    .IsProperty = False,
                    .TextValue = textBefore,
                    .Data = Nothing
                })
                End If

                Text = m.Value
                Dim block = _activeBlocks.FirstOrDefault(Function(x) x.ModelBrowserNodeMatchCompare(Text))

                result.Add(New C_RichTextBox_ResolvedTemplateSegment() With {
                .IsProperty = True,
                .TextValue = Text,
                .Data = block
            })

                ' cursor now points just past the consumed match, which is why text after the
                ' final match is added separately below.
                cursor = m.Index + m.Length
            Next

            If cursor < oText.Length Then
                result.Add(New C_RichTextBox_ResolvedTemplateSegment() With {
                .IsProperty = False,
                .TextValue = oText.Substring(cursor),
                .Data = Nothing
            })
            End If

        Catch ex As Exception
            Err.Clear()
        End Try

        Return result
    End Function

#End Region

#End Region

#Region "Browser"
    ''' <summary>
    ''' Indexes child nodes by name. A missing child, or a Nothing node, yields Nothing rather than
    ''' an error.
    ''' </summary>
    Friend Function f_AI_Browser_ChildNodeByName(ByVal oBNode As BrowserNode, ByVal oName As String) As BrowserNode
        Try
            Return oBNode.BrowserNodes(oName)
        Catch ex As Exception : Err.Clear() : End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns zero when counting throws, so a failed read looks the same as a node without
    ''' children.
    ''' </summary>
    Friend Function f_AI_Browser_ChildNodeCount(ByVal oBNode As BrowserNode) As Integer
        Try
            Return oBNode.BrowserNodes.Count
        Catch ex As Exception : Err.Clear() : End Try
        Return 0
    End Function
#End Region
#End Region

End Class
