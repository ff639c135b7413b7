Partial Friend Class InventorHelpers

    '''<summary>Retrieves the BOM of an assembly.
    ''' GV: On failure, returns Nothing
    '''</summary>
    Friend Function f_AI_BOM_GetBOM(ByVal oTAssembly As Inventor.AssemblyDocument) As Inventor.BOM
        ' Any error raised while getting the BOM becomes Nothing, so a Nothing result does not
        ' show what failed.
        Try : Return f_BOM_Assembly_get_BOM(oTAssembly)
        Catch : Err.Clear() : Return Nothing : End Try
    End Function

    '''<summary>Retrieves the BOMViews of a BOM.
    ''' GV: On failure, returns Nothing
    '''</summary>
    Friend Function f_AI_BOM_GetBOMViews(ByVal oTBOM As Inventor.BOM) As Inventor.BOMViews
        ' A Nothing BOM throws here and returns Nothing, so the helpers can be chained without a
        ' separate null check.
        Try : Return oTBOM.BOMViews
        Catch : Err.Clear() : Return Nothing : End Try
    End Function

    '''<summary>Tests whether the BOM requires an update.
    ''' GV: On failure, returns False
    '''</summary>
    Friend Function f_AI_BOM_RequiresUpdate(ByVal oTBOM As Inventor.BOM) As Boolean
        ' False on failure reads the same as a BOM that is up to date, so a failed read can hide a
        ' needed update.
        Try : Return oTBOM.RequiresUpdate : Catch : Err.Clear() : Return False : End Try
    End Function

    '''<summary>Retrieves the RevisionId of the BOM.
    ''' GV: On failure, returns Nothing
    '''</summary>
    Friend Function f_AI_BOM_GetRevisionId(ByVal oTBOM As Inventor.BOM) As String
        ' Nothing on failure can only be told from a real RevisionId by testing for Nothing.
        Try : Return oTBOM.RevisionId : Catch : Err.Clear() : Return Nothing : End Try
    End Function

    '''<summary>Tests whether the structured view is enabled.
    ''' GV: On failure, returns False
    '''</summary>
    Friend Function f_AI_BOM_GetStructuredViewEnabled(ByVal oTBOM As Inventor.BOM) As Boolean
        ' A failed read returns False, which looks the same as a view that is disabled.
        Try : Return oTBOM.StructuredViewEnabled : Catch : Err.Clear() : Return False : End Try
    End Function

    '''<summary>Enables or disables the structured view.
    ''' GV: On failure, returns False
    '''</summary>
    Friend Function f_AI_BOM_SetStructuredViewEnabled(ByVal oTBOM As Inventor.BOM, ByVal oEnable As Boolean) As Boolean
        ' True means the assignment raised no error. Read the value back if the new state must be
        ' confirmed.
        Try : oTBOM.StructuredViewEnabled = oEnable : Return True : Catch : Err.Clear() : Return False : End Try
    End Function

    '''<summary>Tests whether the structured view shows the first level only.
    ''' GV: On failure, returns False
    '''</summary>
    Friend Function f_AI_BOM_GetStructuredViewFirstLevelOnly(ByVal oTBOM As Inventor.BOM) As Boolean
        ' False on failure reads the same as a view that shows all levels.
        Try : Return oTBOM.StructuredViewFirstLevelOnly : Catch : Err.Clear() : Return False : End Try
    End Function

    '''<summary>Sets whether the structured view shows the first level only.
    ''' GV: On failure, returns False
    '''</summary>
    Friend Function f_AI_BOM_SetStructuredViewFirstLevelOnly(ByVal oTBOM As Inventor.BOM, ByVal oFirstLevelOnly As Boolean) As Boolean
        ' Any error from the assignment returns False and leaves the current setting as it was.
        Try : oTBOM.StructuredViewFirstLevelOnly = oFirstLevelOnly : Return True : Catch : Err.Clear() : Return False : End Try
    End Function

    '''<summary>Tests whether the parts only view is enabled.
    ''' GV: On failure, returns False
    '''</summary>
    Friend Function f_AI_BOM_GetPartsOnlyViewEnabled(ByVal oTBOM As Inventor.BOM) As Boolean
        ' A failed read returns False, which reads as a disabled parts-only view.
        Try : Return oTBOM.PartsOnlyViewEnabled : Catch : Err.Clear() : Return False : End Try
    End Function

End Class
