' Collects small helpers and data holders used by other InventorHelpers members: a name check
' against a fixed set of assembly names, WinForms tweaks for sizing and ellipsis text, helpers
' that close or walk controls, and a culture code derived from the Inventor application's
' language. Each UI helper catches and discards exceptions, so a failure leaves the control or
' form as it was instead of propagating. The remaining classes carry geometry, hole note,
' obstacle, template and property data, and only BoundsState computes anything when it is
' constructed. The culture helper reads the shared g_InventorApplication and returns an empty
' string when it is not set.
Friend Partial Class InventorHelpers

    ' === l_fw_AssemblyIdentity.v1 ===

    Friend Function f_AI_Assembly_IsBclFacade(simpleName As String) As Boolean
        ' Null or empty names are never in the set, so they return False without a lookup.
        If String.IsNullOrEmpty(simpleName) Then Return False
        ' Lowering with the invariant culture makes the match independent of the name's case and
        ' of the current culture; any name outside the listed cases falls through to False.
        Select Case simpleName.ToLowerInvariant()
            Case StringLookup.GetString(-703961993), StringLookup.GetString(-703963106), StringLookup.GetString(-703962014), StringLookup.GetString(-703962103), StringLookup.GetString(-703962075), StringLookup.GetString(-703961899), StringLookup.GetString(-703961917), StringLookup.GetString(-703961877), StringLookup.GetString(-703961973), StringLookup.GetString(-703961932), StringLookup.GetString(-703961769), StringLookup.GetString(-703961730), StringLookup.GetString(-703961757)
                Return True
        End Select
        Return False
    End Function

    ' === l_fw_ControlSizing.v1 ===

    Friend Sub s_AI_Form_Control_ClampWidth(ctl As Control, designerWidth As Integer)
        Try
            ' A missing control or a width of zero or less leaves the control unchanged.
            If ctl Is Nothing OrElse designerWidth <= 0 Then Return
            ' The property is found by reflection, so control types that lack it, or have it
            ' read-only, skip this step and still get the width.
            Dim p = ctl.GetType().GetProperty(StringLookup.GetString(-703975146))
            If p IsNot Nothing AndAlso p.CanWrite Then p.SetValue(ctl, False, Nothing)
            ctl.Width = designerWidth
        Catch
        End Try
    End Sub

    Friend Sub s_AI_Form_Control_EnableEllipsis(ctl As Control)
        Try
            ' In these single-line If statements every colon-separated statement belongs to the
            ' If, so Return runs only after a match; Button is checked first, and controls that
            ' are neither Button nor Label are left untouched.
            Dim b = TryCast(ctl, Button)
            If b IsNot Nothing Then b.UseCompatibleTextRendering = False : b.AutoEllipsis = True : Return
            Dim l = TryCast(ctl, Label)
            If l IsNot Nothing Then l.UseCompatibleTextRendering = False : l.AutoEllipsis = True : Return
        Catch
        End Try
    End Sub

    ' === l_fw_Localization.v1 ===

    Friend Function f_AI_Inventor_NormalizedCultureCode() As String
        Try
            If g_InventorApplication Is Nothing Then Return String.Empty
            ' Without a language code there is nothing to normalize, so the result is empty.
            Dim li = g_InventorApplication.LanguageCode : If String.IsNullOrEmpty(li) Then Return String.Empty
            ' One whole code is mapped straight to a fixed result before the dash split; that
            ' result is also in the accepted list below.
            Dim i = li.Trim() : If String.Equals(i, StringLookup.GetString(-703961852), StringComparison.OrdinalIgnoreCase) Then Return StringLookup.GetString(-703974057)
            Dim dashIndex = i.IndexOf("-"c)
            ' Only a dash after the first character splits the code: "en-US" gives "en", while
            ' "-US" or "de" are used whole.
            Dim tl = (If(dashIndex > 0, i.Substring(0, dashIndex), i)).ToLowerInvariant()
            Select Case tl
                ' Only primary tags in this set are returned; any other tag, or an exception while
                ' reading the application, gives an empty string.
                Case StringLookup.GetString(-703974279), StringLookup.GetString(-703974302), StringLookup.GetString(-703974389), StringLookup.GetString(-703974351), StringLookup.GetString(-703974183), StringLookup.GetString(-703974206), StringLookup.GetString(-703974166), StringLookup.GetString(-703974252), StringLookup.GetString(-703974213), StringLookup.GetString(-703974057) : Return tl
            End Select
        Catch
        End Try
        Return String.Empty
    End Function

    ' === l_fw_UI_Helpers.v1 ===

    Friend Sub s_AI_Form_ForceCloseInstancesOfType(Of TForm As Form)(allowCloseAction As Action(Of TForm))
        Try
            ' The matching forms are copied to a list first because Close removes them from
            ' Application.OpenForms, which would break enumeration of the live collection.
            For Each f In Application.OpenForms.OfType(Of TForm)().ToList()
                ' Each form gets its own Try, so one failing callback or Close still lets the rest
                ' close.
                Try
                    ' The callback runs before Close, letting the caller change the form's state
                    ' first.
                    If allowCloseAction IsNot Nothing Then allowCloseAction(f)
                    f.Close()
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

    Friend Sub s_AI_Form_Control_WalkRecursive(parent As Control, action As Action(Of Control))
        If parent Is Nothing OrElse action Is Nothing Then Return
        ' The walk is pre-order and depth-first, so the parent is handled before its children, and
        ' an exception from the action is swallowed so the walk still descends.
        Try : action(parent) : Catch : End Try
        For Each child As Control In parent.Controls : s_AI_Form_Control_WalkRecursive(child, action) : Next
    End Sub

    Partial Private NotInheritable Class BoundsState
        Public Items As List(Of Object)
        Public Bounds As Inventor.Box
        Public MinValue As Double
        Public MaxValue As Double

        ''' <summary>
        ''' Items is set before ComputeBounds runs, so the bounds computation can read the list
        ''' along with the line.
        ''' </summary>
        Public Sub New(itemList As List(Of Object), line As Inventor.Line)
            Items = itemList
            ComputeBounds(line)
        End Sub
    End Class

    Private NotInheritable Class CurveCacheEntry
        Public MinX As Double
        Public MinY As Double
        Public MaxX As Double
        Public MaxY As Double
        Public CenterX As Double
        Public CenterY As Double
        Public IsFlipped As Boolean
        Public OffsetX As Double
        Public OffsetY As Double
    End Class

    Private NotInheritable Class HoleNoteEntry
        Public StartX As Double
        Public StartY As Double
        Public EndX As Double
        Public EndY As Double
        Public HoleNote As Inventor.HoleThreadNote
        Public Radius As Double
        Public Angle As Double
        Public SpanX As Double
        Public SpanY As Double
        Public Offset As Double
        Public Length As Double
        Public Width As Double
        Public Height As Double
        Public IsExterior As Boolean
        Public IsFixed As Boolean
    End Class

    Friend Class BatchNoteInfo : Public HoleAttach As Inventor.Point2d : Public Direction As Double : Public Distance As Double : Public Curve As Object : End Class

#Region "NewModels"

    <Serializable()>
    Public Class C_RichTextBox_TemplateBlock
        Public Property kDisplayText As String
        Public Property kSource As Enum_PropertySource

        Public Property kUnderlyingProperty As Object

        ''' <summary>Does the block stand for the {…} token.</summary>
        Public Function ModelBrowserNodeMatchCompare(token As String) As Boolean
            ' All leading and trailing braces are stripped, so "{Part Number}" and "{{part
            ' number}}" both match a display text of "Part Number" case-insensitively; token must
            ' not be Nothing.
            Return String.Equals(token.Trim("{"c, "}"c), kDisplayText, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    <Serializable()>
    Public Class C_RichTextBox_TemplateSegment
        Public Property kItemType As String
        Public Property kTextContent As String
        Public Property kPropertySource As String
        Public Property kInternalID As String
    End Class

    <Serializable()>
    Public Class C_RichTextBox_ResolvedTemplateSegment
        Public Property IsProperty As Boolean
        Public Property TextValue As String
        Public Property Data As C_RichTextBox_TemplateBlock
    End Class

#End Region

    Friend Class FixObstacles
        Public Boxes As New List(Of Inventor.Box2d)
        Public Edges As New List(Of Tuple(Of Inventor.Point2d, Inventor.Point2d))
        Public Leaders As New List(Of Tuple(Of Inventor.Point2d, Inventor.Point2d))
        Public Discs As New List(Of Tuple(Of Inventor.Point2d, Double))
    End Class

    Friend Class IPropertyInfo
        Public Property PropertySetDisplayName As String
        Public Property PropertySetInternalName As String
        Public Property PropertyDisplayName As String
        Public Property PropertyDisplayNameOverriden As String
        Public Property PropertyName As String
        Public Property PropertyValue As Object
        Public Property PropertyValueType As Inventor.UnitsTypeEnum

        Public Overrides Function ToString() As String
            ' The format string receives the set display name, the property display name and the
            ' value, in that order.
            Return String.Format(StringLookup.GetString(-703978580), PropertySetDisplayName, PropertyDisplayName, PropertyValue)
        End Function
    End Class

#Region "PROPERTY DISPLAY NAME OVERRIDE"

    <Serializable()>
    Partial Friend Class InventorBOMDescriptor

        ''' <summary>
        ''' New descriptors report the BOM as their source unless a caller sets another.
        ''' </summary>
        Public Property Source As Enum_PropertySource = Enum_PropertySource.BOM

        Public Property SourceDocumentType As String
        Public Property ViewType As Inventor.BOMViewTypeEnum

        Public Property Item_BOMStructure As Inventor.BOMStructureEnum ' Default,Normal, Inseparable, Purchased, Phantom, Reference or Variant
        Public Property Item_ItemNumber As String
        Public Property Item_OTY As Long
        Public Property Item_IVTotalQTY As String
        Public Property Item_TotalQTY As Integer
        Public Property Item_IVTotalQTY_Overriden As Boolean
        Public Property Item_BaseQTY As String
        Public Property Item_BaseUnit As String
        Public Property Item As String

    End Class

#End Region

End Class
