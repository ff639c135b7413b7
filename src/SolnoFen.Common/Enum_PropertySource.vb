''' <summary>
''' Builds lists of selectable property descriptors for Inventor documents, grouped by source:
''' iProperties, parameters or BOM properties. The public f_IVSchemaInput dispatches on the source
''' to private overloads. For iProperties and parameters it reads a per-type-name dictionary when no
''' document is given, and otherwise queries the document through GuiFactory and records the first
''' result for that type name. BOM entries come from the Enum_BOM_Property values, are built on the
''' first request and then reused from bomEnumList. C_LocItem pairs a lookup key with the text a
''' selector shows.
''' </summary>
Friend Class C_InventorSchemaScanner

    Private m_IProp_SchemaDef As New Dictionary(Of String, List(Of Object))
    Private m_Param_SchemaDef As New Dictionary(Of String, List(Of Object))

    Private m_BOM_Param_SchemaDef As New Dictionary(Of String, List(Of Object))

    Private bomEnumList As New List(Of InventorHelpers.InventorBOMDescriptor.C_BOM_ReturnList)


    Public Sub New()

    End Sub


    Public Function f_IVSchemaInput(ByVal om_Document_TypeNames As String, ByVal oSource As Object, Optional oTDoc As Inventor.Document = Nothing) As List(Of Object)

        Dim iPropList As List(Of Object) = Nothing
        Dim paramList As List(Of Object) = Nothing

        Select Case oSource
            Case InventorHelpers.Enum_PropertySource.iProperty
                ' The cache is only consulted when no document is passed. With a document, the
                ' document is always queried, even if the type name is already cached.
                If oTDoc Is Nothing Then

                    iPropList = f_IVSchemaInput(om_Document_TypeNames, m_IProp_SchemaDef)
                    If QuaneRia.GuiFactory.f_List_CheckListIsNothingOrEmpty(iPropList) = False Then
                        Return iPropList
                    End If
                End If

                ' oTDoc is typed Inventor.Document, so this call binds to the document-querying
                ' overload rather than the dictionary one, even when oTDoc is Nothing after a
                ' cache miss.
                Return f_IVSchemaInput(om_Document_TypeNames, oTDoc)


            Case InventorHelpers.Enum_PropertySource.Parameter

                If oTDoc Is Nothing Then
                    paramList = f_IVSchemaInput(om_Document_TypeNames, m_Param_SchemaDef)

                    If QuaneRia.GuiFactory.f_List_CheckListIsNothingOrEmpty(paramList) = False Then
                        Return paramList
                    End If
                End If


                Return f_IVSchemaInput_ParamList(om_Document_TypeNames, oTDoc)


            Case InventorHelpers.Enum_PropertySource.BOM
                Return f_IVSchemaInput()

            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Returns Nothing when the type name has no entry. This lets the caller fall through to a
    ''' document query.
    ''' </summary>
    Private Function f_IVSchemaInput(ByVal iopType As String, ByRef incrDic As Dictionary(Of String, List(Of Object))) As List(Of Object)

        Dim returnList As List(Of Object) = Nothing
        If incrDic.TryGetValue(iopType, returnList) Then
            Return QuaneRia.GuiFactory.f_List_CopyListToAnotherList(returnList)

        End If

        Return Nothing

    End Function

    Private Function f_IVSchemaInput(ByVal oTypeName As String, oTDoc As Inventor.Document) As List(Of Object)

        Dim additionalIProps As List(Of InventorHelpers.InventoriPropertyDescriptor) = QuaneRia.GuiFactory.f_iPropertyDescriptor_ListOfAllIprops(oTypeName, oTDoc)

        ' An empty or missing descriptor list returns Nothing without caching anything, so a later
        ' call for the same type name queries again.
        If QuaneRia.GuiFactory.f_List_CheckListIsNothingOrEmpty(additionalIProps) Then
            Return Nothing
        End If

        Dim additionalObjectList As List(Of Object) = QuaneRia.GuiFactory.f_List_ConvertList(Of Object)(additionalIProps)

        If QuaneRia.GuiFactory.f_List_CheckListIsNothingOrEmpty(additionalObjectList) Then
            Return Nothing
        End If

        ' Only the first list recorded for a type name is kept. A later query with another
        ' document of the same type still returns its own fresh list but does not replace the
        ' stored one.
        If m_IProp_SchemaDef.ContainsKey(oTypeName) = False Then
            m_IProp_SchemaDef.Add(oTypeName, additionalObjectList)

        End If

        Return QuaneRia.GuiFactory.f_List_CopyListToAnotherList(additionalObjectList)

    End Function

    Private Function f_IVSchemaInput_ParamList(ByVal oTypeName As String, oTDoc As Inventor.Document) As List(Of Object)


        Dim additionalParams As List(Of InventorHelpers.InventorParameterDescriptor) = QuaneRia.GuiFactory.f_ParameterDescriptor_ListOfAllParams(oTypeName, oTDoc)

        Dim additionalObjectList As List(Of Object) = QuaneRia.GuiFactory.f_List_ConvertList(Of Object)(additionalParams)


        ' Unlike the iProperty path, no empty check runs before caching, so whatever the
        ' conversion returns is stored for the type name.
        If m_Param_SchemaDef.ContainsKey(oTypeName) = False Then
            m_Param_SchemaDef.Add(oTypeName, additionalObjectList)

        End If

        Return QuaneRia.GuiFactory.f_List_CopyListToAnotherList(additionalObjectList)

    End Function


    Private Function f_IVSchemaInput() As List(Of Object)
        ' bomEnumList is filled only while it is empty, so the enum walk happens once per scanner
        ' instance.
        If QuaneRia.GuiFactory.f_List_CheckListIsNothingOrEmpty(bomEnumList) = False Then

            Return QuaneRia.GuiFactory.f_List_CopyListToAnotherList(QuaneRia.GuiFactory.f_List_ConvertList(Of Object)(bomEnumList))

        Else
            For Each customPropName As InventorHelpers.Enum_BOM_Property In [Enum].GetValues(GetType(InventorHelpers.Enum_BOM_Property))

                ' The fixed "En" argument means friendly names do not follow the active module
                ' language.
                Dim bomProperty As String = QuaneRia.GuiFactory.f_Enum_ConvertEnumToString(customPropName, "En")


                Dim itemToAd As New InventorHelpers.InventorBOMDescriptor.C_BOM_ReturnList With {
                    .EnumFriendlyName = $"({bomProperty})",
                    .Enum_BOM_Property = customPropName,
                    .Enum_PropertySource = InventorHelpers.Enum_PropertySource.BOM
                }

                bomEnumList.Add(itemToAd)

            Next


            Return QuaneRia.GuiFactory.f_List_CopyListToAnotherList(QuaneRia.GuiFactory.f_List_ConvertList(Of Object)(bomEnumList))
        End If

    End Function


End Class
''' <summary>
''' Generic key/display pair used by UI selectors (comboboxes etc.).
''' ToString returns Display when available so comboboxes show human text
''' while Key is used for programmatic lookups.
''' </summary>
Public Class C_LocItem
    Public Property Key As String
    Public Property Display As String

    Public Sub New()
    End Sub

    Public Sub New(k As String, d As String)
        Key = k
        Display = d
    End Sub

    Public Overrides Function ToString() As String
        ' If only tests for Nothing. With Display Nothing and Key "A" the result is "A", but an
        ' empty Display is returned as an empty string even when Key is set.
        Return If(Display, If(Key, String.Empty))
    End Function
End Class
