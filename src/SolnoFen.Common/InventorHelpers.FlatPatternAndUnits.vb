' Wraps Inventor API calls used for sheet-metal processing and file handling, and most of them
' catch any exception and return Nothing, False, 0 or an empty string instead. Edge helpers sort
' the loops an edge belongs to into outer and inner groups. Flat-pattern helpers get or create a
' part's flat pattern by unfolding it, then derive thickness and flat length and width in display
' units. Unit helpers convert between database centimetres and document units. Further helpers
' copy documents and files, resolve folders, and find, add or update named attributes on a
' document.
Imports System.IO
Imports Inventor

Partial Friend Class InventorHelpers


#Region "-------------------For dissolve Routine"


#Region "Dissolve Flat Edge layers"
    ''' <summary>
    ''' Returns a two-element array: index 0 holds the outer loops and index 1 the inner loops,
    ''' collected from every use of the edge. Returns Nothing when the edge uses cannot be read or
    ''' any step throws.
    ''' </summary>
    Private Function GetEdgeLoopGroups(ByVal oEdge As Edge) As ObjectCollection()
        Try
            Dim o_TransOut_OBJColl_FR As ObjectCollection = f_OBJColl_Create_New_OBJColl()
            Dim o_TransInn_OBJColl_FR As ObjectCollection = f_OBJColl_Create_New_OBJColl()

            Dim oEdgeUses As EdgeUses = GetEdgeUses(oEdge)
            If oEdgeUses Is Nothing Then Return Nothing
            ' Each EdgeUse reports its own loop, so one edge can add a loop to both groups. A use
            ' whose loop cannot be read is skipped.
            For Each oEdgeUse As EdgeUse In oEdgeUses
                Dim oEdgeLoop As EdgeLoop = GetEdgeLoop(oEdgeUse)
                If Not oEdgeLoop Is Nothing Then
                    If IsOuterLoop(oEdgeLoop) = True Then
                        S_OBJColl_add_OBJ(o_TransOut_OBJColl_FR, oEdgeLoop)
                    Else
                        S_OBJColl_add_OBJ(o_TransInn_OBJColl_FR, oEdgeLoop)
                    End If
                End If
            Next
            S_OBJColl_UpdateIfEmpty(o_TransOut_OBJColl_FR)
            S_OBJColl_UpdateIfEmpty(o_TransInn_OBJColl_FR)
            Return {o_TransOut_OBJColl_FR, o_TransInn_OBJColl_FR}
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Private Function GetEdgeUses(ByVal oEdge As Edge) As EdgeUses
        Try
            Return oEdge.EdgeUses
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Compares by reference (Is), so only the same object counts, not an equal one. Returns the
    ''' first item of obj1, in obj1's order, that also appears in obj2, or Nothing if there is none
    ''' or either is empty. Cost grows with the product of both sizes. There is no Try here, so an
    ''' enumeration error reaches the caller.
    ''' </summary>
    Private Function FindCommonItem(ByVal obj1 As Object, ByVal obj2 As Object) As Object
        For Each oFace_0 In obj1
            For Each oFace_1 In obj2
                If oFace_0 Is oFace_1 Then
                    Return oFace_0
                End If
            Next
        Next
        Return Nothing
    End Function
    Friend Function f_Edges_EdgeUses_Partner(ByVal oEdgeUse As EdgeUse) As EdgeUse
        Try
            Return oEdgeUse.Partner
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The parameter is late-bound Object, so any object with this member works. If the member is
    ''' missing, the exception is caught and Nothing is returned.
    ''' </summary>
    Friend Function f_Edges_Edge_TangentiallyConnectedEdges(ByVal oEdge As Object) As EdgeCollection
        Try
            Return oEdge.TangentiallyConnectedEdges
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Private Function GetEdgeLoop(ByVal oEdgeUse As EdgeUse) As EdgeLoop
        Try
            Return oEdgeUse.EdgeLoop
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Private Function IsOuterLoop(ByVal oEdgeLoop As EdgeLoop) As Boolean
        Try
            Return oEdgeLoop.IsOuterEdgeLoop
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Late-bound like the tangent-edge helper: any object with a Geometry member is accepted, and
    ''' anything else yields Nothing.
    ''' </summary>
    Friend Function f_Edge_Geometry(ByVal oTEdge As Object) As Object
        Try
            Return oTEdge.Geometry
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Only geometry that exposes Center, such as arcs and circles, gives a Point. Other geometry
    ''' returns Nothing.
    ''' </summary>
    Friend Function f_Geometry_Center(ByVal oGeometry As Object) As Point
        Try
            Return oGeometry.Center
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
#Region "Sheet metal FlatPattern"

    ''' <summary>
    ''' If no flat pattern exists, tries to unfold first and ignores whether that worked, so the
    ''' result is Nothing when the unfold failed. Creating the pattern changes the document. A
    ''' Nothing definition throws to the caller because there is no Try here.
    ''' </summary>
    Friend Function f_SM_FP(ByRef oCDEF As SheetMetalComponentDefinition) As FlatPattern
        If oCDEF.HasFlatPattern = True Then
            Return oCDEF.FlatPattern
        Else
            Dim oCommand As Boolean = False
            TryUnfold(oCDEF, oCommand)
            Return oCDEF.FlatPattern
        End If
    End Function
    Friend Function f_SM_FP_FlatBendResults(ByVal oFP As FlatPattern) As FlatBendResults
        Try
            Return oFP.FlatBendResults
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns True only when the flat pattern exists and has at least one bend result; every
    ''' failure gives False. As a side effect, calling this can create a flat pattern. A definition
    ''' that is not sheet metal fails the conversion to the ByRef parameter, and the catch turns
    ''' that into False.
    ''' </summary>
    Friend Function f_SM_FP_FlatBendResults_HasBend(ByRef oTDoc As Document) As Boolean
        Try
            Dim oCDEF As ComponentDefinition = f_Document_CDEF(oTDoc)
            Dim oFlatPattern As FlatPattern = f_SM_FP(oCDEF)
            If oFlatPattern Is Nothing Then Return False
            Dim oFlatBendResults As FlatBendResults = f_SM_FP_FlatBendResults(oFlatPattern)
            If oFlatBendResults Is Nothing Then Return False
            If oFlatBendResults.Count >= 1 Then
                Return True
            End If
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' The flat-pattern call acts only as a gate: thickness is returned only when a flat pattern
    ''' exists or can be created by unfolding.
    ''' </summary>
    Friend Function f_SM_ThicknessParam(ByVal oTDoc As Document) As Parameter
        Try
            Dim oCDEF As SheetMetalComponentDefinition = f_Document_CDEF(oTDoc)
            If f_SM_FP(oCDEF) Is Nothing Then Return Nothing
            Return oCDEF.Thickness
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Parameter.Value is in centimetres and is converted to the document's length units. Example:
    ''' 0.2 cm in a millimetre document gives 2, rounded to LengthDisplayPrecision when no precision
    ''' is given. A failure returns 0.0, which looks the same as a zero thickness.
    ''' </summary>
    Friend Function f_SM_ThicknessParam_Value(ByVal oTDoc As Document, Optional ByVal oPrecision As Integer = -1, Optional ByVal oUoM As UnitsOfMeasure = Nothing) As Double
        Try
            Dim oThickParam As Parameter = f_SM_ThicknessParam(oTDoc)
            If oThickParam Is Nothing Then Return 0.0
            If oUoM Is Nothing Then oUoM = oTDoc.UnitsOfMeasure

            Dim oPrec As Integer
            If oPrecision < 0 Then
                oPrec = oUoM.LengthDisplayPrecision
            Else
                oPrec = oPrecision
            End If

            Dim oThickness As Double = oUoM.ConvertUnits(oThickParam.Value, UnitsTypeEnum.kCentimeterLengthUnits, oUoM.LengthUnits)

            ' Math.Round with no mode rounds midpoints to the nearest even digit.
            Return Math.Round(oThickness, oPrec)
        Catch
            Err.Clear()
        End Try
        Return 0.0
    End Function
    ''' <summary>
    ''' Joins thickness, width and length, in that order, with semicolons; for example {2, 150, 300}
    ''' becomes "2;150;300". The numbers are turned into text with the current culture's formatting.
    ''' oUnit passes through ByRef, so the caller sees the unit that was chosen.
    ''' </summary>
    Friend Function f_SM_FPSize_String(ByVal oTDoc As Document, Optional ByVal oPrecision As Integer = -1, Optional ByRef oUnit As String = "") As String
        Try
            Dim FPlSize As Object = f_SM_FPSize(oTDoc, oPrecision, oUnit)
            If FPlSize Is Nothing Then Return String.Empty
            Return FPlSize(0) & ";" & FPlSize(1) & ";" & FPlSize(2)
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Returns an Object array of {thickness, width, length}, all in oUnit and rounded to
    ''' oPrecision. Returns String.Empty rather than Nothing when the thickness parameter is
    ''' missing.
    ''' </summary>
    Friend Function f_SM_FPSize(ByVal oTDoc As Document, Optional ByVal oPrecision As Integer = -1, Optional ByRef oUnit As String = "") As Object
        Try
            Dim oCDEF As SheetMetalComponentDefinition = f_Document_CDEF(oTDoc)
            Dim oFlatPattern As FlatPattern = f_SM_FP(oCDEF)
            If oFlatPattern Is Nothing Then Return Nothing

            Dim oUOM As UnitsOfMeasure = f_UOM_UnitOfMeasure(oTDoc)
            If oPrecision < 0 Then
                oPrecision = oUOM.LengthDisplayPrecision
            Else
                oPrecision = oPrecision
            End If

            Dim oThicknessParam As Parameter = f_SM_ThicknessParam(oTDoc)
            If oThicknessParam Is Nothing Then Return String.Empty
            ' When no unit is given, uses the thickness parameter's own unit string. Because oUnit
            ' is ByRef, the caller gets this string back.
            If f_String_IsNotEmptyAndNotNothing(oUnit) = False Then oUnit = oThicknessParam.Units
            ' Thickness is obtained by evaluating the parameter's expression in oUnit and
            ' formatting it as a precise string. The string is then locale-corrected and the unit
            ' text removed, so only the number is parsed.
            Dim oTExp As String = f_UOM_GetCalculatedExpression(oUOM, oThicknessParam.Expression, oUnit)
            Dim oTExpCorrected As String = f_UOM_GetLocaleCorrectedExpression(oUOM, oTExp, oUnit)
            Dim oThickness As Double = f_Convert_string_to_double(oTExpCorrected.Replace(oUnit, Nothing))

            ' Length and width come in database units and are rounded to 5 decimals before
            ' conversion. This strips floating residue, for example 14.9999999 becomes 15, before
            ' the f_Math_Ceil step is applied with the chosen precision.
            Dim oFPlLength As Double = f_Math_Ceil(f_UOM_ConvertUnits(oUOM, Math.Round(oFlatPattern.Length, 5), UnitsTypeEnum.kDatabaseLengthUnits, oUnit), oPrecision)
            Dim oFPlWidth As Double = f_Math_Ceil(f_UOM_ConvertUnits(oUOM, Math.Round(oFlatPattern.Width, 5), UnitsTypeEnum.kDatabaseLengthUnits, oUnit), oPrecision)

            ' Width comes before length in this array, the reverse of the order they are computed
            ' in.
            Return {oThickness, oFPlWidth, oFPlLength}
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns Nothing when there is no flat pattern and creation is not allowed. Otherwise it gets
    ''' the flat pattern, creating it if needed, and then unfolds again to check it. If that unfold
    ''' fails, the pattern is deleted and rebuilt. oFP then becomes the rebuilt pattern, or Nothing
    ''' if the rebuild also failed.
    ''' </summary>
    Friend Function f_SM_Check_FP(ByRef oCDEF As SheetMetalComponentDefinition, ByVal oCreate_FP As Boolean) As FlatPattern
        Try
            If oCDEF.HasFlatPattern = False AndAlso oCreate_FP = False Then Return Nothing
            Dim oFP As FlatPattern = f_SM_FP(oCDEF)
            Dim oCommand As Boolean = False
            TryUnfold(oCDEF, oCommand)
            If oCommand = False Then
                DeleteFlatPattern(oCDEF, oFP)
            End If

            Return oFP
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Unfold enters flat-pattern editing and ExitEdit returns to the folded model. oCommand is
    ''' True only if both succeed; on failure, the error text is shown in the status bar.
    ''' </summary>
    Private Sub TryUnfold(ByRef oCDEF As SheetMetalComponentDefinition, ByRef oCommand As Boolean)
        Try
            oCDEF.Unfold()
            oCDEF.FlatPattern.ExitEdit()
            oCommand = True
        Catch
            f_StatusBar(Err.Description)
            Err.Clear()
            oCommand = False
        End Try
        ' Runs after both success and failure so the UI can process pending messages before the
        ' caller reads FlatPattern.
        S_App_UserInterfaceManager_DoEvents()
    End Sub
    ''' <summary>
    ''' oFP is set to Nothing only after Delete succeeds, so if Delete throws the caller keeps its
    ''' old reference. After a successful delete, oFP ends as the newly unfolded pattern or Nothing.
    ''' </summary>
    Private Sub DeleteFlatPattern(ByRef oCDEF As SheetMetalComponentDefinition, ByRef oFP As FlatPattern)
        Try
            oCDEF.FlatPattern.Delete()
            Dim oCommand As Boolean = False
            oFP = Nothing
            TryUnfold(oCDEF, oCommand)
            If oCommand = True Then
                oFP = oCDEF.FlatPattern
            End If
        Catch
            f_StatusBar(Err.Description)
            Err.Clear()
        End Try
    End Sub
#End Region
#End Region

#Region "---------------------------UOM-----------------------"
    ''' <summary>
    ''' With no document, the application-level unit settings are used instead of the document's.
    ''' </summary>
    Friend Function f_UOM_UnitOfMeasure(Optional ByVal oTDoc As Document = Nothing) As UnitsOfMeasure
        If Not oTDoc Is Nothing Then
            Return oTDoc.UnitsOfMeasure
        Else
            Return g_inventorApplication.UnitsOfMeasure
        End If
    End Function
    ''' <summary>
    ''' On failure, Nothing becomes 0 as a Double, so a failed conversion looks like a real zero.
    ''' </summary>
    Friend Function f_UOM_ConvertUnits(ByVal oUOM As UnitsOfMeasure, ByVal oVlaue As Double, ByVal oInputUnitSpecifier As Object, ByVal oOutputUnitSpecifier As Object) As Double
        Try
            Return oUOM.ConvertUnits(oVlaue, oInputUnitSpecifier, oOutputUnitSpecifier)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_UOM_GetLocaleCorrectedExpression(ByVal oUOM As UnitsOfMeasure, ByVal oExpression As String, ByVal oUnitSpecifier As Object) As String
        Try
            Return oUOM.GetLocaleCorrectedExpression(oExpression, oUnitSpecifier)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ' Retrieves the Expression and returns the value conditioned (calculated).
    Friend Function f_UOM_GetCalculatedExpression(ByVal oUOM As UnitsOfMeasure, ByVal oExpression As String, ByVal oExpUnitSpecifier As Object) As String
        ' If evaluation fails the value is 0, so the result is the formatted string for 0 rather
        ' than an error.
        Dim retValue As Double = f_UOM_GetValueFromExpression(oUOM, oExpression, oExpUnitSpecifier)
        Return f_UOM_GetPreciseStringFromValue(oUOM, retValue, oExpUnitSpecifier)
    End Function
    Friend Function f_UOM_GetValueFromExpression(ByVal oUOM As UnitsOfMeasure, ByVal oExpression As String, ByVal oUnitSpecifier As Object) As Double
        Try
            Return oUOM.GetValueFromExpression(oExpression, oUnitSpecifier)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_UOM_GetPreciseStringFromValue(ByVal oUOM As UnitsOfMeasure, ByVal oValue As Double, ByVal oOutUnitSpecifier As Object) As String
        Try
            Return oUOM.GetPreciseStringFromValue(oValue, oOutUnitSpecifier)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_UOM_DocumentUnit(ByVal oTDoc As Document, Optional ByVal oInput As Integer = 0) As UnitsTypeEnum
        Dim oUOM As UnitsOfMeasure = f_UOM_UnitOfMeasure(oTDoc)
        Return GetUnitsByKind(oUOM, oInput)
    End Function
    ''' <summary>
    ''' 0 selects length, 1 angle, 2 mass and 3 time. Any other value returns Nothing, which is the
    ''' enum's zero value.
    ''' </summary>
    Private Function GetUnitsByKind(ByVal oUOM As UnitsOfMeasure, ByVal oInput As Integer) As UnitsTypeEnum
        Select Case oInput
            Case 0
                Return oUOM.LengthUnits
            Case 1
                Return oUOM.AngleUnits
            Case 2
                Return oUOM.MassUnits
            Case 3
                Return oUOM.TimeUnits
        End Select
        Return Nothing
    End Function
    Friend Function f_UOM_GetUnitName(ByVal oUnitsTypeEnum As UnitsTypeEnum) As String
        Select Case oUnitsTypeEnum
            ' Database length units are centimetres, which matches the conversions from database
            ' units elsewhere in this class. Any enum value not listed returns an empty string.
            Case UnitsTypeEnum.kDatabaseLengthUnits, UnitsTypeEnum.kCentimeterLengthUnits
                Return "cm"
            Case UnitsTypeEnum.kMeterLengthUnits
                Return "m"
            Case UnitsTypeEnum.kMicronLengthUnits
                Return "µm"
            Case UnitsTypeEnum.kMillimeterLengthUnits
                Return "mm"
            Case UnitsTypeEnum.kFootLengthUnits
                Return "ft"
            Case UnitsTypeEnum.kInchLengthUnits
                Return "in"
            Case UnitsTypeEnum.kMileLengthUnits
                Return "mi"
            Case UnitsTypeEnum.kMilLengthUnits
                Return "mil"
            Case UnitsTypeEnum.kYardLengthUnits
                Return "yd"
            Case Else
                Return String.Empty
        End Select
    End Function
    ''' <summary>
    ''' Saves the document under a new name, optionally as a copy, then opens the saved file and
    ''' returns it. An unsaved document has no file path, so it can only be copied to an explicit
    ''' oTPath, and its name and extension come from DisplayName. Example: a saved Bracket.ipt with
    ''' suffix "_copy" and the defaults is written as Bracket_copy.ipt in its own folder, then
    ''' opened invisibly.
    ''' </summary>
    Friend Function f_Document_Copy(ByVal oTDoc As Document, ByVal oUse_Source_Name As Boolean, Optional ByVal oNewFileNameWithoutExt As String = "", Optional ByVal oExraToDisName As String = "", Optional ByVal oUse_Source_path As Boolean = True, Optional ByVal oTPath As String = "", Optional ByVal oDoc_Visible As Boolean = False, Optional ByVal oSaveCopyAs As Boolean = True) As Document
        If oTDoc Is Nothing Then Return Nothing
        Dim oExt As String
        If f_Is_Doc_Saved(oTDoc) = False Then
            If oUse_Source_path = True Then
                Return Nothing
            End If
            ' When oUse_Source_Name is False the caller's name is used as given. An empty name
            ' leaves only the extension as the file name.
            If oUse_Source_Name = True Then
                oNewFileNameWithoutExt = f_FileNameWithoutExtension(oTDoc.DisplayName) & oExraToDisName
            End If
            oExt = f_File_extension(oTDoc.DisplayName)
        Else
            If oUse_Source_Name = True Then
                oNewFileNameWithoutExt = f_FileNameWithoutExtension(oTDoc.FullFileName) & oExraToDisName
            End If

            If oUse_Source_path = True Then
                oTPath = f_File_Path(oTDoc.FullFileName, False)
            End If
            oExt = f_File_extension(oTDoc.FullFileName)
        End If

        f_StatusBar(c_Copy_File & oNewFileNameWithoutExt)

        ' An empty or invalid path fails here and the copy is abandoned before anything is
        ' written.
        If f_Directory_create_or_check(oTPath) = False Then Return Nothing
        Dim oFilePathAndName As String = f_Path_Combine(oTPath, oNewFileNameWithoutExt & oExt)
        Try
            ' Drawing files go through the separate drawing save routine. Any exception from
            ' either save returns Nothing.
            If f_String_Compare_2Value(oExt, c_Inventor_Drawing_Ext, False) Then
                If Not f_Drawing_SaveAsInventorDWG(oTDoc, oFilePathAndName, oSaveCopyAs) Then Return Nothing
            Else
                oTDoc.SaveAs(oFilePathAndName, oSaveCopyAs)
            End If
        Catch
            Return Nothing
        End Try

        ' A document is returned only if the saved file is actually on disk.
        If f_File_exists(oFilePathAndName) Then
            Return f_get_Document(oFilePathAndName, oDoc_Visible, False, False)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' CreateDirectory does nothing when the folder already exists, and the extra existence check
    ''' makes the result reflect the real folder state.
    ''' </summary>
    Friend Function f_Directory_create_or_check(ByVal oTPath As String) As Boolean
        Try
            Directory.CreateDirectory(oTPath)
            If f_Directory_exists(oTPath) = False Then Return False
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    Friend Function f_Directory_DeskTop() As String
        Try
            Return f_Environment_GetFolderPath(System.Environment.SpecialFolder.Desktop)
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function
    Friend Function f_Environment_GetFolderPath(ByVal oSpecialFolder As System.Environment.SpecialFolder, Optional ByVal oSpecialFolderOption As System.Environment.SpecialFolderOption = -1) As String
        Try
            ' Valid SpecialFolderOption values are not negative, so -1 means no option was given
            ' and the single-argument overload is used.
            If oSpecialFolderOption < 0 Then
                Return System.Environment.GetFolderPath(oSpecialFolder)
            Else
                Return System.Environment.GetFolderPath(oSpecialFolder, oSpecialFolderOption)
            End If
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Copies each listed file into OF_Path under its own name; the sources stay where they are.
    ''' Missing sources are skipped. Per-file failures, such as an existing target when oVerrwite is
    ''' False, are swallowed, and the result is always True.
    ''' </summary>
    Friend Function f_Move_Files_to_folder(ByVal OF_Path As String, ByVal oList As List(Of String), Optional ByVal oVerrwite As Boolean = False) As Boolean
        Dim oSource_File_name As String

        For Each oSource_File_name In oList
            Try
                If Not f_File_exists(oSource_File_name) Then Continue For
                Dim oFileInfo As New FileInfo(oSource_File_name)
                Dim oFilePath As String = f_File_Path(oSource_File_name, False)
                Dim oFileName As String = f_FileNameWithExtension(oSource_File_name)
                Dim oDEST_TEMP_FOL_FILE As String = f_Path_Combine(OF_Path, oFileName)
                oFileInfo.CopyTo(oDEST_TEMP_FOL_FILE, oVerrwite)
            Catch
                Err.Clear()
            End Try
        Next
        Return True
    End Function


    ''' <summary>
    ''' Returns the matching attribute from the named set, which defaults to the active plug-in's
    ''' display name. The set and attribute are added when missing, unless oADD_IF_Missing is False.
    ''' An existing attribute is returned unchanged when comparison is on and the value matches, or
    ''' after a successful update when oUpdateValues is True. If an existing attribute's value
    ''' differs and updating is off, the result is Nothing.
    ''' </summary>
    Friend Function f_Document_AttributeSet_Attribute(ByRef oTDoc As Document, ByVal oAttributeName As String, ByVal oVal_type As ValueTypeEnum, ByVal oAtt_Val As Object, Optional ByVal oCompareAttRibValues As Boolean = True, Optional ByVal oAttSetName As String = "", Optional ByVal oADD_IF_Missing As Boolean = True, Optional ByVal oUpdateValues As Boolean = False) As Attribute
        Try
            Dim oAttributesets As AttributeSets = oTDoc.AttributeSets
            If Not f_String_IsNotEmptyAndNotNothing(oAttSetName) Then
                oAttSetName = f_Active_Plug_in_DisplayName()
            End If

            f_Remove_Spaces(oAttSetName)
            f_Remove_Spaces(oAttributeName)
            Dim oAttributeSet As AttributeSet = f_AttributeSet(oAttributesets, oAttSetName)
            If oAttributeSet Is Nothing And oADD_IF_Missing = False Then Return Nothing
            If oAttributeSet Is Nothing Then
                oAttributeSet = f_Attributeset_Add(oAttributesets, oAttSetName, False)
            End If

            If oAttributeSet Is Nothing Then Return Nothing
            Dim oAttribute As Attribute = f_Attribute(oAttributeSet, oAttributeName)
            If oAttribute Is Nothing And oADD_IF_Missing = False Then Return Nothing

            If Not oAttribute Is Nothing Then
                If oCompareAttRibValues AndAlso AttributeValueMatches(oAttribute, oVal_type, oAtt_Val) Then
                    Return oAttribute
                End If
            End If

            ' A newly added attribute is returned straight away, so the update step below never
            ' runs on it.
            If oAttribute Is Nothing Then
                oAttribute = f_Attribute_Add(oAttributeSet, oAttributeName, oVal_type, oAtt_Val)
                Return oAttribute
            End If

            If oUpdateValues = True Then
                If f_Attribute_update_val(oAttribute, oVal_type, oAtt_Val) Then
                    Return oAttribute
                End If
            End If
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Item throws when the name is absent. The empty catch turns that into Nothing, and the caller
    ''' treats Nothing as "set is missing".
    ''' </summary>
    Friend Function f_AttributeSet(ByVal oAttributesets As AttributeSets, ByVal oName As String) As AttributeSet
        Try
            Return oAttributesets.Item(oName)
        Catch
        End Try
        Return Nothing
    End Function

#End Region

#End Region

End Class
