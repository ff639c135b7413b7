Partial Friend Class InventorHelpers

    '-------------------------------------------------------------------------------------------------------------------------------------
    ' Properties
    '-------------------------------------------------------------------------------------------------------------------------------------

    '''<summary>Retrieves the PropertySets of a document
    ''' GV: On failure, returns Nothing
    '''</summary>
    Friend Function f_AI_Prop_GetPropertySets(ByVal oTDoc As Inventor.Document) As Inventor.PropertySets
        ' If oTDoc is Nothing, the property access throws and the Catch returns Nothing instead.
        Try : Return oTDoc.PropertySets
        Catch : Err.Clear() : Return Nothing : End Try
    End Function

    '''<summary>Counts the PropertySets
    ''' GV: 0 on failure
    '''</summary>
    Friend Function f_AI_Prop_PropertySetsCount(ByVal oPropertySets As Inventor.PropertySets) As Integer
        ' A result of 0 can mean either an empty collection or a failed read, so test for Nothing
        ' first if the difference matters.
        Try : Return oPropertySets.Count
        Catch : Err.Clear() : Return 0 : End Try
    End Function

    '''<summary>Lists INTERNAL NAMES (not DisplayNames) for compatibility with f_AI_Prop_GetSet(name).
    ''' Internal names are language-independent and can be used directly for PropertySets.Item(name) lookups.
    ''' GV: On failure, returns Nothing
    '''</summary>
    Friend Function f_AI_Prop_ListPropertySetNames(ByVal oTDoc As Inventor.Document) As System.Collections.Generic.List(Of String)
        Try
            ' An explicit Nothing check here returns Nothing. A document whose collection has no
            ' sets still returns an empty list, not Nothing.
            Dim oTPropSets As Inventor.PropertySets = oTDoc.PropertySets : If oTPropSets Is Nothing Then Return Nothing
            Dim oOutput As System.Collections.Generic.List(Of String) = New System.Collections.Generic.List(Of String)
            ' If any set fails to read partway through, the whole list is dropped and Nothing is
            ' returned, never a partial list.
            For Each oTPropSet As Inventor.PropertySet In oTPropSets
                ' Return .Name (internal name) instead of .DisplayName (language-dependent)
                ' Internal names can be used directly with PropertySets.Item(name) for lookups
                oOutput.Add(oTPropSet.Name)
            Next
            Return oOutput
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    '''<summary>Retrieves a Set
    ''' GV: On failure, returns Nothing
    '''</summary>
    Friend Function f_AI_Prop_GetSet(ByVal oTDoc As Inventor.Document, oNameOrIndex As Object) As Inventor.PropertySet
        ' Whether a name, an index or neither is accepted depends on f_Doc_PropertySet. Any error
        ' it raises becomes Nothing.
        Try : Return f_Doc_PropertySet(oTDoc, oNameOrIndex)
        Catch : Err.Clear() : Return Nothing : End Try
    End Function

    '''<summary>Tests whether a Set of the given name exists.
    ''' GV: On failure, returns False
    '''</summary>
    Friend Function f_AI_Prop_SetExists(ByVal oTDoc As Inventor.Document, oSetName As String) As Boolean
        ' False covers both a set that does not exist and a document whose PropertySets could not
        ' be read.
        Try : Return oTDoc.PropertySets.PropertySetExists(oSetName) 'PropertySetExists(Name, [PropertySetGuid]) 
        Catch : Err.Clear() : Return False : End Try
    End Function

    '''<summary>Adds a Set of the given name.
    ''' GV: On failure, returns Nothing
    '''</summary>
    Friend Function f_AI_Prop_AddSet(ByVal oTDoc As Inventor.Document, oName As String) As Inventor.PropertySet
        Try
            'When you set properties via the Inventor API, the changes are cached in memory. They are not immediately saved to disk.
            Dim oTPropSets As Inventor.PropertySets = oTDoc.PropertySets : If oTPropSets Is Nothing Then Return Nothing
            ' Any error from Add, such as a name that is not accepted, returns Nothing. Check
            ' f_AI_Prop_SetExists first if a failure must be explained.
            f_AI_Prop_AddSet = oTPropSets.Add(oName)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    '''<summary>Writes the cached property changes to the file.
    ''' GV: On failure, returns False
    '''</summary>
    Friend Function f_AI_Prop_FlushToFile(ByVal oTDoc As Inventor.Document) As Boolean
        Try
            ' Call this after the Add and Set calls whose changes must reach the file. True only
            ' means the call raised no error.
            oTDoc.PropertySets.FlushToFile()
            Return True
        Catch : Err.Clear() : Return False : End Try
    End Function

    '''<summary>Reloads the properties from the file.
    ''' GV: On failure, returns False
    '''</summary>
    Friend Function f_AI_Prop_RefreshFromFile(ByVal oTDoc As Inventor.Document) As Boolean
        Try
            ' Reloading replaces the in-memory values with the file's, so changes that were not
            ' flushed are dropped. Flush first if they must be kept.
            oTDoc.PropertySets.RefreshFromFile()
            Return True
        Catch : Err.Clear() : Return False : End Try
    End Function

    '''<summary>Retrieves the Design Tracking Properties Set.
    ''' GV: On failure, returns Nothing
    '''</summary>
    Friend Function f_AI_Prop_GetDesignTrackingSet(ByVal oTDoc As Inventor.Document) As Inventor.PropertySet
        ' The set is looked up by this fixed English name, so the lookup does not depend on the
        ' user's language settings.
        Try : Return f_Doc_PropertySet(oTDoc, "Design Tracking Properties") 'Design Tracking Properties
        Catch : Err.Clear() : Return Nothing : End Try
    End Function

    '''<summary>Retrieves the Summary Information Set.
    ''' GV: On failure, returns Nothing
    '''</summary>
    Friend Function f_AI_Prop_GetSummarySet(ByVal oTDoc As Inventor.Document) As Inventor.PropertySet
        ' Like the Design Tracking lookup, this uses the fixed internal name, not the localized
        ' display name.
        Try : Return f_Doc_PropertySet(oTDoc, "Inventor Summary Information")  'Summary Information
        Catch : Err.Clear() : Return Nothing : End Try
    End Function

    '''<summary>Retrieves the UserDefined Set.
    ''' GV: On failure, returns Nothing
    '''</summary>
    Friend Function f_AI_Prop_GetUserDefinedSet(ByVal oTDoc As Inventor.Document) As Inventor.PropertySet
        ' The set name comes from the shared constant, so every user-property helper below
        ' resolves the same set.
        Try : Return f_Doc_PropertySet(oTDoc, cPROPSET_DocumentSummaryInformation_V1) 'Inventor UserDefined Properties
        Catch : Err.Clear() : Return Nothing : End Try
    End Function

    '''<summary>Retrieves the display name of a Set.
    ''' GV: On failure, returns Nothing
    '''</summary>
    Friend Function f_AI_Prop_GetSetDisplayName(ByVal oPropSet As Inventor.PropertySet) As String
        'PropertySet.DisplayName (DisplayName string is localized according to a user's regional settings.)
        Try : Return oPropSet.DisplayName
        Catch : Err.Clear() : Return Nothing : End Try
    End Function

    '''<summary>Retrieves the internal name of a Set.
    ''' GV: On failure, returns Nothing
    '''</summary>
    Friend Function f_AI_Prop_GetSetInternalName(ByVal oPropSet As Inventor.PropertySet) As String
        'PropertySet.Name (Name string is always the name of the PropertySet in English, regardless of your language settings.)
        Try : Return oPropSet.InternalName 'PropertySet.InternalName (In the future, the underlying implementation of the internal names of our property sets may change.)
        Catch : Err.Clear() : Return Nothing : End Try
    End Function

    '''<summary>Counts the properties of a Set
    ''' GV: 0 on failure
    '''</summary>
    Friend Function f_AI_Prop_CountProperties(ByVal oPropSet As Inventor.PropertySet) As Integer
        ' A failed read returns 0, which looks the same as an empty set.
        Try : Return oPropSet.Count
        Catch : Err.Clear() : Return 0 : End Try
    End Function

    '''<summary>Lists INTERNAL NAMES (not DisplayNames) for compatibility with f_AI_Prop_GetProperty(name).
    ''' Internal names can be used directly for property lookups via f_PropertySet_Property().
    ''' GV: On failure, returns Nothing
    '''</summary>
    Friend Function f_AI_Prop_ListPropertyNames(ByVal oPropSet As Inventor.PropertySet) As System.Collections.Generic.List(Of String)
        Try
            ' A Nothing set returns Nothing directly, the same result as the Catch path, so an
            ' empty list always means a readable set with no properties.
            If oPropSet Is Nothing Then Return Nothing
            Dim oOutput As System.Collections.Generic.List(Of String) = New System.Collections.Generic.List(Of String)
            ' If any property fails to read during the loop, the whole list is dropped and Nothing
            ' is returned.
            For Each oProp As Inventor.Property In oPropSet
                ' Return .Name (internal name) instead of .DisplayName
                ' Internal names are used for property lookups and are more reliable
                oOutput.Add(oProp.Name)
            Next
            Return oOutput
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    '''<summary>Retrieves a Property
    ''' GV: On failure, returns Nothing
    '''</summary>
    Friend Function f_AI_Prop_GetProperty(ByVal oPropSet As Inventor.PropertySet, oNameOrIndex As Object) As Inventor.Property
        Try : Return f_PropertySet_Property(oPropSet, oNameOrIndex)
        Catch : Err.Clear() : Return Nothing : End Try
    End Function

    '''<summary>Tests whether a property of the given name exists in the Set.
    ''' GV: On failure, returns False
    '''</summary>
    Friend Function f_AI_Prop_PropertyExists(ByVal oPropSet As Inventor.PropertySet, oName As String) As Boolean
        ' Existence is tested by looking the property up. A Nothing result and a thrown error both
        ' count as absent.
        Try : Return Not f_PropertySet_Property(oPropSet, oName) Is Nothing
        Catch : Err.Clear() : Return False : End Try
    End Function

    '''<summary>Adds a property to the Set.
    ''' GV: On failure, returns Nothing
    '''</summary>
    Friend Function f_AI_Prop_AddProperty(ByVal oPropSet As Inventor.PropertySet, oVal As Object, oName As String) As Inventor.Property
        ' The value comes before the name, in the order PropertySet.Add takes them. Any error
        ' returns Nothing.
        Try : Return oPropSet.Add(oVal, oName)
        Catch : Err.Clear() : Return Nothing : End Try
    End Function

    '''<summary>Deletes a Set.
    ''' GV: On failure, returns False
    '''</summary>
    Friend Function f_AI_Prop_DeleteSet(ByVal oPropSet As Inventor.PropertySet) As Boolean
        Try
            ' True only when Delete raises no error. Any refusal from Inventor comes back as
            ' False.
            oPropSet.Delete()
            Return True
        Catch : Err.Clear() : Return False : End Try
    End Function

    '''<summary>Retrieves the value of a property.
    ''' GV: On failure, returns Nothing
    '''</summary>
    Friend Function f_AI_Prop_GetPropertyValue(ByVal oProp As Inventor.Property) As Object
        ' A property whose value is Nothing cannot be told apart from a failed read by this result
        ' alone.
        Try : Return oProp.Value
        Catch : Err.Clear() : Return Nothing : End Try
    End Function

    '''<summary>Sets the value of a property.
    ''' GV: On failure, returns False
    ''' NOTE Expressions must be defined BEFORE assigning
    ''' NOTE A property that has an expression cannot have its value set directly, using the Value property. It is the expression that determines the value of the property.
    '''</summary>
    Friend Function f_AI_Prop_SetPropertyValue(ByVal oProp As Inventor.Property, oVal As Object) As Boolean
        Try
            ' Assigning to a property that is driven by an expression fails and returns False. Set
            ' or clear the expression first.
            oProp.Value = oVal
            Return True
        Catch : Err.Clear() : Return False : End Try
    End Function

    '''<summary>Retrieves the name of a property.
    ''' GV: On failure, returns Nothing
    '''</summary>
    Friend Function f_AI_Prop_GetPropertyName(ByVal oProp As Inventor.Property) As String
        Try : Return oProp.Name
        Catch : Err.Clear() : Return Nothing : End Try
    End Function

    '''<summary>Retrieves the display name of a property.
    ''' GV: On failure, returns Nothing
    '''</summary>
    Friend Function f_AI_Prop_GetPropertyDisplayName(ByVal oProp As Inventor.Property) As String
        Try : Return oProp.DisplayName
        Catch : Err.Clear() : Return Nothing : End Try
    End Function

    '''<summary>Retrieves the expression of a property.
    ''' GV: On failure, returns Nothing
    '''</summary>
    Friend Function f_AI_Prop_GetPropertyExpression(ByVal oProp As Inventor.Property) As String
        Try : Return oProp.Expression
        Catch : Err.Clear() : Return Nothing : End Try
    End Function

    '''<summary>Sets the expression of a property.
    ''' GV: On failure, returns False
    '''</summary>
    Friend Function f_AI_Prop_SetPropertyExpression(ByVal oProp As Inventor.Property, oExpression As String) As Boolean
        Try
            ' Any error from the expression, including an invalid one, returns False and leaves
            ' the previous expression in place.
            oProp.Expression = oExpression
            Return True
        Catch : Err.Clear() : Return False : End Try
    End Function

    '''<summary>Retrieves the PropId of a property.
    ''' GV: On failure, returns -1
    '''</summary>
    Friend Function f_AI_Prop_GetPropertyPropId(ByVal oProp As Inventor.Property) As Integer
        ' -1 marks failure. Test for it before treating the result as a real PropId.
        Try : Return oProp.PropId
        Catch : Err.Clear() : Return -1 : End Try
    End Function

    '''<summary>Deletes a property.
    ''' GV: On failure, returns False
    '''</summary>
    Friend Function f_AI_Prop_DeleteProperty(ByVal oProp As Inventor.Property) As Boolean
        Try
            ' The Property object should not be used after a successful delete.
            oProp.Delete()
            Return True
        Catch : Err.Clear() : Return False : End Try
    End Function

    '-------------------------------------------------------------------------------------------------------------------------------------
    ' Generic Property Access
    '-------------------------------------------------------------------------------------------------------------------------------------

    '''<summary>Reads a property value. No error return. You must know it is set before using.
    '''</summary>
    Friend Function f_AI_Prop_ReadValue(ByVal oTDoc As Inventor.Document, oSetName As Object, oPropName As Object) As Object
        Try
            ' Each step returns Nothing as soon as its lookup finds nothing, so a missing set, a
            ' missing property and a stored Nothing value all give the same result.
            Dim oPropSet As Inventor.PropertySet = f_Doc_PropertySet(oTDoc, oSetName) : If oPropSet Is Nothing Then Return Nothing
            Dim oProp As Inventor.Property = f_PropertySet_Property(oPropSet, oPropName) : If oProp Is Nothing Then Return Nothing
            Return oProp.Value
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    '''<summary>Write a property. No error return.
    '''</summary>
    Friend Function f_AI_Prop_WriteValue(ByVal oTDoc As Inventor.Document, oSetName As Object, oPropName As Object, oVal As Object) As Boolean
        Try
            ' This only updates a property that already exists. It never creates the set or the
            ' property, and either one missing returns False.
            Dim oPropSet As Inventor.PropertySet = f_Doc_PropertySet(oTDoc, oSetName) : If oPropSet Is Nothing Then Return False
            Dim oProp As Inventor.Property = f_PropertySet_Property(oPropSet, oPropName) : If oProp Is Nothing Then Return False
            ' Properties driven by expressions reject this assignment, and the error becomes
            ' False.
            oProp.Value = oVal
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    '''<summary>Test if property is set
    '''</summary>
    Friend Function f_AI_Prop_HasProperty(ByVal oTDoc As Inventor.Document, oSetName As Object, oPropName As Object) As Boolean
        Try
            Dim oPropSet As Inventor.PropertySet = f_Doc_PropertySet(oTDoc, oSetName) : If oPropSet Is Nothing Then Return False
            ' This tests only whether the property exists. A property that exists with an empty or
            ' Nothing value still returns True.
            Dim oProp As Inventor.Property = f_PropertySet_Property(oPropSet, oPropName)
            Return Not oProp Is Nothing
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    '''<summary>Adds a user-defined property to the UserDefined property set
    '''</summary>
    Friend Function f_AI_Prop_AddUserProperty(ByVal oTDoc As Inventor.Document, oName As String, oVal As Object) As Inventor.Property
        Try
            ' The target is always the user-defined set resolved by f_AI_Prop_GetUserDefinedSet,
            ' never a set the caller picks.
            Dim oPropSet As Inventor.PropertySet = f_AI_Prop_GetUserDefinedSet(oTDoc) : If oPropSet Is Nothing Then Return Nothing
            ' An Add that is rejected, for example because the name is already used, returns
            ' Nothing rather than the existing property.
            Return oPropSet.Add(oVal, oName)
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    '''<summary>Deletes a property
    '''</summary>
    Friend Function f_AI_Prop_DeleteUserProperty(ByVal oTDoc As Inventor.Document, oName As String) As Boolean
        Try
            Dim oPropSet As Inventor.PropertySet = f_AI_Prop_GetUserDefinedSet(oTDoc) : If oPropSet Is Nothing Then Return False
            ' False covers a missing set, a missing property and a failed delete alike.
            Dim oProp As Inventor.Property = f_PropertySet_Property(oPropSet, oName) : If oProp Is Nothing Then Return False
            oProp.Delete()
            Return True
        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    '-------------------------------------------------------------------------------------------------------------------------------------
    ' Design Tracking Properties - Convenience wrappers
    '-------------------------------------------------------------------------------------------------------------------------------------

    '''<summary>[Design Tracking Properties].[Part Number]
    '''</summary>
    Friend Function f_AI_Prop_GetPartNumber(ByVal oTDoc As Inventor.Document) As String
        Try
            ' f_AI_Prop_ReadValue handles its own errors, so this outer Try only guards the
            ' ToString conversion.
            Dim oVal As Object = f_AI_Prop_ReadValue(oTDoc, "Design Tracking Properties", "Part Number")
            If oVal Is Nothing Then Return Nothing
            ' Values that are not strings are converted, for example a number 42 becomes "42". A
            ' missing value stays Nothing rather than becoming an empty string.
            Return oVal.ToString
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    '''<summary>[Design Tracking Properties].[Part Number]
    '''</summary>
    Friend Function f_AI_Prop_SetPartNumber(ByVal oTDoc As Inventor.Document, ByVal oVal As String) As Boolean
        ' Because this goes through f_AI_Prop_WriteValue, it fails with False when the Part Number
        ' property does not already exist.
        Try : Return f_AI_Prop_WriteValue(oTDoc, "Design Tracking Properties", "Part Number", oVal)
        Catch : Err.Clear() : Return False : End Try
    End Function

    '''<summary>[Design Tracking Properties].[Description]
    '''</summary>
    Friend Function f_AI_Prop_GetDescription(ByVal oTDoc As Inventor.Document) As String
        Try
            ' This follows the same pattern as Part Number: Nothing means missing, unreadable, or
            ' holding no value.
            Dim oVal As Object = f_AI_Prop_ReadValue(oTDoc, "Design Tracking Properties", "Description")
            If oVal Is Nothing Then Return Nothing
            Return oVal.ToString
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    '''<summary>[Design Tracking Properties].[Description]
    '''</summary>
    Friend Function f_AI_Prop_SetDescription(ByVal oTDoc As Inventor.Document, ByVal oVal As String) As Boolean
        Try : Return f_AI_Prop_WriteValue(oTDoc, "Design Tracking Properties", "Description", oVal)
        Catch : Err.Clear() : Return False : End Try
    End Function

    '''<summary>[Design Tracking Properties].[Project]
    '''</summary>
    Friend Function f_AI_Prop_GetProject(ByVal oTDoc As Inventor.Document) As String
        Try
            Dim oVal As Object = f_AI_Prop_ReadValue(oTDoc, "Design Tracking Properties", "Project")
            If oVal Is Nothing Then Return Nothing
            Return oVal.ToString
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    '-------------------------------------------------------------------------------------------------------------------------------------
    ' Summary Information Properties - Convenience wrappers
    '-------------------------------------------------------------------------------------------------------------------------------------

    '''<summary>[Summary Information].[Title]
    '''</summary>
    Friend Function f_AI_Prop_GetTitle(ByVal oTDoc As Inventor.Document) As String
        Try
            ' This reads the Summary set by its fixed internal name, like the Design Tracking
            ' wrappers.
            Dim oVal As Object = f_AI_Prop_ReadValue(oTDoc, "Inventor Summary Information", "Title")
            If oVal Is Nothing Then Return Nothing
            Return oVal.ToString
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    '''<summary>[Summary Information].[Title]
    '''</summary>
    Friend Function f_AI_Prop_SetTitle(ByVal oTDoc As Inventor.Document, ByVal oVal As String) As Boolean
        ' Like the other setters, this only updates an existing Title and returns False otherwise.
        Try : Return f_AI_Prop_WriteValue(oTDoc, "Inventor Summary Information", "Title", oVal)
        Catch : Err.Clear() : Return False : End Try
    End Function

    '''<summary>[Summary Information].[Author]
    '''</summary>
    Friend Function f_AI_Prop_GetAuthor(ByVal oTDoc As Inventor.Document) As String
        Try
            Dim oVal As Object = f_AI_Prop_ReadValue(oTDoc, "Inventor Summary Information", "Author")
            If oVal Is Nothing Then Return Nothing
            Return oVal.ToString
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

    '''<summary>[Summary Information].[Subject]
    '''</summary>
    Friend Function f_AI_Prop_GetSubject(ByVal oTDoc As Inventor.Document) As String
        Try
            Dim oVal As Object = f_AI_Prop_ReadValue(oTDoc, "Inventor Summary Information", "Subject")
            If oVal Is Nothing Then Return Nothing
            Return oVal.ToString
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

End Class
