' Wraps Inventor API calls for attribute sets, document property sets, content center detection,
' design view representations and view geometry, so that callers get Nothing, False, 0 or -1
' instead of exceptions. Most helpers build on each other: property lookups go through
' f_PropertySet, which turns a small integer into a property set name, and then through
' f_PropertySet_Property. View representation helpers reach the collection through f_REPManager,
' which depends on f_Document_CDEF returning a component definition. View and frame position
' helpers share GetViewPosition, and the application-level helpers read the g_inventorApplication
' global, which must be set before they are called.
Imports Inventor
Imports System.Runtime.InteropServices

Partial Friend Class InventorHelpers


#Region "Attributes"
    Friend Function f_Object_AttributeSets(ByVal oBj As Object) As Inventor.AttributeSets

        ' Late binding on Object lets any Inventor object with an AttributeSets member work;
        ' objects without one throw here and give Nothing.
        Try
            Return oBj.AttributeSets

        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_Object_AttributeSets_NameIsUsed(ByVal oAttributesets As Inventor.AttributeSets, ByVal oName As String) As Boolean

        Try
            Return oAttributesets.NameIsUsed(oName)
        Catch
            Err.Clear()
        End Try
        ' Returning Nothing from a Boolean function yields False, so a failed check reads the same
        ' as an unused name.
        Return Nothing
    End Function
    Friend Function f_Object_AttributeSets_GetByNameContains(ByVal oAttributesets As Inventor.AttributeSets, ByVal oName As String, Optional ByVal oCaseSensitive As Boolean = True) As Inventor.ObjectCollection

        Dim oRetAttsetColl As Inventor.ObjectCollection
        oRetAttsetColl = f_OBJColl_Create_New_OBJColl()

        ' In case-sensitive mode the search stops early unless some set is named exactly oName.
        ' For example, with sets "PartData" and "PartDataExtra", searching "PartData" passes this
        ' check and matches both, while searching "Data" returns Nothing here.
        If oCaseSensitive = True Then
            If f_Object_AttributeSets_NameIsUsed(oAttributesets, oName) = False Then
                Return Nothing
            End If
        End If


        For Each itm As Inventor.AttributeSet In oAttributesets
            ' Sets with an empty or missing name are skipped so the contains test never runs on
            ' them.
            If f_String_IsNotEmptyAndNotNothing(itm.Name) Then
                If f_String_Contains(itm.Name, oName, oCaseSensitive) = True Then
                    S_OBJColl_add_OBJ(oRetAttsetColl, itm)
                End If
            End If
        Next

        ' The collection is passed to S_OBJColl_UpdateIfEmpty before it is returned, whether or
        ' not anything was added.
        S_OBJColl_UpdateIfEmpty(oRetAttsetColl)
        Return oRetAttsetColl

    End Function
    Friend Function f_Attributeset_Add(ByRef oAttributesets As Inventor.AttributeSets, ByVal oName As String, Optional ByVal oCopyWithOwner As Boolean = False) As Inventor.AttributeSet
        Try
            ' oCopyWithOwner is passed straight to AttributeSets.Add; a duplicate or invalid name
            ' makes Add throw, which gives Nothing.
            Return oAttributesets.Add(oName, oCopyWithOwner)

        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_Attribute(ByVal oAttributeset As Inventor.AttributeSet, ByVal oName As String) As Inventor.Attribute
        Try
            ' Item throws when no attribute has this name, so a missing attribute comes back as
            ' Nothing.
            Return oAttributeset.Item(oName)
        Catch
            Return Nothing
        End Try
    End Function
    Friend Function f_Attribute_Add(ByVal oAttributeset As Inventor.AttributeSet, ByVal oName As String, ByVal oVal_type As Inventor.ValueTypeEnum, ByVal oVal As Object) As Inventor.Attribute
        Try
            Return oAttributeset.Add(oName, oVal_type, oVal)

        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Private Function AttributeValueMatches(ByVal oAttribute As Inventor.Attribute, ByVal oVal_type As Inventor.ValueTypeEnum, ByVal oVal As Object) As Boolean
        Try
            ' Both the value type and the value must match; the value comparison is late-bound,
            ' and any exception during it counts as no match.
            If oAttribute.ValueType = oVal_type Then
                If oAttribute.Value = oVal Then
                    Return True
                End If
            End If
        Catch
        End Try

        Return False
    End Function
    Friend Function f_Attribute_update_val(ByRef oAttribute As Inventor.Attribute, ByVal oVal_type As Inventor.ValueTypeEnum, ByVal oAtt_Val As Object) As Boolean
        Try
            ' The value is written only when the attribute's stored type equals oVal_type. The
            ' function still returns True when the types differ and nothing is written, so True
            ' means only that no exception occurred.
            If oAttribute.ValueType = oVal_type Then
                oAttribute.Value = oAtt_Val
            End If
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
    Friend Function f_Remove_Spaces(ByRef oInput As String) As Boolean
        Try
            ' Only the plain space character is removed; tabs and other whitespace stay. A Nothing
            ' input throws here and the function returns False.
            oInput = oInput.Replace(" ", String.Empty)
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
#End Region

#Region "C Properties"

    Friend Function f_PropertySet_Custom_Property(ByVal oTDoc As Inventor.Document, ByVal oNameOrIndex As Object, Optional ByVal oDefaultValue As Object = Nothing) As Inventor.Property

        Try
            Dim oPropSet As Inventor.PropertySet
            ' Index 4 maps to "Inventor User Defined Properties" through f_PropertySet.
            oPropSet = f_PropertySet(oTDoc, 4)
            Dim oPropRes As Inventor.Property
            oPropRes = f_PropertySet_Property(oPropSet, oNameOrIndex)
            If oPropRes IsNot Nothing Then
                Return oPropRes
            ElseIf oDefaultValue Is Nothing Then
                Return Nothing
            Else
                Dim oProp As Inventor.Property
                ' PropertySet.Add takes the value first and the name second. The default becomes
                ' the new property's value, and oNameOrIndex becomes its name.
                oProp = AddProperty(oPropSet, oDefaultValue, oNameOrIndex)
                Return oProp
            End If


        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Sub S_Custom_IProp(ByVal oTDoc As Inventor.Document, ByVal oADD_IF_Missing As Boolean, ByRef oExisting As Boolean, ByVal oUse_Plug_in_Name As Boolean, ByRef oProp As Inventor.Property, ByVal oName As Object, ByVal oValue As Object, ByRef Value_is_the_same As Boolean, ByVal oUpdate_Val As Boolean, ByRef oResult As Boolean)
        Try
            Dim oPropSet As Inventor.PropertySet
            Dim oProp_Name As Object

            oPropSet = f_PropertySet(oTDoc, 4)
            ' When the flag is set, the active plug-in's display name replaces oName as the
            ' property name.
            If oUse_Plug_in_Name = True Then
                oProp_Name = f_Active_Plug_in_DisplayName()
            Else
                oProp_Name = oName
            End If

            oProp = f_PropertySet_Property(oPropSet, oProp_Name)
            ' If the property is missing and adding is not allowed, the sub exits without touching
            ' oResult or Value_is_the_same.
            If oProp Is Nothing And oADD_IF_Missing = False Then
                Exit Sub
            ElseIf oADD_IF_Missing = True And oProp Is Nothing Then
                oProp = AddProperty(oPropSet, oValue, oProp_Name)
            End If
            If oProp Is Nothing Then
                Exit Sub
            Else
                ' A property that was just added already holds oValue, so this comparison is
                ' normally True. In that case no write follows, and oResult becomes True only
                ' because oADD_IF_Missing is set.
                Value_is_the_same = f_Check_if_property_Val_the_Same(oProp, oValue)
            End If

            ' The write happens only when the values differ and updating is requested;
            ' SetPropertyValue then sets oResult to the outcome of that write.
            If Value_is_the_same = False And oUpdate_Val = True Then

                SetPropertyValue(oProp, oValue, oResult)

            Else
                If oADD_IF_Missing = True Then
                    oResult = True
                End If
            End If
        Catch
            Err.Clear()

        End Try
    End Sub
#End Region


#Region "IProperties"
    Friend Function f_PropertySet(ByVal oTDoc As Inventor.Document, ByVal i As Integer) As Inventor.PropertySet
        Try
            ' Integers outside 1 to 5 get no name list, so i itself is passed on as a positional
            ' index into PropertySets.
            Dim oName_Index As Object = i
            Dim oList As List(Of String)
            oList = f_PropertySetNameAndIName(i)
            If f_List_CheckListIsNothingOrEmpty(oList) = False Then
                ' The second entry of the pair is the name that is used. For example, i = 3 gives
                ' "Design Tracking Properties" and i = 1 gives "Inventor Summary Information".
                oName_Index = oList(1)
            End If


            Return f_Doc_PropertySet(oTDoc, oName_Index)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Maps 1 to 5 to a two-item string list, of which f_PropertySet reads only the second item;
    ''' any other value returns Nothing.
    ''' </summary>
    Friend Function f_PropertySetNameAndIName(ByVal i As Integer) As List(Of String)


        Select Case i

            Case 1
                Return {"Design Tracking Properties", "Inventor Summary Information"}.ToList()

            Case 2
                Return {"Inventor Summary Information", "Inventor Document Summary Information"}.ToList()

            Case 3
                Return {"Inventor Document Summary Information", "Design Tracking Properties"}.ToList()

            Case 4
                Return {"Users", "Inventor User Defined Properties"}.ToList()

            Case 5
                Return {"Inventor User Defined Properties", "Custom"}.ToList()
            Case Else
                Return Nothing
        End Select

    End Function
    Friend Function f_Doc_PropertySet(ByVal oTDoc As Inventor.Document, ByVal oNameOrIndex As Object) As Inventor.PropertySet
        Try

            ' The PropertySets default member accepts either a name or an index; an unknown one
            ' throws and gives Nothing.
            Return oTDoc.PropertySets(oNameOrIndex)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Private Function AddProperty(ByVal oPropSet As Inventor.PropertySet, ByVal oValue As Object, ByVal oName As Object) As Inventor.Property
        Try
            Return oPropSet.Add(oValue, oName)
        Catch
            Err.Clear()

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Compares with late-bound Object equality. If the comparison throws, for example for values
    ''' that can't be compared, the result is False, and S_Custom_IProp then treats the values as
    ''' different.
    ''' </summary>
    Friend Function f_Check_if_property_Val_the_Same(ByVal oProp As Inventor.Property, ByVal oVal As Object) As Boolean

        Try
            If oProp.Value = oVal Then
                Return True
            End If
        Catch
            Err.Clear()
        End Try

        Return False

    End Function
    Private Sub SetPropertyValue(ByVal oProp As Inventor.Property, ByVal oValue As Object, ByRef oResult As Boolean)
        Try
            ' oResult is True only when the assignment did not throw; a rejected value sets it to
            ' False.
            oProp.Value = oValue
            oResult = True
        Catch
            oResult = False

        End Try
    End Sub
    ''' <summary>
    ''' With the defaults, this returns the "Part Number" property from set 3, which f_PropertySet
    ''' maps to "Design Tracking Properties".
    ''' </summary>
    Friend Function f_Doc_PropSet_StandardIV_IProp(ByVal oTDoc As Inventor.Document, Optional ByVal iPropSet_Index As Integer = 3, Optional ByVal oName As String = "Part Number") As Inventor.Property
        Dim oProPSet As Inventor.PropertySet
        oProPSet = f_PropertySet(oTDoc, iPropSet_Index)

        Return f_PropertySet_Property(oProPSet, oName)

    End Function
    Friend Function f_PropertySet_Property(ByVal oPropSet As Inventor.PropertySet, ByVal oNameOrIndex As Object) As Inventor.Property
        Try
            Return oPropSet.Item(oNameOrIndex)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_Doc_PropSet_Design_Tracking_Properties_UsingIndex(ByVal oTDoc As Inventor.Document, ByVal oIndex As Integer) As Inventor.Property

        Dim oPropSet As Inventor.PropertySet
        oPropSet = f_PropertySet(oTDoc, 3)

        ' oName starts as the integer, so indexes outside 1 to 22 fall through the Select
        ' unchanged and are used as a positional index into the set.
        Dim oName As Object = oIndex
        Select Case oIndex

            Case 1
                oName = "Engineer"
            Case 2
                oName = "Designer"
            Case 3
                oName = "Cost Center"
            Case 4
                oName = "Estimated Cost"
            Case 5
                oName = "Final Cost"
            Case 6
                oName = "Checker"
            Case 7
                oName = "Engr Approver"
            Case 8
                oName = "CompanyName"
            Case 9
                oName = "Title"
            Case 10
                oName = "Subject"
            Case 11
                oName = "Comments"
            Case 12
                oName = "Status"
            Case 13
                oName = "TaskName"
            Case 14
                oName = "Category"
            Case 15
                oName = "Catalogue"
            Case 16
                oName = "WebLink"
            Case 17
                oName = "Revision Number"
            Case 18
                oName = "Revision Number"
            Case 19
                oName = "MFG Approver"
            Case 20
                oName = "Mfg Approval Date"
            Case 21
                oName = "MaterialState"
            Case 22
                oName = "Part Number Definition"


        End Select

        ' Index 9, for example, looks up "Title" in the "Design Tracking Properties" set; a name
        ' the set lacks gives Nothing.
        Return f_PropertySet_Property(oPropSet, oName)
    End Function

#End Region
    Friend Function f_PropertySet_Property_Value_GetOrSet(ByRef oIProp As Inventor.Property, Optional oNewValue As Object = Nothing) As Object
        Try
            ' A Nothing argument means read only. Otherwise a write is tried, its result is
            ' discarded, and the value read back after the attempt is returned.
            If oNewValue IsNot Nothing Then
                Dim oResult As Boolean = False
                SetPropertyValue(oIProp, oNewValue, oResult)
            End If

            Return oIProp.Value
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

#Region "ContentCenter"
    ''' <summary>Checks if the document is a member of content center</summary>
    ''' <param name="oTDoc">Document</param>
    ''' <returns>True Or False </returns> 
    Friend Function f_Document_IS_From_ContentCenter(ByVal oTDoc As Inventor.Document) As Boolean
        Try
            ' Only the presence of the property set is tested; its contents are not read.
            If oTDoc.PropertySets.PropertySetExists(Enum_Content_Center_Parts_IProperties.Parent_Property_Set_Name) = True Then
                Return True
            Else
                Return False
            End If
        Catch
            Err.Clear()

        End Try
        Return False
    End Function
    ''' <summary>Gets the content center property set of the document</summary>
    ''' <param name="oTDoc">Document</param> 
    Friend Function f_Document_PropertySets_ContentCenterProperty(ByVal oTDoc As Inventor.Document) As Inventor.PropertySet

        Try

            Return oTDoc.PropertySets(Enum_Content_Center_Parts_IProperties.Parent_Property_Set_Name)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>Checks if the document is a member of content center and Cabability is enabled for the document</summary>
    ''' <param name="oTDoc">Document</param>
    ''' <returns>True Or False </returns>
    Friend Function f_Document_IS_a_ContentCenterMember(ByVal oTDoc As Inventor.Document) As Boolean
        Try
            If f_Document_IS_From_ContentCenter(oTDoc) = False Then
                Return False
            Else
                Dim oContent_center_Property As Inventor.Property
                ' Item throws if the set or property is missing, which ends in the catch and
                ' returns False, so the Nothing check below covers only a lookup that returns
                ' Nothing without throwing.
                oContent_center_Property = oTDoc.PropertySets.Item(Enum_Content_Center_Parts_IProperties.Parent_Property_Set_Name).Item(Enum_Content_Center_Parts_IProperties.Cascade_Delete_Is_Disabled)
                If oContent_center_Property Is Nothing Then
                    Return False
                Else
                    Dim oIs_CDisabled As Boolean = False
                    ' The value is converted to a string and then parsed as a Boolean; a value
                    ' that won't parse counts as not a member.
                    If f_Convertable_to_Boolean(CStr(oContent_center_Property.Value), oIs_CDisabled) = False Then
                        Return False
                    Else
                        ' True is returned only when the value parses as False. A parsed True also
                        ' falls through to the final Return False.
                        If oIs_CDisabled = False Then
                            Return True
                        End If
                    End If
                End If
            End If
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
#End Region

#Region "ApprentiveFrame"
    Friend Function f_ViewReps(ByVal oTDoc As Inventor.Document) As Inventor.DesignViewRepresentations
        Try
            ' A Nothing manager makes this member access throw, and the catch turns that into
            ' Nothing.
            Return f_REPManager(oTDoc).DesignViewRepresentations
        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function
    Friend Function f_ViewReps_Get_ViewRep(ByVal oTDoc As Inventor.Document, ByVal oViewRepName As String) As Inventor.DesignViewRepresentation

        Dim oViewReps As Inventor.DesignViewRepresentations
        oViewReps = f_ViewReps(oTDoc)
        If oViewReps Is Nothing Then Return Nothing
        Try
            ' Returns the first representation whose name equals oViewRepName; no match returns
            ' Nothing.
            For Each itm As Inventor.DesignViewRepresentation In oViewReps
                If itm.Name = oViewRepName Then
                    Return itm
                End If
            Next
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_ViewReps_Create_ViewRep(ByRef oTDoc As Inventor.Document, ByVal oViewRepName As String, ByVal oReserved As Boolean) As Inventor.DesignViewRepresentation

        Dim oViewReps As Inventor.DesignViewRepresentations
        oViewReps = f_ViewReps(oTDoc)
        If oViewReps Is Nothing Then Return Nothing
        Try
            ' Add throws for a name that is already taken, which comes back as Nothing.
            Return (oViewReps.Add(oViewRepName, oReserved))
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    Friend Function f_REPManager(ByVal oTDoc As Inventor.Document) As Inventor.RepresentationsManager
        Dim oCDEF As Inventor.ComponentDefinition

        oCDEF = f_Document_CDEF(oTDoc)

        If oCDEF Is Nothing Then Return Nothing
        Try

            ' The base ComponentDefinition is cast to Object so the call is late-bound.
            ' Definitions that expose RepresentationsManager work, and any other type throws and
            ' returns Nothing.
            Return CType(oCDEF, Object).RepresentationsManager
        Catch
            Return Nothing
        End Try

    End Function
    Friend Function f_ViewReps_Active_ViewRep(ByVal oTDoc As Inventor.Document) As Inventor.DesignViewRepresentation
        Try
            Return (f_REPManager(oTDoc).ActiveDesignViewRepresentation)

        Catch
            Return Nothing
        End Try

    End Function

    Friend Function f_ViewReps_ViewRep_Create_Copy_of_Active(ByVal oTDoc As Inventor.Document, ByVal oViewRepName As String, ByVal oReserved As Boolean) As Inventor.DesignViewRepresentation
        Dim oViewReps As Inventor.DesignViewRepresentations
        oViewReps = f_ViewReps(oTDoc)

        Dim oActiveViewrep As Inventor.DesignViewRepresentation
        oActiveViewrep = f_ViewReps_Active_ViewRep(oTDoc)
        ' The collection is checked only as a guard. The copy is made from the active
        ' representation, and if that is Nothing, CopyViewRep's own catch returns Nothing.
        If oViewReps Is Nothing Then Return Nothing
        Try

            Return CopyViewRep(oActiveViewrep, oViewRepName)

        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Private Function CopyViewRep(oViewRep As Inventor.DesignViewRepresentation, oViewRepName As String) As Inventor.DesignViewRepresentation
        Try

            ' Copy creates a new representation with the given name from this one; a failure, such
            ' as a duplicate name, gives Nothing.
            Return oViewRep.Copy(oViewRepName)
        Catch
            Return Nothing
        End Try
    End Function
    Friend Sub S_ViewReps_ViewRep_Change_VisibilityOFAll(ByRef oViewRep As Inventor.DesignViewRepresentation, ByVal oAllVisible As Boolean)
        Try
            ' True shows every component in the representation, and False hides them all; errors
            ' such as a locked representation are swallowed.
            If oAllVisible = True Then
                oViewRep.ShowAll()
            Else
                oViewRep.HideAll()
            End If


        Catch
            Err.Clear()
        End Try
    End Sub

    Friend Sub S_ViewReps_ViewRep_Activate(ByRef oViewRep As Inventor.DesignViewRepresentation)
        Try
            ' Errors during activation are swallowed, so callers can't tell whether the
            ' representation became active.
            oViewRep.Activate()

        Catch
            Err.Clear()
        End Try
    End Sub
    Friend Sub S_ViewReps_ViewRep_changeLock(ByRef oViewRep As Inventor.DesignViewRepresentation, ByVal oLocked As Boolean)
        Try
            ' Any error while setting Locked is swallowed, leaving the lock state unchanged.
            oViewRep.Locked = oLocked

        Catch
            Err.Clear()
        End Try
    End Sub
    Friend Function f_ViewReps_ViewRep_Delete(ByRef oViewRep As Inventor.DesignViewRepresentation) As Boolean

        Try
            oViewRep.Delete()
            ' The ByRef argument is cleared only after a successful delete, so a failed delete
            ' leaves the caller's reference in place.
            oViewRep = Nothing
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function
#End Region


#Region "Views"
    ''' <summary>Gets the View with Focus.</summary>	 
    Friend Function f_App_ActiveView() As Inventor.View
        Try
            Return g_inventorApplication.ActiveView
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <param name="iSide">0=X, 1=Y, 2=Z, 3=Width</param>
    Friend Function f_App_ActiveView_PositionValues(Optional ByVal iSide As Integer = 0, Optional ByVal oView As Inventor.View = Nothing) As Double
        ' -1 is returned both when no view is available and when iSide is outside 0 to 3, and it
        ' can't be told apart from a real coordinate of -1.
        Try
            If oView Is Nothing Then
                oView = f_App_ActiveView()

            End If
            If oView Is Nothing Then
                Return -1
            Else
                Return GetViewPosition(oView, iSide)
            End If
        Catch
            Err.Clear()
        End Try
        Return -1
    End Function
#End Region
#Region "Views_Frame"

    Friend Function f_App_ViewFrame_PositionValues(Optional ByVal iSide As Integer = 0, Optional ByVal oViewFrame As Object = Nothing) As Double
        Try
            If oViewFrame Is Nothing Then
                oViewFrame = f_App_ActiveViewFrame()

            End If
            ' Unlike the view version, a missing frame gives 0. An out-of-range iSide still gives
            ' -1 from GetViewPosition.
            If oViewFrame Is Nothing Then
                Return 0
            Else
                Return GetViewPosition(oViewFrame, iSide)
            End If
        Catch
            Err.Clear()
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Members are read late-bound with no handler here, so an object lacking X, Y, Z or Width
    ''' throws to the caller. Both callers catch that and return their own fallback. For example,
    ''' iSide = 3 reads Width and iSide = 7 returns -1.
    ''' </summary>
    Private Function GetViewPosition(ByVal oView As Object, ByVal iSide As Integer) As Double
        Select Case iSide

            Case 0
                Return oView.X
            Case 1
                Return oView.Y
            Case 2
                Return oView.Z
            Case 3
                Return oView.Width
            Case Else
                Return -1

        End Select
    End Function

    ''' <summary>Gets the ViewFrame with Focus.</summary>	 
    Friend Function f_App_ActiveViewFrame() As Object
        Try
            ' The frame is typed as Object, so callers and GetViewPosition reach its members
            ' through late binding.
            Return g_inventorApplication.ActiveViewFrame
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

#End Region

#Region "Views"
    ''' <summary>Add's a view to the document</summary>
    ''' <param name="oTDoc">Document</param>
    Friend Function f_App_View_AddViewoFDoc(ByRef oTDoc As Inventor.Document) As Inventor.View
        Try
            Dim oView As Inventor.View
            ' Views.Add opens another view of the document; a failure gives Nothing.
            oView = oTDoc.Views.Add
            Return oView
        Catch
            Err.Clear()
        End Try
        Return Nothing

    End Function
    ''' <summary>Gets the Document of a view</summary>
    ''' <returns>Document</returns>
    Friend Function f_App_View_Document(ByVal oTView As Inventor.View) As Inventor.Document
        Try
            ' Reading Document from a Nothing or closed view throws, which gives Nothing.
            Return oTView.Document
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
#End Region
End Class
