' Wraps Inventor API calls on drawings and on document parameters in small helpers, most of which
' catch every exception, clear the Err object and return a fallback (False, Nothing, 0,
' String.Empty, -1 or the model parameter type) instead of throwing. The drawing helpers save as
' Inventor DWG and confirm the save by checking that the file exists, collect the documents
' referenced on each sheet, search a workspace or model folder for a matching drawing, and save a
' new drawing according to the model's type. The invoked actions each build a worker, some from a
' rules dictionary, and report whether it ran. The parameter helpers get the document's Parameters
' through f_Document_Parameters and add find, read, write, add, delete and list operations on it.
' The by-name variants go through f_AI_Param_Find, so a missing name gives the same fallback as a
' failed call.
Partial Friend Class InventorHelpers

#Region "DrawingDocument"
    ''' <summary>
    ''' Checks if the given file is an Inventor dwg/idw file.
    ''' </summary>
    Friend Function f_Drawing_is_an_Inventor_DWG(oTDrawDoc As Inventor.DrawingDocument) As Boolean
        ' Any exception, such as a Nothing document, is swallowed, so False means either "not an
        ' Inventor DWG" or "could not be read", and callers cannot tell the two apart.
        Try
            If oTDrawDoc.IsInventorDWG Then
                Return True
            End If
        Catch
            ' Clears the Err object that the Catch filled, so later code that checks Err does not
            ' see this handled failure.
            Err.Clear()
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Saves a copy of given drawing document as DWG/IDW file.
    ''' </summary>
    ''' <paramref name="oTDoc">Drawing document.</paramref>
    ''' <paramref name="oFullFileName">New file name.</paramref>
    ''' <paramref name="oSaveCopyAs">True = SaveCopyAs False = SaveAs</paramref>
    Friend Function f_Drawing_SaveAsInventorDWG(ByRef oTDoc As Inventor.DrawingDocument, oFullFileName As String, oSaveCopyAs As Boolean) As Boolean
        Try
            ' oSaveCopyAs is passed straight to Inventor: True writes a copy and leaves the open
            ' document on its current file, False rebinds the document to the new name; the ByRef
            ' document is never reassigned here.
            oTDoc.SaveAsInventorDWG(oFullFileName, oSaveCopyAs)
        Catch
            Err.Clear()
            Return False
        End Try
        ' A failed save returns False. Otherwise success is judged by whether a file exists at the path
        ' afterwards. A file that was already at that path also counts as success.
        Return f_File_exists(oFullFileName)
    End Function


    ''' <summary>
    ''' Returns a ObjectCollection with references to all documents used by views in a drawing document.
    ''' </summary>
    Friend Function f_Drawing_RefDocsFromDViewsAllSheets(ByVal oTDrawDoc As Inventor.DrawingDocument) As Inventor.ObjectCollection

        ' Check, if there is at least a sheet in the drawing.
        If oTDrawDoc.Sheets.Count < 1 Then
            ' A drawing with no sheets gives Nothing rather than an empty collection, so callers
            ' must check for Nothing as well as for an empty result.
            Return Nothing
        Else

            ' Loop through all sheets and add referenced docs to ObjectCollection
            Dim oRefDocCol As Inventor.ObjectCollection
            oRefDocCol = f_OBJColl_Create_New_OBJColl()

            ' f_Sheet_REFDoc returns a single Document, so each sheet adds at most one entry,
            ' whatever number of views or models the sheet holds.
            For Each oSheet As Inventor.Sheet In oTDrawDoc.Sheets
                Dim oRefDoc As Inventor.Document = f_Sheet_REFDoc(oSheet)

                ' Sheets for which the helper finds no document are skipped; with three sheets
                ' where one has no reference, the collection gets two entries.
                If oRefDoc IsNot Nothing Then
                    S_OBJColl_add_OBJ(oRefDocCol, oRefDoc)
                End If

            Next

            S_OBJColl_UpdateIfEmpty(oRefDocCol)

            Return oRefDocCol

        End If


    End Function

    ''' <summary>
    ''' Gibt den Pfad zur passenden Zeichnung der Datei in Inventor zurück. Bevorzugt wird ein Pfad , in dem Baugruppe und Zeichnung gleichnamig sind. Werden keine Zeichnungen gefunden, wird String.Empty zurückgegeben, sonst wird der Zeichnungspfad zurückgegeben.
    ''' </summary>
    Friend Function f_Drawing_CheckForExistingDrawingFile(oTModelDoc As Inventor.Document, Optional oUseWorkSpace As Boolean = False, Optional oSubFolders As Boolean = False) As String
        ' The whole search sits in one Try, so any exception from the helpers below ends in
        ' String.Empty.
        Try
            'BaugruppenColl erstellen
            Dim oDocColl As Inventor.ObjectCollection = f_OBJColl_Create_New_OBJColl()
            ' The model is wrapped in a one-element collection because the search helper takes a
            ' collection; that is why only index 0 of its result is read further down.
            S_OBJColl_add_OBJ(oDocColl, oTModelDoc)

            Dim oMissingDrawings As List(Of Tuple(Of Inventor.Document, String())) = New List(Of Tuple(Of Inventor.Document, String()))
            Dim oProjectFolderPath As String = String.Empty
            If oUseWorkSpace Then oProjectFolderPath = f_Active_Project_WorkSpacePath()            'Projektpfad auslesen

            ' When the workspace path read above is not an existing directory, the search falls
            ' back to the folder that holds the model's own file.
            If Not f_Directory_exists(oProjectFolderPath) Then
                oProjectFolderPath = f_File_Path(oTModelDoc.FullFileName(), False)
            End If

            ' Whatever the list's name says, the code below treats each tuple's string array as
            ' candidate drawing paths for that tuple's document.
            oMissingDrawings = f_Drawing_CheckForExistingDrawingDocuments(oDocColl, oProjectFolderPath, oSubFolders, True, String.Empty)

            ' No result from the search means no drawing was found, reported as String.Empty.
            If f_List_CheckListIsNothingOrEmpty(oMissingDrawings) Then Return String.Empty


            Dim oDrawingPathArray() As String = f_Drawing_ChooseRefDrawing(oTModelDoc, oMissingDrawings(0).Item2)


            ' This path returns Nothing, while the no-candidate and error paths return
            ' String.Empty, so a caller that needs to tell these outcomes apart must compare
            ' against both.
            If oDrawingPathArray Is Nothing Then Return Nothing


            ' One path is picked from the chosen candidates and returned unchanged.
            Dim oCurrentDrawingPath As String = f_Drawing_Get_theMostrelevantDrawingPathOFMoreDrawings(oTModelDoc, oDrawingPathArray)


            Return oCurrentDrawingPath


        Catch
            Err.Clear()
        End Try

        'Fehlerfall
        Return String.Empty
    End Function

#End Region

#Region "Drawing Creation"

    ''' <summary>
    ''' Saves a new drawing only when the model's type matches an enabled flag and returns the saved
    ''' path, or String.Empty if no branch runs. There is no Try, so exceptions reach the caller.
    ''' And does not short-circuit, so the type checks run even when the flag is False. Example: an
    ''' assembly with t_SaveAskAss False returns String.Empty and leaves the drawing unsaved.
    ''' </summary>
    Friend Function f_Drawing_DrawingCreation_SaveDrawing(ByVal oDDoc As Inventor.DrawingDocument, ByVal oTDoc As Inventor.Document, Optional t_SaveAskAss As Boolean = True, Optional t_SaveAskSM As Boolean = True, Optional t_SaveAskSP As Boolean = True) As String
        Dim tPath As String = String.Empty

        If f_Is_Doc_an_Assembly(oTDoc) And t_SaveAskAss Then
            tPath = f_Document_Drawing_SaveAs(oDDoc, oTDoc, True, String.Empty, String.Empty)           'save Drawing like Assembly -> overwrite always
        End If

        ' Checked separately from the assembly branch, so a document that passed both type checks
        ' would be saved in both branches.
        If f_Is_Doc_a_Part(oTDoc) Then
            If f_Is_Doc_a_Sheet_Metal(oTDoc) And t_SaveAskSM Then
                tPath = f_Document_Drawing_SaveAs(oDDoc, oTDoc, True, String.Empty, String.Empty)       'save Drawing like Sheetmetal-Part -> overwrite always
            End If

            ' If a part passes both the sheet-metal check and this one, the drawing is saved twice
            ' and the path from this second save is returned.
            If f_Is_Doc_a_Standard_Part(oTDoc) And t_SaveAskSP Then
                tPath = f_Document_Drawing_SaveAs(oDDoc, oTDoc, True, String.Empty, String.Empty)       'save Drawing like Standard-Part -> overwrite always
            End If
        End If

        Return tPath

    End Function

#End Region

#Region "Invoked Actions"
    ''' <summary>
    ''' Executes SlotMidAxisWorker on the active assembly
    ''' </summary>
    ''' <returns></returns>
    Friend Function f_AI_Slot_CreateMidAxis() As Boolean
        Try
            Dim oWorker As New SlotMidAxisWorker
            ' True only means BM_SMA_Start returned without throwing; no worker result is checked.
            oWorker.BM_SMA_Start(0, False)
            Return True
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Applies BrowserNodeSet to assembly doc nodes based on rules.
    ''' </summary>
    Friend Function f_AI_Assembly_RearrangeBrowserNodes(oAssDoc As Inventor.AssemblyDocument, oRules As Dictionary(Of String, Object)) As Boolean
        Try
            Dim oWorker As BNodeRearrangeWorker = New BNodeRearrangeWorker(oAssDoc, oRules)
            ' Run's Boolean is passed through, and an exception from the constructor or from Run
            ' gives False.
            Return oWorker.Run()
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Triggers replacement of old drawing titleblocks with new ones specified in rules.
    ''' </summary>
    Friend Function f_AI_Draw_ReplaceTitleBlocks(oRules As Dictionary(Of String, Object)) As Boolean
        Try


            Dim oWorker As ReplaceTitleBlockWorker = New ReplaceTitleBlockWorker(oRules)
            ' Any value Run returns is not used, so True here only means no exception occurred.
            oWorker.Run()

            Return True
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Runs AutoSaveWorker based on rules.
    ''' </summary>
    Friend Function f_AI_App_AutoSaveDocuments(oRules As Dictionary(Of String, Object)) As Boolean
        Try
            Dim oWorker As AutoSaveWorker = New AutoSaveWorker(oRules)

            ' Passes through Run's result; an exception gives False.
            Return oWorker.Run()
        Catch
            Err.Clear()
        End Try

        Return False
    End Function


    ''' <summary>
    ''' Changes the visibility of components to rules states.
    ''' </summary>
    Friend Function f_AI_Vis_CCBulkSetState(oRules As Dictionary(Of String, Object)) As Boolean
        Try
            Dim oWorker As VisualityWorker = New VisualityWorker(oRules)
            ' Passes through Run's result; an exception gives False.
            Return oWorker.Run()

        Catch
            Err.Clear()
        End Try

        Return False
    End Function

#End Region

#Region "Inventor Parameters"

#Region "Document Parameters"

    Friend Function f_AI_Param_GetParameters(oTDoc As Inventor.Document) As Inventor.Parameters
        Try
            ' The other parameter helpers call f_Document_Parameters directly and test its result
            ' for Nothing; this wrapper also turns its exceptions into Nothing.
            Return f_Document_Parameters(oTDoc)
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

#End Region

#Region "Collection Inspection"

    Friend Function f_AI_Param_Count(oParameters As Inventor.Parameters) As Integer
        Try
            ' Returns 0 both for an empty collection and when the call fails, for example on a
            ' Nothing argument.
            Return oParameters.Count
        Catch
            Err.Clear()
        End Try
        Return 0
    End Function

    Friend Function f_AI_Param_ListNames(oTDoc As Inventor.Document) As List(Of String)
        Try
            Dim oParams As Inventor.Parameters = f_Document_Parameters(oTDoc)
            ' Nothing means no Parameters collection; an empty list means the collection exists
            ' but holds no parameters.
            If oParams Is Nothing Then Return Nothing

            Dim oNames As New List(Of String)
            ' If reading any parameter throws, the partly filled list is dropped and Nothing is
            ' returned.
            For Each oParam As Inventor.Parameter In oParams
                oNames.Add(oParam.Name)
            Next

            Return oNames

        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

#End Region

#Region "Find"

    Friend Function f_AI_Param_Find(oTDoc As Inventor.Document, oPName As String) As Inventor.Parameter
        Try
            Dim oParams As Inventor.Parameters = f_Document_Parameters(oTDoc)
            ' Lets f_AI_Param_Find be called with any document: an unavailable collection gives
            ' Nothing instead of an exception.
            If oParams Is Nothing Then Return Nothing
            Return f_Parameters_Get_Param(oParams, oPName)
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_AI_Param_Exists(oTDoc As Inventor.Document, oPName As String) As Boolean
        Try
            ' Existence is simply a non-Nothing result from f_AI_Param_Find, which already
            ' swallows its own errors, so an error also reads as "does not exist".
            Return f_AI_Param_Find(oTDoc, oPName) IsNot Nothing
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

#End Region

#Region "Read"

    Friend Function f_AI_Param_GetValue(oParam As Inventor.Parameter) As Double
        Try
            Return oParam._Value
        Catch
            Err.Clear()
        End Try

        ' The fallback 0 is also a valid parameter value, so a caller cannot tell a failure from a
        ' real zero.
        Return 0
    End Function

    Friend Function f_AI_Param_GetValueByName(oTDoc As Inventor.Document, oPName As String) As Double
        Try
            Dim oParam As Inventor.Parameter = f_AI_Param_Find(oTDoc, oPName)
            ' A missing parameter also gives 0, with the same ambiguity as a failed read.
            If oParam Is Nothing Then Return 0

            Return f_AI_Param_GetValue(oParam)

        Catch
            Err.Clear()
        End Try

        Return 0
    End Function

    Friend Function f_AI_Param_GetExpression(oParam As Inventor.Parameter) As String
        Try
            Return oParam.Expression
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_AI_Param_GetExpressionByName(oTDoc As Inventor.Document, oPName As String) As String
        Try
            Dim oParam As Inventor.Parameter = f_AI_Param_Find(oTDoc, oPName)
            ' A missing name and a failed read both give Nothing.
            If oParam Is Nothing Then Return Nothing

            Return f_AI_Param_GetExpression(oParam)

        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_AI_Param_GetUnits(oParam As Inventor.Parameter) As String
        Try
            Return oParam.Units
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_AI_Param_GetComment(oParam As Inventor.Parameter) As String
        Try
            Return oParam.Comment
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_AI_Param_GetName(oParam As Inventor.Parameter) As String
        Try
            Return oParam.Name
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_AI_Param_GetParameterType(oParam As Inventor.Parameter) As Inventor.ParameterTypeEnum
        Try
            Return oParam.ParameterType
        Catch
            Err.Clear()
        End Try

        ' The fallback is a real enum member, so a failure looks like a model parameter; callers
        ' needing certainty should check the parameter's own type.
        Return Inventor.ParameterTypeEnum.kModelParameterType
    End Function

    Friend Function f_AI_Param_GetPrecision(oParam As Inventor.Parameter) As Integer
        Try
            Return oParam.Precision
        Catch
            Err.Clear()
        End Try

        ' Precision counts digits, so -1 cannot be a real value and lets callers detect a failed
        ' read.
        Return -1
    End Function

    Friend Function f_AI_Param_GetTolerance(oParam As Inventor.Parameter) As Inventor.Tolerance
        Try
            Return oParam.Tolerance
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_AI_Param_GetToleranceInfo(oParam As Inventor.Parameter) As String
        Try
            ' CObj makes this a late-bound call resolved at run time; if the object has no
            ' ToleranceInfo_String member, the resulting exception is caught and Nothing is
            ' returned.
            Return CStr(CObj(oParam).ToleranceInfo_String)
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_AI_Param_GetModelValue(oParam As Inventor.Parameter) As Double
        Try
            Return oParam.ModelValue
        Catch
            Err.Clear()
        End Try

        ' As with the plain value, 0 here cannot be told apart from a real model value of zero.
        Return 0
    End Function

    Friend Function f_AI_Param_IsExposedAsProperty(oParam As Inventor.Parameter) As Boolean
        Try
            Return oParam.ExposedAsProperty
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

#End Region

#Region "Write"

    Friend Function f_AI_Param_SetValue(oParam As Inventor.Parameter, oValue As Double) As Boolean
        Try
            ' Only the parameter is changed; this helper makes no document update call, so
            ' rebuilding the model is left to the caller.
            oParam._Value = oValue
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function


    Friend Function f_AI_Param_SetValueByName(oTDoc As Inventor.Document, oPName As String, oValue As Double) As Boolean
        Try
            Dim oParam As Inventor.Parameter = f_AI_Param_Find(oTDoc, oPName)

            ' An unknown name and a rejected write both give False.
            If oParam Is Nothing Then Return False

            Return f_AI_Param_SetValue(oParam, oValue)


        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    Friend Function f_AI_Param_SetExpression(oParam As Inventor.Parameter, oExpression As String) As Boolean
        Try
            ' Inventor evaluates the expression; if it rejects the text, the exception becomes
            ' False and the old expression stays.
            oParam.Expression = oExpression
            Return True
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

    Friend Function f_AI_Param_SetExpressionByName(oTDoc As Inventor.Document, oPName As String, oExpression As String) As Boolean
        Try
            Dim oParam As Inventor.Parameter = f_AI_Param_Find(oTDoc, oPName)

            If oParam Is Nothing Then Return False

            ' Same lookup as the value setter, so a missing name and an invalid expression look
            ' alike to callers.
            Return f_AI_Param_SetExpression(oParam, oExpression)

        Catch
            Err.Clear()
        End Try

        Return False
    End Function

    Friend Function f_AI_Param_SetComment(oParam As Inventor.Parameter, oComment As String) As Boolean
        Try
            oParam.Comment = oComment
            Return True
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

    Friend Function f_AI_Param_SetUnits(oParam As Inventor.Parameter, oUnits As String) As Boolean
        Try
            oParam.Units = oUnits
            Return True
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

    Friend Function f_AI_Param_SetPrecision(oParam As Inventor.Parameter, oPrecision As Integer) As Boolean
        Try
            ' Any rejected value is reported only as False, with no reason given.
            oParam.Precision = oPrecision
            Return True
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

    Friend Function f_AI_Param_SetExposedAsProperty(oParam As Inventor.Parameter, oExpose As Boolean) As Boolean
        Try
            ' Setting this flag to True exposes the parameter as a document property; any
            ' rejection is reported only as False.
            oParam.ExposedAsProperty = oExpose
            Return True
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

    Friend Function f_AI_Param_Rename(oParam As Inventor.Parameter, oNewName As String) As Boolean
        Try
            ' If Inventor rejects the new name, for example a duplicate, the old name stays and
            ' False is returned.
            oParam.Name = oNewName
            Return True
        Catch
            Err.Clear()
        End Try

        Return False
    End Function
#End Region

#Region "User Parameters"

#Region "Get User Parameters Collection"

    Friend Function f_AI_Param_GetUserParameters(oTDoc As Inventor.Document) As Inventor.UserParameters
        Try
            Dim oParams As Inventor.Parameters = f_Document_Parameters(oTDoc)
            If oParams Is Nothing Then Return Nothing

            ' Only user parameters are returned; model, reference and derived parameters are
            ' reached through other collections.
            Return oParams.UserParameters

        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

#End Region

#Region "Add"

    Friend Function f_AI_Param_AddUserParamByExpression(oTDoc As Inventor.Document, oName As String, oExpression As String, oUnitsSpecifier As Object) As Inventor.UserParameter
        Try
            Dim oUParams As Inventor.UserParameters = f_AI_Param_GetUserParameters(oTDoc)
            If oUParams Is Nothing Then Return Nothing

            ' oUnitsSpecifier is passed to Inventor as given; a rejected name, expression or unit
            ' gives Nothing instead of an exception.
            Return oUParams.AddByExpression(oName, oExpression, oUnitsSpecifier)


        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_AI_Param_AddUserParamByValue(oTDoc As Inventor.Document, oName As String, oValue As Object, oUnitsSpecifier As Object) As Inventor.UserParameter
        Try
            Dim oUParams As Inventor.UserParameters = f_AI_Param_GetUserParameters(oTDoc)
            If oUParams Is Nothing Then Return Nothing

            ' AddByValue takes the value in Inventor's internal database units, not the display
            ' units that an expression would use, so a value of 10 for a length means 10 cm.
            Return oUParams.AddByValue(oName, oValue, oUnitsSpecifier)


        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

#End Region

#Region "Delete"

    Friend Function f_AI_Param_Delete(oParam As Inventor.Parameter) As Boolean
        Try
            ' If Inventor refuses the delete, the parameter stays and False is returned.
            oParam.Delete()
            Return True
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

    Friend Function f_AI_Param_DeleteUserParamByName(oTDoc As Inventor.Document, oPName As String) As Boolean
        Try
            Dim oUParams As Inventor.UserParameters = f_AI_Param_GetUserParameters(oTDoc)
            If oUParams Is Nothing Then Return False

            ' Only user parameters are searched by name, so a model parameter with that name is
            ' never deleted here; an unknown name gives False whether the indexer throws or
            ' returns Nothing.
            Dim oParam As Inventor.UserParameter = oUParams(oPName)
            If oParam Is Nothing Then Return False

            Return f_AI_Param_Delete(oParam)

        Catch
            Err.Clear()
        End Try

        Return False
    End Function

#End Region

#Region "List"
    Friend Function f_AI_Param_ListModelParameters(oTDoc As Inventor.Document) As List(Of Inventor.ModelParameter)
        Try
            Dim oParams As Inventor.Parameters = f_Document_Parameters(oTDoc)
            If oParams Is Nothing Then Return Nothing

            Dim oList As New List(Of Inventor.ModelParameter)

            ' Each item is typed as ModelParameter; if any step throws, the partial list is
            ' discarded and Nothing is returned.
            For Each p As Inventor.ModelParameter In oParams.ModelParameters
                oList.Add(p)
            Next

            Return oList

        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_AI_Param_ListUserParameters(oTDoc As Inventor.Document) As List(Of Inventor.UserParameter)
        Try
            Dim oParams As Inventor.Parameters = f_Document_Parameters(oTDoc)
            If oParams Is Nothing Then Return Nothing

            Dim oList As New List(Of Inventor.UserParameter)

            ' Same pattern as the model list: Nothing on failure, an empty list when the document
            ' has no user parameters.
            For Each p As Inventor.UserParameter In oParams.UserParameters
                oList.Add(p)
            Next

            Return oList

        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_AI_Param_ListReferenceParameters(oTDoc As Inventor.Document) As List(Of Inventor.ReferenceParameter)
        Try
            Dim oParams As Inventor.Parameters = f_Document_Parameters(oTDoc)
            If oParams Is Nothing Then Return Nothing

            Dim oList As New List(Of Inventor.ReferenceParameter)

            ' Same pattern as the other lists: any exception drops the partial list and gives
            ' Nothing.
            For Each p As Inventor.ReferenceParameter In oParams.ReferenceParameters
                oList.Add(p)
            Next

            Return oList

        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_AI_Param_ListDerivedParameters(oTDoc As Inventor.Document) As List(Of Inventor.DerivedParameter)
        Try
            Dim oParams As Inventor.Parameters = f_Document_Parameters(oTDoc)
            If oParams Is Nothing Then Return Nothing

            Dim oList As New List(Of Inventor.DerivedParameter)

            ' Derived parameters are spread over the derived parameter tables, so the result is a
            ' flat list in table order, then in parameter order within each table.
            Dim oDPT As Inventor.DerivedParameterTables = oParams.DerivedParameterTables

            ' With no tables, an empty list is returned rather than Nothing, matching the other
            ' list helpers when a collection exists.
            If oDPT IsNot Nothing Then
                For Each oTable As Inventor.DerivedParameterTable In oDPT
                    For Each p As Inventor.DerivedParameter In oTable.DerivedParameters
                        oList.Add(p)
                    Next
                Next
            End If

            Return oList

        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function
#End Region

#End Region

#End Region

End Class
