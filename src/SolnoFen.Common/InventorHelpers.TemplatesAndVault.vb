' Builds display text from template segments by reading Inventor iProperty, parameter and BOM row
' values, and replays segments into a RichTextBox while collecting their property blocks. It also
' measures sheet-metal thickness from planar faces, and reaches a Vault connection through
' reflection and late binding to map local paths to Vault paths and query files. The Vault
' connection is cached in m_VLT_Connection and reused until a refresh is requested. Most helpers
' swallow exceptions and return Nothing, an empty string, 0 or False, so callers must check what
' comes back.
Imports Inventor
Imports System.Reflection
Imports System.Runtime.InteropServices

Partial Friend Class InventorHelpers


    ''' <summary>
    ''' Concatenates segments in order: literal segments are appended as is, and property segments
    ''' are resolved against oTDoc or oBOMRow according to kSource. A segment with a mismatched
    ''' descriptor, a Nothing value or an exception adds nothing, and the rest are still processed.
    ''' For example, "L=", a property resolving to 120, and "mm" give "L=120mm", while a Nothing
    ''' value gives "L=mm". A Nothing or empty list returns an empty string.
    ''' </summary>
    Friend Function f_RichTextBox_GetValuesFromList(oList_C_RichTextBox_ResolvedTemplateSegment As List(Of C_RichTextBox_ResolvedTemplateSegment), Optional oTDoc As Document = Nothing, Optional oBOMRow As BOMRow = Nothing, Optional oPrecision As Integer = 3) As String
        If f_List_CheckListIsNothingOrEmpty(oList_C_RichTextBox_ResolvedTemplateSegment) Then Return String.Empty
        Dim oResult As String = String.Empty
        For Each oSegment As C_RichTextBox_ResolvedTemplateSegment In oList_C_RichTextBox_ResolvedTemplateSegment
            Try
                If Not oSegment.IsProperty Then
                    oResult &= oSegment.TextValue
                    Continue For
                End If
                Dim oValueText As String = String.Empty
                Dim oBlock As C_RichTextBox_TemplateBlock = oSegment.Data
                Dim oValue As Object = Nothing
                Select Case oSegment.Data.kSource
                    Case Enum_PropertySource.iProperty
                        Dim oIProp As InventoriPropertyDescriptor = TryCast(oBlock.kUnderlyingProperty, InventoriPropertyDescriptor)
                        ' A descriptor of the wrong type skips the segment instead of raising an
                        ' error.
                        If oIProp Is Nothing Then Continue For
                        oValue = f_iPropertyDescriptor_GetValue(oIProp, oTDoc, oBOMRow)
                        If oValue Is Nothing Then Continue For
                        oValueText = oValue.ToString()
                    ' oPrecision is used only here, for parameter values.
                    Case Enum_PropertySource.Parameter
                        Dim oParam As InventorParameterDescriptor = TryCast(oBlock.kUnderlyingProperty, InventorParameterDescriptor)
                        oValue = f_ParameterDescriptor_GetValue(oParam, oTDoc, oPrecision)
                        If oValue Is Nothing Then Continue For
                        oValueText = oValue.ToString()
                    Case Enum_PropertySource.BOM
                        Dim oBomItem As InventorBOMDescriptor.C_BOM_ReturnList = TryCast(oBlock.kUnderlyingProperty, InventorBOMDescriptor.C_BOM_ReturnList)
                        oValue = f_BOMDescriptor_GetValue(oBomItem, oBOMRow)
                        If oValue Is Nothing Then Continue For
                        oValueText = oValue.ToString()
                End Select
                ' A source not handled by the Select leaves oValueText empty, so that segment
                ' contributes nothing.
                If f_String_IsNotEmptyAndNotNothing(oValueText) Then
                    oResult &= oValueText
                End If
            Catch
                ' The failure is discarded per segment, so one bad property does not lose the text
                ' already built.
                Err.Clear()
            End Try
        Next
        Return oResult
    End Function

    ''' <summary>
    ''' Wraps a descriptor in a new block carrying its display text and source. A Nothing object
    ''' yields Nothing, which lets callers filter out unresolved properties.
    ''' </summary>
    Friend Function f_RichTextBox_CreatePropertyAsBlock(oDisplayName As String, oSelectedObject As Object, oEnum_PropertySource As Enum_PropertySource) As C_RichTextBox_TemplateBlock
        Try
            If oSelectedObject Is Nothing Then Return Nothing
            Dim oText As String = oDisplayName
            Return New C_RichTextBox_TemplateBlock With {.kDisplayText = oText, .kSource = oEnum_PropertySource, .kUnderlyingProperty = oSelectedObject}
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Replays segments into the optional box: literal text is appended and property segments are
    ''' inserted as blocks showing their display text. Each property gets a freshly created block
    ''' rather than the segment's own Data, and it is added to _activeBlocks. Because that list is
    ''' ByRef and created when Nothing, the caller receives it. The returned string is the literal
    ''' text plus the display texts in order, not the resolved values.
    ''' </summary>
    Friend Function f_RichTextBox_ResolveTemplateSegments(olist_C_RichTextBox_ResolvedTemplateSegment As List(Of C_RichTextBox_ResolvedTemplateSegment), Optional ByRef oRichTextBox As System.Windows.Forms.RichTextBox = Nothing, Optional ByRef _activeBlocks As List(Of C_RichTextBox_TemplateBlock) = Nothing) As String
        Dim oResult As String = String.Empty
        Try
            If f_List_CheckListIsNothing(_activeBlocks) Then
                _activeBlocks = New List(Of C_RichTextBox_TemplateBlock)
            End If
            For Each oSegment As C_RichTextBox_ResolvedTemplateSegment In olist_C_RichTextBox_ResolvedTemplateSegment
                Try
                    Dim oText As String = String.Empty
                    If oSegment.IsProperty Then
                        Dim oBlock As C_RichTextBox_TemplateBlock = oSegment.Data
                        oText = oSegment.Data.kDisplayText
                        Dim oProperty As Object = Nothing
                        Select Case oSegment.Data.kSource
                            Case Enum_PropertySource.iProperty
                                oProperty = TryCast(oBlock.kUnderlyingProperty, InventoriPropertyDescriptor)
                            Case Enum_PropertySource.Parameter
                                oProperty = TryCast(oSegment.Data.kUnderlyingProperty, InventorParameterDescriptor)
                            Case Enum_PropertySource.BOM
                                oProperty = TryCast(oSegment.Data.kUnderlyingProperty, InventorBOMDescriptor.C_BOM_ReturnList)
                        End Select
                        ' A segment whose descriptor does not match its source is dropped from the
                        ' box, the list and the result alike.
                        If oProperty Is Nothing Then Continue For
                        Dim oNewBlock As C_RichTextBox_TemplateBlock = f_RichTextBox_CreatePropertyAsBlock(oText, oProperty, oSegment.Data.kSource)
                        If oRichTextBox IsNot Nothing Then
                            f_RichTextBox_InsertBlock(oRichTextBox, oText)
                        End If
                        ' Contains relies on the equality of C_RichTextBox_TemplateBlock, because
                        ' the block was just created.
                        If Not _activeBlocks.Contains(oNewBlock) Then
                            _activeBlocks.Add(oNewBlock)
                        End If
                    Else
                        oText = oSegment.TextValue
                        If oRichTextBox IsNot Nothing Then
                            ' The read-only state is lifted only for the append and then restored,
                            ' so the box keeps the mode the caller set.
                            Dim oWasReadOnly As Boolean = oRichTextBox.ReadOnly
                            If oWasReadOnly Then
                                oRichTextBox.ReadOnly = False
                            End If
                            oRichTextBox.AppendText(oText)
                            If oWasReadOnly Then
                                oRichTextBox.ReadOnly = True
                            End If
                        End If
                    End If
                    oResult &= oText
                Catch
                    Err.Clear()
                End Try
            Next
        Catch
            Err.Clear()
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Maps the requested BOM property to a value of the row. Structure is returned as a string,
    ''' and item number and quantity are returned as the row supplies them. Total quantity counts
    ''' the occurrences of the row's referenced document in the main assembly found from the row. If
    ''' that lookup finds 4 occurrences, 4 is returned, but an empty collection gives Nothing rather
    ''' than 0. Unhandled enum values and failures also give Nothing.
    ''' </summary>
    Friend Function f_BOMDescriptor_GetValue(oIProp_Item As InventorBOMDescriptor.C_BOM_ReturnList, oBOMRow As BOMRow) As Object
        Try
            Dim oOccurrences As ObjectCollection
            Select Case oIProp_Item.Enum_BOM_Property
                Case Enum_BOM_Property.kBomStructure
                    Return f_Enum_ConvertEnumToString(oBOMRow.BOMStructure, "")
                Case Enum_BOM_Property.kItemNumber
                    Return oBOMRow.ItemNumber
                Case Enum_BOM_Property.kItemQuantity
                    Return oBOMRow.ItemQuantity
                Case Enum_BOM_Property.kTotalQuantity
                    Dim oRefDoc As Document = f_Assembly_BOM_BOMRow_REFDoc(oBOMRow, False)
                    Dim oMainAssembly As AssemblyDocument = f_Assembly_BOM_Get_Main_Assembly_from_BOMRow(oBOMRow)
                    oOccurrences = f_Assembly_oCCS_Alloccurences_of_Document(f_Document_CDEF(oMainAssembly), oRefDoc)
                    If f_OBJColl_IsNothingOrEmpty(oOccurrences) Then Return Nothing
                    Return oOccurrences.Count
            End Select
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' With a face, returns the smallest positive distance from it to a parallel planar face of the
    ''' same body. Without a face, or when no parallel face exists, it returns the sheet-metal
    ''' definition's thickness parameter value in internal units. For example, a flat plate face has
    ''' its opposite face nearest, so Min picks the plate thickness over farther parallel faces. A
    ''' non-planar face or a non-sheet-metal document ends in the Catch and returns 0.
    ''' </summary>
    Friend Function f_SM_ThicknessFromFace(oTDoc As Document, Optional oTFace As Face = Nothing) As Double
        Try
            If oTFace IsNot Nothing Then
                Dim oDistances As New List(Of Double)
                ' A face with no parallel partners falls through to the definition thickness.
                If CollectParallelPlaneDistances(oTFace, oDistances) Then Return oDistances.Min()
            End If
            Dim oSMDef As SheetMetalComponentDefinition = CType(oTDoc, PartDocument).ComponentDefinition
            Return oSMDef.Thickness.Value
        Catch
            Err.Clear()
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Appends to oDistances without clearing it, so the caller should pass an empty list. oFace
    ''' must be planar, or the first assignment throws to the caller. Other faces whose geometry is
    ''' not a Plane fail the cast, which is caught, and are skipped. Zero distances, such as
    ''' coplanar faces, are excluded. IsParallelTo uses a tolerance of 0.
    ''' </summary>
    Private Function CollectParallelPlaneDistances(oFace As Face, ByRef oDistances As List(Of Double)) As Boolean
        Dim oPlane As Plane = oFace.Geometry
        Dim oBody As SurfaceBody = oFace.Parent
        For Each oOtherFace As Face In oBody.Faces
            If oOtherFace IsNot oFace Then
                Dim oOtherPlane As Plane = Nothing
                Try
                    oOtherPlane = oOtherFace.Geometry
                Catch
                    Err.Clear()
                End Try
                If oOtherPlane IsNot Nothing AndAlso oOtherPlane.IsParallelTo(oPlane, 0) Then
                    Dim oDistance As Double = GetDistance(oPlane, oOtherPlane)
                    If oDistance > 0 Then
                        oDistances.Add(oDistance)
                    End If
                End If
            End If
        Next
        If oDistances.Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Depends on QuaneRia.g_inventorApplication being set before any thickness measurement.
    ''' </summary>
    Public Function GetDistance(oStart As Plane, oEnd As Plane) As Double
        Return QuaneRia.g_inventorApplication.MeasureTools.GetMinimumDistance(oStart, oEnd)
    End Function

#Region "F_VaultConn"

    ''' <summary>
    ''' Returns the cached connection unless oUpdate is True or nothing is cached yet. Otherwise it
    ''' locates ConnectionManager by assembly-qualified name, so it works only when that assembly
    ''' can be resolved, then reads the static Instance and its Connection. If the type is not found
    ''' or an error occurs, Nothing is returned and the cache is left unchanged.
    ''' </summary>
    Friend Function f_VLT_GetConnection(Optional oUpdate As Boolean = False) As Object
        Try
            If Not oUpdate AndAlso Me.m_VLT_Connection IsNot Nothing Then Return Me.m_VLT_Connection
            Dim connectionType As Type = Type.GetType("VDS.DataServices.ConnectionManager, VDS.DataServices")
            If connectionType IsNot Nothing Then
                Dim connectionManager As Object = connectionType.GetProperty("Instance").GetValue(Nothing)
                Dim connectionI As PropertyInfo = connectionManager.GetType().GetProperty("Connection")
                Me.m_VLT_Connection = connectionI.GetValue(connectionManager)
                Return Me.m_VLT_Connection
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Proceeds only when the Vault add-in exists and the active project is a Vault project. It
    ''' activates Vault and tries the connection. If none exists, it runs the command definition at
    ''' VaultCommands(1) and tries exactly once more. The default oUpdate of True forces a fresh
    ''' lookup, unlike f_VLT_GetConnection.
    ''' </summary>
    Friend Function f_VLT_Connection_UseIVConnection(Optional oUpdate As Boolean = True) As Object
        Try
            If f_Application_ApplicationAddIn_Vault() Is Nothing Then Return Nothing
            If Not f_Active_Project_IsVault() Then Return Nothing
            activate_Vault()
            Dim oConnection As Object = f_VLT_GetConnection(oUpdate)
            If oConnection IsNot Nothing Then Return oConnection
            Dim oCtrl As ControlDefinition = f_VLT_Commands(VaultCommands(1))
            If oCtrl Is Nothing Then Return Nothing
            S_App_CommandManager_ControlDefinition_Excute(oCtrl, True, True)
            Return f_VLT_GetConnection(oUpdate)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Takes the assembly from the live connection's runtime type, so Vault framework types are
    ''' resolved from the same assembly the connection came from.
    ''' </summary>
    Friend Function f_VLT_Connection_Assembly() As System.Reflection.Assembly
        Try
            Dim oType As Type = f_Object_GetType(f_VLT_GetConnection())
            Return f_Object_Type_Assembly(oType)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Prefixes the namespace, so typeName "X.Y" is looked up as
    ''' "Autodesk.DataManagement.Client.Framework.Vault.X.Y".
    ''' </summary>
    Friend Function f_VLT_VDF_GetVDFType(typeName As String) As Type
        Try
            Dim VaultNamespace As String = "Autodesk.DataManagement.Client.Framework.Vault."
            Return f_Reflection_Assembly_GetType(f_VLT_Connection_Assembly(), (VaultNamespace & typeName))
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_VLT_Connection_WorkingFoldersManager_GetWorkingFolder(Optional oVaultFolder As String = "$/") As Object
        Try
            ' Late-bound call on the cached connection; no connection leads to the Catch and
            ' Nothing.
            Return f_VLT_GetConnection().WorkingFoldersManager.GetWorkingFolder(oVaultFolder)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_VLT_Connection_FileManager() As Object
        Try
            Return f_VLT_GetConnection().FileManager
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The settings object is passed through unchanged and must be an instance the file manager
    ''' accepts.
    ''' </summary>
    Friend Function f_VLT_Connection_FileManager_AcquireFiles(oAcquireFilesSettings As Object) As Object
        Try
            Return f_VLT_Connection_FileManager().AcquireFiles(oAcquireFilesSettings)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_VLT_Connection_WebServiceManager(Optional oConnection As Object = Nothing) As Object
        Try
            ' Passing a connection avoids touching the cache, for example after a fresh login.
            If oConnection Is Nothing Then oConnection = f_VLT_GetConnection()

            Return oConnection.WebServiceManager
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_VLT_WebServiceManager_DocumentService(oWebServiceManager As Object) As Object
        Try
            Return oWebServiceManager.DocumentService
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Turns a local path under the workspace into a Vault path by replacing the workspace part
    ''' with "$" and backslashes with slashes. With workspace "C:\WS", "C:\WS\Parts\a.ipt" becomes
    ''' "$/Parts/a.ipt". Paths outside the workspace, and any failure, fall back to
    ''' NormalizeFilePath.
    ''' </summary>
    Friend Function f_VLT_GetAbsolutePath(VaultWorkSPacePath As String, oLocalFullFileName As String) As String
        Try
            If f_String_Contains(oLocalFullFileName, VaultWorkSPacePath, False) Then
                Dim localWSpath As String = f_String_Replace(oLocalFullFileName, VaultWorkSPacePath, "$")
                Return f_String_Replace(localWSpath, "\", "/")
            End If
        Catch
            Err.Clear()
        End Try
        Return NormalizeFilePath(oLocalFullFileName)
    End Function

    ''' <summary>
    ''' Resolves the workspace from the Vault root working folder when none is given. It then maps
    ''' each document whose file exists on disk, so unsaved documents are left out. Any exception
    ''' returns Nothing, not a partial list.
    ''' </summary>
    Friend Function f_VLT_GetAbsolutePath_OfDocuments(oModelsCollection As Object, Optional oWSFullPath As String = "") As List(Of String)
        Try
            If Not f_String_IsNotEmptyAndNotNothing(oWSFullPath) Then oWSFullPath = f_VLT_WorkingFoldersManager_FolderPathAbsolute_FullPath()
            Dim oLocalFullFileName As String
            Dim oVPathList As New List(Of String)

            For Each oDoc As Document In oModelsCollection
                oLocalFullFileName = f_Document_FullFileName(oDoc)
                If f_File_exists(oLocalFullFileName) Then
                    Dim localFile As String = f_VLT_GetAbsolutePath(oWSFullPath, oLocalFullFileName)
                    f_List_Add(oVPathList, localFile, False)
                End If
            Next
            Return oVPathList
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_VLT_WorkingFoldersManager_FolderPathAbsolute_FullPath(Optional VaultWorkSPacePath As Object = Nothing) As String
        Try
            If VaultWorkSPacePath Is Nothing Then VaultWorkSPacePath = f_VLT_Connection_WorkingFoldersManager_GetWorkingFolder("$")
            ' FolderPathAbsolute_FullPath is read by late binding, so the folder object must
            ' expose that member.
            Return VaultWorkSPacePath.FolderPathAbsolute_FullPath
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Keeps the part of the path from the first separator after the first "$" and prefixes "$".
    ''' For example, "D:\Data\$\Parts\a.ipt" finds "$" at 8 and "\" at 9, giving "$/Parts/a.ipt". A
    ''' path with no "$", or with no separator after it, is returned unchanged. A Nothing path
    ''' throws and yields an empty string.
    ''' </summary>
    Private Function NormalizeFilePath(localFullPath As String) As String
        Try
            Dim directoryIndex As Integer = localFullPath.IndexOf("$")
            If directoryIndex = -1 Then Return localFullPath
            Dim separatorIndex As Integer = localFullPath.IndexOfAny(New Char() {Char.Parse("\"), Char.Parse("/")}, directoryIndex)
            If separatorIndex <> -1 Then
                Dim remainingPath As String = localFullPath.Substring(separatorIndex)
                Return "$" & remainingPath.Replace("\"c, "/"c)
            End If
            Return localFullPath
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function

    Friend Function f_VLT_DocumentService_FindLatestFilesByPaths(oDocumentService As Object, oFilePaths() As String) As Object()
        Try
            ' Late-bound; the result is returned as the service produced it, or Nothing on any
            ' error.
            Return oDocumentService.FindLatestFilesByPaths(oFilePaths)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_VLT_GetFileAssociationsByIds(oDocService As Object, fileMasterId As Long) As Object
        Try
            ' The single master id is wrapped in a one-element array, and the flags are passed by
            ' position in this fixed combination.
            Return oDocService.GetLatestFileAssociationLites(New Long() {fileMasterId}, True, False, True, False, False, True)
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Treats a file as usable only when its Id is positive, its CreateDate year is 1900 or later,
    ''' and its check-in comment is non-empty. A file with Id 57 but no comment is therefore
    ''' rejected. A missing member or a failed conversion also yields False.
    ''' </summary>
    Friend Function f_VLT_File_IsValid(vaultFile As Object) As Boolean
        If vaultFile Is Nothing Then Return False
        Try
            If CLng(vaultFile.Id) <= 0 Then Return False
            If CDate(vaultFile.CreateDate).Year < 1900 Then Return False
            Dim checkInComment As String = vaultFile.CheckinComment
            If Not f_String_IsNotEmptyAndNotNothing(checkInComment) Then Return False
            Return True
        Catch
            Err.Clear()
        End Try
        Return False

    End Function

#End Region

End Class
