' Wraps Inventor API calls for file-manager queries, transient object and geometry factories,
' object collections and the user-interface manager so that most failures end in a fallback value
' (empty string, Nothing, -1 or False) instead of an exception. Application objects are read from
' QuaneRia.g_inventorApplication on every call, directly or through f_Application_TransientObjects
' and f_Application_TransientGeometry, so nothing is cached between calls. The collection helpers
' build on each other: creation, guarded adds, emptiness checks that turn empty collections into
' Nothing, and removal that falls back to document matching. f_OBJColl_Create_New_OBJColl,
' f_App_UserInterfaceManager and the two collection-removal subs have no Try block, so their
' exceptions reach the caller.
Imports Inventor
Imports System.Runtime.InteropServices
Partial Friend Class InventorHelpers


#Region "FileManager"
    ''' <summary>
    ''' A failed lookup, for example an unreadable path, yields String.Empty, so callers cannot tell
    ''' a failure from an empty name.
    ''' </summary>
    Friend Function f_FileManager_GetLastActiveDesignViewRepresentation(ByVal oFullFileName As String) As String
        Try
            Return f_App_FileManager.GetLastActiveDesignViewRepresentation(oFullFileName)
        Catch
            ' Catch also sets VB's legacy Err object; clearing it keeps later Err checks in the
            ' caller from seeing this handled error.
            Err.Clear()
        End Try
        Return String.Empty
    End Function

    Friend Function f_FileManager_GetLastActiveModelState(ByVal oFullFileName As String) As String
        Try
            Return f_App_FileManager.GetLastActiveModelState(oFullFileName)
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function
    Friend Function f_FileManager_GetModelStateName(ByVal oFullDocumentName As String) As String
        Try
            Return f_App_FileManager.GetModelStateName(oFullDocumentName)
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Failure returns Nothing rather than an empty array, so callers must test for Nothing before
    ''' iterating.
    ''' </summary>
    Friend Function f_FileManager_GetModelStates(ByVal oFullFileName As String) As String()
        Try
            Return f_App_FileManager.GetModelStates(oFullFileName)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_FileManager_GetPositionalRepresentations(ByVal oFullFileName As String) As String()
        Try
            Return f_App_FileManager.GetPositionalRepresentations(oFullFileName)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_FileManager_FileManagerEvents(oFMngr As Inventor.FileManager) As Inventor.FileManagerEvents
        Try : Return oFMngr.FileManagerEvents : Catch : Err.Clear() : End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' A Nothing manager raises inside the Try and yields the -1 marker.
    ''' </summary>
    Friend Function f_FileManager_GetHashCode(ByVal oFMngr As Inventor.FileManager) As Integer
        Try : Return oFMngr.GetHashCode : Catch : Err.Clear() : End Try
        Return -1
    End Function



    ''' <summary>
    ''' The -1 failure marker is returned as a CachedGraphicsStatusEnum value, so callers compare
    ''' the result against -1.
    ''' </summary>
    Friend Function f_FileManager_GetExpressGraphicsStatus(ByVal oAssemblyFullFileName As String) As CachedGraphicsStatusEnum
        Try : Return f_App_FileManager.GetExpressGraphicsStatus(oAssemblyFullFileName) : Catch : Err.Clear() : End Try
        Return -1
    End Function
    ''' <summary>
    ''' The identifier comes back through the array variable passed to GetIdentifierFromFileName,
    ''' not as a return value; oAbsolutPath is passed through unchanged.
    ''' </summary>
    Friend Function f_FileManager_GetIdentifierFromFileName(ByVal oFullFileName As String, Optional ByVal oAbsolutPath As String = "") As Byte()
        Try : Dim oIdentifier As Byte() = Nothing : f_App_FileManager.GetIdentifierFromFileName(oFullFileName, oIdentifier, oAbsolutPath) : Return oIdentifier
        Catch : Err.Clear() : End Try
        Return Nothing
    End Function
    Friend Function f_FileManager_GetSHXFontList(Optional ByVal oBigFont As Object = Nothing) As String()
        Try : Return f_App_FileManager.GetSHXFontList(oBigFont) : Catch : Err.Clear() : End Try
        Return Nothing
    End Function

#End Region
#Region "TransientObjects"
    ''' <summary>
    ''' Callers chain straight off this result; when it is Nothing, their own call raises inside
    ''' their Try and they return their fallback too.
    ''' </summary>
    Friend Function f_Application_TransientObjects() As Inventor.TransientObjects
        Try : Return QuaneRia.g_inventorApplication.TransientObjects : Catch : Err.Clear() : End Try
        Return Nothing
    End Function

    Friend Function f_Application_TransientObjects_CreateFaceCollection() As FaceCollection
        Try : Return f_Application_TransientObjects.CreateFaceCollection() : Catch : Err.Clear() : End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Opacity defaults to 1.0 when only the three colour bytes are given.
    ''' </summary>
    Friend Function f_Application_TransientObjects_CreateColor(ByVal oRedValue As Byte, ByVal oGreenValue As Byte, ByVal oBlueValue As Byte, Optional ByVal oOpacity As Double = 1.0) As Inventor.Color
        Try : Return f_Application_TransientObjects.CreateColor(oRedValue, oGreenValue, oBlueValue, oOpacity) : Catch : Err.Clear() : End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Omitting oColorSourcetype leaves it at the enum's zero value, and the comparison with
    ''' Nothing then skips the assignment, so the call only reads the colour's current source type;
    ''' a source type whose value is zero cannot be set through this call.
    ''' </summary>
    Friend Function f_Application_TransientObjects_ColorSourceTypeEnum(ByRef oColor As Inventor.Color, Optional ByVal oColorSourcetype As ColorSourceTypeEnum = Nothing) As ColorSourceTypeEnum
        Try
            If oColorSourcetype <> Nothing Then : oColor.ColorSourceType = oColorSourcetype : End If
            Return oColor.ColorSourceType
        Catch : Err.Clear() : End Try
        Return Nothing
    End Function

    Friend Function f_App_oTO_CreateNameValueMap() As Inventor.NameValueMap
        Try : Return f_Application_TransientObjects.CreateNameValueMap : Catch : Err.Clear() : End Try : Return Nothing : End Function
    ''' <summary>
    ''' The pair is skipped when either the name or the value fails
    ''' f_String_IsNotEmptyAndNotNothing; Or evaluates both checks before the Add is attempted.
    ''' </summary>
    Friend Sub S_App_NameValueMap_Add(ByRef oNameValueMap As Inventor.NameValueMap, ByVal oTName As String, ByVal oTValue As Object)
        Try : If Not f_String_IsNotEmptyAndNotNothing(oTName) Or Not f_String_IsNotEmptyAndNotNothing(oTValue) Then : Exit Sub : End If : oNameValueMap.Add(oTName, oTValue) : Catch : Err.Clear() : End Try
    End Sub

    Friend Function f_App_oTO_CreateTranslationContext() As Inventor.TranslationContext
        Try : Return f_Application_TransientObjects.CreateTranslationContext : Catch : Err.Clear() : End Try : Return Nothing : End Function
    ''' <summary>
    ''' Only a positive oType is assigned, so the default -1 turns the call into a read; on failure
    ''' the requested oType (or -1) is returned instead of the context's type.
    ''' </summary>
    Friend Function f_App_oTO_TranslationContext_Type(ByRef oContext As Inventor.TranslationContext, Optional ByVal oType As IOMechanismEnum = -1) As Inventor.IOMechanismEnum
        Try : If oType > 0 Then : oContext.Type = oType : End If : Return oContext.Type : Catch : Err.Clear() : End Try : Return oType : End Function

    Friend Function f_App_oTO_CreateDataMedium() As Inventor.DataMedium
        Try : Return f_Application_TransientObjects.CreateDataMedium : Catch : Err.Clear() : End Try : Return Nothing : End Function
    ''' <summary>
    ''' A non-empty file name is written first and then read back, so the return value reflects what
    ''' the DataMedium actually holds.
    ''' </summary>
    Friend Function f_TransientObjects_DataMedium_FileName(ByRef oDataMedium As Inventor.DataMedium, Optional ByVal oFileNameToAdd As String = "") As String
        Try : If f_String_IsNotEmptyAndNotNothing(oFileNameToAdd) Then : oDataMedium.FileName = oFileNameToAdd : End If : Return oDataMedium.FileName : Catch : Err.Clear() : End Try : Return String.Empty
    End Function

#End Region
#Region "ObjectCollection"
    ''' <summary>
    ''' No Try here: if TransientObjects comes back Nothing, the resulting exception propagates to
    ''' the caller.
    ''' </summary>
    Friend Function f_OBJColl_Create_New_OBJColl() As ObjectCollection
        Return f_Application_TransientObjects.CreateObjectCollection
    End Function

    ''' <summary>
    ''' The result is Nothing when oItem is Nothing or the add fails, because the collection stays
    ''' at Count 0 and S_OBJColl_UpdateIfEmpty clears it.
    ''' </summary>
    Friend Function f_OBJColl_Create_New_OBJColl_AndAddItem(ByVal oItem As Object) As Inventor.ObjectCollection
        Dim oTBJColl As ObjectCollection = f_OBJColl_Create_New_OBJColl()
        S_OBJColl_add_OBJ(oTBJColl, oItem)
        S_OBJColl_UpdateIfEmpty(oTBJColl)
        Return oTBJColl
    End Function

    ''' <summary>
    ''' ByRef is what lets this replace the caller's variable with Nothing; an exception while
    ''' checking also leaves it Nothing.
    ''' </summary>
    Friend Sub S_OBJColl_UpdateIfEmpty(ByRef oTBJColl As Inventor.ObjectCollection)
        Try
            If f_OBJColl_IsNothingOrEmpty(oTBJColl) Then : oTBJColl = Nothing : End If
        Catch : oTBJColl = Nothing : Err.Clear() : End Try
    End Sub
    ''' <summary>
    ''' Each item of the second argument is appended to oContainerColl; if an add throws partway,
    ''' the items already added stay in place.
    ''' </summary>
    Friend Sub S_OBJColl_Move_Items_to_source(ByRef oContainerColl As Object, ByVal oBJToBeSubtracted As Object)
        Try
            If f_OBJColl_IsNothingOrEmpty(oBJToBeSubtracted) Then : Exit Sub : End If
            For Each oBJ As Object In oBJToBeSubtracted
                S_OBJColl_add_OBJ(oContainerColl, oBJ)
            Next
        Catch : Err.Clear() : End Try
    End Sub
    ''' <summary>
    ''' And evaluates both operands; Add is late-bound, so any object exposing an Add method is
    ''' accepted.
    ''' </summary>
    Friend Sub S_OBJColl_add_OBJ(ByRef oBJColl As Object, ByVal oObj As Object)
        Try
            If oObj IsNot Nothing And Not f_OBJColl_IsNothing(oBJColl) Then : oBJColl.Add(oObj) : End If
        Catch : Err.Clear() : End Try
    End Sub
    ''' <summary>
    ''' A Nothing second argument makes For Each throw here without being caught; each item goes
    ''' through RemoveObjectFromCollection.
    ''' </summary>
    Friend Sub S_OBJColl_Remove_Collection_From_AnotherCollection(ByRef oContainerColl As ObjectCollection, ByVal oBJToBeSubtracted As Object)
        For Each oBJ As Object In oBJToBeSubtracted
            RemoveObjectFromCollection(oContainerColl, oBJ)
        Next
    End Sub
    ''' <summary>
    ''' When oRemoveAll is True the whole collection is cleared and oObj is ignored.
    ''' </summary>
    Friend Sub S_OBJColl_Remove_from_Collection(ByRef oBJColl As Inventor.ObjectCollection, ByVal oRemoveAll As Boolean, ByVal oObj As Object)
        If oRemoveAll Then : S_OBJColl_Remove_all_Items(oBJColl) : Exit Sub : End If
        RemoveObjectFromCollection(oBJColl, oObj)
    End Sub
    ''' <summary>
    ''' When RemoveByObject throws, for example because the collection holds a different reference
    ''' to the same document, removal is retried by comparing documents.
    ''' </summary>
    Private Sub RemoveObjectFromCollection(ByRef oBJColl As Inventor.ObjectCollection, ByVal oObject As Object)
        Try
            oBJColl.RemoveByObject(oObject)
        Catch
            Err.Clear()
            RemoveDocumentFromCollection(oBJColl, oObject)
        End Try
    End Sub

    ''' <summary>
    ''' Indices run from Count down to 1 so that removing item i does not shift the items still to
    ''' be visited. With three items where 1 and 3 match: i=3 removed, i=2 kept, i=1 removed, one
    ''' item left. True is returned whenever oObject is a Document, even if nothing matched. A
    ''' non-Document item makes CType throw, which stops the loop and returns False.
    ''' </summary>
    Private Function RemoveDocumentFromCollection(ByRef oBJColl As Inventor.ObjectCollection, oObject As Object) As Boolean
        Try
            If TypeOf oObject Is Inventor.Document Then
                For i As Integer = oBJColl.Count To 1 Step -1
                    Dim oDoc As Inventor.Document = CType(oBJColl.Item(i), Inventor.Document)
                    If f_is_the_Same_Doc(oDoc, oObject) Then
                        oBJColl.Remove(i)
                    End If
                Next
                Return True
            End If
            Return False
        Catch : Err.Clear() : End Try
        Return False
    End Function

    ''' <summary>
    ''' The parameter is untyped, so any enumerable works; if enumeration or an add throws, the
    ''' partly filled list is dropped and Nothing is returned.
    ''' </summary>
    Friend Function f_OBJColl_ConvertToList(Of T)(ByVal oBJColl) As Generic.List(Of T)
        Try
            Dim oList As New List(Of T)

            For Each oItem As Object In oBJColl
                f_List_Add(Of T)(oList, oItem, True)
            Next

            Return oList
        Catch : Err.Clear() : End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' An empty or failing source yields Nothing rather than an empty collection, because of the
    ''' final S_OBJColl_UpdateIfEmpty.
    ''' </summary>
    Friend Function f_OBJColl_CopyValuesFromOBJEnumsToObJColl(ByVal oOBJEnums) As ObjectCollection
        Dim oObjColl As ObjectCollection = f_OBJColl_Create_New_OBJColl()
        Try
            For Each oItt As Object In oOBJEnums
                S_OBJColl_add_OBJ(oObjColl, oItt)
            Next
        Catch : Err.Clear() : End Try

        S_OBJColl_UpdateIfEmpty(oObjColl)
        Return oObjColl
    End Function
    ''' <summary>
    ''' Matching uses reference identity (Is); a Nothing collection makes For Each throw, which is
    ''' reported as False.
    ''' </summary>
    Friend Function f_OBJColl_CheckItemExists(ByVal oContainerOBJColl As Inventor.ObjectCollection, ByVal oBJ As Object) As Boolean
        Try
            For Each oRefDS As Object In oContainerOBJColl
                If oRefDS Is oBJ Then : Return True : End If
            Next
        Catch : Err.Clear() : End Try
        Return False
    End Function
    ''' <summary>
    ''' The index is passed straight to the late-bound Item; an out-of-range index or a Nothing
    ''' container gives Nothing.
    ''' </summary>
    Friend Function f_OBJColl_Item(ByVal oContainerOBJColl As Object, ByVal oIndex As Integer) As Object
        Try : Return oContainerOBJColl.Item(oIndex) : Catch : Err.Clear() : End Try
        Return Nothing
    End Function

    Friend Sub S_OBJColl_Remove_all_Items(ByRef oBJColl As Inventor.ObjectCollection)
        Try : oBJColl.Clear() : Catch : Err.Clear() : End Try
    End Sub
    ''' <summary>
    ''' Count is read late-bound; an object without Count throws and is therefore treated as empty.
    ''' </summary>
    Friend Function f_OBJColl_IsNothingOrEmpty(ByVal oTBJColl As Object) As Boolean
        Try
            If oTBJColl Is Nothing Then : Return True : End If
            If oTBJColl.Count > 0 Then : Return False : End If
        Catch : Err.Clear() : End Try
        Return True
    End Function
    Friend Function f_OBJColl_IsNothing(ByVal oTBJColl As Object) As Boolean
        Try : If oTBJColl Is Nothing Then : Return True : End If : Catch : Err.Clear() : End Try
        Return False
    End Function
#End Region


#Region "oTG"
    Friend Function f_Application_TransientGeometry() As Inventor.TransientGeometry
        Try : Return QuaneRia.g_inventorApplication.TransientGeometry : Catch : Err.Clear() : End Try : Return Nothing : End Function

    ''' <summary>
    ''' With no arguments the unit vector points along +Z (0, 0, 1).
    ''' </summary>
    Friend Function f_oTG_CreateUnitVector(Optional ByVal oXCoord As Double = 0, Optional ByVal oYCoord As Double = 0, Optional ByVal oZCoord As Double = 1) As Inventor.UnitVector
        Try : Return f_Application_TransientGeometry.CreateUnitVector(oXCoord, oYCoord, oZCoord) : Catch : Err.Clear() : End Try : Return Nothing : End Function
    Friend Function f_oTG_CreateVector(ByVal oXCoord As Double, ByVal oYCoord As Double, ByVal oZCoord As Double) As Inventor.Vector
        Try : Return f_Application_TransientGeometry.CreateVector(oXCoord, oYCoord, oZCoord) : Catch : Err.Clear() : End Try : Return Nothing : End Function
    Friend Function f_oTG_CreateLine(ByVal oRootPoint As Inventor.Point, ByVal oDirection As Inventor.Vector) As Inventor.Line
        Try : Return f_Application_TransientGeometry.CreateLine(oRootPoint, oDirection) : Catch : Err.Clear() : End Try : Return Nothing : End Function

    Friend Function f_oTG_CreateLineSegment2d(ByVal oStartPoint As Point2d, ByVal oEndPoint As Point2d) As LineSegment2d
        Try : Return f_Application_TransientGeometry.CreateLineSegment2d(oStartPoint, oEndPoint) : Catch : Err.Clear() : End Try : Return Nothing : End Function

    ''' <summary>
    ''' The tolerance defaults to 0.001 in Inventor's internal length units.
    ''' </summary>
    Friend Function f_LineSegment2d_IntersectWithCurve(ByVal oLineSegment2d As LineSegment2d, ByVal oCurve As Object, Optional ByVal oTolerance As Double = 0.001) As Inventor.ObjectsEnumerator
        Try : Return oLineSegment2d.IntersectWithCurve(oCurve, oTolerance) : Catch : Err.Clear() : End Try : Return Nothing : End Function
    Friend Function f_oTG_CreateMatrix() As Inventor.Matrix
        Try : Return f_Application_TransientGeometry.CreateMatrix : Catch : Err.Clear() : End Try : Return Nothing : End Function
    ''' <summary>
    ''' SetToRotation overwrites the matrix with the rotation (angle in radians about oAxis through
    ''' oCenter) rather than composing it with the existing transform; the Boolean reports whether
    ''' the call succeeded.
    ''' </summary>
    Friend Function f_oTG_Matrix_RotateBy(ByRef oMatrix As Inventor.Matrix, ByVal oRadAngle As Double, ByVal oAxis As Inventor.Vector, ByVal oCenter As Inventor.Point) As Boolean
        Try : oMatrix.SetToRotation(oRadAngle, oAxis, oCenter) : Return True : Catch : Err.Clear() : End Try : Return False : End Function
    ''' <summary>
    ''' oMatrix is changed in place by combining it with oMatrixToTransferBy; False means the call
    ''' threw.
    ''' </summary>
    Friend Function f_oTG_Matrix_TransformBy(ByRef oMatrix As Inventor.Matrix, ByVal oMatrixToTransferBy As Inventor.Matrix) As Boolean
        Try : oMatrix.TransformBy(oMatrixToTransferBy) : Return True : Catch : Err.Clear() : End Try : Return False : End Function
#End Region


    ''' <summary>
    ''' No Try: if g_inventorApplication is Nothing, this throws; f_App_UserInterfaceEvents catches
    ''' that and returns Nothing.
    ''' </summary>
    Friend Function f_App_UserInterfaceManager() As Inventor.UserInterfaceManager
        Dim oUIMNGR As UserInterfaceManager = QuaneRia.g_inventorApplication.UserInterfaceManager
        Return oUIMNGR
    End Function
    Friend Function f_App_UserInterfaceEvents() As Inventor.UserInterfaceEvents
        Try : Return f_App_UserInterfaceManager.UserInterfaceEvents : Catch : Err.Clear() : End Try : Return Nothing : End Function

End Class
