Option Strict Off
Option Explicit On

Imports Inventor

Partial Friend Class InventorHelpers

    ' =========================================================================
    ' VECTOR/MATRIX WRAPPERS
    ' =========================================================================

    ' -------------------------------------------------------------------------
    ' VECTOR WRAPPERS
    ' -------------------------------------------------------------------------

    ''' <summary>
    ''' Get vector Z coordinate.
    ''' </summary>
    ''' <returns>Z coordinate, or 0 on error</returns>
    Friend Function f_AI_Geo_VectorZ(ByVal oVector As Inventor.Vector) As Double

        Try
            ' 0 is both the error value and a valid Z coordinate.
            f_AI_Geo_VectorZ = oVector.Z

        Catch ex As Exception
            ' A caught exception also fills the VB Err object. Clearing it keeps later On Error
            ' checks from seeing this error again.
            Err.Clear()
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Get vector length.
    ''' </summary>
    ''' <returns>Vector length, or -1 on error</returns>
    Friend Function f_AI_Geo_VectorLength(ByVal oVector As Inventor.Vector) As Double

        Try
            ' -1 is used because a real length is never negative, so callers can test for < 0.
            f_AI_Geo_VectorLength = oVector.Length

        Catch ex As Exception
            Err.Clear()
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Add vector to another vector.
    ''' </summary>
    ''' <returns>True if successful, False on error</returns>
    Friend Function f_AI_Geo_VectorAdd(ByVal oVector As Inventor.Vector,
                                       ByVal oOther As Inventor.Vector) As Boolean

        Try
            ' oVector is changed in place to oVector + oOther, and oOther is left as is. The
            ' caller sees the result through its own reference.
            oVector.AddVector(oOther)
            Return True

        Catch ex As Exception
            Err.Clear()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Subtract vector from another vector.
    ''' </summary>
    ''' <returns>True if successful, False on error</returns>
    Friend Function f_AI_Geo_VectorSubtract(ByVal oVector As Inventor.Vector,
                                            ByVal oOther As Inventor.Vector) As Boolean

        Try
            ' oVector becomes oVector - oOther in place. For example, (5,5,0) minus (1,2,0) leaves
            ' (4,3,0).
            oVector.SubtractVector(oOther)
            Return True

        Catch ex As Exception
            Err.Clear()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Calculate dot product of two vectors.
    ''' </summary>
    ''' <returns>Dot product, or 0 on error</returns>
    Friend Function f_AI_Geo_VectorDotProduct(ByVal oVector As Inventor.Vector,
                                              ByVal oOther As Inventor.Vector) As Double

        Try
            ' 0 is also the result for perpendicular vectors, so a 0 return does not prove an
            ' error.
            f_AI_Geo_VectorDotProduct = oVector.DotProduct(oOther)

        Catch ex As Exception
            Err.Clear()
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Calculate cross product of two vectors.
    ''' </summary>
    ''' <returns>Cross product vector, or Nothing on error</returns>
    Friend Function f_AI_Geo_VectorCrossProduct(ByVal oVector As Inventor.Vector,
                                                ByVal oOther As Inventor.Vector) As Inventor.Vector

        Try
            f_AI_Geo_VectorCrossProduct = oVector.CrossProduct(oOther)

        Catch ex As Exception
            Err.Clear()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Get angle from this vector to another vector.
    ''' </summary>
    ''' <returns>Angle in radians, or -1 on error</returns>
    Friend Function f_AI_Geo_VectorAngleTo(ByVal oVector As Inventor.Vector,
                                           ByVal oOther As Inventor.Vector) As Double

        Try
            ' -1 cannot be a real angle between two vectors, which always lies from 0 to pi, so it
            ' marks failure unambiguously.
            f_AI_Geo_VectorAngleTo = oVector.AngleTo(oOther)

        Catch ex As Exception
            Err.Clear()
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Normalize the vector to unit length.
    ''' </summary>
    ''' <returns>True if successful, False on error</returns>
    Friend Function f_AI_Geo_VectorNormalize(ByVal oVector As Inventor.Vector) As Boolean

        Try
            ' Normalization happens in place, so the original length is lost. Read
            ' f_AI_Geo_VectorLength first if it is needed.
            oVector.Normalize()
            Return True

        Catch ex As Exception
            Err.Clear()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Scale the vector by a factor.
    ''' </summary>
    ''' <returns>True if successful, False on error</returns>
    Friend Function f_AI_Geo_VectorScaleBy(ByVal oVector As Inventor.Vector,
                                           ByVal oScale As Double) As Boolean

        Try
            ' Every component is multiplied in place. For example, (1,2,3) scaled by 2 becomes
            ' (2,4,6).
            oVector.ScaleBy(oScale)
            Return True

        Catch ex As Exception
            Err.Clear()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Convert vector to unit vector.
    ''' </summary>
    ''' <returns>UnitVector object, or Nothing on error</returns>
    Friend Function f_AI_Geo_VectorAsUnitVector(ByVal oVector As Inventor.Vector) As Inventor.UnitVector

        Try
            f_AI_Geo_VectorAsUnitVector = oVector.AsUnitVector

        Catch ex As Exception
            Err.Clear()
            Return Nothing
        End Try

    End Function

    ' -------------------------------------------------------------------------
    ' MATRIX WRAPPERS
    ' -------------------------------------------------------------------------

    ''' <summary>
    ''' Set the translation component of the matrix.
    ''' </summary>
    ''' <returns>True if successful, False on error</returns>
    Friend Function f_AI_Geo_MatrixSetTranslation(ByVal oMatrix As Inventor.Matrix,
                                                  ByVal oTranslation As Inventor.Vector) As Boolean

        Try
            ' The second argument False leaves the existing rotation part in place; only the
            ' translation is replaced.
            oMatrix.SetTranslation(oTranslation, False)
            Return True

        Catch ex As Exception
            Err.Clear()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Get the translation component of the matrix.
    ''' </summary>
    ''' <returns>Translation vector, or Nothing on error</returns>
    Friend Function f_AI_Geo_MatrixGetTranslation(ByVal oMatrix As Inventor.Matrix) As Inventor.Vector

        Try
            f_AI_Geo_MatrixGetTranslation = oMatrix.Translation

        Catch ex As Exception
            Err.Clear()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Get a cell value from the matrix (1-based indexing).
    ''' </summary>
    ''' <returns>Cell value, or 0 on error</returns>
    Friend Function f_AI_Geo_MatrixGetCell(ByVal oMatrix As Inventor.Matrix,
                                           ByVal oRow As Integer,
                                           ByVal oColumn As Integer) As Double

        Try
            ' Rows and columns are 1-based and run 1 to 4. An index outside that range throws, and
            ' the Catch returns 0, which is also a valid cell value.
            f_AI_Geo_MatrixGetCell = oMatrix.Cell(oRow, oColumn)

        Catch ex As Exception
            Err.Clear()
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Set a cell value in the matrix (1-based indexing).
    ''' </summary>
    ''' <returns>True if successful, False on error</returns>
    Friend Function f_AI_Geo_MatrixSetCell(ByVal oMatrix As Inventor.Matrix,
                                           ByVal oRow As Integer,
                                           ByVal oColumn As Integer,
                                           ByVal oValue As Double) As Boolean

        Try
            ' The matrix is changed in place. An out-of-range index leaves it unchanged and gives
            ' False.
            oMatrix.Cell(oRow, oColumn) = oValue
            Return True

        Catch ex As Exception
            Err.Clear()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Set the matrix to an identity matrix.
    ''' </summary>
    ''' <returns>True if successful, False on error</returns>
    Friend Function f_AI_Geo_MatrixSetToIdentity(ByVal oMatrix As Inventor.Matrix) As Boolean

        Try
            oMatrix.SetToIdentity()
            Return True

        Catch ex As Exception
            Err.Clear()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Transform a point by the matrix.
    ''' </summary>
    ''' <returns>True if successful, False on error</returns>
    Friend Function f_AI_Geo_MatrixTransformPoint(ByVal oMatrix As Inventor.Matrix,
                                                  ByVal oPoint As Inventor.Point) As Boolean

        Try
            ' oPoint is modified in place and oMatrix is left unchanged. Pass a copy if the
            ' original coordinates are still needed.
            oPoint.TransformBy(oMatrix)
            Return True

        Catch ex As Exception
            Err.Clear()
            Return False
        End Try

    End Function

    ' -------------------------------------------------------------------------
    ' BOX WRAPPERS
    ' -------------------------------------------------------------------------

    ''' <summary>
    ''' Get the minimum point of the box.
    ''' </summary>
    ''' <returns>Minimum point, or Nothing on error</returns>
    Friend Function f_AI_Geo_BoxMinPoint(ByVal oBox As Inventor.Box) As Inventor.Point

        Try
            f_AI_Geo_BoxMinPoint = oBox.MinPoint

        Catch ex As Exception
            Err.Clear()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Get the maximum point of the box.
    ''' </summary>
    ''' <returns>Maximum point, or Nothing on error</returns>
    Friend Function f_AI_Geo_BoxMaxPoint(ByVal oBox As Inventor.Box) As Inventor.Point

        Try
            f_AI_Geo_BoxMaxPoint = oBox.MaxPoint

        Catch ex As Exception
            Err.Clear()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Check if the box contains a point.
    ''' </summary>
    ''' <returns>True if contained, False otherwise or on error</returns>
    Friend Function f_AI_Geo_BoxContains(ByVal oBox As Inventor.Box,
                                         ByVal oPoint As Inventor.Point) As Boolean

        Try
            ' False is returned both for an outside point and for a failure.
            f_AI_Geo_BoxContains = oBox.Contains(oPoint)

        Catch ex As Exception
            Err.Clear()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Extend the box to include a point.
    ''' </summary>
    ''' <returns>True if successful, False on error</returns>
    Friend Function f_AI_Geo_BoxExtend(ByVal oBox As Inventor.Box,
                                       ByVal oPoint As Inventor.Point) As Boolean

        Try
            ' The box grows in place to include oPoint. A point already inside leaves it
            ' unchanged.
            oBox.Extend(oPoint)
            Return True

        Catch ex As Exception
            Err.Clear()
            Return False
        End Try

    End Function


#Region "PointGeotlog"

    Friend Function f_AI_Geo_DistanceBetween(ByVal oX1 As Double, ByVal oY1 As Double, ByVal oZ1 As Double, ByVal oX2 As Double, ByVal oY2 As Double, ByVal oZ2 As Double) As Double
        Try
            Dim oPoint1 As Inventor.Point = f_AI_Geo_CreatePoint(oX1, oY1, oZ1)
            Dim oPoint2 As Inventor.Point = f_AI_Geo_CreatePoint(oX2, oY2, oZ2)
            ' -1 marks failure because a distance is never negative.
            If oPoint1 Is Nothing OrElse oPoint2 Is Nothing Then Return -1

            f_AI_Geo_DistanceBetween = f_AI_Geo_PointDistanceTo(oPoint1, oPoint2)

        Catch ex As Exception
            Err.Clear()
            Return -1

        End Try
    End Function
    ''' <summary>
    ''' Get midpoint between two points.
    ''' </summary>
    ''' <returns>Midpoint, or Nothing on error</returns>
    Friend Function f_AI_Geo_MidPoint(ByVal oPoint As Inventor.Point,
                                      ByVal oOther As Inventor.Point) As Inventor.Point

        Try
            ' Nothing is returned for a missing point before any coordinate is read.
            If oPoint Is Nothing OrElse oOther Is Nothing Then Return Nothing

            ' Each coordinate is averaged separately. For example, (0,0,0) and (4,2,-6) give
            ' (2,1,-3).
            Dim xMid As Double = (oPoint.X + oOther.X) / 2.0
            Dim yMid As Double = (oPoint.Y + oOther.Y) / 2.0
            Dim zMid As Double = (oPoint.Z + oOther.Z) / 2.0

            f_AI_Geo_MidPoint = f_AI_Geo_CreatePoint(xMid, yMid, zMid)

        Catch ex As Exception
            Err.Clear()
            Return Nothing

        End Try
    End Function


#End Region

#Region "Curve Geotlog"

    ''' <summary>
    ''' Get start point of curve.
    ''' </summary>
    ''' <returns>Start point, or Nothing if unavailable</returns>
    Friend Function f_AI_Geo_CurveStartPoint(ByVal oGeom As Object) As Inventor.Point
        Try
            ' oGeom is late bound, so any object with a StartPoint member works. Objects without
            ' one throw, and the Catch returns Nothing.
            f_AI_Geo_CurveStartPoint = oGeom.StartPoint

        Catch
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Get end point of curve.
    ''' </summary>
    ''' <returns>End point, or Nothing if unavailable</returns>
    Friend Function f_AI_Geo_CurveEndPoint(ByVal oGeom As Object) As Inventor.Point
        Try
            ' Same late binding as the start point: any object exposing EndPoint is accepted.
            f_AI_Geo_CurveEndPoint = oGeom.EndPoint

        Catch
            Return Nothing

        End Try
    End Function

#End Region

#Region "Line Lineseg Geotlog"
    ''' <summary>
    ''' Get midpoint of line segment.
    ''' </summary>
    ''' <returns>Midpoint, or Nothing if unavailable</returns>
    Friend Function f_AI_Geo_LineSegMidPoint(ByVal oLineSeg As Object) As Inventor.Point
        Try
            ' oLineSeg is late bound. Objects without MidPoint give Nothing.
            f_AI_Geo_LineSegMidPoint = oLineSeg.MidPoint
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Get direction of a line.
    ''' </summary>
    ''' <returns>Direction unit vector, or Nothing if unavailable</returns>
    Friend Function f_AI_Geo_LineDirection(ByVal oLine As Object) As Inventor.UnitVector
        Try
            f_AI_Geo_LineDirection = oLine.Direction
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Check if line segment is parallel to a direction.
    ''' </summary>
    ''' <param name="oTolerance">Angular tolerance in radians</param>
    ''' <returns>True if parallel</returns>
    Friend Function f_AI_Geo_LineSegIsParallelTo(ByVal oLineSeg As Object, ByVal oVector As Object, Optional ByVal oTolerance As Double = 0.001) As Boolean
        Try
            ' Direction is read late bound from oLineSeg, and oTolerance is passed through
            ' unchanged. Any failure, including a missing Direction, returns False.
            f_AI_Geo_LineSegIsParallelTo = oLineSeg.Direction.IsParallelTo(oVector, oTolerance)

        Catch
            Return False
        End Try
    End Function

#End Region

    Friend Function f_AI_Geo_Arc3dSameStartPoint(ByVal oArc3d As Inventor.Arc3d, ByVal oFound_ARC3d As Inventor.Arc3d) As Boolean
        Try

            ' Each coordinate pair matches when it differs by less than 0.01 in internal units,
            ' so 0.124 and 0.126, only 0.002 apart, match. Because And does not short-circuit,
            ' all six start-point lookups run. If either curve yields Nothing, reading .X throws
            ' and the Catch returns False.
            If Math.Abs(f_AI_Geo_CurveStartPoint(oArc3d).X - f_AI_Geo_CurveStartPoint(oFound_ARC3d).X) < 0.01 _
                And Math.Abs(f_AI_Geo_CurveStartPoint(oArc3d).Y - f_AI_Geo_CurveStartPoint(oFound_ARC3d).Y) < 0.01 _
                And Math.Abs(f_AI_Geo_CurveStartPoint(oArc3d).Z - f_AI_Geo_CurveStartPoint(oFound_ARC3d).Z) < 0.01 Then
                Return True
            Else
                Return False
            End If

        Catch
            Return False
        End Try
    End Function

#Region "Sheet Metal"

    ' -------------------------------------------------------------------------
    ' ROOT DEFINITION AND STATUS
    ' -------------------------------------------------------------------------

    ''' <summary>
    ''' Get the SheetMetalComponentDefinition from a document.
    ''' </summary>
    ''' <returns>SheetMetalComponentDefinition, or Nothing if not a sheet metal document</returns>
    Friend Function f_AI_SM_GetDefinition(ByVal oTDoc As Inventor.Document) As Inventor.SheetMetalComponentDefinition

        Try
            ' The Document type does not expose ComponentDefinition, so the call goes through
            ' Object and is late bound, which needs Option Strict Off. A definition of another
            ' kind gives Nothing through TryCast. A document with no such member throws, and the
            ' Catch also returns Nothing.
            f_AI_SM_GetDefinition = TryCast(CType(oTDoc, Object).ComponentDefinition, Inventor.SheetMetalComponentDefinition)

        Catch ex As Exception
            Err.Clear()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Check if document is a sheet metal part.
    ''' </summary>
    ''' <returns>True if sheet metal, False otherwise or on error</returns>
    Friend Function f_AI_SM_IsSheetMetal(ByVal oTDoc As Inventor.Document) As Boolean

        Try
            ' This relies on f_AI_SM_GetDefinition returning Nothing, not throwing, for documents
            ' that are not sheet metal.
            f_AI_SM_IsSheetMetal = (f_AI_SM_GetDefinition(oTDoc) IsNot Nothing)

        Catch ex As Exception
            Err.Clear()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Get material name from sheet metal definition.
    ''' </summary>
    ''' <returns>Material name, or Nothing on error</returns>
    Friend Function f_AI_SM_GetMaterialName(ByVal oSMDef As Inventor.SheetMetalComponentDefinition) As String

        Try
            ' Nothing is returned when the material or its name cannot be read.
            f_AI_SM_GetMaterialName = oSMDef.Material.Name

        Catch ex As Exception
            Err.Clear()
            Return Nothing
        End Try

    End Function

    ' -------------------------------------------------------------------------
    ' PARAMETER WRAPPERS
    ' -------------------------------------------------------------------------

    ''' <summary>
    ''' Get thickness parameter from sheet metal definition.
    ''' </summary>
    ''' <returns>Parameter object, or Nothing on error</returns>
    Friend Function f_AI_SM_GetThicknessParam(ByVal oSMDef As Inventor.SheetMetalComponentDefinition) As Inventor.Parameter

        Try
            ' This returns the Parameter object itself, so reading or changing it goes through the
            ' parameter rather than a copied number.
            f_AI_SM_GetThicknessParam = oSMDef.Thickness

        Catch ex As Exception
            Err.Clear()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Get thickness value from sheet metal definition.
    ''' </summary>
    ''' <returns>Thickness in internal units, or 0 on error</returns>
    Friend Function f_AI_SM_GetThickness(ByVal oSMDef As Inventor.SheetMetalComponentDefinition) As Double

        Try
            ' The value is in internal units; no display unit conversion is applied. 0 is returned
            ' on failure, so a real zero cannot be told apart from an error.
            f_AI_SM_GetThickness = oSMDef.Thickness._Value

        Catch ex As Exception
            Err.Clear()
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Get bend radius parameter from sheet metal definition.
    ''' </summary>
    ''' <returns>Parameter object, or Nothing on error</returns>
    Friend Function f_AI_SM_GetBendRadiusParam(ByVal oSMDef As Inventor.SheetMetalComponentDefinition) As Inventor.Parameter

        Try
            f_AI_SM_GetBendRadiusParam = oSMDef.BendRadius

        Catch ex As Exception
            Err.Clear()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Get bend radius value from sheet metal definition.
    ''' </summary>
    ''' <returns>Bend radius in internal units, or 0 on error</returns>
    Friend Function f_AI_SM_GetBendRadius(ByVal oSMDef As Inventor.SheetMetalComponentDefinition) As Double

        Try
            ' Same convention as thickness: internal units, with 0 on failure.
            f_AI_SM_GetBendRadius = oSMDef.BendRadius._Value

        Catch ex As Exception
            Err.Clear()
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Get gap size from sheet metal definition.
    ''' </summary>
    ''' <returns>Gap size in internal units, or 0 on error</returns>
    Friend Function f_AI_SM_GetGapSize(ByVal oSMDef As Inventor.SheetMetalComponentDefinition) As Double

        Try
            f_AI_SM_GetGapSize = oSMDef.GapSize._Value

        Catch ex As Exception
            Err.Clear()
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Get minimum remnant from sheet metal definition.
    ''' </summary>
    ''' <returns>Minimum remnant in internal units, or 0 on error</returns>
    Friend Function f_AI_SM_GetMinimumRemnant(ByVal oSMDef As Inventor.SheetMetalComponentDefinition) As Double

        Try
            f_AI_SM_GetMinimumRemnant = oSMDef.MinimumRemnant._Value

        Catch ex As Exception
            Err.Clear()
            Return 0
        End Try

    End Function

    ' -------------------------------------------------------------------------
    ' FLAT PATTERN CREATION AND CONTROL
    ' -------------------------------------------------------------------------

    ''' <summary>
    ''' Check if sheet metal part has a flat pattern.
    ''' </summary>
    ''' <returns>True if flat pattern exists, False otherwise or on error</returns>
    Friend Function f_AI_SM_HasFlatPattern(ByVal oSMDef As Inventor.SheetMetalComponentDefinition) As Boolean

        Try
            f_AI_SM_HasFlatPattern = oSMDef.HasFlatPattern

        Catch ex As Exception
            Err.Clear()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Get the flat pattern if it exists.
    ''' </summary>
    ''' <returns>FlatPattern object, or Nothing if not created or on error</returns>
    Friend Function f_AI_SM_GetFlatPattern(ByVal oSMDef As Inventor.SheetMetalComponentDefinition) As Inventor.FlatPattern

        Try
            ' Checking HasFlatPattern first means FlatPattern is only read when one exists.
            ' Otherwise the result is Nothing without an exception.
            If Not oSMDef.HasFlatPattern Then Return Nothing

            f_AI_SM_GetFlatPattern = oSMDef.FlatPattern

        Catch ex As Exception
            Err.Clear()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Create the flat pattern for a sheet metal part.
    ''' </summary>
    ''' <returns>True if successful, False on error</returns>
    Friend Function f_AI_SM_Unfold(ByVal oSMDef As Inventor.SheetMetalComponentDefinition) As Boolean

        Try
            ' An existing flat pattern is kept as is and not recreated, so calling this repeatedly
            ' is harmless.
            If Not oSMDef.HasFlatPattern Then
                oSMDef.Unfold()
            End If

            ' Success is read back from HasFlatPattern rather than assumed from Unfold returning,
            ' so True means a flat pattern exists afterwards.
            f_AI_SM_Unfold = oSMDef.HasFlatPattern

        Catch ex As Exception
            Err.Clear()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Create the flat pattern for a sheet metal part using a specific base face.
    ''' </summary>
    ''' <param name="oBaseFace">Face to use as base for unfolding</param>
    ''' <returns>True if successful, False on error</returns>
    Friend Function f_AI_SM_Unfold2(ByVal oSMDef As Inventor.SheetMetalComponentDefinition, ByVal oBaseFace As Inventor.Face) As Boolean

        Try
            ' When a flat pattern already exists, oBaseFace is ignored and the existing pattern
            ' keeps whatever base it was made with.
            If Not oSMDef.HasFlatPattern Then
                oSMDef.Unfold2(oBaseFace)
            End If

            f_AI_SM_Unfold2 = oSMDef.HasFlatPattern

        Catch ex As Exception
            Err.Clear()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Delete the flat pattern.
    ''' </summary>
    ''' <returns>True if successful, False on error</returns>
    Friend Function f_AI_SM_DeleteFlatPattern(ByVal oFP As Inventor.FlatPattern) As Boolean

        Try
            ' After a successful delete, oFP no longer refers to a usable flat pattern. Fetch a
            ' new one through f_AI_SM_GetFlatPattern or f_AI_SM_Unfold.
            oFP.Delete()
            Return True

        Catch ex As Exception
            Err.Clear()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Enter edit mode for a flat pattern.
    ''' </summary>
    ''' <returns>True if successful, False on error</returns>
    Friend Function f_AI_SM_EditFlatPattern(ByVal oFP As Inventor.FlatPattern) As Boolean

        Try
            ' True only means Edit raised no exception.
            oFP.Edit()
            Return True

        Catch ex As Exception
            Err.Clear()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Exit edit mode for a flat pattern.
    ''' </summary>
    ''' <returns>True if successful, False on error</returns>
    Friend Function f_AI_SM_ExitEditFlatPattern(ByVal oFP As Inventor.FlatPattern) As Boolean

        Try
            ' True only means ExitEdit raised no exception.
            oFP.ExitEdit()
            Return True

        Catch ex As Exception
            Err.Clear()
            Return False
        End Try

    End Function

    ' -------------------------------------------------------------------------
    ' FLAT PATTERN PROPERTIES
    ' -------------------------------------------------------------------------

    ''' <summary>
    ''' Get the length of the flat pattern (overall dimension).
    ''' </summary>
    ''' <returns>Length in internal units, or 0 on error</returns>
    Friend Function f_AI_SM_GetFlatPatternLength(ByVal oFP As Inventor.FlatPattern) As Double

        Try
            f_AI_SM_GetFlatPatternLength = oFP.Length

        Catch ex As Exception
            Err.Clear()
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Get the width of the flat pattern (overall dimension).
    ''' </summary>
    ''' <returns>Width in internal units, or 0 on error</returns>
    Friend Function f_AI_SM_GetFlatPatternWidth(ByVal oFP As Inventor.FlatPattern) As Double

        Try
            f_AI_SM_GetFlatPatternWidth = oFP.Width

        Catch ex As Exception
            Err.Clear()
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Get extents as array [length, width].
    ''' </summary>
    ''' <returns>Double array [length, width], or Nothing on error</returns>
    Friend Function f_AI_SM_GetFlatPatternExtents(ByVal oFP As Inventor.FlatPattern) As Double()

        Try
            ' Index 0 is the length and index 1 the width. Both are read inside one Try, so a
            ' partially filled array is never returned.
            f_AI_SM_GetFlatPatternExtents = {oFP.Length, oFP.Width}

        Catch ex As Exception
            Err.Clear()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Get the bend count in the flat pattern.
    ''' </summary>
    ''' <returns>Number of bends, or 0 on error</returns>
    Friend Function f_AI_SM_GetFlatPatternBendCount(ByVal oFP As Inventor.FlatPattern) As Integer

        Try
            ' This counts FlatBendResults, a different collection from the BendFeatures counted by
            ' f_AI_SM_GetBendFeatureCount, so the two numbers need not match.
            f_AI_SM_GetFlatPatternBendCount = oFP.FlatBendResults.Count

        Catch ex As Exception
            Err.Clear()
            Return 0
        End Try

    End Function

    ' -------------------------------------------------------------------------
    ' FEATURE COLLECTIONS
    ' -------------------------------------------------------------------------

    ''' <summary>
    ''' Get sheet metal features collection.
    ''' </summary>
    ''' <returns>SheetMetalFeatures collection, or Nothing on error</returns>
    Friend Function f_AI_SM_GetSheetMetalFeatures(ByVal oSMDef As Inventor.SheetMetalComponentDefinition) As Inventor.SheetMetalFeatures

        Try
            ' Features is cast to SheetMetalFeatures. If the cast fails, the exception is caught
            ' and Nothing is returned, which the bend and flange getters below treat as no
            ' collection.
            f_AI_SM_GetSheetMetalFeatures = CType(oSMDef.Features, Inventor.SheetMetalFeatures)

        Catch ex As Exception
            Err.Clear()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Get bend features collection.
    ''' </summary>
    ''' <returns>BendFeatures collection, or Nothing on error</returns>
    Friend Function f_AI_SM_GetBendFeatures(ByVal oSMDef As Inventor.SheetMetalComponentDefinition) As Inventor.BendFeatures

        Try
            Dim oSMFeatures As Inventor.SheetMetalFeatures = f_AI_SM_GetSheetMetalFeatures(oSMDef)
            If oSMFeatures Is Nothing Then Return Nothing

            f_AI_SM_GetBendFeatures = oSMFeatures.BendFeatures

        Catch ex As Exception
            Err.Clear()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Get count of bend features.
    ''' </summary>
    ''' <returns>Number of bend features, or 0 on error</returns>
    Friend Function f_AI_SM_GetBendFeatureCount(ByVal oSMDef As Inventor.SheetMetalComponentDefinition) As Integer

        Try
            Dim oBendFeatures As Inventor.BendFeatures = f_AI_SM_GetBendFeatures(oSMDef)
            ' 0 is returned both for a part with no bends and for a failure, so callers cannot
            ' tell the two apart from this value.
            If oBendFeatures Is Nothing Then Return 0

            f_AI_SM_GetBendFeatureCount = oBendFeatures.Count

        Catch ex As Exception
            Err.Clear()
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' List all bend features as a list.
    ''' </summary>
    ''' <returns>List of BendFeature objects, or Nothing on error</returns>
    Friend Function f_AI_SM_ListBendFeatures(ByVal oSMDef As Inventor.SheetMetalComponentDefinition) As List(Of Inventor.BendFeature)

        Try
            Dim oBendFeatures As Inventor.BendFeatures = f_AI_SM_GetBendFeatures(oSMDef)
            ' Nothing here means the features could not be reached. A part with no bends gives an
            ' empty list instead.
            If oBendFeatures Is Nothing Then Return Nothing

            Dim oResult As New List(Of Inventor.BendFeature)
            ' The result is a new List filled from the collection, so later changes to the
            ' collection's membership are not reflected in it.
            For Each oBendFeature As Inventor.BendFeature In oBendFeatures
                oResult.Add(oBendFeature)
            Next

            f_AI_SM_ListBendFeatures = oResult

        Catch ex As Exception
            Err.Clear()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Get flange features collection.
    ''' </summary>
    ''' <returns>FlangeFeatures collection, or Nothing on error</returns>
    Friend Function f_AI_SM_GetFlangeFeatures(ByVal oSMDef As Inventor.SheetMetalComponentDefinition) As Inventor.FlangeFeatures

        Try
            Dim oSMFeatures As Inventor.SheetMetalFeatures = f_AI_SM_GetSheetMetalFeatures(oSMDef)
            If oSMFeatures Is Nothing Then Return Nothing

            f_AI_SM_GetFlangeFeatures = oSMFeatures.FlangeFeatures

        Catch ex As Exception
            Err.Clear()
            Return Nothing
        End Try

    End Function
#End Region

End Class
