' Reads an Inventor assembly's bill of materials into flat tuple lists and exports tube and pipe
' sub-assemblies to per-assembly folders. On the BOM side, f_BOM_Read_Tuples_Filtered starts
' CollectBomRows, which walks rows recursively, filters them and hands accepted rows to
' AddBomRowTuple. Each tuple holds item number, row, referenced document, occurrences and the
' row's parent, and f_BOMTuples_FindTuples searches them. f_BOM_CurrentBOMStatus captures three
' view flags that f_BOM_ResetBOMStatus restores by array position, so the two must be used as a
' pair. On the export side, the active assembly is scanned for documents carrying the TUPI
' attribute set, and each is exported while its occurrences are in in-place edit.
Imports Inventor
Imports System.Runtime.InteropServices

Partial Friend Class InventorHelpers


#Region "Reader"

    ''' <summary>
    ''' Returns Nothing only if something fails outside the per-row handling, such as a missing view
    ''' whose BOMRows cannot be read. oListOfCheckedDocs is ByRef, so the caller gets back the names
    ''' recorded during the walk. Passing the same list into a second call makes documents already
    ''' seen there be skipped as well. In both dictionaries a value of False skips the row but still
    ''' visits its children, while True drops the row together with its children.
    ''' </summary>
    Friend Function f_BOM_Read_Tuples_Filtered(oTAssembly As Document, oTBOMView As BOMView, Optional oSkipChildRows As Boolean = False, Optional oLibraryPaths As List(Of String) = Nothing, Optional oAddDocOnlyOnce As Boolean = True, Optional ByRef oListOfCheckedDocs As List(Of String) = Nothing, Optional oSkipSkeletons As Boolean = True, Optional oSkipZeroRangeBox As Boolean = True, Optional oSkipVirtuals As Boolean = True, Optional oSkipContentCenterMembers As Boolean = True, Optional oSkipCustomContentCenterMembers As Boolean = False, Optional oIgnoreReadOnly As Boolean = False, Optional oSKipDocs As Dictionary(Of Integer, Boolean) = Nothing, Optional oSKipBOMStructurs As Dictionary(Of BOMStructureEnum, Boolean) = Nothing) As List(Of Tuple(Of String, BOMRow, Document, Object, Object))

        Try

            Dim oTBOM_Tuples As New List(Of Tuple(Of String, BOMRow, Document, Object, Object))
            ' The list is only created when deduplication is on. With oAddDocOnlyOnce False a
            ' Nothing list stays Nothing and is never consulted.
            If oAddDocOnlyOnce Then

                If f_List_CheckListIsNothing(oListOfCheckedDocs) Then
                    oListOfCheckedDocs = New List(Of String)
                End If

            End If
            ' oTAssembly is only passed down the recursion unchanged; the rows themselves come
            ' from the view's BOMRows.
            CollectBomRows(oTAssembly, oTBOMView.BOMRows, oTBOM_Tuples,
                             oSkipChildRows, oLibraryPaths, oAddDocOnlyOnce, oListOfCheckedDocs,
                             oSkipSkeletons, oSkipZeroRangeBox, oSkipVirtuals, oSkipContentCenterMembers,
                             oSkipCustomContentCenterMembers, oIgnoreReadOnly, oSKipDocs, oSKipBOMStructurs)
            Return oTBOM_Tuples

        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Uses two kinds of jump targets. c_SkipRowCheckingChildRowAnyway sits just before the child
    ''' recursion, so the row is left out but its children are still walked.
    ''' c_SkipCureentRowButtCheckChildRow is the Continue For at the loop end, so jumping there
    ''' leaves out both the row and all rows beneath it. oTBomTuples and oListOfCheckedDocs are the
    ''' same list objects at every recursion depth, so results and seen-names accumulate across the
    ''' whole tree.
    ''' </summary>
    Private Sub CollectBomRows(oTAssembly As Document, oTBOMRows As BOMRowsEnumerator, ByRef oTBomTuples As List(Of Tuple(Of String, BOMRow, Document, Object, Object)),
                             oSkipChildRows As Boolean, oLibraryPaths As List(Of String), oAddDocOnlyOnce As Boolean,
                             ByRef oListOfCheckedDocs As List(Of String), oSkipSleketons As Boolean, oSkipZeroRangeBox As Boolean,
                             oSkipVirtualComponents As Boolean, oSkipContentCenterMembers As Boolean,
                             oSkipCustomContentCenterMember As Boolean, oIgnorereadOnly As Boolean, oSKipDocs As Dictionary(Of Integer, Boolean),
                             oSKipBOMStructurs As Dictionary(Of BOMStructureEnum, Boolean))

        Try

            For Each oBOMRow As BOMRow In oTBOMRows

                Try

                    ' Runs once per row at every depth, giving the user interface a chance to
                    ' process messages during long walks.
                    S_App_UserInterfaceManager_DoEvents()

                    Dim oFileName As String
                    Dim oRefDoc As Document = Nothing

                    Dim oBOMStructure As BOMStructureEnum = oBOMRow.BOMStructure
                    ' Example: {kPhantomBOMStructure: False} drops phantom rows but still collects
                    ' their children, while a value of True drops them and their children.
                    ' Structures not in the dictionary fall through to the checks below.
                    If Not f_List_CheckListIsNothingOrEmpty(oSKipBOMStructurs) Then

                        If oSKipBOMStructurs.ContainsKey(oBOMStructure) Then

                            If Not oSKipBOMStructurs.Item(oBOMStructure) Then GoTo c_SkipRowCheckingChildRowAnyway

                            GoTo c_SkipCureentRowButtCheckChildRow

                        End If

                    End If

                    oRefDoc = f_Assembly_BOM_BOMRow_REFDoc(oBOMRow, False)

                    Dim occs As Object = f_BOM_BOMRowComp_oCCs(oBOMRow, oRefDoc)
                    If f_OBJColl_IsNothingOrEmpty(occs) Then GoTo c_SkipCureentRowButtCheckChildRow

                    ' Only the first occurrence of the row is used for the virtual and
                    ' content-center checks, even when the row covers several occurrences.
                    Dim oOCC As Object = occs.Item(1)

                    ' A virtual component is added with its occurrence and then jumps to the loop
                    ' end. The later filters never apply to it, and any child rows are not walked.
                    If f_Assembly_OCCS_OCC_Is_VirtualComponent(oOCC) Then

                        If oSkipVirtualComponents Then GoTo c_SkipCureentRowButtCheckChildRow

                        AddBomRowTuple(oBOMRow, oTBomTuples, 0, oOCC)
                        GoTo c_SkipCureentRowButtCheckChildRow

                    End If

                    If oSkipContentCenterMembers Then

                        If f_Assembly_OCCS_IS_ContentCenterMember(oOCC) Then GoTo c_SkipCureentRowButtCheckChildRow

                    End If

                    If oSkipCustomContentCenterMember Then

                        If f_Document_IS_From_ContentCenter(oRefDoc) Then GoTo c_SkipCureentRowButtCheckChildRow

                    End If

                    If oRefDoc Is Nothing Then
                        GoTo c_SkipCureentRowButtCheckChildRow
                    End If


                    ' Deduplication is keyed on FullDocumentName, while the library and read-only
                    ' checks use FullFileName.
                    Dim oDocFullName As String = oRefDoc.FullDocumentName
                    oFileName = oRefDoc.FullFileName

                    If Not f_String_IsNotEmptyAndNotNothing(oFileName) Then
                        GoTo c_SkipCureentRowButtCheckChildRow
                    End If

                    f_StatusBar(oRefDoc.DisplayName)

                    '//Füge nur ein Mal das Dokument ein
                    If oAddDocOnlyOnce Then
                        ' The name is recorded before the skeleton, range-box, read-only, library
                        ' and type filters run. A document rejected by one of those filters
                        ' therefore still counts as seen, and its later rows are skipped before
                        ' any filter runs again.
                        If Not f_List_CheckListIsNothing(oListOfCheckedDocs) Then
                            If oListOfCheckedDocs.Contains(oDocFullName) Then GoTo c_SkipCureentRowButtCheckChildRow
                            oListOfCheckedDocs.Add(oDocFullName)
                        End If
                    End If

                    '//Füge Skeletons nicht ein
                    If oSkipSleketons Then
                        If f_Document_is_REF_Skeleton(oRefDoc) Then GoTo c_SkipCureentRowButtCheckChildRow
                    End If

                    '//Checkt ob zumindest eine Range-Box besteht
                    If oSkipZeroRangeBox Then
                        ' The value 3 is passed straight to the range-box helper. Rows for which
                        ' that helper reports no values are dropped together with their children.
                        If Not f_Document_RangeBox_HasValues(oRefDoc, 3) Then GoTo c_SkipCureentRowButtCheckChildRow
                    End If

                    ' Despite the flag's name, True drops rows whose file is read-only rather than
                    ' ignoring the read-only state.
                    If oIgnorereadOnly Then
                        If f_Is_File_read_only(oFileName) Then GoTo c_SkipCureentRowButtCheckChildRow
                    End If

                    ' The match is a case-insensitive substring test, not a folder comparison.
                    ' Example: the library path "C:\Lib" matches "c:\lib\bolts\m8.ipt" and also
                    ' "C:\Library2\x.ipt".
                    If Not f_List_CheckListIsNothingOrEmpty(oLibraryPaths) Then
                        Dim oSkipRow As Boolean = False
                        For Each oLibraryPath As String In oLibraryPaths
                            If oFileName.ToLower.Contains(oLibraryPath.ToLower) Then
                                oSkipRow = True
                                Exit For
                            End If
                        Next
                        If oSkipRow Then GoTo c_SkipCureentRowButtCheckChildRow
                    End If


                    '//Fügt eine Liste mit den zu übergehenden Dokumente zu
                    If Not f_List_CheckListIsNothingOrEmpty(oSKipDocs) Then
                        ' The keys of oSKipDocs mean 1 standard assembly, 2 welded assembly, 3
                        ' standard part and 4 sheet metal. In each ElseIf pair only the first
                        ' matching branch runs. If key 1 is absent for a standard assembly, the
                        ' welded test is tried next, and with no match the row is kept.
                        If f_Is_Doc_an_Assembly(oRefDoc) Then
                            If oSKipDocs.ContainsKey(1) AndAlso f_Is_Doc_a_Standard_Assembly(oRefDoc) Then
                                If Not oSKipDocs.Item(1) Then GoTo c_SkipRowCheckingChildRowAnyway
                                GoTo c_SkipCureentRowButtCheckChildRow
                            ElseIf oSKipDocs.ContainsKey(2) AndAlso f_Is_Doc_a_Welded_Assembly(oRefDoc) Then
                                If Not oSKipDocs.Item(2) Then GoTo c_SkipRowCheckingChildRowAnyway
                                GoTo c_SkipCureentRowButtCheckChildRow
                            End If
                        End If
                        If f_Is_Doc_a_Part(oRefDoc) Then

                            If oSKipDocs.ContainsKey(3) AndAlso f_Is_Doc_a_Standard_Part(oRefDoc) Then
                                If Not oSKipDocs.Item(3) Then GoTo c_SkipRowCheckingChildRowAnyway
                                GoTo c_SkipCureentRowButtCheckChildRow
                            ElseIf oSKipDocs.ContainsKey(4) AndAlso f_Is_Doc_a_Sheet_Metal(oRefDoc) Then
                                If Not oSKipDocs.Item(4) Then GoTo c_SkipRowCheckingChildRowAnyway
                                GoTo c_SkipCureentRowButtCheckChildRow
                            End If
                        End If
                    End If

                    ' The level count is passed as the literal 0, so the increment AddBomRowTuple
                    ' applies to its ByRef counter is discarded here.
                    AddBomRowTuple(oBOMRow, oTBomTuples, 0, Nothing)

                    '//Überprüfung der Childrows
c_SkipRowCheckingChildRowAnyway:
c_CheckChildRow:
                    ' Child rows are walked only when oSkipChildRows is False. Accepted rows and
                    ' rows sent to c_SkipRowCheckingChildRowAnyway both reach this point.
                    If Not oSkipChildRows Then
                        If f_BOM_CheckChildsRow(oBOMRow) Then
                            CollectBomRows(oTAssembly, oBOMRow.ChildRows, oTBomTuples,
                             oSkipChildRows, oLibraryPaths, oAddDocOnlyOnce, oListOfCheckedDocs,
                             oSkipSleketons, oSkipZeroRangeBox, oSkipVirtualComponents, oSkipContentCenterMembers, oSkipCustomContentCenterMember, oIgnorereadOnly,
                             oSKipDocs, oSKipBOMStructurs)
                        End If
                    End If

                Catch
                    ' An exception in one row skips the rest of that row and, unless it happened
                    ' inside the recursion, its children too. The loop then carries on with the
                    ' next sibling row.
                    Err.Clear()
                End Try
c_SkipCureentRowButtCheckChildRow:
                Continue For

            Next

        Catch
            Err.Clear()
        End Try


    End Sub

    ''' <summary>
    ''' oBJIndex picks the tuple field to match: 1 compares the item number as a string, 2 compares
    ''' the referenced document (the default), and 3 compares the BOMRow by reference. Any other
    ''' index matches nothing and returns an empty list. Results keep the input order.
    ''' </summary>
    Friend Function f_BOMTuples_FindTuples(oTBOM_Tuples As List(Of Tuple(Of String, BOMRow, Document, Object, Object)), oObjectToLookFor As Object, Optional oBJIndex As Integer = 2) As List(Of Tuple(Of String, BOMRow, Document, Object, Object))

        Try

            Dim oTFoundTuples As New List(Of Tuple(Of String, BOMRow, Document, Object, Object))

            For Each oTBOM_Tuple As Tuple(Of String, BOMRow, Document, Object, Object) In oTBOM_Tuples

                Try

                    Dim oTConditionIsTrue As Boolean = False

                    Select Case oBJIndex

                        Case 1
                            '//Item-Name
                            If f_String_Compare_2Value(oTBOM_Tuple.Item1, oObjectToLookFor, False) Then oTConditionIsTrue = True

                        Case 2
                            '//RefDoc
                            Dim oDoc As Document = TryCast(oObjectToLookFor, Document)
                            ' If the search object is not of the type the index expects, every
                            ' tuple is skipped and the result is an empty list rather than
                            ' Nothing.
                            If oDoc Is Nothing Then Continue For
                            If f_is_the_Same_Doc(oTBOM_Tuple.Item3, oDoc) Then oTConditionIsTrue = True

                        Case 3
                            '//BOMRow
                            Dim oBOMRow As BOMRow = TryCast(oObjectToLookFor, BOMRow)
                            If oBOMRow Is Nothing Then Continue For
                            ' This is a reference comparison, so it only finds the exact BOMRow
                            ' object stored in the tuple.
                            If oTBOM_Tuple.Item2 Is oBOMRow Then oTConditionIsTrue = True

                    End Select

                    If oTConditionIsTrue Then oTFoundTuples.Add(oTBOM_Tuple)

                Catch
                    Err.Clear()
                End Try

            Next

            Return oTFoundTuples


        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

    '//S_BOMView => Lesen der BOMRowsEnumarator aus dem BOMView
    Friend Function f_BOM_BOMRowsOfBOMView(ByRef oTBOMView As BOMView) As BOMRowsEnumerator

        Try

            ' Returns Nothing instead of throwing when the view cannot be read, for example when
            ' it is Nothing.
            Return oTBOMView.BOMRows

        Catch

            Err.Clear()

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Whatever the level, the structured view is switched off, the document is updated and
    ''' rebuilt, and then the view is switched back on and rebuilt again. The parts-only view is
    ''' never touched here. The status tuple from f_BOM_CurrentBOMStatus is thrown away, so the
    ''' state it changes is not restored by this method.
    ''' </summary>
    Friend Function f_BOM_DoReset(ByRef oTAssembly As AssemblyDocument, Optional oTLevel As Integer = 2) As Boolean

        Try

            '// BOM definieren
            Dim oBOM As BOM = f_BOM_Assembly_get_BOM(oTAssembly)

            If oBOM Is Nothing Then Return False

            ' The call is made only for its side effect on the BOM, which includes the
            ' first-argument-True form of the hide-suppressed helper.
            f_BOM_CurrentBOMStatus(oBOM, oTLevel)

            '// BOM-Status  neu setzen und Update durchführen (Nested Komponenten)
            f_BOM_StructuredViewFirstLevelOnly(oBOM, False, False)
            ' The order matters: first-level-only is set before the view is disabled, and in the
            ' second block the view is re-enabled before first-level-only is set.
            f_BOM_StructuredViewEnabled(oBOM, False, False)
            S_App_UserInterfaceManager_DoEvents()
            f_Document_UpdateDocument(oTAssembly)
            f_Document_rebuild(oTAssembly, True)

            '//BOM-Status  neu setzen und Update durchführen (Unten angeführte Komponenten)
            f_BOM_StructuredViewEnabled(oBOM, False, True)
            f_BOM_StructuredViewFirstLevelOnly(oBOM, False, True)
            f_Document_rebuild(oTAssembly, True)
            f_Document_UpdateDocument(oTAssembly)

            Return True

        Catch

            Err.Clear()

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Has no Try, so a failing helper throws to the caller. The enabled flag is read for the view
    ''' type the level maps to, while the other two flags are read through the helpers in their
    ''' first-argument-True form.
    ''' </summary>
    Friend Function f_BOM_CurrentBOMStatus(oTBOM As BOM, Optional oTLevel As Integer = 2) As Tuple(Of Boolean())

        Dim oBOMVIewType As BOMViewTypeEnum = GetBomViewTypeForLevel(oTLevel)

        '//Alle Suppressed Componenten im BOM anzeigen und den aktuelen Status speichern
        Dim oHideSuppressedComponentsInBOM_CurrentStatus As Boolean = f_BOM_HideSuppressedComponentsInBOM(oTBOM, True, True)

        Dim oStructuredviewEnabled_CurrentStatus As Boolean = IsBomViewEnabled(oTBOM, oBOMVIewType)

        Dim oStructuredViewFirstLevelOnly_CurrentStatus As Boolean = f_BOM_StructuredViewFirstLevelOnly(oTBOM, True, True)

        ' The array order is fixed: index 0 is hide-suppressed, 1 is view-enabled and 2 is
        ' first-level-only. f_BOM_ResetBOMStatus reads exactly these positions.
        Return Tuple.Create(New Boolean() {oHideSuppressedComponentsInBOM_CurrentStatus, oStructuredviewEnabled_CurrentStatus, oStructuredViewFirstLevelOnly_CurrentStatus})

    End Function

    ''' <summary>
    ''' Restores the three flags captured by f_BOM_CurrentBOMStatus, then rebuilds and updates the
    ''' document that owns the BOM. An array shorter than three entries, or a Nothing tuple, throws
    ''' inside the Try and gives False.
    ''' </summary>
    Friend Function f_BOM_ResetBOMStatus(ByRef oTBOM As BOM, oCurrentStatusTuple As Tuple(Of Boolean()), Optional oTLevel As Integer = 2) As Boolean

        Try

            ' The returned view type is discarded. The level decides the branch further down
            ' instead.
            GetBomViewTypeForLevel(oTLevel)

            Dim oCurrentStatusArray() As Boolean = oCurrentStatusTuple.Item1

            '//BOM STATUS WIEDERHERSTELLEN

            Dim oResetHideSuppressedComponentsInBOMStatus As Boolean = oCurrentStatusArray(0)
            Dim oResetBOMStructureViewEnabledStatus As Boolean = oCurrentStatusArray(1)
            Dim oResetBOMStructuredViewFirstLevelOnlyStatus As Boolean = oCurrentStatusArray(2)

            ' Flags are restored in the reverse order of their capture: first-level-only, then
            ' view-enabled, then hide-suppressed.
            f_BOM_StructuredViewFirstLevelOnly(oTBOM, False, oResetBOMStructuredViewFirstLevelOnlyStatus)

            ' Levels below 3 restore the structured view and level 3 restores the parts-only view.
            ' Above 3 the view-enabled flag is not restored at all.
            If oTLevel < 3 Then
                f_BOM_StructuredViewEnabled(oTBOM, False, oResetBOMStructureViewEnabledStatus)
            ElseIf oTLevel = 3 Then
                f_BOM_PartsOnlyViewEnabled(oTBOM, False, oResetBOMStructureViewEnabledStatus)
            End If

            f_BOM_HideSuppressedComponentsInBOM(oTBOM, False, oResetHideSuppressedComponentsInBOMStatus)

            f_Document_rebuild(oTBOM.Parent.Document, True)
            f_Document_Update2Document(oTBOM.Parent.Document, False)

            Return True

        Catch

            Err.Clear()

        End Try

        Return False

    End Function

    '//Checken der ChildsBOMRows
    Private Function AddAllBomRows(ByVal oBOMRows As BOMRowsEnumerator, ByRef oTBOM_Tuples As List(Of Tuple(Of String, BOMRow, Document, Object, Object)), ByRef oAssemblyLevelCount As Integer) As Boolean

        ' Adds every row at every depth with no filtering. The ByRef counter is shared by the
        ' whole recursion, so it ends up counting assembly rows across all levels, not depth. It
        ' always returns True, and because there is no Try, exceptions propagate.
        For Each oBOMRow As BOMRow In oBOMRows

            '//Hinzufügen der Infos zum letzten Tuple
            AddBomRowTuple(oBOMRow, oTBOM_Tuples, oAssemblyLevelCount, Nothing)

            '//Überprüfung der Childrows
            If f_BOM_CheckChildsRow(oBOMRow) Then

                AddAllBomRows(oBOMRow.ChildRows, oTBOM_Tuples, oAssemblyLevelCount)

            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' For a virtual occurrence no reference document is resolved, so the tuple's document field
    ''' stays Nothing and no status text or count change happens. In every other case the document
    ''' is fetched with the True flag, unlike the False used in CollectBomRows.
    ''' </summary>
    Private Function AddBomRowTuple(ByVal oBOMRow As BOMRow, ByRef oTBOM_Tuples As List(Of Tuple(Of String, BOMRow, Document, Object, Object)), ByRef oAssemblyLevelCount As Integer, oOCC As Object) As Boolean

        Dim oRefDoc As Document = Nothing

        If Not oOCC Is Nothing Then
            If Not f_Assembly_OCCS_OCC_Is_VirtualComponent(oOCC) Then
                oRefDoc = f_Assembly_BOM_BOMRow_REFDoc(oBOMRow, True)
            End If
        Else
            oRefDoc = f_Assembly_BOM_BOMRow_REFDoc(oBOMRow, True)
        End If

        If Not oRefDoc Is Nothing Then

            f_StatusBar(oRefDoc.DisplayName)

            If f_Is_Doc_an_Assembly(oRefDoc) Then
                ' Only rows whose referenced document is an assembly raise the counter.
                oAssemblyLevelCount = oAssemblyLevelCount + 1
            End If

        End If

        Try

            ' Tuple layout: Item1 item number, Item2 row, Item3 referenced document or Nothing,
            ' Item4 the result of f_BOM_BOMRowComp_oCCs, Item5 the row's Parent.
            Dim oTBOM_Tuple As Tuple(Of String, BOMRow, Document, Object, Object) = Tuple.Create(oBOMRow.ItemNumber, oBOMRow, oRefDoc, f_BOM_BOMRowComp_oCCs(oBOMRow, oRefDoc), oBOMRow.Parent)

            oTBOM_Tuples.Add(oTBOM_Tuple)

            Return True

        Catch ex As Exception

            ' A failure here is shown on the status bar and reported as False, and no tuple is
            ' added.
            f_StatusBar("ERROR: " & ex.Message)

            Err.Clear()

        End Try

        Return False

    End Function

    ''' <summary>
    ''' The row's own ComponentOccurrences are tried first. FindOccurrencesForRow is used only when
    ''' that path fails or yields Nothing and a document was supplied. Without a document, a failure
    ''' returns Nothing.
    ''' </summary>
    Friend Function f_BOM_BOMRowComp_oCCs(oBOMRow As BOMRow, Optional oTDoc As Document = Nothing) As Object

        Try

            '//Ermittelt die ComponentOccurence mit demselben RefDoc
            Dim oOCCs As ComponentOccurrencesEnumerator = oBOMRow.ComponentOccurrences
            Dim oTmpOcc As ObjectCollection = f_OBJColl_CopyValuesFromOBJEnumsToObJColl(oOCCs)
            S_OBJColl_UpdateIfEmpty(oTmpOcc)
            If Not oTmpOcc Is Nothing Then Return oTmpOcc


        Catch
            Err.Clear()
        End Try

        '//Sollte ein bestimmtes Assembly vorgegeben sein, dann greife ich auch auf dieses zurück
        If Not oTDoc Is Nothing Then Return FindOccurrencesForRow(oBOMRow, oTDoc)

        Return Nothing

    End Function

    ''' <summary>
    ''' Looks in the assembly that owns the row for the occurrences referencing oTDoc. It returns
    ''' Nothing when that assembly cannot be found or the lookup throws.
    ''' </summary>
    Private Function FindOccurrencesForRow(ByVal oTBOMRow As BOMRow, ByVal oTDoc As Document) As ObjectCollection

        Try

            Dim oAssembly As AssemblyDocument = f_Assembly_BOM_Get_Parent_Assembly_of_BOMRow(oTBOMRow)
            If oAssembly Is Nothing Then Return Nothing

            Return f_Assembly_OCCurrences_of_RefDoc(oAssembly, oTDoc, True)

        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

#End Region

#Region "Tubes Pipes"

    '//Tuples Pipes =>  überprüft, ob es sich um die Top-Level-Assembly handelt;
    Friend Function f_TubesPipes_IsTopLevelAss(oTDoc As Document) As Boolean

        Try

            ' A document counts only when it passes the tube and pipe interest check and has a
            ' TUPI set with both attributes. Any exception also yields False.
            If Not f_Document_HasInterest_Tube_Pipe(oTDoc) Then Return False

            '//Checkt ob das Attribute "TUPI" vorhanden ist
            Dim oAttribSet As AttributeSet = FindTubeAttributeSet(oTDoc)
            If oAttribSet Is Nothing Then Return False

            Return HasBothTubeAttributes(oAttribSet)


        Catch
            Err.Clear()
        End Try

        Return False

    End Function

    '//Tuples Pipes =>  Lies das Attributset Tupi aus
    Private Function FindTubeAttributeSet(oTDoc As Document) As AttributeSet

        ' Repeats the interest check, so it can be called on its own. Unlike its neighbours, its
        ' Catch does not clear Err.
        Try

            If Not f_Document_HasInterest_Tube_Pipe(oTDoc) Then Return Nothing

            '//AttributeSetCheck
            Dim oCDEF As ComponentDefinition = f_Document_CDEF(oTDoc)
            Dim oAttribSets As AttributeSets = f_Object_AttributeSets(oCDEF)

            Dim oTmpAttribSetName As String = "TUPI"
            If Not f_Object_AttributeSets_NameIsUsed(oAttribSets, oTmpAttribSetName) Then Return Nothing

            Return f_AttributeSet(oAttribSets, oTmpAttribSetName)

        Catch
        End Try

        Return Nothing

    End Function

    '//Tuples Pipes =>  Lies das Attribute Bauteilart aus
    Private Function GetFirstTubeAttribute(oAttrSet As AttributeSet) As Attribute

        Try

            ' Name lookups are exact strings, so renaming an attribute changes which documents are
            ' treated as tube top-level assemblies.
            Dim oTmpAttributeName As String = "Bauteilart"

            Return f_Attribute(oAttrSet, oTmpAttributeName)

        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

    '//Tuples Pipes =>  Lies das Attribute "Bauteilnummer" aus
    Private Function GetSecondTubeAttribute(oAttrSet As AttributeSet) As Attribute

        Try

            Dim oTmpAttributeName As String = "Bauteilnummer"

            Return f_Attribute(oAttrSet, oTmpAttributeName)

        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function


    '//Tubes Pipes => Checkt die Component of Interest	
    Private Function HasBothTubeAttributes(oAttribSet As AttributeSet) As Boolean

        ' Both lookups always run, because Or does not short-circuit. The attribute values
        ' themselves are never checked, only that the attributes exist.
        Dim oATTRIBTyp As Attribute = GetFirstTubeAttribute(oAttribSet)

        Dim oAttribTyp_B1 As Attribute = GetSecondTubeAttribute(oAttribSet)

        If oATTRIBTyp Is Nothing Or oAttribTyp_B1 Is Nothing Then Return False

        Return True

    End Function

    '//Tubes Pipes => Exportiert die Datein fürs Tubes Pipes
    Friend Function f_TubesPipes_Export_BendingMachineOutputs(Optional oMainExPath As String = "", Optional oFolderName As String = "Tubes_Export") As Boolean

        ' Returns the balloon-tip result when nothing qualifies. It returns False on the first
        ' failed export, leaving later assemblies unprocessed, and True otherwise.
        Dim oActiveDoc As Document = f_Document_ActiveDocument()

        Dim oTActiveCDEF As ComponentDefinition = f_Document_CDEF(oActiveDoc)

        ' The export runs from an assembly that contains tube top-level assemblies, never from one
        ' of them directly, nor from a part.
        If Not f_Is_Doc_an_Assembly(oActiveDoc) OrElse f_TubesPipes_IsTopLevelAss(oActiveDoc) Then
            Return f_BalloonTips_Simplified("Es befinden sich keine Top-Level Assemblies im Inputfile.")
        End If

        ' The search covers every document referenced at any depth of the active assembly.
        Dim oTopLAssemblyDocs As ObjectCollection = CollectTopLevelTubeAssemblies(oActiveDoc)
        If oTopLAssemblyDocs Is Nothing Then
            Return f_BalloonTips_Simplified("Es befinden sich keine Top-Level Assemblies im Inputfile.")
        End If

        Dim oTSS As SelectSet = Nothing

        Dim oTAssemblyDoc As AssemblyDocument = Nothing

        For Each oAssemblyDoc As AssemblyDocument In oTopLAssemblyDocs

            ' Each tube assembly is looked up from the active document, not from the last parent.
            oTActiveCDEF = f_Document_CDEF(oActiveDoc)
            ' The CDEF is reset on each pass because the Else branch below replaces it with the
            ' parent assembly's CDEF.
            Dim oAssemblyDocOccs = f_Assembly_oCCS_Alloccurences_of_Document(oTActiveCDEF, oAssemblyDoc)
            If oAssemblyDocOccs Is Nothing Then Continue For

            Dim oFirstOcc = f_Assembly_OCCS_FirstOCC_OfDocument(oTActiveCDEF, oAssemblyDoc)
            If oFirstOcc Is Nothing Then Continue For

            Dim oParentOcc = f_OCCS_Occ_ParentOccurrence(oFirstOcc)
            ' With no parent occurrence the tube assembly sits directly in the active document,
            ' whose selection set is used. Otherwise the parent occurrence's document supplies
            ' both the selection set and the CDEF.
            If oParentOcc Is Nothing Then

                oTAssemblyDoc = oActiveDoc
                oTSS = f_Document_SelectSet(oTAssemblyDoc)

            Else

                oTAssemblyDoc = f_Assembly_OCCS_OCC_REF_Doc(oParentOcc)
                ' The parent document is fetched again by its FullDocumentName, and a failed fetch
                ' leaves it Nothing, so the pass is skipped.
                If oTAssemblyDoc IsNot Nothing Then oTAssemblyDoc = f_get_Document(oTAssemblyDoc.FullDocumentName, True, False, False)
                oTSS = f_Document_SelectSet(oTAssemblyDoc)


                oTActiveCDEF = f_Document_CDEF(oTAssemblyDoc)

            End If

            If oTAssemblyDoc Is Nothing Then Continue For


            ' The resolved path is written back into oMainExPath, so the next assembly in the loop
            ' receives this result as its input path instead of the caller's original value.
            oMainExPath = f_Path_FromDocumentOrDefault_SetDefaultPath(oFolderName, oMainExPath, oTAssemblyDoc)

            If f_String_IsNotEmptyAndNotNothing(oMainExPath) Then

                If Not ExportTubeAssembly(oTActiveCDEF, oTSS, oAssemblyDoc, oMainExPath) Then Return False

            End If
        Next

        Return True

    End Function

    '//Sucht nach den Top-Level-Assemblies im Dokument
    Private Function CollectTopLevelTubeAssemblies(oTDoc As AssemblyDocument) As ObjectCollection

        ' Collects each referenced assembly that passes f_TubesPipes_IsTopLevelAss, which includes
        ' nested ones at any depth.
        Dim oTopLevelAssemblyDocs As ObjectCollection = f_OBJColl_Create_New_OBJColl()

        For Each oDoc As Document In oTDoc.AllReferencedDocuments

            If f_Is_Doc_an_Assembly(oDoc) AndAlso f_TubesPipes_IsTopLevelAss(oDoc) Then
                S_OBJColl_add_OBJ(oTopLevelAssemblyDocs, oDoc)
            End If

        Next

        S_OBJColl_UpdateIfEmpty(oTopLevelAssemblyDocs)

        Return oTopLevelAssemblyDocs

    End Function

    ''' <summary>
    ''' Enters in-place edit on the assembly's first occurrence, then on each tube sub-assembly
    ''' found in it in turn. Each sub-assembly gets its own subfolder under the assembly's process
    ''' folder, where its leaf tube documents are exported in the CopyDesignWithParameterValues
    ''' mode. Each sub-assembly edit is left back to its parent, and the outer edit is left to the
    ''' top.
    ''' </summary>
    Private Function ExportTubeAssembly(oTActiveCDEF As ComponentDefinition, oTSelectSet As SelectSet, oTAssemblyDoc As AssemblyDocument, ByVal oTExportPath As String) As Boolean

        Dim oTProcessPath As String = GetExportFolder(oTAssemblyDoc, oTExportPath)
        ' This first collection serves only as a guard and is collected again after edit mode has
        ' been entered.
        If CollectTubeOccurrences(oTAssemblyDoc) Is Nothing Then Return False
        Dim oTmpOCC As Object = f_Assembly_OCCS_FirstOCC_OfDocument(oTActiveCDEF, oTAssemblyDoc)
        If oTmpOCC Is Nothing Then Return False

        ' Edit mode has to be active before the sub-assembly occurrences are looked up and edited
        ' below.
        f_OCCS_Occ_Edit(oTmpOCC)

        Dim oAllOccurrences As ObjectCollection = CollectTubeOccurrences(oTAssemblyDoc)
        If oAllOccurrences Is Nothing Then Return False

        Dim oOCCFolder As String = String.Empty

        For Each oSubAssemblyDoc As Document In oAllOccurrences

            f_StatusBar(oSubAssemblyDoc.DisplayName)

            Dim oTmpSubAssyOCC As Object = f_Assembly_OCCS_FirstOCC_OfDocument(oTActiveCDEF, oSubAssemblyDoc)
            f_OCCS_Occ_Edit(oTmpSubAssyOCC)

            ' With True the collection uses AllLeafOccurrences, so it covers the deepest
            ' occurrences, not the first level. A sub-assembly with no tube leaves is left and
            ' skipped without creating a folder.
            Dim oTExportDocs As ObjectCollection = CollectTubeOccurrences(oSubAssemblyDoc, True)
            If oTExportDocs Is Nothing Then
                f_OCCS_Occ_ExitEdit(oTmpSubAssyOCC, ExitTypeEnum.kExitToParent)
                Continue For
            End If

            oOCCFolder = String.Empty

            oOCCFolder = GetExportFolder(oSubAssemblyDoc, oTProcessPath)


            '//Create SubFolder
            If Not f_Directory_create_or_check(oOCCFolder) Then
                f_BalloonTips_Simplified("Folder kann nicht erstellt werden: " & oOCCFolder)
                Return False
            End If

            '//Save Files as IPT
            If Not ExportAssemblyOccurrences(oTActiveCDEF, oTSelectSet, oTExportDocs, oOCCFolder, "CopyDesignWithParameterValues") Then
                f_BalloonTips_Simplified("Folger kann nicht erstellt werden!")
                Return False
            End If

            ' Leaving to the parent returns the edit context to the outer tube assembly before the
            ' next sub-assembly is entered.
            f_OCCS_Occ_ExitEdit(oTmpSubAssyOCC, ExitTypeEnum.kExitToParent)

        Next

        ' kExitToTop leaves every remaining edit level and returns to the top-level document.
        f_OCCS_Occ_ExitEdit(oTmpOCC, ExitTypeEnum.kExitToTop)

        ' Only the last subfolder assigned in the loop is opened. If no sub-assembly got that far,
        ' the string passed is empty.
        f_Start_Process(oOCCFolder)

        Return True

    End Function

    '//ComponentOccurences
    Private Function CollectTubeOccurrences(oTmpAssemblyDoc As AssemblyDocument, Optional ByVal oSearchOnlyFirstLevel As Boolean = False) As ObjectCollection

        ' When oSearchOnlyFirstLevel is False, only the direct occurrences are scanned. Each
        ' referenced document passing the tube and pipe interest check is added once per
        ' qualifying occurrence.
        Dim oOCCS As Object = Nothing

        Dim oTObJColl As ObjectCollection = f_OBJColl_Create_New_OBJColl()

        Dim oAsDef As ComponentDefinition = f_Document_CDEF(oTmpAssemblyDoc)
        If oSearchOnlyFirstLevel Then
            oOCCS = oAsDef.Occurrences.AllLeafOccurrences()
        Else
            oOCCS = oAsDef.Occurrences
        End If

        If oOCCS Is Nothing Then Return Nothing

        For Each oOcc As Object In oOCCS

            ' Occurrences for which the suppression helper returns True are left out before their
            ' document is resolved.
            If f_OCCS_Occ_Suppress(oOcc, False, False) Then Continue For

            Dim oRefDoc As Document = f_Assembly_OCCS_OCC_REF_Doc(oOcc)
            If oRefDoc Is Nothing Then Continue For

            '//Schneidet alle anderen RefDocs raus
            If Not f_Document_HasInterest_Tube_Pipe(oRefDoc) Then Continue For

            S_OBJColl_add_OBJ(oTObJColl, oRefDoc)

        Next

        ' The result is returned after the empty-collection step, and callers treat a Nothing
        ' result as finding no tube documents.
        S_OBJColl_UpdateIfEmpty(oTObJColl)

        Return oTObJColl

    End Function

#End Region

End Class
