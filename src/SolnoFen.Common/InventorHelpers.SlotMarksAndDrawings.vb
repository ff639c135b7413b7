' Measures face range boxes along an axis and merges them, then adds slot center annotations to a
' drawing view, clears center marks and centerlines from a sheet, reads sheet borders and title
' blocks, and locates drawing files for model documents. CreateCenterGroups gets slot faces, takes
' their drawing curves, and sorts each slot by its integer tag into one of two groups. One group
' gets center marks plus a bisector centerline; the other gets a centerline through the two arc
' centers. The drawing search collects .dwg and .idw candidates, either by folder scan and file
' name or by sibling files with the model's base name. f_Drawing_ChooseRefDrawing can then open
' the candidates to keep only drawings that reference the model.
Imports Inventor

Partial Friend Class InventorHelpers


	  'Length of the range box of a face along an axis
	  Private Function GetProjectedSpan(ByVal oFace As Object, ByVal oAxis As Inventor.Line) As Double
			Dim oRange As Inventor.Box = f_Face_Evaluator_RangeBox(oFace)
			' Both range box corners are projected onto the axis and the span is the absolute
			' difference. Example: root (0,0,0), direction (1,0,0), MinPoint (2,1,0) and MaxPoint
			' (5,4,0) project to 2 and 5, giving 3. Only these two corners are used, not all
			' eight.
			Dim oMinDist As Double = oAxis.RootPoint.VectorTo(oRange.MinPoint).DotProduct(oAxis.Direction.AsVector())
			Return Math.Abs(oAxis.RootPoint.VectorTo(oRange.MaxPoint).DotProduct(oAxis.Direction.AsVector()) - oMinDist)
	  End Function

	  'Distance of the min point of the range box of a face along an axis
	  Private Function GetMinProjection(ByVal oFace As Object, ByVal oAxis As Inventor.Line) As Double
			Dim oMinPoint As Inventor.Point = f_Face_Evaluator_RangeBox(oFace).MinPoint
			' The result is signed, so it is negative when the min corner lies behind the axis
			' root point.
			Return oAxis.RootPoint.VectorTo(oMinPoint).DotProduct(oAxis.Direction.AsVector())
	  End Function

	  'Range box that encloses the range boxes of all faces
	  Private Function UnionRangeBox(ByVal oFaces As List(Of Object)) As Inventor.Box
			' Stays Nothing for an empty list, and then Nothing is returned.
			Dim oUnion As Inventor.Box = Nothing
			For Each oFace In oFaces
				Dim oRange As Inventor.Box = f_Face_Evaluator_RangeBox(oFace)
				If oUnion Is Nothing Then
					' The first box is copied, so growing the union below leaves that face's own
					' range box unchanged.
					oUnion = oRange.Copy()
				Else
					' Each coordinate grows on its own. Example: union min (0,0,0) and a face min
					' (-1,2,-3) give union min (-1,0,-3).
					If oRange.MinPoint.X < oUnion.MinPoint.X Then oUnion.MinPoint.X = oRange.MinPoint.X
					If oRange.MinPoint.Y < oUnion.MinPoint.Y Then oUnion.MinPoint.Y = oRange.MinPoint.Y
					If oRange.MinPoint.Z < oUnion.MinPoint.Z Then oUnion.MinPoint.Z = oRange.MinPoint.Z
					If oRange.MaxPoint.X > oUnion.MaxPoint.X Then oUnion.MaxPoint.X = oRange.MaxPoint.X
					If oRange.MaxPoint.Y > oUnion.MaxPoint.Y Then oUnion.MaxPoint.Y = oRange.MaxPoint.Y
					If oRange.MaxPoint.Z > oUnion.MaxPoint.Z Then oUnion.MaxPoint.Z = oRange.MaxPoint.Z
				End If
			Next
			Return oUnion
	  End Function

#Region "New On Draw"

#Region "Slot Center Marks"
	  'Adds Slot Center Marks to the Slots of Oval Faces of a Drawing View
	  Private Function CreateCenterGroups(ByRef oSheets_All_Faces_Ent_Coll As List(Of Object), ByVal oTDwgView As DrawingView) As List(Of ObjectCollection)

			'get Slots Faces between the all Faces
			Dim oSheets_All_Face_SLots As List(Of Tuple(Of ObjectCollection, Object)) = f_Faces_SLots_GetAllSLots(oSheets_All_Faces_Ent_Coll, True)
			' Returns Nothing, not an empty list, when no slot faces are found.
			If f_List_CheckListIsNothingOrEmpty(oSheets_All_Face_SLots) Then Return Nothing

			'get the SLots Faces Curves
			Dim oTDwgCv_Ob_Coll As ObjectCollection

			Dim oReturn_Auto As List(Of ObjectCollection)
			Dim oTemp_OBJ As ObjectCollection
			Dim oCLObject_Auto_LineS As List(Of ObjectCollection) = New List(Of ObjectCollection)
			Dim oCLObject_Manual_LineS As List(Of ObjectCollection) = New List(Of ObjectCollection)
			oCLObject_Auto_LineS.Clear()
			oCLObject_Manual_LineS.Clear()

			Dim oSheet As Sheet = f_Sheet_View_Parent(oTDwgView)
			Dim oCL_Obj As ObjectCollection

			Dim oSlotCurves() As DrawingCurve

			Dim oCM_Obj As Inventor.Centermark
			Dim oSCL_Obj As Inventor.Centerline

			Dim oSlotCurves3() As DrawingCurve
			Dim oSLE1 As Integer

			Dim oSlotCurves2() As DrawingCurve

			Dim oCM_Obj2 As Inventor.Centermark
			Dim oSLI3 As Integer

			For Each oFace_Slot_Enter In oSheets_All_Face_SLots
				Try
					oTDwgCv_Ob_Coll = oFace_Slot_Enter.Item1
					' The tag decides the group below: values above 2 go to the manual list, 2 or
					' less to the auto list.
					oSLE1 = CInt(oFace_Slot_Enter.Item2)
					'get the SLots Faces Curves
					oCL_Obj = f_DrawCurves_Slot_Curves_ofFaceColl(oTDwgView, oTDwgCv_Ob_Coll)
					' Curves 1 to 4 are indexed later (the collection is 1-based), so slots with
					' fewer than four curves are skipped.
					If oCL_Obj Is Nothing OrElse oCL_Obj.Count < 4 Then Continue For

					oSlotCurves = {oCL_Obj(1), oCL_Obj(3)}

					' The slot is skipped only when neither curve 1 nor curve 3 has projected type
					' 5253; one match is enough to keep it.
					If Not oSlotCurves(0).ProjectedCurveType = 5253 And Not oSlotCurves(1).ProjectedCurveType = 5253 Then Continue For
					If oSLE1 > 2 Then
						oCLObject_Manual_LineS.Add(oCL_Obj)
					Else
						oCLObject_Auto_LineS.Add(oCL_Obj)
					End If

				Catch
					' Any failure on one slot skips only that slot, and the loop goes on.
					Continue For
				End Try

			Next oFace_Slot_Enter


			''CENTER MARK

			oReturn_Auto = New List(Of ObjectCollection)
			oTemp_OBJ = f_OBJColl_Create_New_OBJColl()

			'Manuel Curves
			If Not f_List_CheckListIsNothingOrEmpty(oCLObject_Manual_LineS) Then
				For Each oCL_Obj In oCLObject_Manual_LineS
					' Each slot gets its own collection, so each returned group holds only the
					' annotations created for that slot.
					oTemp_OBJ = f_OBJColl_Create_New_OBJColl()
					Try
						oSlotCurves3 = {oCL_Obj(1), oCL_Obj(3)}

						' CenterMark
						Dim oXobb As Inventor.ObjectCollection = f_OBJColl_CopyValuesFromOBJEnumsToObJColl(oSlotCurves3)
						' Center marks are added only when none already uses curves 1 and 3, so
						' repeated runs add no duplicates.
						oCM_Obj2 = f_Sheet_CenterMarks_ThatAreUsedByEntitiesOrPoints(oSheet, oXobb, True)
						If oCM_Obj2 Is Nothing Then
							'Add CenterMark
							Dim oGeom_Point_Int(1) As Inventor.GeometryIntent
							oGeom_Point_Int(0) = GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oSheet, oSlotCurves3(0), PointIntentEnum.kCenterPointIntent)
							oGeom_Point_Int(1) = GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oSheet, oSlotCurves3(1), PointIntentEnum.kCenterPointIntent)
							' One center mark is placed at the center point of each of the two
							' curves.
							For oSLI3 = 0 To (2 - 1)
								Dim oGeom_Point As Inventor.GeometryIntent = oGeom_Point_Int(oSLI3)
								oCM_Obj = f_Sheet_CenterMarks_Add(oSheet, oGeom_Point, True, True, Nothing, Nothing)
								If Not oCM_Obj Is Nothing Then S_OBJColl_add_OBJ(oTemp_OBJ, oCM_Obj)
							Next

						End If


						' Curves 2 and 4 are the pair the bisector centerline is built between.
						oSlotCurves2 = {oCL_Obj(2), oCL_Obj(4)}

						' CenterLine
						Dim oXob2 As Inventor.ObjectCollection = f_OBJColl_CopyValuesFromOBJEnumsToObJColl(oSlotCurves2)
						' The existing-centerline test is run against the slot's full curve
						' collection.
						oSCL_Obj = f_Sheet_CenterLines_ThatAreUsedByEntitiesOrPoints(oSheet, oCL_Obj, True)

						If oSCL_Obj Is Nothing Then
							Dim oGeom_Int(1) As Inventor.GeometryIntent
							oGeom_Int(0) = GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oSheet, oSlotCurves2(0), Nothing)
							oGeom_Int(1) = GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oSheet, oSlotCurves2(1), Nothing)
							oSCL_Obj = f_Sheet_Centerlines_AddBisector(oSheet, oGeom_Int(0), oGeom_Int(1), Nothing, Nothing)
							If Not oSCL_Obj Is Nothing Then S_OBJColl_add_OBJ(oTemp_OBJ, oSCL_Obj)
						End If

					Catch
					End Try
					' A group is kept if it has any items, even when an exception stopped its slot
					' part way.
					If oTemp_OBJ.Count > 0 Then oReturn_Auto.Add(oTemp_OBJ)
				Next
			End If

			'Auto Curves
			If Not f_List_CheckListIsNothingOrEmpty(oCLObject_Auto_LineS) Then

				For Each oCLObject In oCLObject_Auto_LineS

					oTemp_OBJ = f_OBJColl_Create_New_OBJColl()

					Try
						Dim oSlotCurves4() As DrawingCurve
						oSlotCurves4 = {oCLObject(1), oCLObject(3)}
						' CenterMark
						Dim oXobb As Inventor.ObjectCollection = f_OBJColl_CopyValuesFromOBJEnumsToObJColl(oSlotCurves4)
						' In the auto branch, the existing center mark test on curves 1 and 3
						' decides whether a centerline is drawn; no center marks are created here.
						oCM_Obj2 = f_Sheet_CenterMarks_ThatAreUsedByEntitiesOrPoints(oSheet, oXobb, True)
						If oCM_Obj2 Is Nothing Then
							Dim oNew_Coll As Inventor.ObjectCollection
							oNew_Coll = f_OBJColl_Create_New_OBJColl()
							Dim oGeom_Point_Int1(1) As Inventor.GeometryIntent
							oGeom_Point_Int1(0) = GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oSheet, oSlotCurves4(0), PointIntentEnum.kCenterPointIntent)
							oGeom_Point_Int1(1) = GuiFactory.f_Sheet_GeometryIntent_CreateGeometryIntent(oSheet, oSlotCurves4(1), PointIntentEnum.kCenterPointIntent)

							For oSLI3 = 0 To (2 - 1)
								Dim oGeom_Point1 As Inventor.GeometryIntent = oGeom_Point_Int1(oSLI3)
								S_OBJColl_add_OBJ(oNew_Coll, oGeom_Point1)
							Next
							' The centerline runs through the two center-point intents of curves 1
							' and 3.
							oSCL_Obj = f_Sheet_Centerlines_Add(oSheet, oNew_Coll, Nothing, Nothing, False)
							If Not oSCL_Obj Is Nothing Then S_OBJColl_add_OBJ(oTemp_OBJ, oSCL_Obj)

						End If
					Catch
					End Try
					If oTemp_OBJ.Count > 0 Then oReturn_Auto.Add(oTemp_OBJ)
				Next
			End If

			' When slots were found but nothing was created, this is an empty list rather than
			' Nothing.
			CreateCenterGroups = oReturn_Auto

	  End Function

	  Friend Function f_Sheet_RemoveAllCenterLinesAndMarks(ByRef oTSheet As Inventor.Sheet, ByVal oOnlySick As Boolean) As Boolean
			' Center marks are removed before centerlines, and the result is always True.
			S_Sheet_Remove_CenterMarks(oTSheet, oOnlySick)
			S_Sheet_Remove_CenterLines(oTSheet, oOnlySick)
			Return True
	  End Function

	  'CenterMark
	  Friend Sub S_Sheet_Remove_CenterMarks(ByRef oTSheet As Inventor.Sheet, Optional ByVal onlySick As Boolean = False)
			Dim oOBJ As Inventor.Centermark
			For Each oOBJ In oTSheet.Centermarks
				Try
					' With onlySick set, attached marks are kept and only unattached ones are
					' deleted. Without it, every mark is deleted.
					If onlySick And oOBJ.Attached Then Continue For
					oOBJ.Delete()
				Catch
					' A failed delete is cleared so the remaining marks are still processed.
					Err.Clear()
				End Try
			Next oOBJ
	  End Sub

	  'CenterLine
	  Friend Sub S_Sheet_Remove_CenterLines(ByRef oTSheet As Inventor.Sheet, Optional ByVal onlySick As Boolean = False)
			Dim oOBJ As Inventor.Centerline
			For Each oOBJ In oTSheet.Centerlines
				Try
					' Same rule as for center marks: with onlySick, only unattached centerlines
					' are deleted.
					If onlySick And oOBJ.Attached Then Continue For
					oOBJ.Delete()
				Catch
					Err.Clear()
				End Try
			Next oOBJ
	  End Sub

#End Region


	  Friend Function f_Draw_Sheets_Active_Border(ByVal oTSheet As Inventor.Sheet) As Inventor.Border
			Dim oBoader As Inventor.Border
			Try
				' Reading the border can throw; that case returns Nothing.
				oBoader = oTSheet.Border
			Catch
				Err.Clear()
				GoTo errhand
			End Try
			Return oBoader

errhand:
			Return Nothing
	  End Function
	  Friend Function f_Drawing_get_BorderDef(ByVal oTDrawDoc As DrawingDocument, ByVal oBorderName As String) As BorderDefinition
			For Each oBorder As BorderDefinition In oTDrawDoc.BorderDefinitions
				' Default border definitions are never returned, even when their name matches. The
				' first non-default match wins.
				If oBorder.IsDefault = True Then Continue For
				If oBorder.Name = oBorderName Then
					Return oBorder
				End If
			Next
			Return Nothing
	  End Function
	  Friend Function f_Drawing_Sheets_Borders_Border_INfo(ByVal oTSheet As Inventor.Sheet, ByRef oBOffsetX As Double, ByRef oBOffsetY As Double, _
				Optional ByVal oMinOffsetX As Double = 1, _
				Optional ByVal oMinOffsetY As Double = 1) As Inventor.Border

			Dim oBoader As Inventor.Border

			Try
				oBoader = f_Draw_Sheets_Active_Border(oTSheet)
				If oBoader Is Nothing Then
					' Without a border, X and Y fall back to oMinOffsetX and oMinOffsetY and Nothing is returned.
					oBOffsetX = oMinOffsetX
					oBOffsetY = oMinOffsetY

					Return Nothing
				End If
				' The offsets come from the lower-left corner of the border's range box. If an
				' exception happens here, Nothing is returned and the offsets may keep the
				' caller's values.
				oBOffsetX = oBoader.RangeBox.MinPoint.X
				oBOffsetY = oBoader.RangeBox.MinPoint.Y

				Return oBoader
			Catch
				Err.Clear()
				GoTo errhand
			End Try

errhand:
			Return Nothing
	  End Function

	  Friend Function f_Sheet_TitleBlock(ByVal oTSheet As Inventor.Sheet) As TitleBlock
			Try
				Dim oTitleBlock As Inventor.TitleBlock
				' Nothing is returned when the title block cannot be read.
				oTitleBlock = oTSheet.TitleBlock
				Return oTitleBlock
			Catch
				Err.Clear()
				GoTo errhand
			End Try
errhand:
			Return Nothing
	  End Function

#End Region

#Region "Drawing Docs"
	  Friend Function f_Drawing_CheckForExistingDrawingDocuments(ByVal oModelDocs As Inventor.ObjectCollection, Optional ByVal oSpecifPath As String = "",
			  Optional ByVal oSubFolder As Boolean = True,
			  Optional ByVal oUseTemp As Boolean = True,
			  Optional ByVal oTempFFName As String = "") As List(Of Tuple(Of Inventor.Document, String()))
			Try
				Dim oFileType_Array() As String = {".dwg", ".idw"}
				Dim oTFiles As List(Of String) = Nothing
				' The search folder falls back from the given path to the active project workspace
				' path.
				If Not f_Directory_exists(oSpecifPath) Then
					oSpecifPath = f_Active_Project_WorkSpacePath()
				End If
				' When neither folder exists, only each model's own folder is scanned, without
				' subfolders.
				If Not f_Directory_exists(oSpecifPath) Then
					oTFiles = New List(Of String)
					For Each oModD As Inventor.Document In oModelDocs
						If Not f_File_exists(oModD.FullFileName) Then Continue For
						Dim oTPath As String = f_File_Path(oModD.FullFileName, False)
						Dim oTPathFiles As List(Of String) = f_Get_Files_from_folder(oTPath, False, oFileType_Array)
						If f_List_CheckListIsNothingOrEmpty(oTPathFiles) Then Continue For
						oTFiles.AddRange(oTPathFiles)
					Next
				Else
					oTFiles = f_Get_Files_from_folder(oSpecifPath, oSubFolder, oFileType_Array)
				End If
				If f_List_CheckListIsNothingOrEmpty(oTFiles) Then Return Nothing
				' Passing Nothing lets MatchDrawingsToModels use its default extension pair.
				Return MatchDrawingsToModels(oModelDocs, oTFiles, Nothing)
			Catch
				Err.Clear()
			End Try
			Return Nothing
	  End Function
	  Friend Function f_Drawing_CheckForExistingDrawingDocuments_Updated(ByVal oModelDocs As Inventor.ObjectCollection, Optional ByVal t_DrawSearchIPJ As Boolean = False) As List(Of Tuple(Of Inventor.Document, String()))
			Try
				If t_DrawSearchIPJ Then
					' With the flag set, the folder search runs with all its default arguments.
					Return f_Drawing_CheckForExistingDrawingDocuments(oModelDocs)
				End If


				Dim oFileType_Array() As String = {".dwg", ".idw"} 'ini Draw exstension
				Dim oTFiles As List(Of String)
				Dim oTFile As String
				Dim oReturn As List(Of Tuple(Of Inventor.Document, String()))

				Dim oTemp2 As Inventor.Document
				Dim oTModelDocFFN As String
				Dim oTDraw_FFName_AP As String
				Dim oTModelDocFFNwithoutEx As String

				oReturn = New List(Of Tuple(Of Inventor.Document, String()))
				For Each oTemp2 In oModelDocs
					oTModelDocFFN = f_Document_FullFileName(oTemp2)
					If Not f_File_exists(oTModelDocFFN) Then Continue For
					oTModelDocFFNwithoutEx = f_File_FullFileNameWithoutExtension(oTModelDocFFN) 'Pfad und Name ohne Extension
					'' !!!!! min on of the Drawing files need to exist
					oTFiles = New List(Of String)
					For Each oTFile In oFileType_Array
						' The drawing name is the model's full path with its extension replaced.
						' Example: Part1.ipt yields Part1.dwg and Part1.idw in the same folder.
						oTDraw_FFName_AP = oTModelDocFFNwithoutEx & oTFile
						If Not f_File_exists(oTDraw_FFName_AP) Then Continue For
						' A file with the first extension is kept only when
						' f_FileManager_IsInventorDWG returns True.
						If oTFile = oFileType_Array(0) Then
							If f_FileManager_IsInventorDWG(oTDraw_FFName_AP) <> True Then Continue For
						End If
						oTFiles.Add(oTDraw_FFName_AP)
					Next
					' Models with no existing drawing file are left out of the result.
					If f_List_CheckListIsNothingOrEmpty(oTFiles) Then Continue For
					Dim oNewTuple As Tuple(Of Inventor.Document, String()) = Tuple.Create(oTemp2, oTFiles.ToArray())
					f_List_Add(oReturn, oNewTuple, True)
				Next
				' An empty list is returned when no model has a drawing, while the folder search
				' returns Nothing in that case.
				f_Drawing_CheckForExistingDrawingDocuments_Updated = oReturn

				Exit Function
			Catch
				Err.Clear()
			End Try
			Return Nothing
	  End Function

	  Private Function MatchDrawingsToModels(ByVal oModelDocs As Inventor.ObjectCollection, ByVal oFiles As List(Of String), ByVal oFileType_Array() As String) As List(Of Tuple(Of Inventor.Document, String()))

			If oFileType_Array Is Nothing Then oFileType_Array = {".dwg", ".idw"}
			Dim oTemp2 As Inventor.Document

			Dim oTempFullFileName As String
			Dim oReturn_DefaultDraws As List(Of Tuple(Of Inventor.Document, String()))

			oReturn_DefaultDraws = New List(Of Tuple(Of Inventor.Document, String()))
			For Each oTemp2 In oModelDocs
				Dim oTFileNameWOEX As String
				oTempFullFileName = oTemp2.FullFileName
				If Not f_File_exists(oTempFullFileName) Then Continue For
				f_StatusBar("Default Drawing Files Search: " & oTemp2.DisplayName) 'Statusbar
				oTFileNameWOEX = f_FileNameWithoutExtension(oTempFullFileName)
				' Matching uses file names without extension and ignores folders. Example: model
				' Part1.ipt matches Part1.dwg in any scanned subfolder. Two models with the same
				' base name, such as Part1.ipt and Part1.iam, both get the same drawings.
				Dim oTSearchfiles As List(Of String) = oFiles.Where(Function(oFile) f_String_Compare_2Value(f_FileNameWithoutExtension(oFile), oTFileNameWOEX)).ToList()
				If f_List_CheckListIsNothingOrEmpty(oTSearchfiles) Then Continue For
				Dim oNewTuple As Tuple(Of Inventor.Document, String()) = Tuple.Create(oTemp2, oTSearchfiles.ToArray())
				If oNewTuple Is Nothing Then Continue For
				oReturn_DefaultDraws.Add(oNewTuple)

			Next
			' Returns Nothing rather than an empty list when no model matched.
			If oReturn_DefaultDraws.Count < 1 Then Return Nothing
			Return oReturn_DefaultDraws
	  End Function

	  Private Function FindRefDrawingPaths(ByVal oModel As Inventor.Document, ByVal oFiles As List(Of String), ByVal oFileType_Array() As String) As String()
			Dim oTempFullFileName As String

			oTempFullFileName = oModel.FullFileName
			If Not f_File_exists(oTempFullFileName) Then Return Nothing
			Dim oModelDocFFN As String
			Dim oModelDocFFEx As String
			Dim oTFile As String

			oModelDocFFN = f_FileNameWithExtension(oTempFullFileName)
			oModelDocFFEx = f_File_extension(oTempFullFileName)

			Dim oRefDrawList_IPJ As List(Of String)

			Dim oReturn_List As List(Of String)
			oReturn_List = New List(Of String)
			For Each oTFile In oFileType_Array
				Dim oTRDFFileName As String
				oTRDFFileName = String.Empty
				' The model's extension in its file name is replaced by the drawing extension.
				' Example: Part1.ipt becomes Part1.dwg.
				If Not f_String_ReplaceCharsInString(oModelDocFFN, oTRDFFileName, oModelDocFFEx, oTFile, True) Then Continue For
				oRefDrawList_IPJ = New List(Of String)
				' This is a substring test on the full path, so Part1.dwg also matches
				' OldPart1.dwg.
				oRefDrawList_IPJ = oFiles.FindAll(Function(oFile) oFile.Contains(oTRDFFileName))
				If oRefDrawList_IPJ.Count > 0 Then
					Dim oReturn_Arr(oRefDrawList_IPJ.Count - 1) As String
					oRefDrawList_IPJ.CopyTo(oReturn_Arr)
					oReturn_List.AddRange(oReturn_Arr)
				End If
			Next
			If oReturn_List.Count < 1 Then Return Nothing
			Dim oReturn_Subs(oReturn_List.Count - 1) As String
			oReturn_List.CopyTo(oReturn_Subs)
			' The name-based candidates are then narrowed to drawings that actually reference the
			' model.
			Return f_Drawing_ChooseRefDrawing(oModel, oReturn_Subs)
	  End Function
#End Region

	  Friend Function f_Drawing_ChooseRefDrawing(ByVal oModelDoc As Inventor.Document, ByVal oDrawPaths() As String) As String()
			Try
				If oDrawPaths Is Nothing Then Return Nothing
				Dim oTModelDocFP As String = f_File_Path(oModelDoc.FullFileName, False)
				' Returns Nothing when the model's folder does not exist.
				If Not f_Directory_exists(oTModelDocFP) Then Return Nothing
				' When f_Apprentice returns an object, the check runs through it; otherwise
				' drawings are opened in the running application.
				If Not f_Apprentice() Is Nothing Then Return f_Document_ChooseRef_UsingRefDocs_UsingApprentice(oModelDoc, oDrawPaths, False)
				Return f_Document_ChooseRef_UsingRefDocs(oModelDoc, oDrawPaths)
			Catch
				Err.Clear()
			End Try
			Return Nothing
	  End Function
	  Friend Function f_Document_ChooseRef_UsingRefDocs(ByVal oModelDoc As Inventor.Document, ByVal oDrawPaths() As String) As String()
			Try
				If g_inventorApplication.SilentOperation = False Then
					Active_Silent_IV(False)
				End If
				Dim oOpendIV As Boolean
				Dim oStringArray_OUT() As String = Nothing
				Dim D As Inventor.DrawingDocument
				Dim oTemp As String
				For Each oTemp In oDrawPaths

					D = Nothing
					' Whether the drawing was already open is recorded, so only drawings opened
					' here are closed afterwards.
					oOpendIV = f_Is_Document_Opened(Nothing, oTemp)
					If oOpendIV = False Then
						D = f_Doc_OpenWithOptions(oTemp, False, String.Empty, String.Empty, String.Empty, True, CType(57858, Inventor.FileVersionEnum), True, String.Empty, "Draw 01 GF.vb", True, True)
					End If

					' If opening gave nothing, for example because the drawing is already open,
					' the loaded document is fetched instead.
					If D Is Nothing Then D = f_get_Document(oTemp, False, False, False)
					If Not D Is Nothing Then

						' Draw -----------------------------------------------------------------------------------------------------------------
						If f_Drawing_is_an_Inventor_Drawing(D) Then
							Dim oTRefDoc As Inventor.Document
							For Each oTRefDoc In D.ReferencedDocuments
								' After the array is resized, the path is written to its last
								' slot, so each matching reference appends the drawing path.
								If f_is_the_Same_Doc(oTRefDoc, oModelDoc) Then
									f_Array_String_ArrayReSize(oStringArray_OUT, True, 0)
									oStringArray_OUT(oStringArray_OUT.Length - 1) = oTemp
								End If
							Next
						End If

						If oOpendIV = False Then
							f_close_Doc(D, True)
						End If
					End If

				Next
				' Stays Nothing when no drawing references the model.
				Return oStringArray_OUT
			Catch
				Err.Clear()
			End Try
			Return Nothing
	  End Function

	  Friend Function f_Drawing_Get_theMostrelevantDrawingPathOFMoreDrawings(ByVal oModelDoc As Inventor.Document, ByVal oDrawPaths() As String) As String
			' Returns an empty string when no paths are given or the model folder does not exist.
			If oDrawPaths Is Nothing Then Return String.Empty
			Dim oTDwgFP As String

			Dim oTModelDocFP As String = f_File_Path(oModelDoc.FullFileName, False)
			If Not f_Directory_exists(oTModelDocFP) Then Return String.Empty
			Dim oTemp As String
			For Each oTemp In oDrawPaths
				oTDwgFP = f_File_Path(oTemp, False)
				If Not f_Directory_exists(oTDwgFP) Then Continue For
				' The exact-folder test runs over all paths before the containment test, so a
				' path in that exact folder wins over an earlier path that only contains it.
				If f_String_Compare_2Value(oTDwgFP, oTModelDocFP, False) Then : Return oTemp : End If
			Next
			For Each oTemp In oDrawPaths
				oTDwgFP = f_File_Path(oTemp, False)
				If Not f_Directory_exists(oTDwgFP) Then Continue For
				' Second choice is a drawing whose folder path contains the model folder path,
				' such as a subfolder of it.
				If f_String_Contains(oTDwgFP, oTModelDocFP, True) Then : Return oTemp : End If

			Next
			' Falls back to the first path, even when its folder does not exist.
			Return oDrawPaths(0)
	  End Function


#Region "FolderPath and Name"
	  Friend Function f_Drawing_Extension(Optional ByVal oUseTemp As Boolean = True, Optional ByVal oTempFFName As String = "") As String
			Dim oTemp As String
			' The extension comes from the drawing template file unless an explicit file name is
			' used.
			If oUseTemp = True Then
				oTemp = F_FullFileName_of_Draw_Temp()
			Else
				oTemp = oTempFFName
			End If
			Return f_File_Extension_OFFile_Existscheck(oTemp)
	  End Function
	  Friend Function f_Drawing_Extensions(Optional ByVal oUseTemp As Boolean = True, Optional ByVal oTempFFName As String = "") As String()
			Dim oSingleEx = f_Drawing_Extension(oUseTemp, oTempFFName)
			Dim oReturn() As String = Nothing
			' One extension comes from the template; if none is found, both drawing extensions are
			' returned.
			If f_String_IsNotEmptyAndNotNothing(oSingleEx) Then
				ReDim oReturn(0)
				oReturn(0) = oSingleEx
				Return oReturn
			Else
				oReturn = {".dwg", ".idw"}
				Return oReturn
			End If
	  End Function
	  Friend Function F_FullFileName_of_Draw_Temp() As String
			Try
				' The result is used only if the file exists; otherwise an empty string is
				' returned.
				Dim oTemp As String = f_FileManager_GetTempFile_Simplified(m_Document_TypeNames(4))
				If f_File_exists(oTemp) Then : Return oTemp : End If
			Catch
				Err.Clear()
			End Try
			Return String.Empty
	  End Function
#End Region

#Region "Template File"
	  Friend Function f_Drawing_TemplateIsOpened(Optional ByVal oTemplateFile As String = "", Optional ByVal oCloseIfOpned As Boolean = True, Optional ByVal oCloseWithoutsave As Boolean = True) As Boolean

			' An empty argument means the drawing template file is used.
			If Not f_String_IsNotEmptyAndNotNothing(oTemplateFile) Then oTemplateFile = F_FullFileName_of_Draw_Temp()
			' Returns False only when the template file does not exist. Otherwise the result is
			' True or the close result.
			If Not f_File_exists(oTemplateFile) Then Return False
			If Not f_Is_Document_Opened(Nothing, oTemplateFile) Then Return True
			If oCloseIfOpned Then Return f_Drawing_CloseTemplateIfOpend(oTemplateFile, oCloseWithoutsave)

			Return True
	  End Function
	  Friend Function f_Drawing_CloseTemplateIfOpend(ByVal oTemplateFile As String, Optional ByVal oCloseWithoutsave As Boolean = True) As Boolean

			Dim oTopen As Boolean = f_Is_Document_Opened(Nothing, oTemplateFile)
			Dim oDoc As Inventor.DrawingDocument = Nothing
			If Not oTopen Then oDoc = f_Doc_From_ItemBYName(oTemplateFile)
			If Not oDoc Is Nothing Then S_Temp_File_Check_to_close_if_loaded_in_BG(oDoc, oCloseWithoutsave)

			' Always returns True, whether or not a document was closed.
			Return True
	  End Function

#End Region

	  Friend Function f_Drawing_is_an_Inventor_Drawing(Optional ByVal oTDrawDoc As Inventor.DrawingDocument = Nothing, Optional ByVal oFullFileName As String = "") As Boolean
			Dim oTdocOpend As Boolean = False
			' A passed document supplies the file name and counts as open, so it is never closed
			' here.
			If Not oTDrawDoc Is Nothing Then
				oTdocOpend = True
				oFullFileName = oTDrawDoc.FullFileName
			End If
			If Not f_File_exists(oFullFileName) Then Return False
			Dim oTFileEX As String = f_File_extension(oFullFileName)
			' Files with the .idw extension return True without being opened.
			If f_String_Compare_2Value(".idw", oTFileEX, False) Then Return True
			Dim oIsInventorFile As Object = f_FileManager_IsInventorDWG(oFullFileName)
			' A non-Nothing answer from the file manager decides the result without opening the
			' file.
			If Not oIsInventorFile Is Nothing Then Return CBool(oIsInventorFile)
			Dim doct As Boolean = f_Is_Document_Opened(Nothing, oFullFileName)
			If doct Then
				oTDrawDoc = f_get_Document(oFullFileName, False, False, False)
			End If
			' If the drawing is not loaded, it is opened so its type can be checked.
			If oTDrawDoc Is Nothing Then oTDrawDoc = f_Doc_OpenWithOptions(oFullFileName, False, String.Empty, String.Empty, String.Empty, True, CType(57858, Inventor.FileVersionEnum), True, String.Empty, "Draw 01 GF.vb", True, True)
			If oTDrawDoc Is Nothing Then Return False
			Dim oReturbn As Boolean
			oReturbn = f_Drawing_is_an_Inventor_DWG(oTDrawDoc)

			' The document is closed only when it was neither already open nor passed in by the
			' caller.
			If doct = False And oTdocOpend = False Then f_close_Doc(oTDrawDoc, True)

			Return oReturbn
	  End Function

End Class
