' Wraps Inventor assembly and BOM calls so that most failures come back as Nothing or False
' instead of throwing. A Boolean function that returns Nothing gives False. The main BOM path is
' f_BOM_Read_Tuples: it ends any current transaction and usually opens a new one. It then calls
' f_BOM_View_Activation, which goes through F_BOM_ViewType_Enum to enable a view and map a level
' to a view type, and through f_BOM_View to find that view. It gathers the view's rows and aborts
' the transaction on every exit when oKeepNewStatus is False. The row helpers walk the Parent
' chain from BOMRow to BOMView, BOM and assembly definition.
Imports System.Runtime.InteropServices
Imports Inventor

Partial Friend Class InventorHelpers


    ''' <summary>
    ''' Uses a late-bound Item call, so the index follows the collection's own base (1 for Inventor
    ''' collections). An empty collection, an out-of-range index or a Nothing argument gives
    ''' Nothing.
    ''' </summary>
    Private Function GetDocumentAt(oDocuments As Object, oIndex As Integer) As Inventor.Document

        Try
            Return oDocuments.Item(oIndex)
        Catch
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns True at once when both arguments are the same reference. Otherwise it resolves each
    ''' occurrence to its referenced document and lets f_is_the_Same_Doc decide. Any exception ends
    ''' in False.
    ''' </summary>
    Friend Function f_Assembly_Check_OCCS_are_the_Same(oCC1 As Object, oCC2 As Object) As Boolean

        Try

            If oCC1 Is oCC2 Then Return True

            Dim oCCS(0 To 1) As Inventor.Document

            oCCS(0) = f_Assembly_OCCS_OCC_REF_Doc(oCC1)
            oCCS(1) = f_Assembly_OCCS_OCC_REF_Doc(oCC2)

            Return f_is_the_Same_Doc(oCCS(0), oCCS(1))

        Catch
        End Try

        ' Nothing converted to Boolean is False, so a failure reads the same as "different".
        Return Nothing

    End Function

    ''' <summary>
    ''' Accepts both real occurrences and proxies. Any other type, or an object without a Type
    ''' property, falls through to False.
    ''' </summary>
    Friend Function f_Assembly_Check_OCCSAre_ComponentOccurrenceObject(oSelObj As Object) As Boolean
        Try

            If oSelObj.Type = ObjectTypeEnum.kComponentOccurrenceObject Then Return True
            If oSelObj.Type = ObjectTypeEnum.kComponentOccurrenceProxyObject Then Return True

        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Late-bound property read, so any object that lacks ContainingOccurrence yields Nothing
    ''' rather than an error.
    ''' </summary>
    Friend Function f_Assembly_Object_ContainingOccurrence(oObject As Object) As Object

        Try
            Return oObject.ContainingOccurrence
        Catch
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Acts as a getter and a setter. When a matrix is passed, it is assigned first and then read
    ''' back, so the result is what the occurrence now holds. If the assignment throws, the result
    ''' is Nothing, not the old transformation.
    ''' </summary>
    Friend Function f_Assembly_Occ_Transformation(ByRef oCC As Object, Optional ByRef oMatrix As Inventor.Matrix = Nothing) As Inventor.Matrix
        Try
            If oMatrix IsNot Nothing Then oCC.Transformation = oMatrix
            Return oCC.Transformation
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The proxy comes back only through oResult. If CreateGeometryProxy throws, oResult keeps
    ''' whatever the caller passed in.
    ''' </summary>
    Friend Sub S_Assembly_Proxy_CreateGeometryProxy(ByRef oCC As Inventor.ComponentOccurrence, oGeometry As Object, ByRef oResult As Object)
        Try
            oCC.CreateGeometryProxy(oGeometry, oResult)
        Catch
        End Try

    End Sub

#Region "BOM"

    Friend Function f_BOM_Assembly_get_BOM(oTAssembly As Inventor.AssemblyDocument) As Inventor.BOM
        Try
            ' A document whose definition is not an AssemblyComponentDefinition fails the
            ' DirectCast and gives Nothing.
            Return DirectCast(f_Document_CDEF(oTAssembly), Inventor.AssemblyComponentDefinition).BOM
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' oTAssembly is ByRef because an assembly that is not open is reopened by its full name, and
    ''' the caller's variable is replaced with that document.
    ''' </summary>
    Friend Function f_BOM_View_Activation(ByRef oTAssembly As Inventor.AssemblyDocument, oLevel As Integer) As Inventor.BOMView


        If f_Is_Document_Opened(oTAssembly, String.Empty) = False Then oTAssembly = f_get_Document(oTAssembly.FullDocumentName, False, False, False)

        Dim oTBOM As Inventor.BOM = f_BOM_Assembly_get_BOM(oTAssembly)
        ' This call also switches the BOM's view flags for the level, so it must run before the
        ' lookup below.
        Dim oTBOMViewType As Inventor.BOMViewTypeEnum = F_BOM_ViewType_Enum(oTBOM, oLevel)

        If oTBOMViewType = 0 Then Return Nothing

        Return f_BOM_View(oTBOM, oTBOMViewType)

    End Function

    ''' <summary>
    ''' Reads the enabled flag for structured and parts-only views. Any other view type counts as
    ''' enabled.
    ''' </summary>
    Private Function IsBomViewEnabled(oTBOM As Inventor.BOM, oTBOMViewType As Inventor.BOMViewTypeEnum) As Boolean
        Select Case oTBOMViewType
            Case Inventor.BOMViewTypeEnum.kStructuredBOMViewType
                Return f_BOM_StructuredViewEnabled(oTBOM)
            Case Inventor.BOMViewTypeEnum.kPartsOnlyBOMViewType
                Return f_BOM_PartsOnlyViewEnabled(oTBOM)
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Follows the read/write pattern shared by the flag helpers below. With the default oReadValue
    ''' True it only reads. With False it writes oNewValue and then returns the value read back. The
    ''' property is reached late-bound through CObj.
    ''' </summary>
    Friend Function f_BOM_HideSuppressedComponentsInBOM(oTBOM As Inventor.BOM, Optional oReadValue As Boolean = True, Optional oNewValue As Boolean = True) As Boolean
        Try
            If oReadValue = False Then CObj(oTBOM).HideSuppressedComponentsInBOM = oNewValue
            Return CObj(oTBOM).HideSuppressedComponentsInBOM
        Catch
        End Try
        Return Nothing
    End Function

    Friend Function f_BOM_StructuredViewEnabled(oTBOM As Inventor.BOM, Optional oReadValue As Boolean = True, Optional oNewValue As Boolean = True) As Boolean
        Try
            If oReadValue = False Then
                ' Assigns only when the value differs, so an unchanged flag is never written.
                If oTBOM.StructuredViewEnabled <> oNewValue Then
                    oTBOM.StructuredViewEnabled = oNewValue
                End If
            End If
            Return oTBOM.StructuredViewEnabled
        Catch
        End Try
        Return Nothing
    End Function

    Friend Function f_BOM_StructuredViewFirstLevelOnly(oTBOM As Inventor.BOM, Optional oReadValue As Boolean = True, Optional oNewValue As Boolean = True) As Boolean
        Try
            If oReadValue = False Then
                If oTBOM.StructuredViewFirstLevelOnly <> oNewValue Then
                    oTBOM.StructuredViewFirstLevelOnly = oNewValue
                End If
            End If
            Return oTBOM.StructuredViewFirstLevelOnly
        Catch
        End Try
        Return Nothing
    End Function

    Friend Function f_BOM_PartsOnlyViewEnabled(oTBOM As Inventor.BOM, Optional oReadValue As Boolean = True, Optional oNewValue As Boolean = True) As Boolean
        Try
            If oReadValue = False Then
                If oTBOM.PartsOnlyViewEnabled <> oNewValue Then
                    oTBOM.PartsOnlyViewEnabled = oNewValue
                End If
            End If
            Return oTBOM.PartsOnlyViewEnabled
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Level 1 enables the structured view limited to the first level. Level 2 enables the
    ''' structured view with all levels. Level 3 enables parts-only. Other levels change nothing.
    ''' </summary>
    Friend Function F_BOM_ViewType_Enum(ByRef oTBOM As Inventor.BOM, oLevel As Integer) As Inventor.BOMViewTypeEnum
        Try

            If oLevel = 1 Then
                f_BOM_StructuredViewEnabled(oTBOM, False, True)
                f_BOM_StructuredViewFirstLevelOnly(oTBOM, False, True)
            ElseIf oLevel = 2 Then
                f_BOM_StructuredViewEnabled(oTBOM, False, True)
                f_BOM_StructuredViewFirstLevelOnly(oTBOM, False, False)

            ElseIf oLevel = 3 Then
                f_BOM_PartsOnlyViewEnabled(oTBOM, False, True)
            End If
        Catch
        End Try

        ' Runs even when enabling threw, so a view type is always returned. For example, level 4
        ' enables nothing but still maps to parts-only, because it is greater than 2.
        Return GetBomViewTypeForLevel(oLevel)

    End Function

    ''' <summary>
    ''' Linear scan that returns the first view of the wanted type, or Nothing. It is not inside a
    ''' Try, so an error reading BOMViews reaches the caller.
    ''' </summary>
    Friend Function f_BOM_View(oTBOM As Inventor.BOM, oTBOMViewType As Inventor.BOMViewTypeEnum) As Inventor.BOMView

        Dim oTBOMView As Inventor.BOMView

        For Each oTBOMView In oTBOM.BOMViews

            If oTBOMView.ViewType = oTBOMViewType Then Return oTBOMView

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Climbs row parents recursively until it reaches a BOMView. A parent of any other type, or an
    ''' exception, gives Nothing.
    ''' </summary>
    Friend Function f_BOM_BOMViewOfBOMRow(ByRef oTBOMRow As Inventor.BOMRow) As Inventor.BOMView

        Try

            Dim oTParent As Object = oTBOMRow.Parent

            If TypeOf oTParent Is Inventor.BOMView Then Return DirectCast(oTParent, Inventor.BOMView)
            If TypeOf oTParent Is Inventor.BOMRow Then Return f_BOM_BOMViewOfBOMRow(oTParent)

        Catch
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Keeps climbing while the helper finds a parent row and remembers the last row found. A row
    ''' that already sits directly under a view is returned as itself.
    ''' </summary>
    Friend Function f_BOM_BOMRow_TopMainBOMRowOfChildBOMRow(oChildBoMRow As Inventor.BOMRow) As Inventor.BOMRow

        Dim oMainBOMRow As Object = oChildBoMRow
        Dim oBOMRow As Object = oChildBoMRow

        Do

            oBOMRow = f_BOM_BOMRow_BOMRowOfChildBOMRow(oBOMRow)

            If oBOMRow IsNot Nothing Then
                oMainBOMRow = oBOMRow
            End If

        Loop Until oBOMRow Is Nothing

        Return oMainBOMRow

    End Function

    Friend Function f_BOM_BOMRow_BOMRowOfChildBOMRow(oChildBoMRow As Inventor.BOMRow) As Inventor.BOMRow

        Dim oParent As Object = oChildBoMRow.Parent

        Try
            ' The Type check is inside Try so that a parent without a Type property, or with no
            ' value, gives Nothing.
            If oParent.Type = Inventor.ObjectTypeEnum.kBOMRowObject Then Return oParent
        Catch
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Secondary and tertiary titles default to empty strings and are passed straight to Sort.
    ''' Success gives True; any exception gives False.
    ''' </summary>
    Friend Function f_BOM_BOMView_Sort(ByRef oBOMView As Inventor.BOMView, oPrimaryColumnTitle As String, _
                                                                           Optional oPrimaryColumnAscending As Boolean = True, _
                                                                           Optional oSecondaryColumnTitle As String = "", _
                                                                           Optional oSecondaryColumnAscending As Boolean = True, _
                                                                           Optional oTertiaryColumnTitle As String = "", _
                                                                           Optional oTertiaryColumnAscending As Boolean = True) As Boolean

        Try
            oBOMView.Sort(oPrimaryColumnTitle, oPrimaryColumnAscending, oSecondaryColumnTitle, oSecondaryColumnAscending, oTertiaryColumnTitle, oTertiaryColumnAscending)
            Return True
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same as the sort wrapper above, plus the sort-by-string flag passed to Sort2.
    ''' </summary>
    Friend Function f_BOM_BOMView_Sort2(ByRef oBOMView As Inventor.BOMView, oPrimaryColumnTitle As String, _
                                                                           Optional oPrimaryColumnAscending As Boolean = True, _
                                                                           Optional oSecondaryColumnTitle As String = "", _
                                                                           Optional oSecondaryColumnAscending As Boolean = True, _
                                                                           Optional oTertiaryColumnTitle As String = "", _
                                                                           Optional oTertiaryColumnAscending As Boolean = True, _
                                                                           Optional oSortByString As Boolean = True) As Boolean

        Try
            oBOMView.Sort2(oPrimaryColumnTitle, oPrimaryColumnAscending, oSecondaryColumnTitle, oSecondaryColumnAscending, oTertiaryColumnTitle, oTertiaryColumnAscending, oSortByString)
            Return True
        Catch
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' No return type is declared, so the result is an Object holding True or False.
    ''' oBOMRowsToRenumber defaults to Nothing and is passed through unchanged.
    ''' </summary>
    Friend Function f_BOM_BOMView_Renumber(ByRef oBOMView As Inventor.BOMView, Optional oStartValue As Integer = 1, Optional oIncrement As Integer = 1, Optional oBOMRowsToRenumber As Object = Nothing)

        Try

            oBOMView.Renumber(oStartValue, oIncrement, oBOMRowsToRenumber)
            Return True

        Catch
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Recurses up through parent rows to the top-level row, then resolves the assembly that owns
    ''' the view. There is no Try, so a row with no Parent throws to the caller.
    ''' </summary>
    Friend Function f_Assembly_BOM_Get_Main_Assembly_from_BOMRow(oBOMRow As Inventor.BOMRow) As Inventor.AssemblyDocument

        If oBOMRow.Parent.Type = ObjectTypeEnum.kBOMRowObject Then
            Return f_Assembly_BOM_Get_Main_Assembly_from_BOMRow(oBOMRow.Parent)
        End If

        If oBOMRow.Parent.Type = ObjectTypeEnum.kBOMViewObject Then
            Return GetAssemblyOfBomRow(oBOMRow)
        End If

        Return Nothing

    End Function

    Private Function GetAssemblyOfBomRow(oTBOMRow As Inventor.BOMRow) As Inventor.AssemblyDocument


        Try

            If oTBOMRow.Parent.Type = ObjectTypeEnum.kBOMViewObject Then
                ' The chain casts BOMView.Parent.Parent to the assembly definition and takes its
                ' Parent as the owning assembly document.
                Return DirectCast(DirectCast(oTBOMRow.Parent, Inventor.BOMView).Parent.Parent, Inventor.AssemblyComponentDefinition).Parent
            End If

        Catch
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Unlike the main-assembly lookup, a nested row gives the document of its direct parent row,
    ''' and only when that document is an assembly. A top-level row gives the assembly that owns the
    ''' view.
    ''' </summary>
    Friend Function f_Assembly_BOM_Get_Parent_Assembly_of_BOMRow(oBOMRow As Inventor.BOMRow) As Inventor.AssemblyDocument

        If oBOMRow.Parent.Type = ObjectTypeEnum.kBOMRowObject Then
            Dim oTInvDoc As Inventor.Document = f_Assembly_BOM_BOMRow_REFDoc(oBOMRow.Parent, False)
            If f_Is_Doc_an_Assembly(oTInvDoc) = False Then Return Nothing
            Return DirectCast(oTInvDoc, Inventor.AssemblyDocument)
        End If

        Return GetAssemblyOfBomRow(oBOMRow)

    End Function

    ''' <summary>
    ''' The first non-Nothing definition whose document resolves wins. Only if none does, and
    ''' oUseFileDescriptor is True, is the referenced file descriptor tried.
    ''' </summary>
    Friend Function f_Assembly_BOM_BOMRow_REFDoc(oBOMRow As Inventor.BOMRow, Optional oUseFileDescriptor As Boolean = False) As Inventor.Document

        Try

            Dim oTCDEF As Inventor.ComponentDefinition
            Dim oTInvDoc As Inventor.Document

            For Each oTCDEF In oBOMRow.ComponentDefinitions

                If oTCDEF IsNot Nothing Then

                    oTInvDoc = f_Assembly_BOM_BOMRow_DefDoc(oTCDEF)

                    If oTInvDoc IsNot Nothing Then Return oTInvDoc

                End If
            Next

        Catch
        End Try

        If oUseFileDescriptor = False Then Return Nothing

        Try

            Dim oTFileDescriptor As Object = f_Docs_From_FileDescriptor(oBOMRow.ReferencedFileDescriptor, False)

            ' Takes the first entry of the documents returned for the descriptor.
            Return GetDocumentAt(oTFileDescriptor, 1)

        Catch
        End Try

        Return Nothing

    End Function

    Friend Function f_Assembly_BOM_BOMRow_DefDoc(oTCDEF As ComponentDefinition) As Inventor.Document

        Try
            Return DirectCast(oTCDEF.Document, Inventor.Document)
        Catch
        End Try

        Return Nothing

    End Function

    Friend Function f_BOM_CheckChildsRow(oBOMRow As Inventor.BOMRow) As Boolean

        Try
            ' True when the ChildRows property returns an object. Nothing or an exception gives
            ' False.
            If oBOMRow.ChildRows IsNot Nothing Then Return True
        Catch
        End Try
        Return Nothing

    End Function

    Friend Function f_BOM_ChildsRow(oBOMRow As Inventor.BOMRow) As Inventor.BOMRow

        Try
            ' Item(1) is the first child row. A row with no children throws inside Try and gives
            ' Nothing.
            Return oBOMRow.ChildRows.Item(1)
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Pure mapping with no side effects. 0 gives model data, 1 and 2 give structured, 3 and above
    ''' give parts-only. Negative numbers fall to structured.
    ''' </summary>
    Private Function GetBomViewTypeForLevel(oLevel As Integer) As Inventor.BOMViewTypeEnum
        If oLevel = 0 Then
            Return Inventor.BOMViewTypeEnum.kModelDataBOMViewType
        ElseIf oLevel > 2 Then
            Return Inventor.BOMViewTypeEnum.kPartsOnlyBOMViewType
        Else
            Return Inventor.BOMViewTypeEnum.kStructuredBOMViewType
        End If
    End Function

    ''' <summary>
    ''' oTAssembly is ByRef because view activation may swap in a reopened document. oTAssCount is
    ''' ByRef and handed to AddAllBomRows. With oKeepNewStatus True, no transaction is opened or
    ''' aborted, so the view settings made here stay in place.
    ''' </summary>
    Friend Function f_BOM_Read_Tuples(ByRef oTAssembly As Inventor.AssemblyDocument, Optional oTLevel As Integer = 2, _
                                      Optional ByRef oTAssCount As Integer = 0, _
                                      Optional oKeepNewStatus As Boolean = False) As List(Of Tuple(Of String, Inventor.BOMRow, Inventor.Document, Object, Object))


        Dim oTBOM As Inventor.BOM = f_BOM_Assembly_get_BOM(oTAssembly)
        If oTBOM Is Nothing Then Return Nothing

        Dim oTran As Inventor.Transaction = f_Transaction_CurrentTransaction()
        ' Any current transaction is ended before a new one is started, even when oKeepNewStatus
        ' is True.
        If oTran IsNot Nothing Then S_End_Transaction(oTran)

        If oKeepNewStatus = False Then
            S_Start_Transaction(oTran, False, "CollectTuplesInBOM", oTAssembly)
        End If

        Dim oTList As New List(Of Tuple(Of String, Inventor.BOMRow, Inventor.Document, Object, Object))

        Dim oTBOMView As BOMView = f_BOM_View_Activation(oTAssembly, oTLevel)
        If oTBOMView Is Nothing Then
            ' Each early exit aborts the transaction it opened, just as the normal exit does
            ' below.
            If oKeepNewStatus = False Then S_Transaction_Abort(oTran)
            Return Nothing
        End If

        ' Sets HideSuppressedComponentsInBOM to False before the rows are read.
        f_BOM_HideSuppressedComponentsInBOM(oTBOM, False, False)

        If f_BOM_BOMRowsOfBOMView(oTBOMView) Is Nothing Then
            If oKeepNewStatus = False Then S_Transaction_Abort(oTran)
            Return Nothing
        End If

        AddAllBomRows(oTBOMView.BOMRows, oTList, oTAssCount)

        If oKeepNewStatus = False Then S_Transaction_Abort(oTran)

        Return oTList

    End Function

    ''' <summary>
    ''' Builds a dictionary keyed by each row's document full path. Tuples with no document are
    ''' skipped. With a duplicate path, the first tuple is kept. A Nothing list is caught and gives
    ''' Nothing.
    ''' </summary>
    Friend Function f_BOM_ConvertTupleListToDictionary(oTBOM_Tuples As List(Of Tuple(Of String, Inventor.BOMRow, Inventor.Document, Object, Object))) As Dictionary(Of String, Tuple(Of String, Inventor.BOMRow, Inventor.Document, Object, Object))

        Try
            Dim oNewList As New Dictionary(Of String, Tuple(Of String, Inventor.BOMRow, Inventor.Document, Object, Object))

            For Each oTuple As Tuple(Of String, Inventor.BOMRow, Inventor.Document, Object, Object) In oTBOM_Tuples
                f_BOM_AddTupleToDictionary(oNewList, oTuple)
            Next

            Return oNewList

        Catch
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Item3 holds the document. A duplicate path makes Dictionary.Add throw, which is caught, so
    ''' the function returns False and leaves the existing entry as it was.
    ''' </summary>
    Friend Function f_BOM_AddTupleToDictionary(ByRef oList As Dictionary(Of String, Tuple(Of String, Inventor.BOMRow, Inventor.Document, Object, Object)), oTuple As Tuple(Of String, Inventor.BOMRow, Inventor.Document, Object, Object)) As Boolean
        Try
            Dim oInvDoc As Inventor.Document = oTuple.Item3
            If oInvDoc Is Nothing Then Return False
            Dim oPath As String = oInvDoc.FullDocumentName
            oList.Add(oPath, oTuple)
            Return True
        Catch
        End Try

        Return Nothing


    End Function


#End Region

End Class
