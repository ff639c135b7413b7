' Wraps Inventor API calls for assembly occurrences, assembly constraints, occurrence patterns and
' transient geometry so that no exception ever reaches the caller. Every function runs its call
' inside Try/Catch, clears Err, and turns a failure into a neutral result: False, Nothing, 0, -1,
' or a fixed enum value. The creation helpers first fetch the target collection or the
' TransientGeometry object through another helper, and return Nothing at once if that yields
' Nothing. The listing helpers copy COM collections into a List, so a later search works on that
' copy. No state is kept between calls, and Option Strict Off lets the rectangular-pattern helper
' convert an Object argument implicitly.
Option Strict Off
Option Explicit On

Imports System.Linq.Enumerable
Imports Inventor

Partial Friend Class InventorHelpers

#Region "Occurrence"

	''' <summary>
	''' Functioniert für AssemblyDocument.ComponentDefinition.Occurrences.Item(index)
	''' </summary>
	''' <param name="oOcc"></param>
	''' <returns></returns>
	Friend Function f_AI_Asm_IsOccPatternElement(
		oOcc As ComponentOccurrence) _
		As Boolean
		' The exception path collapses into False, so False means either that the occurrence is
		' not a pattern element or that the property could not be read; callers cannot tell these
		' apart.
		Try
			Return oOcc.IsPatternElement
		Catch
			Err.Clear()
			Return False
		End Try
	End Function

	''' <summary>
	''' Like the other setters in this region, this reports True only when the assignment did not
	''' raise; the new name is passed through as given, with no check.
	''' </summary>
	Friend Function f_AI_Asm_SetOccName(
		oOcc As ComponentOccurrence,
		oNewName As String) _
		As Boolean
		Try
			oOcc.Name = oNewName
			Return True
		Catch
			Err.Clear()
			Return False
		End Try
	End Function

	Friend Function f_AI_Asm_SetOccVisible(
		oOcc As ComponentOccurrence,
		oVisible As Boolean) _
		As Boolean
		Try
			oOcc.Visible = oVisible
			Return True
		Catch
			Err.Clear()
			Return False
		End Try
	End Function

	''' <summary>
	''' A False result says only that Inventor rejected the assignment; the occurrence keeps
	''' whatever grounded state it had before.
	''' </summary>
	Friend Function f_AI_Asm_SetOccGrounded(
		oOcc As ComponentOccurrence,
		oGrounded As Boolean) _
		As Boolean
		Try
			oOcc.Grounded = oGrounded
			Return True
		Catch
			Err.Clear()
			Return False
		End Try
	End Function

	Friend Function f_AI_Asm_SetOccAdaptive(
		oOcc As ComponentOccurrence,
		oAdaptive As Boolean) _
		As Boolean
		Try
			oOcc.Adaptive = oAdaptive
			Return True
		Catch
			Err.Clear()
			Return False
		End Try
	End Function

	''' <summary>
	''' This and f_AI_Asm_UnsuppressOccurrence are a pair; an occurrence suppressed here is expected
	''' to be brought back through the unsuppress helper.
	''' </summary>
	Friend Function f_AI_Asm_SuppressOccurrence(
		oOcc As ComponentOccurrence) _
		As Boolean
		Try
			oOcc.Suppress(False)
			Return True
		Catch
			Err.Clear()
			Return False
		End Try
	End Function

	Friend Function f_AI_Asm_UnsuppressOccurrence(
		oOcc As ComponentOccurrence) _
		As Boolean
		Try
			oOcc.Unsuppress()
			Return True
		Catch
			Err.Clear()
			Return False
		End Try
	End Function

	Friend Function f_AI_Asm_DeleteOccurrence(
		oOcc As ComponentOccurrence) _
		As Boolean
		Try
			oOcc.Delete()
			Return True
		Catch
			Err.Clear()
			Return False
		End Try
	End Function

	''' <summary>
	''' This assigns the matrix through the Transformation property, while
	''' f_AI_Asm_SetOccTransformWithoutConstraints applies it through
	''' SetTransformWithoutConstraints. Both return True whenever the Inventor call does not raise.
	''' </summary>
	Friend Function f_AI_Asm_SetOccTransformation(
		oOcc As ComponentOccurrence,
		oMatrix As Matrix) _
		As Boolean
		Try
			oOcc.Transformation = oMatrix
			Return True
		Catch
			Err.Clear()
			Return False
		End Try
	End Function

	Friend Function f_AI_Asm_SetOccTransformWithoutConstraints(
		oOcc As ComponentOccurrence,
		oMatrix As Matrix) _
		As Boolean
		Try
			oOcc.SetTransformWithoutConstraints(oMatrix)
			Return True
		Catch
			Err.Clear()
			Return False
		End Try
	End Function

#End Region

#Region "Occurrences"

	''' <summary>
	''' Add a new Assembly-Occurrence or nothing on failure
	''' </summary>
	''' <param name="oAsmDef">Component Definition of existing AssemblyDocument</param>
	''' <param name="oFullFileName">File names of ComponentDefinition to add</param>
	''' <param name="oPosition">Position of new occurrence</param>
	''' <returns>New occurence of given assembly definition or nothing</returns>
	Friend Function f_AI_Asm_AddOccurrence(
		oAsmDef As AssemblyComponentDefinition,
		oFullFileName As String,
		oPosition As Matrix) _
		As ComponentOccurrence
		' If f_AI_Asm_GetOccurrences returns Nothing, no Add is attempted. Any exception from Add
		' also yields Nothing, so a Nothing result carries no reason.
		Try
			Dim oOccs As ComponentOccurrences = f_AI_Asm_GetOccurrences(oAsmDef)
			If oOccs Is Nothing Then Return Nothing
			Return oOccs.Add(
				oFullFileName,
				oPosition)
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Add a new Assembly-Occurrence or nothing on failure
	''' </summary>
	''' <param name="oAsmDef">Component Definition of existing AssemblyDocument</param>
	''' <param name="oCompDef">Component Definition of existing PartDocument</param>
	''' <param name="oPosition">Position of new occurrence</param>
	''' <returns>New occurence of given assembly definition or nothing</returns>
	Friend Function f_AI_Asm_AddOccurrenceByDefinition(
		oAsmDef As AssemblyComponentDefinition,
		oCompDef As ComponentDefinition,
		oPosition As Matrix) _
		As ComponentOccurrence
		' The same pattern as f_AI_Asm_AddOccurrence, but the new occurrence is built from an
		' already loaded definition rather than from a file path.
		Try
			Dim oOccs As ComponentOccurrences = f_AI_Asm_GetOccurrences(oAsmDef)
			If oOccs Is Nothing Then Return Nothing
			Return oOccs.AddByComponentDefinition(
				oCompDef,
				oPosition)
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Add a new virtual Assembly-Occurrence or nothing on failure.
	''' </summary>
	''' <param name="oAsmDef">Component Definition of existing AssemblyDocument</param>
	''' <param name="oName">Name of virtual occurence</param>
	''' <param name="oPosition">Position of new occurrence</param>
	''' <returns>New virtual occurence of given assembly definition or nothing</returns>
	Friend Function f_AI_Asm_AddVirtualOccurrence(
		oAsmDef As AssemblyComponentDefinition,
		oName As String,
		oPosition As Matrix) _
		As ComponentOccurrence
		' The name and position go straight to AddVirtual, so any rejection by Inventor shows up
		' only as a Nothing result.
		Try
			Dim oOccs As ComponentOccurrences = f_AI_Asm_GetOccurrences(oAsmDef)
			If oOccs Is Nothing Then Return Nothing
			Return oOccs.AddVirtual(
				oName,
				oPosition)
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

#End Region

#Region "Constraints"

	Friend Function f_AI_Asm_GetConstraints(
		oAsmDef As AssemblyComponentDefinition) _
		As AssemblyConstraints
		' This is the single access point that the constraint count, list and search helpers build
		' on.
		Try
			Return oAsmDef.Constraints
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

	Friend Function f_AI_Asm_ConstraintCount(
		oAsmDef As AssemblyComponentDefinition) _
		As Integer
		' The result is 0 both for an assembly without constraints and for any failure, so 0
		' cannot serve as an error signal here.
		Try
			Dim oConstrs As AssemblyConstraints = f_AI_Asm_GetConstraints(oAsmDef)
			If oConstrs Is Nothing Then Return 0
			Return oConstrs.Count
		Catch
			Err.Clear()
			Return 0
		End Try
	End Function

	Friend Function f_AI_Asm_ListConstraints(
		oAsmDef As AssemblyComponentDefinition) _
		As List(Of AssemblyConstraint)
		' Nothing means the constraints could not be read, while an empty list means there are
		' none. For an assembly with three constraints, the list holds three entries in the order
		' the COM collection enumerates them.
		Try
			Dim oConstrs As AssemblyConstraints = f_AI_Asm_GetConstraints(oAsmDef)
			If oConstrs Is Nothing Then Return Nothing
			Dim oList As New List(Of AssemblyConstraint)
			For Each oEntry As AssemblyConstraint In oConstrs
				oList.Add(oEntry)
			Next
			Return oList
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

	Friend Function f_AI_Asm_FindConstraintByName(
		oAsmDef As AssemblyComponentDefinition,
		oName As String) _
		As AssemblyConstraint
		' The search walks the list copy and returns the first exact match. String.Equals is
		' ordinal and case-sensitive, so "Mate:1" does not match "mate:1". If no name matches, the
		' result is Nothing, the same as for a failed lookup.
		Try
			Dim oList As List(Of AssemblyConstraint) = f_AI_Asm_ListConstraints(oAsmDef)
			If oList Is Nothing Then Return Nothing
			For Each oEntry As AssemblyConstraint In oList
				If String.Equals(oEntry.Name, oName) Then
					Return oEntry
				End If
			Next
			Return Nothing
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

	Friend Function f_AI_Asm_GetConstraintName(
		oConstraint As AssemblyConstraint) _
		As String
		Try
			Return oConstraint.Name
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

	Friend Function f_AI_Asm_GetConstraintType(
		oConstraint As AssemblyConstraint) _
		As ObjectTypeEnum
		' On failure, a fixed numeric value cast to ObjectTypeEnum is returned instead of Nothing,
		' because an enum cannot be Nothing. Callers should compare against that same value to
		' detect the error case.
		Try
			Return oConstraint.Type
		Catch
			Err.Clear()
			Return CType(2130706483, ObjectTypeEnum)
		End Try
	End Function

	Friend Function f_AI_Asm_GetConstraintSuppressed(
		oConstraint As AssemblyConstraint) _
		As Boolean
		' False is returned both for an active constraint and when the property cannot be read.
		Try
			Return oConstraint.Suppressed
		Catch
			Err.Clear()
			Return False
		End Try
	End Function

	Friend Function f_AI_Asm_SetConstraintSuppressed(
		oConstraint As AssemblyConstraint,
		oSuppressed As Boolean) _
		As Boolean
		Try
			oConstraint.Suppressed = oSuppressed
			Return True
		Catch
			Err.Clear()
			Return False
		End Try
	End Function

	Friend Function f_AI_Asm_DeleteConstraint(
		oConstraint As AssemblyConstraint) _
		As Boolean
		Try
			oConstraint.Delete()
			Return True
		Catch
			Err.Clear()
			Return False
		End Try
	End Function

	''' <summary>
	''' Together with f_AI_Asm_GetConstraintOccurrenceTwo, this exposes the two occurrences a
	''' constraint links; each returns Nothing if the property read raises.
	''' </summary>
	Friend Function f_AI_Asm_GetConstraintOccurrenceOne(
		oConstraint As AssemblyConstraint) _
		As ComponentOccurrence
		Try
			Return oConstraint.OccurrenceOne
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

	Friend Function f_AI_Asm_GetConstraintOccurrenceTwo(
		oConstraint As AssemblyConstraint) _
		As ComponentOccurrence
		Try
			Return oConstraint.OccurrenceTwo
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' DriveSettings is handed back as the live Inventor object, so changes made through it act on
	''' the constraint itself.
	''' </summary>
	Friend Function f_AI_Asm_GetConstraintDriveSettings(
		oConstraint As AssemblyConstraint) _
		As DriveSettings
		Try
			Return oConstraint.DriveSettings
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

#End Region

#Region "OccurrencePattern"

	Friend Function f_AI_Asm_GetOccurrencePatterns(
		oAsmDef As AssemblyComponentDefinition) _
		As OccurrencePatterns
		Try
			Return oAsmDef.OccurrencePatterns
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

	Friend Function f_AI_Asm_ListOccurrencePatterns(
		oAsmDef As AssemblyComponentDefinition) _
		As List(Of OccurrencePattern)
		' Like f_AI_Asm_ListConstraints: Nothing signals failure, and an empty list means the
		' assembly has no occurrence patterns.
		Try
			Dim oPatterns As OccurrencePatterns = f_AI_Asm_GetOccurrencePatterns(oAsmDef)
			If oPatterns Is Nothing Then Return Nothing
			Dim oList As New List(Of OccurrencePattern)
			For Each oEntry As OccurrencePattern In oPatterns
				oList.Add(oEntry)
			Next
			Return oList
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

	Friend Function f_AI_Asm_GetPatternName(
		oPattern As OccurrencePattern) _
		As String
		Try
			Return oPattern.Name
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

	Friend Function f_AI_Asm_GetPatternElementCount(
		oPattern As OccurrencePattern) _
		As Integer
		' Two property reads happen here; a failure in either one, including a Nothing pattern,
		' gives 0, the same value as a pattern with no elements.
		Try
			Return oPattern.OccurrencePatternElements.Count
		Catch
			Err.Clear()
			Return 0
		End Try
	End Function

	Friend Function f_AI_Asm_SuppressPattern(
		oPattern As OccurrencePattern) _
		As Boolean
		Try
			oPattern.Suppress(False)
			Return True
		Catch
			Err.Clear()
			Return False
		End Try
	End Function

	Friend Function f_AI_Asm_UnsuppressPattern(
		oPattern As OccurrencePattern) _
		As Boolean
		Try
			oPattern.Unsuppress()
			Return True
		Catch
			Err.Clear()
			Return False
		End Try
	End Function

	Friend Function f_AI_Asm_DeletePattern(
		oPattern As OccurrencePattern) _
		As Boolean
		Try
			oPattern.Delete()
			Return True
		Catch
			Err.Clear()
			Return False
		End Try
	End Function

	Friend Function f_AI_Asm_AddCircularPattern(
		oAsmDef As AssemblyComponentDefinition,
		oParentComponents As ObjectCollection,
		oAxisEntity As Object,
		oAxisNaturalDirection As Boolean,
		oAngleOffset As Object,
		oCount As Object) _
		As CircularOccurrencePattern
		' The parent components, axis, offset and count are forwarded unchanged; the offset and
		' count are typed Object, so their interpretation is left entirely to AddCircularPattern.
		Try
			Dim oPatterns As OccurrencePatterns = f_AI_Asm_GetOccurrencePatterns(oAsmDef)
			If oPatterns Is Nothing Then Return Nothing
			Return oPatterns.AddCircularPattern(
				oParentComponents,
				oAxisEntity,
				oAxisNaturalDirection,
				oAngleOffset,
				oCount)
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

	Friend Function f_AI_Asm_AddRectangularPattern(
		oAsmDef As AssemblyComponentDefinition,
		oParentComponents As ObjectCollection,
		oColumnEntity As Object,
		oColumnNaturalDirection As Boolean,
		oColumnOffset As Object,
		oColumnCount As Object,
		Optional oRowEntity As Object = Nothing,
		Optional oRowNaturalDirection As Object = Nothing,
		Optional oRowOffset As Object = Nothing,
		Optional oRowCount As Object = Nothing) _
		As RectangularOccurrencePattern
		' The row parameters are optional so that a single-direction pattern can be requested.
		' When they are omitted, Nothing is forwarded for the row entity, offset and count.
		Try
			Dim oPatterns As OccurrencePatterns = f_AI_Asm_GetOccurrencePatterns(oAsmDef)
			If oPatterns Is Nothing Then Return Nothing
			' Under Option Strict Off, CBool(Nothing) evaluates to False, so an omitted
			' oRowNaturalDirection reaches Inventor as False rather than raising.
			Return oPatterns.AddRectangularPattern(
				oParentComponents,
				oColumnEntity,
				oColumnNaturalDirection,
				oColumnOffset,
				oColumnCount,
				oRowEntity,
				CBool(oRowNaturalDirection),
				oRowOffset,
				oRowCount)
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

#End Region

#Region "geo"

	Friend Function f_AI_Geo_CreatePoint(
		Optional oX As Double = 0,
		Optional oY As Double = 0,
		Optional oZ As Double = 0
		) As Point
		' Every geometry factory below fetches TransientGeometry again on each call and returns
		' Nothing if it is unavailable. The defaults make f_AI_Geo_CreatePoint() produce the
		' origin (0, 0, 0).
		Try
			Dim oTG As TransientGeometry = f_Application_TransientGeometry()
			If oTG Is Nothing Then Return Nothing
			Return oTG.CreatePoint(oX, oY, oZ)
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

	Friend Function f_AI_Geo_CreatePoint2d(
		Optional oX As Double = 0,
		Optional oY As Double = 0
		) As Point2d
		Try
			Dim oTG As TransientGeometry = f_Application_TransientGeometry()
			If oTG Is Nothing Then Return Nothing
			Return oTG.CreatePoint2d(oX, oY)
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

	Friend Function f_AI_Geo_CreateVector(
		Optional oX As Double = 0,
		Optional oY As Double = 0,
		Optional oZ As Double = 0
		) _
		As Vector
		Try
			Dim oTG As TransientGeometry = f_Application_TransientGeometry()
			If oTG Is Nothing Then Return Nothing
			Return oTG.CreateVector(oX, oY, oZ)
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

	Friend Function f_AI_Geo_CreateUnitVector(
		Optional oX As Double = 0,
		Optional oY As Double = 0,
		Optional oZ As Double = 1
		) _
		As UnitVector
		' The default (0, 0, 1) gives the Z direction, because the all-zero default used by
		' f_AI_Geo_CreateVector cannot describe a unit direction.
		Try
			Dim oTG As TransientGeometry = f_Application_TransientGeometry()
			If oTG Is Nothing Then Return Nothing
			Return oTG.CreateUnitVector(oX, oY, oZ)
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

	Friend Function f_AI_Geo_CreateMatrix() As Matrix
		' The returned matrix is a fresh object each time, suitable as the oPosition argument of
		' the occurrence-adding helpers.
		Try
			Dim oTG As TransientGeometry = f_Application_TransientGeometry()
			If oTG Is Nothing Then Return Nothing
			Return oTG.CreateMatrix()
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

	Friend Function f_AI_Geo_CreateBox() As Box
		Try
			Dim oTG As TransientGeometry = f_Application_TransientGeometry()
			If oTG Is Nothing Then Return Nothing
			Return oTG.CreateBox()
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

	Friend Function f_AI_Geo_CreateLine(
		oRootPoint As Point,
		oDirection As Vector) _
		As Line
		' The line is built from a root point and a direction vector, whereas
		' f_AI_Geo_CreateLineSegment takes two end points; both inputs are passed through
		' unchecked.
		Try
			Dim oTG As TransientGeometry = f_Application_TransientGeometry()
			If oTG Is Nothing Then Return Nothing
			Return oTG.CreateLine(oRootPoint, oDirection)
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

	Friend Function f_AI_Geo_CreateLineSegment(
		oStartPoint As Point,
		oEndPoint As Point) _
		As LineSegment
		Try
			Dim oTG As TransientGeometry = f_Application_TransientGeometry()
			If oTG Is Nothing Then Return Nothing
			Return oTG.CreateLineSegment(oStartPoint, oEndPoint)
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

#End Region

#Region "Point"

	Friend Function f_AI_Geo_PointX(
		oPoint As Point) _
		As Double
		' A failure returns 0, which cannot be told apart from a real X coordinate of 0; the Y, Z
		' and vector component readers behave the same way.
		Try
			Return oPoint.X
		Catch
			Err.Clear()
			Return 0
		End Try
	End Function

	Friend Function f_AI_Geo_PointY(
		oPoint As Point) _
		As Double
		Try
			Return oPoint.Y
		Catch
			Err.Clear()
			Return 0
		End Try
	End Function

	Friend Function f_AI_Geo_PointZ(
		oPoint As Point) _
		As Double
		Try
			Return oPoint.Z
		Catch
			Err.Clear()
			Return 0
		End Try
	End Function

	Friend Function f_AI_Geo_PointDistanceTo(
		oPoint As Point,
		oOther As Point) _
		As Double
		' -1 is used as the failure value because real distances are never negative. For example,
		' from (0, 0, 0) to (3, 4, 0) the result is 5, while a Nothing oOther gives -1.
		Try
			Return oPoint.DistanceTo(oOther)
		Catch
			Err.Clear()
			Return -1
		End Try
	End Function

	Friend Function f_AI_Geo_PointVectorTo(
		oPoint As Point,
		oOther As Point) _
		As Vector
		' The vector runs from oPoint toward oOther; Nothing is returned if either point is
		' unusable.
		Try
			Return oPoint.VectorTo(oOther)
		Catch
			Err.Clear()
			Return Nothing
		End Try
	End Function

	Friend Function f_AI_Geo_PointTranslateBy(
		oPoint As Point,
		oVector As Vector) _
		As Boolean
		' TranslateBy moves oPoint itself and returns nothing, so the caller's point object is
		' changed and the Boolean only reports whether the move succeeded.
		Try
			oPoint.TranslateBy(oVector)
			Return True
		Catch
			Err.Clear()
			Return False
		End Try
	End Function

#End Region

#Region "Vector"

	Friend Function f_AI_Geo_VectorX(
		oVector As Vector) _
		As Double
		' As with the point readers, 0 is both a valid component and the failure result.
		Try
			Return oVector.X
		Catch
			Err.Clear()
			Return 0
		End Try
	End Function

	Friend Function f_AI_Geo_VectorY(
		oVector As Vector) _
		As Double
		Try
			Return oVector.Y
		Catch
			Err.Clear()
			Return 0
		End Try
	End Function

#End Region

End Class
