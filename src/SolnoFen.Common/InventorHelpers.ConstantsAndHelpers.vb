Imports System.Globalization
Imports Inventor

''' <summary>Names, options and values that the helper pieces read.</summary>
Friend Module aVar
    Friend aStr32 As String = "Select a part face"
    Friend aStr33 As String = "Select a work plane"
    ''' <summary>What f_Camera_ViewCube_ViewOrientationType reports for a view that is not one of the six faces.</summary>
    Friend aStr34 As String = "ISO"
    Friend aStr35 As String = "The selection is not normal to an origin axis."
End Module

''' <summary>Property set and property names of content centre parts; passed to PropertySets by name.</summary>
Friend Module Enum_Content_Center_Parts_IProperties
    Friend Const Parent_Property_Set_Name As String = "Content Center Properties"
    Friend Const Cascade_Delete_Is_Disabled As String = "Cascade Delete Is Disabled"
End Module

Partial Friend Class InventorHelpers
    Friend Const C_fl_Extension_Doc_DWG As String = ".dwg"
    Friend Const C_fl_Extension_Doc_IAM As String = ".iam"
    Friend Const C_fl_Extension_Doc_IDW As String = ".idw"
    Friend Const C_fl_Extension_Doc_IPT As String = ".ipt"
    Friend Const c_Inventor_Drawing_Ext As String = ".idw"
    Friend Const cExtension_4_DXF As String = ".dxf"
    Friend Const cExtension_4_DRAWING_PDF As String = ".pdf"
    Friend Const c_Copy_File As String = "Copy file: "
    Friend Const c_SPACE_Warning As String = " Warning: "
    ' Option names of the open and add options (NameValueMap keys).
    Friend Const C_oTO_AssExpressModeBehavior As String = "AssExpressModeBehavior"
    Friend Const C_oTO_DeferUpdates As String = "DeferUpdates"
    Friend Const C_oTO_DesignViewRepresentation As String = "DesignViewRepresentation"
    Friend Const C_oTO_DwgImportNonInventorDWG As String = "DwgImportNonInventorDWG"
    Friend Const C_oTO_FileVersionOption As String = "FileVersionOption"
    Friend Const C_oTO_ModelState As String = "ModelState"
    Friend Const C_oTO_Password As String = "Password"
    Friend Const C_oTO_PositionalRepresentation As String = "PositionalRepresentation"
    Friend Const C_oTO_SkipAllUnresolvedFiles As String = "SkipAllUnresolvedFiles"
    ' Add-in ids of the translators and the property set of the document summary.
    Friend Const cTranslatorClassId_PDF As String = "Translator PDF"
    Friend Const c_AddinID_ParaSolidTranslator As String = "Translator Parasolid"
    Friend Const cPROPSET_DocumentSummaryInformation_V1 As String = "Inventor Document Summary Information"
    Friend Const es_AppSettingsSectionName As String = "appSettings"
    Friend Const es_Dir_Parent As String = "SolnoFen"
    Friend Const es_Dir_Sub As String = "Modules"
    Friend Const es_Dir_Storage As String = "Storage"
    Friend Const es_Dir_Ext As String = "Settings"
    Friend Const m_VLT_WorkFolder_Top As String = "$"

    ''' <summary>The middle part of the names made for mini toolbar controls and combo box items.</summary>
    Friend Const f_CI_UniqueId As String = "_CI_"

    Friend ReadOnly Property S_Get_Vault_AddIn_Name As String
        Get
            Return "Vault"
        End Get
    End Property

    Friend Sub S_Msgbox(oMsg As String, oStyle As MsgBoxStyle, oTitle As String)
        MsgBox(oMsg, oStyle, oTitle)
    End Sub

    Friend Function f_ASK_User(oMsg As String, oStyle As MsgBoxStyle, oTitle As String) As MsgBoxResult
        Return MsgBox(oMsg, oStyle, oTitle)
    End Function

    Friend Sub f_Msgbox_WithSilentCheck(oMsg As String, oSilent As Boolean)
        If Not oSilent Then S_Msgbox(oMsg, MsgBoxStyle.Information, _messageTitle)
    End Sub

    Friend Function BMsg(id As Integer) As String
        Return StringLookup.GetString(id)
    End Function

    ''' <summary>The first assembly on the call stack outside this library and the framework; this library when there is none.</summary>
    Friend Function f_CallingAssemblyDisplayName() As String
        Dim oOwn As Reflection.Assembly = GetType(InventorHelpers).Assembly
        For Each oFrame As StackFrame In New StackTrace().GetFrames()
            Dim oType As Type = oFrame.GetMethod()?.DeclaringType
            If oType IsNot Nothing AndAlso oType.Assembly IsNot oOwn AndAlso Not oType.Assembly.GlobalAssemblyCache Then Return oType.Assembly.GetName().Name
        Next
        Return oOwn.GetName().Name
    End Function

    Friend Function f_Path_Combine(ParamArray oParts() As String) As String
        Return IO.Path.Combine(oParts)
    End Function

    Friend Function f_Path_GetTempPath() As String
        Return IO.Path.GetTempPath()
    End Function

    Friend Function f_Path_GetAbsolutePath(oRelative As String, oBase As String) As String
        Return IO.Path.GetFullPath(IO.Path.Combine(oBase, oRelative))
    End Function

    ''' <summary>The folder beside the document, else the given default.</summary>
    Friend Function f_Path_FromDocumentOrDefault_SetDefaultPath(oFolderName As String, oDefaultPath As String, oTDoc As AssemblyDocument) As String
        If oTDoc Is Nothing OrElse String.IsNullOrEmpty(oTDoc.FullFileName) Then Return oDefaultPath
        Return IO.Path.Combine(IO.Path.GetDirectoryName(oTDoc.FullFileName), oFolderName)
    End Function

    ''' <summary>The folder named after the document inside the base folder.</summary>
    Friend Function GetExportFolder(oTDoc As Document, oBasePath As String) As String
        Return IO.Path.Combine(oBasePath, IO.Path.GetFileNameWithoutExtension(oTDoc.FullFileName))
    End Function

    Friend Function f_Get_Files_from_folder(oPath As String, oRecurse As Boolean, oExtensions As String()) As List(Of String)
        Dim oFiles As New List(Of String)
        If Not IO.Directory.Exists(oPath) Then Return oFiles
        For Each oFile In IO.Directory.GetFiles(oPath, "*", If(oRecurse, IO.SearchOption.AllDirectories, IO.SearchOption.TopDirectoryOnly))
            If oExtensions Is Nothing OrElse oExtensions.Any(Function(e) oFile.EndsWith(e, StringComparison.OrdinalIgnoreCase)) Then oFiles.Add(oFile)
        Next
        Return oFiles
    End Function

    Friend Function f_Is_File_read_only(oFile As String) As Boolean
        Return IO.File.Exists(oFile) AndAlso (IO.File.GetAttributes(oFile) And IO.FileAttributes.ReadOnly) <> 0
    End Function

    Friend Sub S_File_Delete(oFile As String)
        If IO.File.Exists(oFile) Then IO.File.Delete(oFile)
    End Sub

    ''' <summary>The name itself when free, else the first free "name (n).ext".</summary>
    Friend Function f_File_IterateToGetFileName(oFile As String) As String
        Dim oName As String = oFile
        Dim i As Integer = 1
        While IO.File.Exists(oName)
            oName = IO.Path.Combine(IO.Path.GetDirectoryName(oFile), IO.Path.GetFileNameWithoutExtension(oFile) & " (" & i & ")" & IO.Path.GetExtension(oFile))
            i += 1
        End While
        Return oName
    End Function

    ''' <summary>The names of a multiple selection of the file dialog, which joins them with "|".</summary>
    Friend Function f_File_NamesFromNames(oNames As String) As String()
        Return oNames.Split("|"c)
    End Function

    ''' <summary>The target file: the source's name with the new extension, in the given folder or beside the source.</summary>
    Friend Sub f_File_Copy_NewFileChecks(oSource As String, oExtension As String, oPath As String, ByRef oTarget As String)
        If String.IsNullOrEmpty(oPath) Then oPath = IO.Path.GetDirectoryName(oSource)
        oTarget = IO.Path.Combine(oPath, IO.Path.GetFileNameWithoutExtension(oSource) & oExtension)
    End Sub

    Friend Function f_Form_OpenedForms_GetLoadedForm(oFormName As String) As Form
        Return System.Windows.Forms.Application.OpenForms(oFormName)
    End Function

    Friend Function f_Convert_string_to_double(oText As String) As Double
        Dim d As Double
        If Double.TryParse(oText, NumberStyles.Float, CultureInfo.InvariantCulture, d) OrElse Double.TryParse(oText, d) Then Return d
        Return 0
    End Function

    Friend Function f_Convertable_to_Boolean(oText As String, ByRef oValue As Boolean) As Boolean
        Return Boolean.TryParse(oText, oValue)
    End Function

    Friend Function f_Math_GetProcent(oCurrent As Integer, oTotal As Integer, oDigits As Integer) As Double
        If oTotal = 0 Then Return 0
        Return Math.Round(oCurrent * 100.0 / oTotal, oDigits)
    End Function

    Friend Function f_List_FirstOrDefault(Of T)(oList As List(Of T)) As T
        If oList Is Nothing OrElse oList.Count = 0 Then Return Nothing
        Return oList(0)
    End Function

    Friend Function f_SurfaceTypeEnum_RoundedFaces() As SurfaceTypeEnum()
        Return {SurfaceTypeEnum.kCylinderSurface, SurfaceTypeEnum.kConeSurface, SurfaceTypeEnum.kTorusSurface}
    End Function

    Friend Function f_Faces_CheckMatchSurfaceType(oFace As Object, oTypes As SurfaceTypeEnum()) As Boolean
        Return oTypes.Contains(f_AI_Feat_GetFaceSurfaceType(oFace))
    End Function

    Friend Function f_AI_Feat_GetPartFeatures(oTDoc As Document) As PartFeatures
        Return f_AI_Feat_GetFeatures(CObj(oTDoc).ComponentDefinition)
    End Function

    ''' <summary>The drawing curves of the view that stand for the given faces.</summary>
    Friend Function f_DrawCurves_Slot_Curves_ofFaceColl(oView As DrawingView, oFaces As ObjectCollection) As ObjectCollection
        Dim oCurves As ObjectCollection = f_OBJColl_Create_New_OBJColl()
        For Each oFace In oFaces
            For Each oCurve In oView.DrawingCurves(oFace)
                oCurves.Add(oCurve)
            Next
        Next
        Return oCurves
    End Function

    Friend Function PickWithCancel(oFilter As SelectionFilterEnum, oText As String) As Object
        Return GetCommandManager().Pick(oFilter, oText)
    End Function

    Private Function SelectNoteCurve(oCurves As List(Of Object)) As Object
        Return f_List_FirstOrDefault(FilterVisibleCurves(oCurves))
    End Function

    ''' <summary>Closes the bar, or shows it: a missing bar is made with iCount steps, an existing one gets the message.</summary>
    Friend Sub S_Progress_Bar(ByRef oProgressBar As Inventor.ProgressBar, oClose As Boolean, iCount As Integer, sMessage As String, bShow As Boolean)
        Try
            If oClose Then
                F_ProgressBar_Close(oProgressBar)
            ElseIf bShow Then
                If oProgressBar Is Nothing Then oProgressBar = g_inventorApplication.CreateProgressBar(False, iCount, sMessage, True) Else F_ProgressBar_Message(oProgressBar, sMessage)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The two outer intents that bound a bend dimension set: a vertical set runs from the corner's
    ''' top or bottom side to the opposite side, a horizontal set from its left or right side. With
    ''' oOutside, of the points on one side the one nearest the side the set is placed on is taken.
    ''' </summary>
    Friend Function f_Sheet_Dims_AddBendDim_PartOf_Of_Outside_Intents(oIntents As List(Of GeometryIntent), oCorner As Enum_Corner, oVertical As Boolean, oOutside As Boolean) As List(Of GeometryIntent)
        Dim aSides() As Enum_Side = f_Enums_Corners_GetSidesFromCorner(oCorner)
        Dim oStartSide As Enum_Side = If(oVertical, aSides(1), aSides(0))
        Dim oPlaceSide As Enum_Side = If(oVertical, aSides(0), aSides(1))
        Dim oResult As New List(Of GeometryIntent)
        For Each oSide In {oStartSide, f_Enum_Side_Opposite(oStartSide)}
            Dim oOnSide As List(Of GeometryIntent) = f_Sheet_GeometryIntent_GetAllPointsOnSide(oIntents, oSide)
            If f_List_CheckListIsNothingOrEmpty(oOnSide) Then Return Nothing
            If oOutside Then oOnSide = f_Sheet_GeometryIntent_GetAllPointsOnSide(oOnSide, oPlaceSide)
            oResult.Add(f_List_FirstOrDefault(oOnSide))
        Next
        Return oResult
    End Function

    Private Function f_Enum_Side_Opposite(oSide As Enum_Side) As Enum_Side
        Select Case oSide
            Case Enum_Side.Left : Return Enum_Side.Right
            Case Enum_Side.Right : Return Enum_Side.Left
            Case Enum_Side.Top : Return Enum_Side.Bottom
            Case Else : Return Enum_Side.Top
        End Select
    End Function

    ''' <summary>The arcs of each slot in the view, whose centres get the centre marks.</summary>
    Private Sub BuildCurveSegments(oView As DrawingView, oSlots As List(Of Tuple(Of ObjectCollection, Object)), oSlotCurves As List(Of Object), oFaceSpecs As List(Of Tuple(Of List(Of Object), String, List(Of Object))))
        For Each oSlot In oSlots
            Try
                For Each oCurve In f_DrawCurves_Slot_Curves_ofFaceColl(oView, oSlot.Item1)
                    If oCurve.ProjectedCurveType = Curve2dTypeEnum.kCircularArcCurve2d Then oSlotCurves.Add(oCurve)
                Next
            Catch : End Try
        Next
    End Sub

    ''' <summary>One centre line spec for each group of rounded faces on one axis, over the group's span in the view.</summary>
    Private Sub ProcessLineGroups(oView As DrawingView, oGroups As Dictionary(Of Object, List(Of Object)), oSlotCurves As List(Of Object), oFaceSpecs As List(Of Tuple(Of List(Of Object), String, List(Of Object))))
        Dim oSheet As Sheet = f_Sheet_View_Parent(oView)
        For Each oGroup In oGroups
            Try
                Dim oAxis = TryCast(oGroup.Key, Inventor.LineSegment)
                If oAxis Is Nothing Then Continue For
                Dim oSpan As New f_v2_IslandSpan With {.axis3D = oAxis, .group = oGroup.Value,
                    .StartPoint2d = f_Sheet_View_ModelToSheetSpace(oView, oAxis.StartPoint),
                    .EndPoint2d = f_Sheet_View_ModelToSheetSpace(oView, oAxis.EndPoint)}
                If oSpan.StartPoint2d Is Nothing OrElse oSpan.EndPoint2d Is Nothing OrElse oSpan.StartPoint2d.DistanceTo(oSpan.EndPoint2d) < 0.005 Then Continue For
                oSpan.axis2d = CreateLineFromPoints(oSpan.StartPoint2d, oSpan.EndPoint2d)
                Dim oSpec = BuildSpanIntent(oSheet, oView, oSpan)
                If oSpec IsNot Nothing Then oFaceSpecs.Add(oSpec)
            Catch : End Try
        Next
    End Sub

    Partial Private NotInheritable Class BoundsState
        ''' <summary>The union of the items' range boxes and their extent along the line.</summary>
        Private Sub ComputeBounds(line As Inventor.Line)
            Bounds = GuiFactory.UnionRangeBox(Items)
            MinValue = Double.MaxValue
            MaxValue = Double.MinValue
            For Each oItem In Items
                Dim dMin As Double = GuiFactory.GetMinProjection(oItem, line)
                MinValue = Math.Min(MinValue, dMin)
                MaxValue = Math.Max(MaxValue, dMin + GuiFactory.GetProjectedSpan(oItem, line))
            Next
        End Sub

        Public Sub Merge(other As BoundsState, line As Inventor.Line)
            Items.AddRange(other.Items)
            ComputeBounds(line)
        End Sub
    End Class

    ''' <summary>The faces of one axis group, sorted by their distance along the group's reference line.</summary>
    Private NotInheritable Class GroupContext
        Public ReadOnly Previous As GroupContext
        Public Owner As InventorHelpers
        Public ReferenceLine As Inventor.Line
        Public DistanceSelector As Func(Of Object, Double)

        Public Sub New(previous As GroupContext)
            Me.Previous = previous
        End Sub

        Public Function ComputeDistance(oFace As Object) As Double
            Return Owner.GetMinProjection(oFace, ReferenceLine)
        End Function
    End Class

    ''' <summary>Tells whether a face is the reference face.</summary>
    Private NotInheritable Class FaceMatchContext
        Public ReadOnly Previous As FaceMatchContext
        Public Host As InventorHelpers
        Public Reference As Object

        Public Sub New(previous As FaceMatchContext)
            Me.Previous = previous
        End Sub

        Public Function IsSameFace(oFace As Object) As Boolean
            Return Object.Equals(oFace, Reference)
        End Function
    End Class
End Class

''' <summary>Saves the open documents that have changes; True when every one of them was saved.</summary>
Friend Class AutoSaveWorker
    ' No caller names a rule yet; the rules are kept as the other workers keep theirs.
    Private ReadOnly _rules As Dictionary(Of String, Object)

    Public Sub New(rules As Dictionary(Of String, Object))
        _rules = rules
    End Sub

    Public Function Run() As Boolean
        Dim bAllSaved As Boolean = True
        For Each oDoc As Document In g_inventorApplication.Documents
            Try
                If oDoc.Dirty Then oDoc.Save()
            Catch
                bAllSaved = False
            End Try
        Next
        Return bAllSaved
    End Function
End Class
