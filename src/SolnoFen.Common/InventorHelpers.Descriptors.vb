Option Strict Off

Partial Friend Class InventorHelpers
    ''' <summary>Holds properties of iProperty in sortable manner. It's meant for iProperties only.</summary>
    Partial Friend Class InventorBOMDescriptor

        ''' <summary>Just Carry Display Name of the current ModelState for the Model. Only for BOM Retrival..!</summary>
        Public Property Item_DisName As String
        ''' <summary>Just Carry Current Item BOM Qty of padded Model based on there path. Only for BOM Retrival..!</summary>
        Public Property Item_ItemQTY As String
        ''' <summary>Carry Only for BOM Parts retrive SK ModelState..!</summary>
        Public Property Item_ModelState As String


        ''' <summary>Just Carry Current Item BOM Qty of padded Model based on there path. Only for BOM Retrival..!</summary>

        Public Property Item_UnitOTY As String


        Public Property Item_Property As InventoriPropertyDescriptor
        ''' <summary>Just Carry Current Item PropertyType and it's varible enum both from ipProperty & BOM ParameterType enum</summary>
        Public Property Item_PropertyTypeEnum As Inventor.PropertyTypeEnum


        ''' <summary>
        ''' Interpolation turns a Nothing display name into an empty string, so ToString never
        ''' returns Nothing.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return $"{Me.Item_DisName}"
        End Function

        ''' <summary> Hold All BOM Colume CustomEnumFriendly & InventorEnum Names </summary>
        <System.SerializableAttribute()>
        Friend Class C_BOM_ReturnList
            Public Property EnumFriendlyName As String
            Public Property Enum_BOM_Property As Enum_BOM_Property
            Public Property Enum_PropertySource As Enum_PropertySource

            Public Overrides Function ToString() As String
                Return $"{Me.EnumFriendlyName}"
            End Function

        End Class
    End Class
    <System.SerializableAttribute()>
    Friend Class InventorParameterDescriptor
        ''' <summary>
        ''' Preset to Parameter in the same way as iProperty descriptors are preset to iProperty.
        ''' </summary>
        Public Property Source As Enum_PropertySource = Enum_PropertySource.Parameter
        Public Property SourceDocumentType As String
        Public Property Resolved As Boolean
        Public Property ComponentIdentifier As String
        Public Property Name As String
        Public Property ParameterType As Inventor.ParameterTypeEnum
        Public Property ParameterTypeDisplayName As String
        ''' <summary>
        ''' Three decimal places unless a caller sets another value.
        ''' </summary>
        Public Property Precision As Integer = 3
        Public Property Value As String

        ''' <summary>
        ''' A Nothing name also gives an empty string here.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return $"{Me.Name}"
        End Function
    End Class

    <System.SerializableAttribute()>
    Friend Class InventoriPropertyDescriptor

        ''' <summary>
        ''' Preset so each descriptor reports its own category without the caller setting it.
        ''' </summary>
        Public Property Source As Enum_PropertySource = Enum_PropertySource.iProperty
        Public Property SourceDocumentType As String
        Public Property PropSetDisplayName As String
        Public Property PropSetName As String
        Public Property PropSetInternalName As String
        Public Property PropertyID As Integer
        Public Property PropertyInternalName As String
        Public Property PropertyDisplayName As String
        ''' <summary>Enum = D_Property List Case Make Safty for str typo Mistakes</summary>
        Public Enum Enum_Property
            ''' <summary>Use InventorService.FileName</summary>
            kFileName
            ''' <summary>FilePath = $"{Me.FolderName}\{Me.FileName}"</summary>
            kFilePath
            ''' <summary> For BOM PartList Key </summary>
            kModelState
        End Enum

        ''' <summary>
        ''' -1 matches no Enum_Property member, so by default this property is none of the added
        ''' kinds. This default is independent of CustomAdded.
        ''' </summary>
        Public Property C_BMAddedProp As Enum_Property = CType(-1, Enum_Property)
        Public Property CustomAdded As Boolean

        Public Overrides Function ToString() As String
            Return $"{Me.PropertyDisplayName}"
        End Function
    End Class

    ''' <summary>Helps sorting collections.</summary>
    Friend Class SortRule(Of T)
        ''' <summary>
        ''' Sorting is descending unless oIsAsscending is passed as True.
        ''' </summary>
        Public Sub New(selector As Func(Of T, Object), Optional oIsAsscending As Boolean = False)
            Me.Selector = selector
            Me.IsAsscending = oIsAsscending
        End Sub
        Public Property Selector As Func(Of T, Object)
        Public Property IsAsscending As Boolean
    End Class

    ''' <summary>
    ''' There is no constructor, so every field stays Nothing until a caller assigns it.
    ''' </summary>
    Friend Class f_v2_IslandSpan
        Public axis3D As Inventor.LineSegment
        Public StartPoint2d As Inventor.Point2d
        Public EndPoint2d As Inventor.Point2d
        Public axis2d As Inventor.Line2d
        Public group As List(Of Object)
    End Class

    Friend Enum Enum_BOM_Property
        kBomStructure
        kItemNumber
        kItemQuantity
        kTotalQuantity
    End Enum

    ''' <summary>
    ''' This Enum use to Generic Category Setup so End User Can change insted Add or remove CustomProperty 
    ''' </summary>
    Public Enum Enum_PropertySource
        ''' <summary>
        ''' Serialized records store these members by number, so reordering or inserting members
        ''' changes the meaning of stored data. iProperty is 0, the value of an unset field.
        ''' </summary>
        iProperty
        Parameter
        BOM
    End Enum

End Class
