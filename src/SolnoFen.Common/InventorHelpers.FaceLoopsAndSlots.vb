' Finds loops of tangentially connected faces on a part and groups cylindrical and spherical faces
' into hole or slot candidates, with related face tests alongside. Faces arrive as Object and are
' read by late binding, and most methods wrap their work in Try so that a failure becomes a
' default result (Nothing, False, 0 or -1). f_Faces_SLots_GetAllSLots filters the candidates and
' passes each to f_Faces_SLots_CheckAndOrganiseAllFaces. That function sets a ByRef type code and
' picks a start face for f_Faces_TangentLoopFaces_OrganiseAllLoopFaces to walk. A list of used
' faces stops the same loop from being reported more than once.
Imports System.Runtime.InteropServices
Imports Inventor

Partial Friend Class InventorHelpers
  ''' <summary>
  ''' Walks a chain from the start face: each pass returns the collection once it holds the start
  ''' face and every face tangent to it, or else steps from the latest added face to one of its
  ''' unvisited tangent neighbours. The For runs Count + 1 passes, one more than the number of
  ''' neighbours, so a final check can follow the last addition. For a start face with three tangent
  ''' faces, passes one to three each add a face and pass four returns. A dead end or running out of
  ''' passes gives Nothing.
  ''' </summary>
  Friend Function f_Faces_TangentLoopFaces_OrganiseAllLoopFaces(oStartFace As Object) As Inventor.ObjectCollection

    'this finds all tangent faces around the start face
    '- typically, all flat planes

    Dim oReturn As Inventor.ObjectCollection = f_OBJColl_Create_New_OBJColl

    S_OBJColl_add_OBJ(oReturn, oStartFace)

    Dim i As Integer

    Dim oCurrentFace As Inventor.Face
    Dim oCurrentFaceObj As Object

    oCurrentFaceObj = oStartFace

    'start with the initial starting face

    For i = 0 To oStartFace.TangentiallyConnectedFaces.Count

      'check if all the faces are already in the loop first

      If ContainsAllFaces(oReturn, oStartFace) Then

        Return oReturn

        'quick exit

      End If

      ' The next face is taken from the current face's neighbours, not the start face's, so the
      ' chain can follow a ring; completion is still judged only against the start face's
      ' neighbours.
      oCurrentFace = FindUnvisitedTangentFace(oCurrentFaceObj, oReturn)

      ' A dead end before the loop is complete fails the whole walk instead of returning a partial
      ' loop.
      If oCurrentFace Is Nothing Then Return Nothing

      S_OBJColl_add_OBJ(oReturn, oCurrentFace)

      oCurrentFaceObj = oCurrentFace

    Next

    Return Nothing
  End Function
  ''' <summary>
  ''' True only when the collection holds the face itself and each of its tangent faces; a face with
  ''' no tangent faces passes once it is in the collection.
  ''' </summary>
  Private Function ContainsAllFaces(oColl As ObjectCollection, oTFace As Object) As Boolean

    If Not f_OBJColl_CheckItemExists(oColl, oTFace) Then Return False

    For Each oFace As Inventor.Face In oTFace.TangentiallyConnectedFaces

      If Not f_OBJColl_CheckItemExists(oColl, oFace) Then Return False

    Next

    Return True

  End Function
  ''' <summary>
  ''' Returns the first neighbour, in the face's own order, for which FindCommonItem gives a result
  ''' and which is not yet visited; Nothing if none qualifies.
  ''' </summary>
  Private Function FindUnvisitedTangentFace(oTFace As Inventor.Face, oVisited As Inventor.ObjectCollection) As Object

    For Each oFace As Inventor.Face In oTFace.TangentiallyConnectedFaces

      If FindCommonItem(oTFace, oFace) IsNot Nothing Then

        If Not f_OBJColl_CheckItemExists(oVisited, oFace) Then Return oFace

      End If

    Next

    Return Nothing
  End Function
  ''' <summary>
  ''' Compares the pointgeometry of both faces with f_Points_2PointsAreTheSame, passing 6 as its
  ''' third argument; an unreadable value or one not convertible to a Point gives False.
  ''' </summary>
  Private Function FaceStartPointsMatch(oFace1 As Inventor.Face, oFace2 As Inventor.Face) As Boolean

    Try

      Dim oGeom1 As Object = GetFaceGeometry(oFace1)
      Dim oGeom2 As Object = GetFaceGeometry(oFace2)

      Dim oPoint1 As Inventor.Point
      Dim oPoint2 As Inventor.Point

      oPoint1 = oGeom1
      oPoint2 = oGeom2

      Return f_Points_2PointsAreTheSame(oPoint1, oPoint2, 6)

    Catch
    End Try

    Return False

  End Function
  Private Function GetFaceGeometry(oTFace As Object) As Object

    Try

      Return oTFace.pointgeometry

    Catch
    End Try

    Return Nothing

  End Function
  ''' <summary>
  ''' Two references are the same face when they are the same object or their Primitive values
  ''' compare equal; if Primitive cannot be read or compared, the answer is False.
  ''' </summary>
  Friend Function f_Faces_AreTheSame(oTFace1 As Object, oTFace2 As Object) As Boolean

    Try

      If oTFace1 Is oTFace2 Then Return True

      If oTFace1.Primitive = oTFace2.Primitive Then Return True

    Catch
    End Try

    Return False

  End Function
  Friend Function f_Faces_AnySameInList(oFaces As List(Of Object), oExisting As List(Of Object)) As Boolean

    'see if any of existing is in faces

    Try

      ' Returning Nothing from a Boolean function yields False, so a missing or empty list means
      ' no match.
      If f_List_CheckListIsNothingOrEmpty(oFaces) _
        OrElse f_List_CheckListIsNothingOrEmpty(oExisting) Then Return Nothing

      For Each oTFace As Object In oFaces

        For Each oT As Object In oExisting

          If f_Faces_AreTheSame(oTFace, oT) Then Return True

        Next

      Next

    Catch
    End Try

    Return False

  End Function
  ''' <summary>
  ''' Walks the face's vertices to their edges, keeps only edges that list this face, and returns
  ''' the first edge geometry type allowed for the face's surface type; -1 cast to the enum means no
  ''' match or an unreadable face.
  ''' </summary>
  Friend Function f_Face_CurveTypeEnum(oTFace As Object) As Inventor.CurveTypeEnum

    Try

      Dim oVerts As Inventor.Vertices = oTFace.vertices

      For Each oVert As Object In oVerts

        Try

          ' A vertex's edges can belong to neighbouring faces, so each edge is first checked for
          ' this face.
          For Each oEdge As Object In oVert.Edges

            Try

              Dim bFaceContains As Boolean = False

              For Each oTempFace As Object In oEdge.faces

                If f_Faces_AreTheSame(oTempFace, oTFace) Then
                  bFaceContains = True
                  Exit For
                End If

              Next

              If Not bFaceContains Then Continue For

              Dim oPossibleCurveTypes As Inventor.CurveTypeEnum() = f_Faces_PossibleCurveTypeEnums(oTFace)

              ' Surface types without a candidate list skip every edge, so such faces end at -1.
              If oPossibleCurveTypes Is Nothing Then Continue For

              For Each oEnum As Inventor.CurveTypeEnum In oPossibleCurveTypes

                If oEdge.GeometryType = oEnum Then

                  Return oEnum

                End If

              Next

            Catch
            End Try

          Next

        Catch
        End Try

      Next

    Catch
    End Try

    Return CType(-1, Inventor.CurveTypeEnum)

  End Function
  ''' <summary>
  ''' Cylinder faces accept circular or elliptical edge types, B-spline faces only elliptical ones,
  ''' and other surface types give Nothing. Reading surfacetype here is unguarded, so a failure
  ''' reaches the caller's Try.
  ''' </summary>
  Friend Function f_Faces_PossibleCurveTypeEnums(oTFace As Object) As Inventor.CurveTypeEnum()

    'narrow down the option to speed things up

    Select Case CType(oTFace.surfacetype, Inventor.SurfaceTypeEnum)

      Case Inventor.SurfaceTypeEnum.kCylinderSurface

        Return {CurveTypeEnum.kCircleCurve, CurveTypeEnum.kCircularArcCurve, CurveTypeEnum.kEllipseFullCurve, CurveTypeEnum.kEllipticalArcCurve}


      Case Inventor.SurfaceTypeEnum.kBSplineSurface

        Return {CurveTypeEnum.kEllipseFullCurve, CurveTypeEnum.kEllipticalArcCurve}


      Case Else

    End Select

    Return Nothing
  End Function
  ''' <summary>
  ''' Returns one tuple per interior loop: the loop's face collection and the type code set for it.
  ''' </summary>
  Friend Function f_Faces_SLots_GetAllSLots(ByRef oAllFaces As List(Of Object), Optional oRemoveUsedFaces As Boolean = True) As List(Of Tuple(Of ObjectCollection, Object))

    Dim oPtsAlreadyAdded As List(Of Object)

    Dim oReturn As New List(Of Tuple(Of ObjectCollection, Object))
    Dim oObj As Object

    ' Only cylinder and sphere faces can start a loop; this query runs outside the Try.
    Dim oFilteredFaces As List(Of Object) = (From f In oAllFaces Where f.surfacetype = Inventor.SurfaceTypeEnum.kCylinderSurface _
                                             Or f.surfacetype = Inventor.SurfaceTypeEnum.kSphereSurface).ToList


    If oFilteredFaces.Count < 1 Then Return oReturn

    Dim oFaceLoop As ObjectCollection
    Dim oNewFaceCOllection As ObjectCollection
    Dim oDimension As Object
    Dim oFace As Inventor.Face
    Dim oType As Object

    Dim oBore As Tuple(Of ObjectCollection, Object)

    'create the intial ptcollection

    oFaceLoop = f_OBJColl_Create_New_OBJColl()

    'reset points and counts

    oPtsAlreadyAdded = New List(Of Object)

    Dim iCount As Integer = 0
    Dim iMax As Integer = oFilteredFaces.Count - 1

    Try

      'oFiltered faces get all the circular edges

      For Each oObj In oFilteredFaces

        Try

          iCount = iCount + 1

          ' Progress is reported and the UI yields on every face, before the skip test.
          ShowProgressStatus(iCount, iMax)

          S_App_UserInterfaceManager_DoEvents()


          ' Faces taken by an earlier loop are skipped, so a loop is not reported once per member
          ' face.
          If oPtsAlreadyAdded.Contains(oObj) Then Continue For

          oFaceLoop.Clear()
          ' Reset before each call because the callee sets the type ByRef, but its early return
          ' for a neighbour count other than three leaves it untouched.
          oType = 1


          'organise the loop

          oNewFaceCOllection = f_Faces_SLots_CheckAndOrganiseAllFaces(oObj, oType)


          If oNewFaceCOllection IsNot Nothing Then

            ' Exterior faces are not reported, yet still reach the marking below so their loop is
            ' not revisited.
            If Not f_Faces_CylindericalFaceIsExterior(oObj, True) Then

              'pocket circle

              oBore = Tuple.Create(oNewFaceCOllection, oType)
              oReturn.Add(oBore)

            End If

            If Not oPtsAlreadyAdded.Contains(oObj) Then

              oPtsAlreadyAdded.Add(oObj)

            End If

            ' Marks the faces this face reports as tangentially connected, not the collection
            ' returned by the walk.
            For Each oFace In oObj.TangentiallyConnectedFaces

              If Not oPtsAlreadyAdded.Contains(oFace) Then

                oPtsAlreadyAdded.Add(oFace)

              End If

            Next

          End If

        Catch
        End Try

      Next

      'remove the used faces
      'this speeds up the process and avoids finding double ups

      If oRemoveUsedFaces Then

        ' Removes the used faces from the caller's list in place; List.Remove drops only the first
        ' occurrence of each.
        For Each oDimension In oPtsAlreadyAdded

          If oAllFaces.Contains(oDimension) Then oAllFaces.Remove(oDimension)

        Next

      End If

    Catch
    End Try

    Return oReturn

  End Function
  ''' <summary>
  ''' Accepts only faces with exactly three tangent neighbours. When all of them share this face's
  ''' surface type, the code is 4 for a sphere and 3 otherwise, and the walk starts from the first
  ''' neighbour outside the pair from GetCoincidentFacePairs. Otherwise the code is 1, raised to 2
  ''' if any neighbour is a sphere, and the walk starts from the face itself.
  ''' </summary>
  Friend Function f_Faces_SLots_CheckAndOrganiseAllFaces(oCylindericalFace As Object, ByRef oType As Object) As Inventor.ObjectCollection

    '1 = single face
    '2 = counter bore
    '3 = thread

    Try

      If oCylindericalFace.TangentiallyConnectedFaces.Count <> 3 Then Return Nothing

      'special condition - tapered slots only

      Dim oTFace As Object = oCylindericalFace
      Dim oTangentFaces As Inventor.ObjectCollection


      If f_Faces_TangentiallyConnectedFaces_AllFacesAreTheSameSurfaceType(oCylindericalFace, oCylindericalFace.surfacetype) Then

        '3 - this indicates a thread

        'loop twice to ensure that there are not two holes that connect to the side
        'notes - is a thread always going to have the same number of faces

        If oCylindericalFace.surfacetype = Inventor.SurfaceTypeEnum.kSphereSurface Then

          oType = 4

        Else

          oType = 3

        End If

        Dim oAddedFaces As ObjectCollection = GetCoincidentFacePairs(oCylindericalFace)

        For Each oFace As Object In oCylindericalFace.TangentiallyConnectedFaces

          If Not f_OBJColl_CheckItemExists(oAddedFaces, oFace) Then

            oTFace = oFace
            Exit For

          End If

        Next

      Else

        'chk are there two tangent faces are counterbores

        oType = 1

        For Each oFace As Object In oCylindericalFace.TangentiallyConnectedFaces

          If oFace.surfacetype = Inventor.SurfaceTypeEnum.kSphereSurface Then oType = 2

        Next

      End If

      oTangentFaces = f_Faces_TangentLoopFaces_OrganiseAllLoopFaces(oTFace)


      S_OBJColl_UpdateIfEmpty(oTangentFaces)

      Return oTangentFaces

    Catch
    End Try

    Return Nothing

  End Function
  Private Function FindConnectedLoopFace(oTFace As Object) As Face

    Dim oTangentFaces As Inventor.ObjectCollection

    Dim oFaceP, oFaceX As Object 'faces to search around

    Try

      oTangentFaces = f_Faces_TangentLoopFaces_OrganiseAllLoopFaces(oTFace)

      oFaceP = oTFace

      While True

        For Each oFaceX In oTangentFaces

          If FaceStartPointsMatch(oTFace, oFaceX) Then

            oFaceP = oFaceX
            GoTo TryAgain

          End If

        Next

        Exit While

TryAgain:

      End While

    Catch
    End Try

    Return Nothing

  End Function
  ''' <summary>
  ''' Walks the loop from the face, then compares the pointgeometry of each pair of distinct loop
  ''' faces; the first matching pair is returned as a two-face collection, or Nothing if none
  ''' matches.
  ''' </summary>
  Private Function GetCoincidentFacePairs(oTFace As Object) As Inventor.ObjectCollection

    Dim oAllFaces As Inventor.ObjectCollection
    Dim oTangentFaces As Inventor.ObjectCollection = f_Faces_TangentLoopFaces_OrganiseAllLoopFaces(oTFace)

    Dim oFaceP, oFaceX As Face 'faces to search around

    oAllFaces = f_OBJColl_Create_New_OBJColl

    For Each oFaceP In oTangentFaces

      Try

        Dim oPtMid0 As Inventor.Point = GetFaceGeometry(oFaceP)

        For Each oFaceX In oTangentFaces

          If oFaceX Is oFaceP Then Continue For

          Dim oPtMid1 As Inventor.Point = GetFaceGeometry(oFaceX)

          If oPtMid1 IsNot Nothing AndAlso f_Points_2PointsAreTheSame(oPtMid0, oPtMid1, 6) Then

            S_OBJColl_add_OBJ(oAllFaces, oFaceP)
            S_OBJColl_add_OBJ(oAllFaces, oFaceX)
            Return oAllFaces

          End If

        Next

      Catch
      End Try

    Next

    Return Nothing

  End Function
  ''' <summary>
  ''' 0 stands both for no tangent neighbours and for an unreadable face.
  ''' </summary>
  Friend Function f_Faces_TangentiallyConnectedFaces_Count(oTFace As Object) As Integer

    'return the qty of faces that are tangnetialy connected
    ' without running the loop around

    Try

      Return oTFace.tangentiallyconnectedfaces.count

    Catch
    End Try

    Return 0

  End Function
  ''' <summary>
  ''' Returns faceData as an ObjectCollection, or Nothing if it cannot be read or converted.
  ''' </summary>
  Friend Function f_Faces_ThreadInfos(oTFace As Object) As Inventor.ObjectCollection

    Try

      Return oTFace.faceData

    Catch
    End Try

    Return Nothing

  End Function
  Friend Function f_Faces_GetCircleAndThreadFaces(oListOFFaces As List(Of Object)) As List(Of Object)

    Try

      Dim oTestFace As Func(Of Object, Boolean) = Function(a) f_Faces_Face_IsACircleOrThreaded(a)

      Return f_List_Where(Of Object)(oListOFFaces, oTestFace)

    Catch
    End Try

    Return Nothing

  End Function
  ''' <summary>
  ''' Non-empty faceData counts as threaded with no further checks; otherwise the face must pass the
  ''' rounded-surface and circular-edge test.
  ''' </summary>
  Friend Function f_Faces_Face_IsACircleOrThreaded(oTFace As Object) As Boolean

    Try

      'test if this is a thread or circle 

      Dim oThrdInfos As Inventor.ObjectCollection = f_Faces_ThreadInfos(oTFace)


      If Not f_OBJColl_IsNothingOrEmpty(oThrdInfos) Then

        Return True

      End If

      Return f_Face_IsCylindericalAndEdgeIsCylinder(oTFace)

    Catch
    End Try

    Return False

  End Function
  ''' <summary>
  ''' True only when the surface type is in f_SurfaceTypeEnum_RoundedFaces and HasCircularEdge
  ''' accepts the face.
  ''' </summary>
  Friend Function f_Face_IsCylindericalAndEdgeIsCylinder(oTFace As Object) As Boolean

    Try

      If f_SurfaceTypeEnum_RoundedFaces.Contains(oTFace.surfacetype) Then

        Return HasCircularEdge(oTFace)

      End If

    Catch
    End Try

    Return False

  End Function
End Class
