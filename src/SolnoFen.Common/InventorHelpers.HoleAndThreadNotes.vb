' Adds hole and thread notes to a drawing sheet, and removes drawing sketches that no section view
' uses as its section line. For each part referenced by the chosen views, rounded faces are
' gathered and grouped by hole or thread feature, or by shared axis for faces outside those
' features. Groups whose faces already carry a note on the sheet are dropped. Drawing curves for
' each group are then collected from every view, one curve per group is chosen, and notes are
' added from those curves. EvaluateNoteCells measures one trial note and reuses its offsets for
' every angle, caching the measurement per curve key in _curveCache.
Imports Inventor

Partial Friend Class InventorHelpers

#Region "HOLE THREAD SIMPLE"


#End Region

#Region "DRAWING SKETCHES"

    ''' <summary>
    ''' Returns Nothing instead of raising when the sheet's Sketches cannot be read.
    ''' </summary>
    Private Function f_Sheet_Sketches(oSheet As Sheet) As DrawingSketches
        Try
            Return oSheet.Sketches
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Private Function f_Sheet_View_Sketches(oView As DrawingView) As DrawingSketches
        Try
            Return oView.Sketches
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Sketches with the given name that serve as a section view's section line are kept; every
    ''' other match is deleted, then the layer is deleted if nothing uses it. With no name, the
    ''' default is the plug-in display name plus a looked-up suffix.
    ''' </summary>
    Friend Function f_Sheet_View_DrawingSketchForSectionalView_Delete_Unused(ByRef oTSheet As Sheet, Optional oDrawingSketchName As String = "") As Boolean
        If Not f_String_IsNotEmptyAndNotNothing(oDrawingSketchName) Then
            oDrawingSketchName = f_Plug_in_Active_Display_Name() & StringLookup.GetString(-703955126)
        End If

        Dim oDrawDoc As DrawingDocument = CType(oTSheet.Parent, DrawingDocument)
        Dim oLayer As Layer = CType(f_DrawingSketch_Layer_Style(oDrawDoc.StylesManager, oDrawingSketchName), Layer)
        ' Without the named layer nothing is touched and False comes back.
        If oLayer Is Nothing Then Return False

        Dim oSketches As ObjectCollection = f_Sheet_View_DrawingSketches(oTSheet, oDrawingSketchName, False)
        If oSketches Is Nothing Then Return False

        Dim oSectionViews As ObjectCollection = f_Sheet_View_AllViewsThathasSameViewType(oTSheet, ObjectTypeEnum.kSectionDrawingViewObject)
        ' With no section views on the sheet, every matching sketch is unused.
        If oSectionViews Is Nothing Then
            DeleteDrawingSketches(oSketches)
            Return DeleteLayerIfUnused(oLayer)
        End If

        ' Section line sketches are taken out of the candidate list so that they survive the
        ' deletion below.
        For Each oView As SectionDrawingView In oSectionViews
            Dim oSectionSketch As DrawingSketch = oView.SectionLineSketch
            RemoveObjectFromCollection(oSketches, oSectionSketch)
        Next

        S_OBJColl_UpdateIfEmpty(oSketches)
        ' If S_OBJColl_UpdateIfEmpty leaves the collection Nothing, no sketch is deleted. True is
        ' returned even when the layer could not be deleted.
        If oSketches Is Nothing Then
            DeleteLayerIfUnused(oLayer)
            Return True
        End If

        DeleteDrawingSketches(oSketches)
        Return DeleteLayerIfUnused(oLayer)
    End Function

    ''' <summary>
    ''' Returns False when the layer is still in use or the delete raises; on success it clears the
    ''' caller's reference.
    ''' </summary>
    Private Function DeleteLayerIfUnused(ByRef oLayer As Layer) As Boolean
        Try
            If oLayer.InUse Then Return False
            oLayer.Delete()
            oLayer = Nothing
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' A failure on any sketch stops the loop and returns False, so sketches after it in the
    ''' collection stay in place.
    ''' </summary>
    Private Function DeleteDrawingSketches(ByRef oSketches As ObjectCollection) As Boolean
        Try
            For Each oSketch As DrawingSketch In oSketches
                f_Sheet_DrawingSketch_Delete(oSketch)
            Next
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Deletes one sketch, calls S_App_UserInterfaceManager_DoEvents, then clears the caller's
    ''' reference. Returns False if the delete raises.
    ''' </summary>
    Friend Function f_Sheet_DrawingSketch_Delete(ByRef oDRawSketch As DrawingSketch) As Boolean
        Try
            oDRawSketch.Delete()
            S_App_UserInterfaceManager_DoEvents()
            oDRawSketch = Nothing
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

#End Region

#Region "HOLES AND THREAD NOTES"

    ''' <summary>
    ''' The sheet is taken from the first view in the 1-based collection, so all views are expected
    ''' to sit on one sheet. Documents that are not parts are filtered out, and each part is handled
    ''' once with all of its views.
    ''' </summary>
    Friend Function f_HolesAndThreadNotes_AddHolesAndThreadNotes_OnlyParts(oDViewOBJColl As ObjectCollection, Optional oSilent As Boolean = False) As ObjectCollection
        If f_OBJColl_IsNothingOrEmpty(oDViewOBJColl) Then Return Nothing

        Dim oSheet As Sheet = f_Sheet_View_Parent(CType(oDViewOBJColl(1), DrawingView))
        Dim oDocsViews As Dictionary(Of Document, List(Of DrawingView)) = f_Sheet_Views_Referencing_DocsAndtTheirViews(oDViewOBJColl)
        ' No referenced documents: a balloon tip with the sheet name appended is shown.
        If f_List_CheckListIsNothingOrEmpty(oDocsViews) Then
            f_BalloonTips_Simplified(StringLookup.GetString(-703955085) & oSheet.Name)
            Return Nothing
        End If

        Dim oIsPart As Func(Of KeyValuePair(Of Document, List(Of DrawingView)), Boolean) = Function(oPair) f_Is_Doc_a_Part(oPair.Key)
        Dim oPartDocsViews As Dictionary(Of Document, List(Of DrawingView)) = f_List_Dictionary_Where(Of Document, List(Of DrawingView))(oDocsViews, oIsPart)
        ' Referenced documents exist but none is a part.
        If f_List_CheckListIsNothingOrEmpty(oPartDocsViews) Then
            f_BalloonTips_Simplified(StringLookup.GetString(-703955185))
            Return Nothing
        End If

        Dim oViews As List(Of DrawingView)
        For Each oPair As KeyValuePair(Of Document, List(Of DrawingView)) In oPartDocsViews
            oViews = oPair.Value
            f_AddHolesAndThreadNotes(oPair.Key, oViews, oSheet)
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Steps run in order: collect the rounded faces, split them into feature groups and leftover
    ''' hole faces, drop groups already noted on oREfSheet, gather curves per group from every view,
    ''' and pick one curve per group for the note.
    ''' </summary>
    Friend Function f_AddHolesAndThreadNotes(ByRef oTDoc As Document, oDViews As List(Of DrawingView), oREfSheet As Sheet) As Object
        Dim oRoundedTypes As SurfaceTypeEnum() = f_SurfaceTypeEnum_RoundedFaces()
        Dim oAllFaces As List(Of Object) = f_Faces_GetAllOrFilteredFaces(CType(oTDoc, PartDocument), oRoundedTypes)
        If f_List_CheckListIsNothingOrEmpty(oAllFaces) Then Return Nothing

        Dim oHoleFaces As List(Of Object) = f_Faces_GetCircleAndThreadFaces(oAllFaces)
        If f_List_CheckListIsNothingOrEmpty(oHoleFaces) Then Return Nothing

        Dim oFeatureFaces As Dictionary(Of Object, List(Of Object)) = f_Features_HoleAndThreadFeaturesAndTheirFaces(oTDoc)
        ' f_Faces_CheckParentFeatureAndAddToList receives both the leftover faces and the feature
        ' groups before any faces are stripped out.
        If Not f_List_CheckListIsNothingOrEmpty(oFeatureFaces) AndAlso Not f_List_CheckListIsNothingOrEmpty(oHoleFaces) Then
            f_Faces_CheckParentFeatureAndAddToList(oHoleFaces, oFeatureFaces)
        End If
        ' Once feature groups exist, faces owned by a hole or thread feature are removed, so the
        ' axis grouping below sees only faces outside those features.
        If Not f_List_CheckListIsNothingOrEmpty(oFeatureFaces) Then
            RemoveHoleAndThreadFaces(oHoleFaces)
        End If

        Dim oUsedFaces As ObjectCollection = f_Sheet_DrawingNotes_HoleThreadNotes_UsedFaces(oREfSheet)
        If Not f_OBJColl_IsNothingOrEmpty(oUsedFaces) Then
            RemoveEntriesWithUsedFaces(oFeatureFaces, oUsedFaces)
        End If

        ' Moves any flat pattern view to the end of the list, so its curves are appended after
        ' those of the other views.
        FilterRoundedFaces(oDViews)
        f_OBJColl_Create_New_OBJColl()

        Dim oCurvesByKey As New Dictionary(Of Object, List(Of Object))
        Dim oFacesByKey As New Dictionary(Of Object, List(Of Object))

        ' Feature groups go in first, so they take precedence over axis groups that have the same
        ' face signature.
        If Not f_List_CheckListIsNothingOrEmpty(oFeatureFaces) Then
            For Each oPair As KeyValuePair(Of Object, List(Of Object)) In oFeatureFaces
                oFacesByKey(oPair.Key) = oPair.Value
            Next
        End If

        If Not f_List_CheckListIsNothingOrEmpty(oHoleFaces) Then
            Dim oAxisGroups As Dictionary(Of Object, List(Of Object)) = f_Faces_Rounded_GroupedBySameAxis(oHoleFaces)
            If Not f_OBJColl_IsNothingOrEmpty(oUsedFaces) Then
                RemoveEntriesWithUsedFaces(oAxisGroups, oUsedFaces)
            End If
            If Not f_List_CheckListIsNothingOrEmpty(oAxisGroups) Then
                Dim oKnownKeys As New HashSet(Of String)
                If Not f_List_CheckListIsNothingOrEmpty(oFeatureFaces) Then
                    For Each oPair As KeyValuePair(Of Object, List(Of Object)) In oFeatureFaces
                        oKnownKeys.Add(BuildFaceGroupKey(oPair.Value))
                    Next
                End If
                ' An axis group is added only when its signature is new. For example, if a feature
                ' group already gives "k1|k2", an axis group whose faces give the same sorted keys
                ' is skipped. Groups whose key is String.Empty are always added.
                For Each oPair As KeyValuePair(Of Object, List(Of Object)) In oAxisGroups
                    Dim oGroupKey As String = BuildFaceGroupKey(oPair.Value)
                    If oGroupKey = String.Empty OrElse Not oKnownKeys.Contains(oGroupKey) Then
                        oKnownKeys.Add(oGroupKey)
                        oFacesByKey(oPair.Key) = oPair.Value
                    End If
                Next
            End If
        End If

        If f_List_CheckListIsNothingOrEmpty(oFacesByKey) Then Return Nothing

        ' Curves for one key are accumulated across all views. A failure on one view and key pair
        ' is logged and skips only that pair.
        For Each oView As DrawingView In oDViews
            For Each oPair As KeyValuePair(Of Object, List(Of Object)) In oFacesByKey
                Try
                    Dim oFeatureKey As Object = oPair.Key
                    Dim oFaces As List(Of Object) = oPair.Value
                    Dim oFacesCurves As ObjectCollection = f_Sheet_VIEW_DrawCurves_OfObjects(oView, oFaces)
                    Dim oFeatureCurves As DrawingCurvesEnumerator = Nothing
                    ' Feature keys add the curves of the feature itself; axis-group keys
                    ' contribute face curves only.
                    If TypeOf oFeatureKey Is PartFeature Then
                        oFeatureCurves = f_Sheet_VIEW_DrawCurves_OfObject(oView, oFeatureKey)
                    End If

                    Dim oCurves As ObjectCollection = f_OBJColl_Create_New_OBJColl()
                    If Not f_OBJColl_IsNothingOrEmpty(oFacesCurves) Then
                        S_OBJColl_Move_Items_to_source(oCurves, oFacesCurves)
                    End If
                    If Not f_OBJColl_IsNothingOrEmpty(oFeatureCurves) Then
                        S_OBJColl_Move_Items_to_source(oCurves, oFeatureCurves)
                    End If

                    If Not f_OBJColl_IsNothingOrEmpty(oCurves) Then
                        Dim oCurveList As List(Of Object) = f_OBJColl_ConvertToList(Of Object)(oCurves)
                        Dim oExisting As List(Of Object) = f_List_Dictionary_TryGetValue(Of Object, List(Of Object))(oCurvesByKey, oFeatureKey)
                        If Not f_List_CheckListIsNothing(oExisting) Then
                            f_List_AddRange(Of Object)(oExisting, oCurveList)
                        Else
                            f_List_Dictionary_Add(Of Object, List(Of Object))(oCurvesByKey, oFeatureKey, oCurveList)
                        End If
                    End If
                Catch ex As Exception
                    WriteLog(ex.ToString())
                End Try
            Next
        Next

        If f_List_CheckListIsNothingOrEmpty(oCurvesByKey) Then Return Nothing

        Dim oNoteCurves As New List(Of Object)
        ' Keys whose curve list ends up empty are skipped, and so are keys for which
        ' SelectNoteCurve returns Nothing.
        For Each oPair As KeyValuePair(Of Object, List(Of Object)) In oCurvesByKey
            Dim oCurveList As List(Of Object) = oPair.Value
            If Not f_List_CheckListIsNothingOrEmpty(oCurveList) Then
                Dim oCurve As Object = SelectNoteCurve(oCurveList)
                If oCurve IsNot Nothing Then
                    oNoteCurves.Add(oCurve)
                End If
            End If
        Next

        Return f_HoleAndThreadNotes_AddFromDCs(oREfSheet, oNoteCurves)
    End Function

    ''' <summary>
    ''' Walks backwards so that RemoveAt never shifts an index that has not been visited yet. A face
    ''' whose source feature cannot be read is kept.
    ''' </summary>
    Private Function RemoveHoleAndThreadFaces(ByRef oFaces As List(Of Object)) As Boolean
        Try
            For oIndex As Integer = oFaces.Count - 1 To 0 Step -1
                Try
                    Dim oFeature As Object = f_Face_SourceFeature_Only(oFaces(oIndex))
                    If oFeature Is Nothing Then Continue For
                    If TypeOf oFeature Is HoleFeature OrElse TypeOf oFeature Is ThreadFeature Then
                        oFaces.RemoveAt(oIndex)
                    End If
                Catch
                End Try
            Next
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Builds a signature for a face from an integer property, a nested numeric value (oRadius)
    ''' rounded to four places, and a marker added when thread infos exist. For example, 2.50004 and
    ''' 2.49996 both round to 2.5. If the nested read fails, 0 is used. Any other failure gives
    ''' String.Empty.
    ''' </summary>
    Private Function BuildFaceKey(oFace As Object) As String
        Try
            Dim oType As Integer = CInt(CallByName(oFace, StringLookup.GetString(-703979459), CallType.Get))
            Dim oRadius As Double = 0
            Try
                oRadius = Math.Round(CDbl(CallByName(CallByName(oFace, StringLookup.GetString(-703976069), CallType.Get), StringLookup.GetString(-703955162), CallType.Get)), 4)
            Catch
            End Try
            Dim oThreadMark As String = String.Empty
            If Not f_OBJColl_IsNothingOrEmpty(f_Faces_ThreadInfos(oFace)) Then
                oThreadMark = StringLookup.GetString(-703954981)
            End If
            Return oType.ToString() & StringLookup.GetString(-703981764) & oRadius.ToString() & oThreadMark
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Keys are sorted, so the same faces in any order give the same group key. Empty face keys are
    ''' dropped; if every key is empty, joining the empty list yields String.Empty.
    ''' </summary>
    Private Function BuildFaceGroupKey(oFaces As List(Of Object)) As String
        Try
            If f_List_CheckListIsNothingOrEmpty(oFaces) Then Return String.Empty
            Dim oKeys As New List(Of String)
            For Each oFace As Object In oFaces
                Dim oKey As String
                oKey = BuildFaceKey(oFace)
                If oKey <> String.Empty Then
                    oKeys.Add(oKey)
                End If
            Next
            oKeys.Sort()
            Return String.Join(StringLookup.GetString(-703974800), oKeys)
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Drops every group in which any face matches a face in oUsedFaces. Returns False when nothing
    ''' was removed or on failure.
    ''' </summary>
    Private Function RemoveEntriesWithUsedFaces(ByRef oFaceGroups As Dictionary(Of Object, List(Of Object)), oUsedFaces As Object) As Boolean
        Dim oMatch As FaceMatchContext = Nothing
        Try
            Dim oToRemove As New Dictionary(Of Object, List(Of Object))
            For Each oPair As KeyValuePair(Of Object, List(Of Object)) In oFaceGroups
                Try
                    Dim oKey As Object = oPair.Key
                    Dim oFaces As List(Of Object) = oPair.Value
                    For Each oUsedFace As Object In CType(oUsedFaces, IEnumerable)
                        oMatch = New FaceMatchContext(oMatch)
                        oMatch.Host = Me
                        oMatch.Reference = oUsedFace
                        ' Each used face gets its own FaceMatchContext, built from the previous
                        ' one, that holds the reference used by IsSameFace.
                        Dim oMatching As List(Of Object) = f_List_Where(Of Object)(oFaces, New Func(Of Object, Boolean)(AddressOf oMatch.IsSameFace))
                        If Not f_List_CheckListIsNothingOrEmpty(oMatching) Then
                            ' If a second used face matches the same group, Add raises on the
                            ' duplicate key. The per-group Catch then ends that group's scan, but
                            ' the group is already marked for removal.
                            oToRemove.Add(oKey, oFaces)
                        End If
                    Next
                Catch
                End Try
            Next

            If f_List_CheckListIsNothingOrEmpty(oToRemove) Then Return False

            ' Removal happens in a second pass because a Dictionary cannot be changed while it is
            ' being enumerated.
            For Each oPair As KeyValuePair(Of Object, List(Of Object)) In oToRemove
                Try
                    oFaceGroups.Remove(oPair.Key)
                Catch
                    Err.Clear()
                End Try
            Next
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Despite the name, this only reorders the views: the first flat pattern view found is moved
    ''' to the end. Returns False for an empty list or on error.
    ''' </summary>
    Private Function FilterRoundedFaces(ByRef oViews As List(Of DrawingView)) As Boolean
        Try
            If f_List_CheckListIsNothingOrEmpty(oViews) Then Return False
            Dim oIndex As Integer = f_List_FindIndex(Of DrawingView)(oViews, Function(v) v.IsFlatPatternView)
            If oIndex >= 0 Then
                Dim oFlatView As DrawingView = oViews(oIndex)
                oViews.RemoveAt(oIndex)
                oViews.Add(oFlatView)
            End If
            Return True
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Keeps curves that f_DrawCurves_DCurve_Visible accepts. If more than one remains, hidden-line
    ''' curves are dropped, unless that would leave none, in which case all visible curves are
    ''' returned. Returns Nothing if nothing is visible or an error occurs.
    ''' </summary>
    Private Function FilterVisibleCurves(oCurves As List(Of Object)) As List(Of Object)
        Try
            Dim oVisible As List(Of Object) = oCurves.Where(Function(f)
                                                                Dim oCurve As DrawingCurve = TryCast(f, DrawingCurve)
                                                                Return f_DrawCurves_DCurve_Visible(oCurve, True)
                                                            End Function).ToList()
            If f_List_CheckListIsNothingOrEmpty(oVisible) Then Return Nothing
            If oVisible.Count = 1 Then Return oVisible

            Dim oShown As List(Of Object) = oVisible.Where(Function(h) Not f_DrawCurves_IsHiddenLine(TryCast(h, DrawingCurve))).ToList()
            If Not f_List_CheckListIsNothingOrEmpty(oShown) Then Return oShown

            Return oVisible
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Appends one line to a log file under the user's ApplicationData folder and creates the
    ''' folders first. Any I/O error is swallowed.
    ''' </summary>
    Private Sub WriteLog(oText As String)
        Try
            Dim oFolder As String = System.IO.Path.Combine(New String() {System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), StringLookup.GetString(-703973698), StringLookup.GetString(-703973713), StringLookup.GetString(-703973546), StringLookup.GetString(-703954989)})
            System.IO.Directory.CreateDirectory(oFolder)
            System.IO.File.AppendAllText(System.IO.Path.Combine(oFolder, StringLookup.GetString(-703955001)), oText & System.Environment.NewLine)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing if the transient geometry or point creation fails.
    ''' </summary>
    Private Function f_Box2d_CreateBox2d(oMinX As Double, oMinY As Double, oMaxX As Double, oMaxY As Double) As Box2d
        Try
            Dim oBox As Box2d = f_Application_TransientGeometry().CreateBox2d()
            oBox.MinPoint = f_Points_CreatePoint2D(oMinX, oMinY)
            oBox.MaxPoint = f_Points_CreatePoint2D(oMaxX, oMaxY)
            Return oBox
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps a diagonal angle in degrees to a unit sign pair: 45 gives (1,1), 135 gives (-1,1), -135
    ''' gives (-1,-1), -45 gives (1,-1). Any other value, such as 90, falls back to (1,1).
    ''' </summary>
    Private Sub GetAngleDirection(oAngle As Double, ByRef oDirX As Double, ByRef oDirY As Double)
        Select Case oAngle
            Case 45
                oDirX = 1
                oDirY = 1
            Case 135
                oDirX = -1
                oDirY = 1
            Case -135
                oDirX = -1
                oDirY = -1
            Case -45
                oDirX = 1
                oDirY = -1
            Case Else
                oDirX = 1
                oDirY = 1
        End Select
    End Sub

    ''' <summary>
    ''' Returns one entry per distinct angle; a repeated angle overwrites its earlier entry. Only
    ''' one real note is created, at the first angle, and its measured text box and leader end are
    ''' reused for every angle.
    ''' </summary>
    Private Function EvaluateNoteCells(oSheet As Sheet, oIntent As Object, oAngles As Double(), oOffset As Double) As Dictionary(Of Double, HoleNoteEntry)
        If oAngles Is Nothing OrElse oAngles.Length = 0 Then Return Nothing

        Dim oOrigin As Point2d = FindIntentPoint(oSheet, oIntent)
        If oOrigin Is Nothing Then Return Nothing

        Dim oX As Double = oOrigin.X
        Dim oY As Double = oOrigin.Y
        Dim oEntries As New Dictionary(Of Double, HoleNoteEntry)

        For Each oAngle As Double In oAngles
            Dim oEntry As New HoleNoteEntry()
            oEntry.StartX = oAngle
            oEntry.EndY = oOffset
            ' The sign pair for the angle is written into StartY and EndX.
            GetAngleDirection(oAngle, oEntry.StartY, oEntry.EndX)
            oEntries(oAngle) = oEntry
        Next

        Dim oKey As String = BuildCurveKey(oIntent)
        Dim oCached As CurveCacheEntry = Nothing
        If oKey IsNot Nothing AndAlso _curveCache IsNot Nothing Then
            _curveCache.TryGetValue(oKey, oCached)
        End If

        ' On a cache hit no note is created, so no entry receives a HoleNote.
        If oCached IsNot Nothing Then
            For Each oAngle As Double In oAngles
                SetCellBounds(oEntries(oAngle), oX, oY, oCached.MinX, oCached.MinY, oCached.MaxX, oCached.MaxY, oCached.CenterX, oCached.CenterY, oCached.IsFlipped, oCached.OffsetX, oCached.OffsetY, oOffset)
            Next
            Return oEntries
        End If

        Dim oFirstAngle As Double = oAngles(0)
        Dim oNote As HoleThreadNote = Nothing
        Try
            oNote = CreateHoleNote(oSheet, oIntent, oFirstAngle, oOffset)
        Catch
        End Try
        If oNote Is Nothing Then Return Nothing

        ' A trial note without a readable text box is deleted, so no stray note is left on the
        ' sheet.
        Dim oTextBox As Box2d = GetNoteTextBox(oNote)
        If oTextBox Is Nothing Then
            Try
                oNote.Delete()
            Catch
            End Try
            Return Nothing
        End If

        Dim oLeaderPoints As Tuple(Of Point2d, Point2d) = GetLeaderEndpoints(oNote)
        ' Bounds are stored relative to the intent point. For example, with an origin of (10,5)
        ' and a text box minimum of (12,6), oMinX is 2 and oMinY is 1.
        Dim oMinX As Double = oTextBox.MinPoint.X - oX
        Dim oMinY As Double = oTextBox.MinPoint.Y - oY
        Dim oMaxX As Double = oTextBox.MaxPoint.X - oX
        Dim oMaxY As Double = oTextBox.MaxPoint.Y - oY
        Dim oEndX As Double = 0
        Dim oEndY As Double = 0
        Dim oHasLeader As Boolean = False
        If oLeaderPoints IsNot Nothing AndAlso oLeaderPoints.Item2 IsNot Nothing Then
            oEndX = oLeaderPoints.Item2.X - oX
            oEndY = oLeaderPoints.Item2.Y - oY
            oHasLeader = True
        End If

        Dim oDirX As Double
        Dim oDirY As Double
        GetAngleDirection(oFirstAngle, oDirX, oDirY)

        If oKey IsNot Nothing Then
            If _curveCache Is Nothing Then
                _curveCache = New Dictionary(Of String, CurveCacheEntry)
            End If
            Dim oNewEntry As New CurveCacheEntry()
            oNewEntry.MinX = oMinX
            oNewEntry.MinY = oMinY
            oNewEntry.MaxX = oMaxX
            oNewEntry.MaxY = oMaxY
            oNewEntry.CenterX = oEndX
            oNewEntry.CenterY = oEndY
            ' IsFlipped records whether a leader end was found; CenterX and CenterY hold that end
            ' relative to the origin, or 0 when there is none.
            oNewEntry.IsFlipped = oHasLeader
            oNewEntry.OffsetX = oDirX
            oNewEntry.OffsetY = oDirY
            _curveCache(oKey) = oNewEntry
        End If

        For Each oAngle As Double In oAngles
            SetCellBounds(oEntries(oAngle), oX, oY, oMinX, oMinY, oMaxX, oMaxY, oEndX, oEndY, oHasLeader, oDirX, oDirY, oOffset)
        Next

        ' The trial note is kept on the first angle's entry only.
        oEntries(oFirstAngle).HoleNote = oNote
        Return oEntries
    End Function

#End Region

End Class
