' Stand-in for the CAD program's API (the COM interop namespace `Inventor`). There is no CAD program on
' these machines, so this is a plain stand-in that lets the project's code compile and run: only the
' types and members that the code calls. Properties keep what is set, collections keep what is added
' (Add… creates, stores and returns the item), the events the CAD program raises can be raised through
' the Raise… methods. No geometry engine and no canned results: a member that would compute returns
' Nothing. Enum members carry numbers of their own (1, 2, 3 …), distinct from the numbers that the code
' casts to an enum.
Option Strict Off
Imports System.Collections
Imports System.Collections.Generic

Namespace Global.Inventor
    ''' <summary>What every collection shares: it keeps what is added and hands it out by 1-based index or by name (Name or InternalName).</summary>
    Public Class ItemList
        Implements IEnumerable
        Public ReadOnly Items As New List(Of Object)
        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
        Public Function Store(Of T)(item As T) As T
            Items.Add(item)
            If TypeOf item Is ListMember AndAlso CType(CObj(item), ListMember).Owner Is Nothing Then CType(CObj(item), ListMember).Owner = Me
            Return item
        End Function
        Default Public ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As Object
            Get
                Return ItemAt(a0)
            End Get
        End Property
        Protected Function ItemAt(index As Object) As Object
            ' A Char travels as its 16-bit code, as COM hands it over.
            If TypeOf index Is Char Then index = AscW(index)
            If TypeOf index Is String Then
                For Each o In Items
                    For Each key In {"Name", "InternalName"}
                        Try
                            If CStr(CallByName(o, key, CallType.Get)) = CStr(index) Then Return o
                        Catch ex As MissingMemberException
                        End Try
                    Next
                Next
                Throw New ArgumentException(CStr(index))
            End If
            Return Items(CInt(index) - 1)
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            ' A copy, so that an item deleted while the collection is walked does not end the walk.
            Return Items.ToArray().GetEnumerator()
        End Function
    End Class

    ''' <summary>An item that can delete itself from the collection that made it.</summary>
    Public Class ListMember
        Friend Owner As ItemList
        Public Function Delete() As Object
            If Owner IsNot Nothing Then Owner.Items.Remove(Me)
            Return Nothing
        End Function
    End Class
    Public Class _Document
    End Class
    Public Class AngularGeneralDimension
        Inherits GeneralDimension
    End Class
    Public Class Application
        Public Property ActiveAppearanceLibrary As [AssetLibrary]
        Public Property ActiveColorScheme As [ColorScheme]
        Public Property ActiveDocument As [Document]
        Public Property ActiveDocumentType As [DocumentTypeEnum]
        Public Property ActiveEditDocument As [Document]
        Public Property ActiveEditObject As Object
        Public Property ActiveView As [View]
        Public Property ActiveViewFrame As Object
        Public Property ApplicationAddIns As [ApplicationAddIns] = New ApplicationAddIns
        Public Property ApplicationEvents As [ApplicationEvents] = New ApplicationEvents
        Public Function AssetLibraries(Optional a0 As Object = Nothing) As [AssetLibrary]
            Return Nothing
        End Function
        Public Property CommandManager As [CommandManager] = New CommandManager
        Public Function CreateFileDialog(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property DesignProjectManager As [DesignProjectManager]
        Public Property Documents As [Documents] = New Documents
        Public Property FileManager As [FileManager] = New FileManager
        Public Property iLogicOptions As Object
        Public Property LanguageCode As Object
        Public Property MainFrameHWND As Integer
        Public Property MeasureTools As [MeasureTools]
        Public Property Ready As Boolean
        Public Property ScreenUpdating As Boolean
        Public Property SilentOperation As Boolean
        Public Property SoftwareVersion As [SoftwareVersion]
        Public Property StatusBarText As String
        Public Property TransactionManager As [TransactionManager]
        Public Property TransientGeometry As [TransientGeometry] = New TransientGeometry
        Public Property TransientObjects As [TransientObjects] = New TransientObjects
        Public Property UnitsOfMeasure As [UnitsOfMeasure]
        Public Property UserInterfaceManager As [UserInterfaceManager] = New UserInterfaceManager
        Public Property Views As [Views] = New Views
        ''' <summary>Arguments: show in the status bar, number of steps, title, allow cancel.</summary>
        Public Function CreateProgressBar(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing) As ProgressBar
            Return New ProgressBar With {.Message = a2}
        End Function
    End Class
    Public Class ApplicationAddIn
        Public Property Activated As Boolean
        Public Property Automation As Object
        Public Property ClientId As String
        Public Property DisplayName As String
        Public Property Location As String
        Public Function Activate() As Object
            Activated = True
            Return Nothing
        End Function
        Public Function Deactivate() As Object
            Activated = False
            Return Nothing
        End Function
    End Class
    Public Class ApplicationAddIns
        Inherits ItemList
        Public Function ItemById(Optional a0 As Object = Nothing) As ApplicationAddIn
            For Each addIn As ApplicationAddIn In Items
                If String.Equals(CStr(addIn.ClientId), CStr(a0), StringComparison.OrdinalIgnoreCase) Then Return addIn
            Next
            Throw New ArgumentException(CStr(a0))
        End Function
    End Class
    Public Interface ApplicationAddInServer
        Sub Activate(AddInSiteObject As ApplicationAddInSite, FirstTime As Boolean)
        Sub Deactivate()
        Sub ExecuteCommand(CommandID As Integer)
        ReadOnly Property Automation As Object
    End Interface
    Public Class ApplicationAddInSite
        Public Property Application As Application
    End Class
    Public Class ApplicationEvents
        Public Event OnQuit(BeforeOrAfter As EventTimingEnum, Context As NameValueMap, ByRef HandlingCode As HandlingCodeEnum)
        Public Sub RaiseOnQuit(BeforeOrAfter As EventTimingEnum, Context As NameValueMap, ByRef HandlingCode As HandlingCodeEnum)
            RaiseEvent OnQuit(BeforeOrAfter, Context, HandlingCode)
        End Sub
        Public Event OnOpenDocument(DocumentObject As _Document, FullDocumentName As String, BeforeOrAfter As EventTimingEnum, Context As NameValueMap, ByRef HandlingCode As HandlingCodeEnum)
        Public Event OnCloseDocument(DocumentObject As _Document, FullDocumentName As String, BeforeOrAfter As EventTimingEnum, Context As NameValueMap, ByRef HandlingCode As HandlingCodeEnum)
        Public Event OnSaveDocument(DocumentObject As _Document, BeforeOrAfter As EventTimingEnum, Context As NameValueMap, ByRef HandlingCode As HandlingCodeEnum)
        Public Event OnActivateDocument(DocumentObject As _Document, BeforeOrAfter As EventTimingEnum, Context As NameValueMap, ByRef HandlingCode As HandlingCodeEnum)
        Public Sub RaiseOnOpenDocument(DocumentObject As _Document, FullDocumentName As String, BeforeOrAfter As EventTimingEnum, Context As NameValueMap, ByRef HandlingCode As HandlingCodeEnum)
            RaiseEvent OnOpenDocument(DocumentObject, FullDocumentName, BeforeOrAfter, Context, HandlingCode)
        End Sub
        Public Sub RaiseOnCloseDocument(DocumentObject As _Document, FullDocumentName As String, BeforeOrAfter As EventTimingEnum, Context As NameValueMap, ByRef HandlingCode As HandlingCodeEnum)
            RaiseEvent OnCloseDocument(DocumentObject, FullDocumentName, BeforeOrAfter, Context, HandlingCode)
        End Sub
        Public Sub RaiseOnSaveDocument(DocumentObject As _Document, BeforeOrAfter As EventTimingEnum, Context As NameValueMap, ByRef HandlingCode As HandlingCodeEnum)
            RaiseEvent OnSaveDocument(DocumentObject, BeforeOrAfter, Context, HandlingCode)
        End Sub
        Public Sub RaiseOnActivateDocument(DocumentObject As _Document, BeforeOrAfter As EventTimingEnum, Context As NameValueMap, ByRef HandlingCode As HandlingCodeEnum)
            RaiseEvent OnActivateDocument(DocumentObject, BeforeOrAfter, Context, HandlingCode)
        End Sub
    End Class
    Public Class ApprenticeServerComponent
        Public Overridable Function Close() As Object
            Return Nothing
        End Function
        Public Overridable Function Open(Optional a0 As Object = Nothing) As [ApprenticeServerDocument]
            Return Nothing
        End Function
    End Class
    Public Class ApprenticeServerDocument
        Public Function Close() As Object
            Return Nothing
        End Function
        Public Property DocumentType As [DocumentTypeEnum]
        Public Property PropertySets As [PropertySets] = New PropertySets
        Public Property ReferencedDocumentDescriptors As [DocumentDescriptorsEnumerator] = New DocumentDescriptorsEnumerator
        Public Property ReferencedFileDescriptors As Object
    End Class
    Public Class ApprenticeServerDrawingDocument
        Inherits ApprenticeServerDocument
        Public Property Sheets As [Sheets] = New Sheets
    End Class
    Public Class Arc2d
        Public Property Center As [Point2d]
    End Class
    Public Class Arc3d
    End Class
    Public Class AssemblyComponentDefinition
        Inherits ComponentDefinition
        Public Property BOM As [BOM]
        Public Property Constraints As [AssemblyConstraints] = New AssemblyConstraints
        Public Property Features As [PartFeatures] = New PartFeatures
        Public Property OccurrencePatterns As [OccurrencePatterns] = New OccurrencePatterns
        Public Property Parent As Object
    End Class
    Public Class AssemblyConstraint
        Public Function [Delete]() As Object
            Return Nothing
        End Function
        Public Property DriveSettings As [DriveSettings]
        Public Property Name As String
        Public Property OccurrenceOne As [ComponentOccurrence]
        Public Property OccurrenceTwo As [ComponentOccurrence]
        Public Property Suppressed As Boolean
        Public Property [Type] As [ObjectTypeEnum]
    End Class
    Public Class AssemblyConstraints
        Inherits ItemList
    End Class
    Public Class AssemblyDocument
        Inherits Document
        Public Property DesignViewInfo As String
    End Class
    Public Class Asset
    End Class
    Public Class AssetLibrary
        Public Property AppearanceAssets As [AssetsEnumerator]
        Public Property MaterialAssets As [AssetsEnumerator]
        Public Property PhysicalAssets As [AssetsEnumerator]
    End Class
    Public Class AssetsEnumerator
    End Class
    Public Class Attribute
        Public Property Name As String
        Public Property Value As Object
        Public Property ValueType As [ValueTypeEnum]
    End Class
    Public Class AttributeSet
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As [Attribute]
            Return Store(New Attribute With {.Name = a0, .ValueType = a1, .Value = a2})
        End Function
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [Attribute]
            Get
                Return ItemAt(a0)
            End Get
        End Property
        Public Property Name As String
    End Class
    Public Class AttributeSets
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [AttributeSet]
            Return Store(New AttributeSet With {.Name = a0})
        End Function
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [AttributeSet]
            Get
                Return ItemAt(a0)
            End Get
        End Property
        Public Function NameIsUsed(Optional a0 As Object = Nothing) As Boolean
            Return Nothing
        End Function
    End Class
    Public Class AutomatedCenterlineSettings
        Public Property ApplyToBends As Object
        Public Property ApplyToCircularPatterns As Object
        Public Property ApplyToCylinders As Object
        Public Property ApplyToFillets As Object
        Public Property ApplyToHoles As Object
        Public Property ApplyToPunches As Object
        Public Property ApplyToRectangularPatterns As Object
        Public Property ApplyToRevolutions As Object
        Public Property ApplyToSketches As Object
        Public Property ApplyToWorkFeatures As Object
        Public Property ProjectionNormalAxis As Object
        Public Property ProjectionParallelAxis As Object
    End Class
    Public Class Balloon
        Inherits ListMember
        Public Property Attached As Boolean
        Public Property BalloonValueSets As [BalloonValueSets] = New BalloonValueSets
        Public Property Leader As [Leader]
        Public Property ParentView As DrawingView
        Public Property PlacementDirection As [BalloonDirectionEnum]
        Public Property Position As [Point2d]
    End Class
    Public Enum BalloonDirectionEnum
        Unset = 0
    End Enum
    Public Class Balloons
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As [Balloon]
            Return Store(New Balloon)
        End Function
    End Class
    Public Class BalloonTip
        Public Property ClientData As String
        Public Function [Delete]() As Object
            Return Nothing
        End Function
        Public Function Display(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property Message As Object
    End Class
    Public Class BalloonTips
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As [BalloonTip]
            Return Store(New BalloonTip)
        End Function
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [BalloonTip]
            Get
                Return ItemAt(a0)
            End Get
        End Property
    End Class
    Public Class BalloonValueSet
        Public Property OverrideValue As String
        Public Property Parent As Object
        Public Property ReferencedFiles As Object
        Public Property ReferencedRow As [DrawingBOMRow]
        Public Property Value As Object
        Public Function Delete() As Object
            Return Nothing
        End Function
    End Class
    Public Class BalloonValueSets
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing) As [BalloonValueSet]
            Return Store(New BalloonValueSet)
        End Function
        Public Function [Delete]() As Object
            Return Nothing
        End Function
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [BalloonValueSet]
            Get
                Return ItemAt(a0)
            End Get
        End Property
    End Class
    Public Class BaselineDimensionSet
        Inherits ItemList
        Public Function AddMember(Optional a0 As Object = Nothing) As [LinearGeneralDimension]
            Return Store(New LinearGeneralDimension)
        End Function
        Public Function ArrangeText() As Object
            Return Nothing
        End Function
        Public Property Members As Object
    End Class
    Public Class BaselineDimensionSets
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing) As [BaselineDimensionSet]
            Return Store(New BaselineDimensionSet)
        End Function
    End Class
    Public Class BendDefinition
    End Class
    Public Class BendFeature
        Public Property Definition As Object
        Public Property Name As String
        Public Property Suppressed As Boolean
    End Class
    Public Class BendFeatures
        Inherits ItemList
    End Class
    Public Enum BendFlatPatternEdgeTypeEnum
        kNormalEdge = 1
    End Enum
    Public Class BendNote
        Public Function [Delete]() As Object
            Return Nothing
        End Function
    End Class
    Public Class BendNotes
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing) As [BendNote]
            Return Store(New BendNote)
        End Function
    End Class
    Public Class BOM
        Public Property BOMViews As [BOMViews] = New BOMViews
        Public Property Parent As [AssemblyComponentDefinition]
        Public Property PartsOnlyViewEnabled As Boolean
        Public Property RequiresUpdate As Boolean
        Public Property RevisionId As String
        Public Property StructuredViewEnabled As Boolean
        Public Property StructuredViewFirstLevelOnly As Boolean
    End Class
    Public Class BOMQuantity
        Public Property BaseUnits As String
        Public Function GetBaseQuantity(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function GetEvaluatedBaseQuantity(Optional a0 As Object = Nothing) As Double
            Return Nothing
        End Function
        Public Function SetBaseQuantity(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property UnitQuantity As String
    End Class
    Public Enum BOMQuantityTypeEnum
        kEachBOMQuantity = 1
    End Enum
    Public Class BOMRow
        Public Property BOMStructure As [BOMStructureEnum]
        Public Property ChildRows As Object
        Public Property ComponentDefinitions As [ComponentDefinitionsEnumerator] = New ComponentDefinitionsEnumerator
        Public Property ComponentOccurrences As ComponentOccurrencesEnumerator = New ComponentOccurrencesEnumerator
        Public Property ItemNumber As String
        Public Property ItemQuantity As Object
        Public Property Parent As Object
        Public Property ReferencedFileDescriptor As [ReferencedFileDescriptor]
        Public Property TotalQuantity As String
    End Class
    Public Class BOMRowsEnumerator
        Inherits ItemList
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [BOMRow]
            Get
                Return ItemAt(a0)
            End Get
        End Property
    End Class
    Public Enum BOMStructureEnum
        kDefaultBOMStructure = 1
    End Enum
    Public Class BOMView
        Public Property BOMRows As [BOMRowsEnumerator] = New BOMRowsEnumerator
        Public Function Export(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property Name As String
        Public Property Parent As Object
        Public Function Renumber(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function Sort(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing, Optional a5 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function Sort2(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing, Optional a5 As Object = Nothing, Optional a6 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property ViewType As [DrawingViewTypeEnum]
    End Class
    Public Class BOMViews
        Inherits ItemList
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [BOMView]
            Get
                Return ItemAt(a0)
            End Get
        End Property
    End Class
    Public Enum BOMViewTypeEnum
        kModelDataBOMViewType = 1
        kPartsOnlyBOMViewType = 2
        kStructuredBOMViewType = 3
    End Enum
    Public Class Border
        Public Property RangeBox As Box2d
    End Class
    Public Class BorderDefinition
        ''' <summary>As TitleBlockDefinition.CopyTo.</summary>
        Public Function CopyTo(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [BorderDefinition]
            Dim defs As BorderDefinitions = a0.BorderDefinitions
            If a1 Then defs.Items.RemoveAll(Function(d) d.Name = Name)
            Return defs.Store(New BorderDefinition With {.Name = Name})
        End Function
        Public Property IsDefault As Boolean
        Public Property Name As String
    End Class
    Public Class BorderDefinitions
        Inherits ItemList
    End Class
    Public Class Box
        Public Function Contains(Optional a0 As Object = Nothing) As Boolean
            Return Nothing
        End Function
        Public Property Copy As [Box]
        Public Function Extend(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property MaxPoint As [Point]
        Public Property MinPoint As [Point]
    End Class
    Public Class Box2d
        Public Property MaxPoint As Point2d
        Public Property MinPoint As Point2d
    End Class
    Public Class BrowserFolder
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property AllowReorder As Boolean
        Public Property BrowserNode As [BrowserNode]
        Public Property Name As String
        Public ReadOnly Property [Type] As ObjectTypeEnum = ObjectTypeEnum.kBrowserFolderObject
        Public Function [Delete](Optional a0 As Object = Nothing) As Object
            Return BrowserNode.Delete()
        End Function
    End Class
    Public Class BrowserFoldersEnumerator
        Inherits ItemList
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [BrowserFolder]
            Get
                Return ItemAt(a0)
            End Get
        End Property
    End Class
    Public Class BrowserNode
        Inherits ListMember
        Public ReadOnly Property [Type] As ObjectTypeEnum = ObjectTypeEnum.kBrowserNodeObject
        Public Property BrowserFolders As [BrowserFoldersEnumerator] = New BrowserFoldersEnumerator
        Public Property BrowserNodes As [BrowserNodesEnumerator] = New BrowserNodesEnumerator
        Public Property Expanded As Boolean
        Public Property NativeObject As Object
        Public Property Parent As Object
        Public Property Visible As Boolean
    End Class
    Public Class BrowserNodesEnumerator
        Inherits ItemList
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [BrowserNode]
            Get
                Return ItemAt(a0)
            End Get
        End Property
    End Class
    Public Class BrowserPane
        Inherits ItemList
        ''' <summary>A folder named a0 takes the place of the first node of a1 and holds all of them.</summary>
        Public Function AddBrowserFolder(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [BrowserFolder]
            Dim first As BrowserNode = a1(1)
            Dim parent As BrowserNode = first.Parent
            Dim folder = Store(New BrowserFolder With {.Name = a0})
            folder.BrowserNode = New BrowserNode With {.NativeObject = folder, .Parent = parent, .Owner = parent.BrowserNodes}
            parent.BrowserNodes.Items.Insert(parent.BrowserNodes.Items.IndexOf(first), folder.BrowserNode)
            parent.BrowserFolders.Store(folder)
            For Each node As BrowserNode In a1
                node.Delete()
                node.Owner = Nothing
                node.Parent = folder.BrowserNode
                folder.BrowserNode.BrowserNodes.Store(node)
            Next
            Return folder
        End Function
        Public Function GetBrowserNodeFromObject(Optional a0 As Object = Nothing) As [BrowserNode]
            Return Nothing
        End Function
        ''' <summary>Moves node a2 next to node a0, before it when a1 is True.</summary>
        Public Function Reorder(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing) As Object
            Dim target As BrowserNode = a0, node As BrowserNode = a2
            node.Delete()
            node.Owner = target.Owner
            node.Parent = target.Parent
            target.Owner.Items.Insert(target.Owner.Items.IndexOf(target) + If(a1, 0, 1), node)
            Return Nothing
        End Function
        Public Property TopNode As [BrowserNode]
    End Class
    Public Class BrowserPanes
        Inherits ItemList
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [BrowserPane]
            Get
                Return ItemAt(a0)
            End Get
        End Property
    End Class
    Public Class ButtonDefinition
        Inherits ControlDefinition
        Public Property DisplayName As String
        ''' <summary>Running the command raises OnExecute, as the CAD program does.</summary>
        Public Overrides Function Execute() As Object
            RaiseOnExecute(Nothing)
            Return Nothing
        End Function
        Public Event OnExecute(Context As NameValueMap)
        Public Sub RaiseOnExecute(Context As NameValueMap)
            RaiseEvent OnExecute(Context)
        End Sub
    End Class
    Public Enum ButtonDisplayEnum
        Unset = 0
    End Enum
    Public Enum CachedGraphicsStatusEnum
        Unset = 0
    End Enum
    Public Class Camera
        Public Function Apply() As Object
            Return Nothing
        End Function
        Public Function ApplyWithoutTransition() As Object
            Return Nothing
        End Function
        Public Property Eye As [Point]
        Public Function SaveAsBitmap(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property SceneObject As [View]
        Public Property Target As [Point]
        Public Property UpVector As [UnitVector]
        Public Property ViewOrientationType As [ViewOrientationTypeEnum]
    End Class
    Public Class Centerline
        Inherits ListMember
        Public Property Attached As Boolean
        Public Property EndPoint As Object
        Public Property FitPoints As [ObjectsEnumerator] = New ObjectsEnumerator
        Public Property GeometryType As Object
        Public Function GetBisectorEntities(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property StartPoint As Object
        Public Shared Narrowing Operator CType(c As ObjectCollection) As Centerline
            If c Is Nothing Then Return Nothing
            Throw New InvalidCastException()
        End Operator
    End Class
    Public Class Centerlines
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing) As [Centerline]
            Return Store(New Centerline)
        End Function
        Public Function AddBisector(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing) As [Centerline]
            Return Store(New Centerline)
        End Function
    End Class
    Public Class Centermark
        Inherits ListMember
        Public Property Attached As Boolean
        Public Property AttachedEntity As Object
        ''' <summary>As with the CAD program's interfaces, a collection converts to a mark only when it is Nothing.</summary>
        Public Shared Narrowing Operator CType(c As ObjectCollection) As Centermark
            If c Is Nothing Then Return Nothing
            Throw New InvalidCastException()
        End Operator
    End Class
    Public Class Centermarks
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing) As [Centermark]
            Return Store(New Centermark)
        End Function
    End Class
    Public Class CentermarkStyle
        Public Property InUse As Boolean
        Public Property OvershootDistance As Double
    End Class
    Public Class CentermarkStylesEnumerator
        Inherits ItemList
    End Class
    Public Class CentroidWorkPointDef
        Public Property Entities As [EdgeLoop]
    End Class
    Public Class ChainDimensionSet
        Inherits ItemList
        Public Function AddMembers(Optional a0 As Object = Nothing) As [GeneralDimensionsEnumerator]
            Return Store(New GeneralDimensionsEnumerator)
        End Function
        Public Function Arrange(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property Members As Object
    End Class
    Public Class ChainDimensionSets
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing) As [ChainDimensionSet]
            Return Store(New ChainDimensionSet)
        End Function
    End Class
    Public Class ChamferNote
        Public Function [Delete]() As Object
            Return Nothing
        End Function
    End Class
    Public Class ChamferNotes
        Inherits ItemList
    End Class
    Public Class Circle
    End Class
    Public Class CircularOccurrencePattern
    End Class
    Public Class CircularPatternFeature
        Public Property Angle As [Parameter]
        Public Property Count As [Parameter]
    End Class
    Public Class CircularPatternFeatures
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing, Optional a5 As Object = Nothing, Optional a6 As Object = Nothing) As [CircularPatternFeature]
            Return Store(New CircularPatternFeature)
        End Function
    End Class
    Public Class CoilFeature
    End Class
    Public Class CoilFeatures
        Inherits ItemList
        Public Function AddByPitchAndHeight(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing) As [CoilFeature]
            Return Store(New CoilFeature)
        End Function
    End Class
    Public Class CoincidentConstraint
    End Class
    Public Class Color
        Public Property Blue As Object
        Public Property ColorSourceType As [ColorSourceTypeEnum]
        Public Property Green As Object
        Public Property Red As Object
    End Class
    Public Class ColorScheme
        Public Property ScreenColor2D As [Color]
    End Class
    Public Enum ColorSourceTypeEnum
        kByLayerColor = 1
        kOverrideColor = 2
    End Enum
    Public Class CommandControl
        Inherits ListMember
        Public Property ChildControls As [CommandControls] = New CommandControls
        Public Property ControlDefinition As [ControlDefinition]
        Public Property InternalName As String
        Public Property ShowText As Object
        Public Property UseLargeIcon As Object
        Public Property Visible As Boolean
    End Class
    Public Class CommandControls
        Inherits ItemList
        Public Function AddPopup(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing, Optional a5 As Object = Nothing) As [CommandControl]
            Return Store(New CommandControl)
        End Function
        Public Function AddSeparator(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [CommandControl]
            Return Store(New CommandControl)
        End Function
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [CommandControl]
            Get
                Return ItemAt(a0)
            End Get
        End Property
        ''' <summary>Arguments as the code passes them: control definition, use large icon, show text, target control, insert before.</summary>
        Public Function AddButton(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing) As CommandControl
            Return Store(New CommandControl With {.ControlDefinition = a0, .InternalName = a0.InternalName, .UseLargeIcon = a1, .ShowText = a2})
        End Function
    End Class
    Public Class CommandControlsEnumerator
        Inherits ItemList
    End Class
    Public Class CommandManager
        Public Property ActiveCommand As String
        Public Function ClearPrivateEvents() As Object
            Return Nothing
        End Function
        Public Property ControlDefinitions As [ControlDefinitions] = New ControlDefinitions
        Public Function DoSelect(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function Pick(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function PostPrivateEvent(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function StopActiveCommand() As Object
            Return Nothing
        End Function
        ''' <summary>The mini toolbars that are open, so that a runner or a test can press their buttons.</summary>
        Public ReadOnly MiniToolbars As New ItemList
        Public ReadOnly Property CreateMiniToolbar As MiniToolbar
            Get
                Return MiniToolbars.Store(New MiniToolbar)
            End Get
        End Property
    End Class
    Public Enum CommandTypesEnum
        kShapeEditCmdType = 1
    End Enum
    Public Class ComponentDefinition
        Public Property BOMQuantity As [BOMQuantity]
        Public Property Document As [Document]
        Public Property MassProperties As [MassProperties]
        Public Property Occurrences As [ComponentOccurrences] = New ComponentOccurrences
        Public Property RangeBox As [Box]
        Public Property SurfaceBodies As [SurfaceBodies] = New SurfaceBodies
        Public Property [Type] As [ObjectTypeEnum]
    End Class
    Public Class ComponentDefinitionReference
        Public Function ImmediateOccurrences(Optional a0 As Object = Nothing) As [ComponentOccurrence]
            Return Nothing
        End Function
    End Class
    Public Class ComponentDefinitionsEnumerator
        Inherits ItemList
        Public Property Document As [Document]
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [ComponentDefinition]
            Get
                Return ItemAt(a0)
            End Get
        End Property
    End Class
    Public Class ComponentOccurrence
        Public Property [Type] As ObjectTypeEnum = ObjectTypeEnum.kComponentOccurrenceObject
        Public Property Adaptive As Boolean
        Public Property BOMStructure As BOMStructureEnum
        Public Function CreateGeometryProxy(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property Definition As [ComponentDefinition]
        Public Function [Delete]() As Object
            Return Nothing
        End Function
        Public Property Grounded As Boolean
        Public Property IsPatternElement As Boolean
        Public Property Name As String
        Public Property Parent As Object
        Public Property ReferencedDocumentDescriptor As [DocumentDescriptor]
        Public Function Replace(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function SetTransformWithoutConstraints(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property SubOccurrences As [ComponentOccurrencesEnumerator] = New ComponentOccurrencesEnumerator
        Public Function Suppress(Optional a0 As Object = Nothing) As Object
            Suppressed = True
            Return Nothing
        End Function
        Public Property Suppressed As Boolean
        Public Property Transformation As [Matrix]
        Public Function Unsuppress() As Object
            Suppressed = False
            Return Nothing
        End Function
        Public Property Visible As Boolean
    End Class
    Public Class ComponentOccurrenceProxy
        Private f_DisplayName As Object
        Public Property _DisplayName As Object
            Get
                Return f_DisplayName
            End Get
            Set(v As Object)
                f_DisplayName = v
            End Set
        End Property
    End Class
    Public Class ComponentOccurrences
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [ComponentOccurrence]
            Return Store(New ComponentOccurrence)
        End Function
        Public Function AddByComponentDefinition(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [ComponentOccurrence]
            Return Store(New ComponentOccurrence)
        End Function
        Public Function AddVirtual(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [ComponentOccurrence]
            Return Store(New ComponentOccurrence)
        End Function
        Public Property AllLeafOccurrences As [ComponentOccurrencesEnumerator] = New ComponentOccurrencesEnumerator
        Public Function AllReferencedOccurrences(Optional a0 As Object = Nothing) As Object
            ' The top-level occurrences whose definition belongs to the document a0.
            Dim found As New ComponentOccurrencesEnumerator
            For Each occ As ComponentOccurrence In Items
                If occ.Definition IsNot Nothing AndAlso occ.Definition.Document Is a0 Then found.Store(occ)
            Next
            Return found
        End Function
        Public Function ItemByName(Optional a0 As Object = Nothing) As [ComponentOccurrence]
            Return Nothing
        End Function
        Public Property SubOccurrences As [ComponentOccurrencesEnumerator] = New ComponentOccurrencesEnumerator
    End Class
    Public Class ComponentOccurrencesEnumerator
        Inherits ItemList
    End Class
    Public Class ConcentricConstraint
    End Class
    Public Class Cone
        Public Property AxisVector As [UnitVector]
        Public Property BasePoint As [Point]
    End Class
    Public Class ContourFlangeFeatures
    End Class
    Public Class ControlDefinition
        Inherits ListMember
        Public Property ClientId As String
        Public Function Execute2(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property InternalName As String
        Public Property LargeIcon As Object
        Public Property StandardIcon As Object
        Public Overridable Function Execute() As Object
            Return Nothing
        End Function
    End Class
    Public Class ControlDefinitions
        Inherits ItemList
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [ControlDefinition]
            Get
                Return ItemAt(a0)
            End Get
        End Property
        ''' <summary>Arguments in the order the code passes them: display name, internal name, command type, client id, description, tool tip, standard icon, large icon, button display.</summary>
        Public Function AddButtonDefinition(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing, Optional a5 As Object = Nothing, Optional a6 As Object = Nothing, Optional a7 As Object = Nothing, Optional a8 As Object = Nothing) As ButtonDefinition
            Return Store(New ButtonDefinition With {.DisplayName = a0, .InternalName = a1, .ClientId = a3, .StandardIcon = a6, .LargeIcon = a7})
        End Function
    End Class
    Public Class Curve2dEvaluator
        Public Function GetEndPoints(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function GetLengthAtParam(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function GetParamAtLength(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function GetParamAtPoint(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function GetParamExtents(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function GetPointAtParam(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property RangeBox As Box2d
    End Class
    Public Enum Curve2dTypeEnum
        kBSplineCurve2d = 1
        kCircleArcCurve2d = 2
        kCircleCurve2d = 3
        kCircularArcCurve2d = 4
        kEllipseFullCurve2d = 5
        kEllipticalArcCurve2d = 6
        kLineCurve2d = 7
        kLineSegmentCurve2d = 8
        kPolylineCurve2d = 9
        kUnknownCurve2d = 10
    End Enum
    Public Enum CurveEdgeTypeEnum
        Unset = 0
    End Enum
    Public Class CurveEvaluator
        Public Function GetLengthAtParam(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function GetParamExtents(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
    End Class
    Public Enum CurveTypeEnum
        kCircleCurve = 1
        kCircularArcCurve = 2
        kEllipseFullCurve = 3
        kEllipticalArcCurve = 4
        kLineCurve = 5
        kLineSegmentCurve = 6
    End Enum
    Public Class Cylinder
        Public Property AxisVector As [UnitVector]
        Public Property BasePoint As [Point]
    End Class
    Public Class DataMedium
        Public Property FileName As String
    End Class
    Public Class DerivedParameter
    End Class
    Public Class DerivedParameters
        Inherits ItemList
    End Class
    Public Class DerivedParameterTable
        Public Property DerivedParameters As [DerivedParameters] = New DerivedParameters
    End Class
    Public Class DerivedParameterTables
        Inherits ItemList
    End Class
    Public Class DerivedPartComponent
    End Class
    Public Class DerivedPartComponents
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing) As [DerivedPartComponent]
            Return Store(New DerivedPartComponent)
        End Function
        Public Function CreateUniformScaleDef(Optional a0 As Object = Nothing) As [DerivedPartUniformScaleDef]
            Return New DerivedPartUniformScaleDef
        End Function
    End Class
    Public Class DerivedPartDefinition
    End Class
    Public Class DerivedPartEntity
        Public Property IncludeEntity As Boolean
    End Class
    Public Class DerivedPartUniformScaleDef
        Public Property ActiveDesignViewRepresentation As String
        Public Function ExcludeAll() As Object
            Return Nothing
        End Function
        Public Function IncludeAll() As Object
            Return Nothing
        End Function
        Public Property ReducedMemoryMode As Boolean
    End Class
    Public Class DesignProject
        Public Property LibraryPaths As Object
        Public Property Name As String
        Public Property ProjectType As [MultiUserModeEnum]
        Public Property TemplatesPath As String
        Public Property WorkspacePath As String
    End Class
    Public Class DesignProjectManager
        Public Property ActiveDesignProject As [DesignProject]
    End Class
    Public Class DesignViewRepresentation
        Public Function Activate() As Object
            Return Nothing
        End Function
        Public Function Copy(Optional a0 As Object = Nothing) As [DesignViewRepresentation]
            Return Nothing
        End Function
        Public Function [Delete]() As Object
            Return Nothing
        End Function
        Public Function HideAll() As Object
            Return Nothing
        End Function
        Public Property Locked As Object
        Public Property Name As String
        Public Function ShowAll() As Object
            Return Nothing
        End Function
    End Class
    Public Class DesignViewRepresentations
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
    End Class
    Public Class DetailDrawingView
    End Class
    Public Class DimensionText
        Public Property Origin As [Point2d]
        Public Property RangeBox As [Box2d]
        Public Property [Text] As String
    End Class
    Public Enum DimensionTypeEnum
        kAlignedDimensionType = 1
        kHorizontalDimensionType = 2
        kVerticalDimensionType = 3
    End Enum
    Public Enum DisplayModeEnum
        Unset = 0
    End Enum
    Public Class DistanceExtent
        Public Property Distance As [Parameter]
    End Class
    Public Class DockableWindow
        Public Property DisabledDockingStates As Object
        Public Property Height As Double
        Public Property Visible As Boolean
        Public Property Width As Double
    End Class
    Public Class DockableWindows
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As [DockableWindow]
            Return Store(New DockableWindow)
        End Function
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [DockableWindow]
            Get
                Return ItemAt(a0)
            End Get
        End Property
    End Class
    Public Enum DockingStateEnum
        Unset = 0
    End Enum
    Public Class Document
        Inherits _Document
        Public Function Activate() As Object
            Return Nothing
        End Function
        Public Property AllReferencedDocuments As [DocumentsEnumerator] = New DocumentsEnumerator
        Public Property AttributeSets As [AttributeSets] = New AttributeSets
        Public Property BrowserPanes As [BrowserPanes] = New BrowserPanes
        Public Function Close(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property ComponentDefinition As [ComponentDefinition]
        Public Property Dirty As Boolean
        Public Property DisplayName As String
        Public Property DocumentInterests As [DocumentInterests] = New DocumentInterests
        Public Property DocumentType As [DocumentTypeEnum]
        Public Property FileSaveCounter As Integer
        Public Property FullDocumentName As String
        Public Property FullFileName As String
        Public Property IsModifiable As Boolean
        Public Function Migrate() As Object
            Return Nothing
        End Function
        Public Property NeedsMigrating As Boolean
        Public Property PropertySets As [PropertySets] = New PropertySets
        Public Function Rebuild() As Object
            Return Nothing
        End Function
        Public Function Rebuild2(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property ReferencedDocumentDescriptors As [DocumentDescriptorsEnumerator] = New DocumentDescriptorsEnumerator
        Public Property ReferencedDocuments As [DocumentsEnumerator] = New DocumentsEnumerator
        Public Property RequiresUpdate As Boolean
        Public Property ReservedForWrite As Boolean
        Public Function Save2(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function SaveAs(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property SelectSet As [SelectSet] = New SelectSet
        Public Property SoftwareVersionSaved As [SoftwareVersion]
        Public Property SubType As String
        Public Property Thumbnail As Object
        Public Property [Type] As [ObjectTypeEnum]
        Public Property UnitsOfMeasure As [UnitsOfMeasure]
        Public Function Update() As Object
            Return Nothing
        End Function
        Public Function Update2(Optional a0 As Object = Nothing) As Boolean
            Return Nothing
        End Function
        Public Property Views As [Views] = New Views
        Public Function Save() As Object
            Dirty = False
            Return Nothing
        End Function
    End Class
    Public Class DocumentDescriptor
        Public Property FullDocumentName As String
        Public Property ReferencedDocument As [Document]
        Public Property ReferencedFileDescriptor As [ReferencedFileDescriptor]
        Public Property ReferenceMissing As Boolean
        Public Property ReferenceSuppressed As Boolean
    End Class
    Public Class DocumentDescriptorsEnumerator
        Inherits ItemList
    End Class
    Public Class DocumentInterest
        Public Property Name As String
    End Class
    Public Class DocumentInterests
        Inherits ItemList
        Public Function HasInterest(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [DocumentInterest]
            Get
                Return ItemAt(a0)
            End Get
        End Property
    End Class
    Public Class Documents
        Inherits ItemList
        Public Function CloseAll(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function ItemByName(Optional a0 As Object = Nothing) As [Document]
            Return Nothing
        End Function
        Public Function Open(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [Document]
            Return Nothing
        End Function
        Public Function OpenWithOptions(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As [Document]
            Return Nothing
        End Function
        Public Property VisibleDocuments As [DocumentsEnumerator] = New DocumentsEnumerator
        ''' <summary>Creates a document of the given DocumentTypeEnum (a0); a1 is the template's file name.</summary>
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Document
            Dim doc As Document
            Select Case a0
                Case DocumentTypeEnum.kDrawingDocumentObject : doc = New DrawingDocument
                Case DocumentTypeEnum.kPartDocumentObject : doc = New PartDocument
                Case DocumentTypeEnum.kAssemblyDocumentObject : doc = New AssemblyDocument
                Case DocumentTypeEnum.kPresentationDocumentObject : doc = New PresentationDocument
                Case Else : doc = New Document
            End Select
            doc.DocumentType = a0
            Return Store(doc)
        End Function
    End Class
    Public Class DocumentsEnumerator
        Inherits ItemList
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [Document]
            Get
                Return ItemAt(a0)
            End Get
        End Property
    End Class
    Public Enum DocumentTypeEnum
        kAssemblyDocumentObject = 1
        kDrawingDocumentObject = 2
        kPartDocumentObject = 3
        kPresentationDocumentObject = 4
        kUnknownDocumentObject = 5
        kUnknownDocumentType = 6
    End Enum
    Public Enum DraftingStandardEnum
        kDefault_DraftingStandard = 1
    End Enum
    Public Class DrawingBOM
    End Class
    Public Class DrawingBOMRow
        Public Property BOMRow As [BOMRow]
        Public Property Parent As Object
    End Class
    Public Interface DrawingCurve
        Property CenterPoint As [Point2d]
        Property CurveType As [CurveTypeEnum]
        Property EdgeType As [DrawingEdgeTypeEnum]
        Property EndPoint As [Point2d]
        Property Evaluator2D As [Curve2dEvaluator]
        Property MidPoint As [Point2d]
        Property ModelGeometry As Object
        Property Parent As Object
        Property ProjectedCurveType As [Curve2dTypeEnum]
        Function Segments(Optional a0 As Object = Nothing) As [DrawingCurveSegments]
        Property StartPoint As [Point2d]
    End Interface
    Public Class DrawingCurveSegment
        Public Property EndPoint As [Point2d]
        Public Property Geometry As Object
        Public Property GeometryType As Object
        Public Property HiddenLine As Boolean
        Public Property Parent As Object
        Public Property StartPoint As [Point2d]
        Public Property Visible As Boolean
    End Class
    Public Class DrawingCurveSegments
        Inherits ItemList
        Public Property Geometry As Object
        Public Property HiddenLine As Boolean
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [DrawingCurveSegment]
            Get
                Return ItemAt(a0)
            End Get
        End Property
    End Class
    Public Class DrawingCurvesEnumerator
        Inherits ItemList
    End Class
    Public Class DrawingDimension
        Inherits ListMember
        Public Property DimensionLine As Object
        Public Property ModelValue As Double
        Public Property ModelValueOverridden As Object
        Public Property OverrideModelValue As Object
        Public Property Parent As [Sheet]
        Public Property [Text] As [DimensionText]
    End Class
    Public Class DrawingDimensions
        Inherits ItemList
        Public Function Arrange(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property BaselineDimensionSets As [BaselineDimensionSets] = New BaselineDimensionSets
        Public Property ChainDimensionSets As [ChainDimensionSets] = New ChainDimensionSets
        Public Property GeneralDimensions As [GeneralDimensions] = New GeneralDimensions
        Public Property OrdinateDimensionSets As [OrdinateDimensionSets] = New OrdinateDimensionSets
    End Class
    Public Class DrawingDocument
        Inherits Document
        Public Property ActiveSheet As [Sheet]
        Public Property BorderDefinitions As [BorderDefinitions] = New BorderDefinitions
        Public Function DrawingBOMs(Optional a0 As Object = Nothing) As [DrawingBOM]
            Return Nothing
        End Function
        Public Property IsInventorDWG As Boolean
        Public Property Parameters As [Parameters] = New Parameters
        Public Function SaveAsInventorDWG(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property SheetFormats As [SheetFormats] = New SheetFormats
        Public Property Sheets As [Sheets] = New Sheets
        Public Property StylesManager As [DrawingStylesManager]
        Public Property TitleBlockDefinitions As [TitleBlockDefinitions] = New TitleBlockDefinitions
    End Class
    Public Enum DrawingEdgeTypeEnum
        kBendCenterLine = 1
        kBendCurve = 2
        kFlatlyBendArea = 3
        kThreadEdge = 4
        kUnknownEdge = 5
    End Enum
    Public Class DrawingNote
        Public Function [Delete]() As Object
            Return Nothing
        End Function
        Public Property [Type] As [ObjectTypeEnum]
    End Class
    Public Class DrawingNotes
        Inherits ItemList
        Public Property BendNotes As [BendNotes] = New BendNotes
        Public Property ChamferNotes As [ChamferNotes] = New ChamferNotes
        Public Property GeneralNotes As [GeneralNotes] = New GeneralNotes
        Public Property HoleThreadNotes As [HoleThreadNotes] = New HoleThreadNotes
        Public Property LeaderNotes As [LeaderNotes] = New LeaderNotes
        Public Property PunchNotes As [PunchNotes] = New PunchNotes
    End Class
    Public Enum DrawingSheetSizeEnum
        kCustomDrawingSheetSize = 1
    End Enum
    Public Class DrawingSketch
        Public Function [Delete]() As Object
            Return Nothing
        End Function
        Public Function Edit() As Object
            Return Nothing
        End Function
        Public Function ExitEdit() As Object
            Return Nothing
        End Function
        Public Property GeometricConstraints As [GeometricConstraints] = New GeometricConstraints
        Public Property Name As String
        Public Property SketchLines As [SketchLines] = New SketchLines
    End Class
    Public Class DrawingSketches
        Inherits ItemList
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As DrawingSketch
            Get
                Return ItemAt(a0)
            End Get
        End Property
        Public Function Add() As DrawingSketch
            Return Store(New DrawingSketch)
        End Function
    End Class
    Public Class DrawingStandardStyle
        Public Property FirstAngleProjection As Boolean
        Public Property FrontViewPlane As [FrontViewPlaneEnum]
    End Class
    Public Class DrawingStylesManager
        Public Property ActiveStandardStyle As [DrawingStandardStyle]
        Public Property CentermarkStyles As [CentermarkStylesEnumerator] = New CentermarkStylesEnumerator
        Public Property Styles As Object
    End Class
    Public Class DrawingView
        Public Property Aligned As Boolean
        Public Property Camera As [Camera]
        Public Property Center As [Point2d]
        Public Function [Delete]() As Object
            Return Nothing
        End Function
        Public Property DisplayForeshortenedTangentEdges As Object
        Public Property DisplayTangentEdges As Object
        Public Property DisplayThreadFeatures As Object
        Public Property DrawingCurves As [DrawingCurvesEnumerator] = New DrawingCurvesEnumerator
        Private _centerlineSettings As New AutomatedCenterlineSettings
        ''' <summary>Hands out (in a0) the view's settings for automated centre lines.</summary>
        Public Function GetAutomatedCenterlineSettings(Optional ByRef a0 As Object = Nothing) As Object
            a0 = _centerlineSettings
            Return Nothing
        End Function
        Public Property Height As Double
        Public Property Include3DAnnotations As Boolean
        Public Property IncludeMeshBodies As Boolean
        Public Property IncludeSurfaceBodies As Boolean
        Public Property IsFlatPatternView As Boolean
        Public Property IsUpdateComplete As Boolean
        Public Property Label As Object
        Public Property Left As Double
        Public Function ModelToDrawingViewSpace(Optional a0 As Object = Nothing) As [Point2d]
            Return Nothing
        End Function
        Public Function ModelToSheetSpace(Optional a0 As Object = Nothing) As [Point2d]
            Return Nothing
        End Function
        Public Property Name As String
        Public Property Parent As [Sheet]
        Public Property Position As [Point2d]
        Public Property ReferencedDocumentDescriptor As [DocumentDescriptor]
        Public Property ReferencedFile As [File]
        Public Function RotateByAngle(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property Scale As Double
        ''' <summary>Keeps the settings; the centre lines they give come from the model's geometry, which only the CAD program has.</summary>
        Public Function SetAutomatedCenterlineSettings(Optional a0 As Object = Nothing) As [ObjectsEnumerator]
            _centerlineSettings = a0
            Return Nothing
        End Function
        Public Property ShowLabel As Boolean
        Public Property Sketches As DrawingSketches = New DrawingSketches
        Public Property Top As Double
        Public Property [Type] As [ObjectTypeEnum]
        Public Property ViewStyle As [DrawingViewStyleEnum]
        Public Property Width As Double
    End Class
    Public Class DrawingViewLabel
        Public Property Position As [Point2d]
    End Class
    Public Class DrawingViews
        Inherits ItemList
        Public Function AddBaseView(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing, Optional a5 As Object = Nothing, Optional a6 As Object = Nothing, Optional a7 As Object = Nothing) As [DrawingView]
            Return Store(New DrawingView)
        End Function
        Public Function AddProjectedView(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing) As [DrawingView]
            Return Store(New DrawingView)
        End Function
        Public Function AddSectionView(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing, Optional a5 As Object = Nothing, Optional a6 As Object = Nothing, Optional a7 As Object = Nothing, Optional a8 As Object = Nothing, Optional a9 As Object = Nothing) As Object
            Return Nothing
        End Function
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [DrawingView]
            Get
                Return ItemAt(a0)
            End Get
        End Property
    End Class
    Public Enum DrawingViewStyleEnum
        kFromBaseDrawingViewStyle = 1
        kHiddenLineDrawingViewStyle = 2
        kHiddenLineRemovedDrawingViewStyle = 3
        kShadedDrawingViewStyle = 4
        kShadedHiddenLineDrawingViewStyle = 5
    End Enum
    Public Enum DrawingViewTypeEnum
        Unset = 0
    End Enum
    Public Class DriveSettings
    End Class
    Public Class Edge
        Public Property CurveType As [CurveTypeEnum]
        Public Property EdgeUses As [EdgeUses] = New EdgeUses
        Public Property Evaluator As [CurveEvaluator]
        Public Property Faces As [Faces] = New Faces
        Public Property Geometry As Object
        Public Property GeometryType As Object
        Public Property TangentiallyConnectedEdges As [EdgeCollection] = New EdgeCollection
    End Class
    Public Class EdgeCollection
        Inherits ObjectCollection
    End Class
    Public Class EdgeLoop
        Public Property Edges As [Edges] = New Edges
        Public Property Face As [Face]
        Public Property IsOuterEdgeLoop As Boolean
    End Class
    Public Class EdgeLoops
        Inherits ItemList
    End Class
    Public Class EdgeProxy
    End Class
    Public Class Edges
        Inherits ItemList
    End Class
    Public Class EdgeUse
        Public Property EdgeLoop As [EdgeLoop]
        Public Property Partner As [EdgeUse]
    End Class
    Public Class EdgeUses
        Inherits ItemList
    End Class
    Public Class EmbossFeature
    End Class
    Public Class EndOfFeatures
    End Class
    Public Class EqualLengthConstraint
    End Class
    Public Enum EventTimingEnum
        kAfter = 1
        kBefore = 2
    End Enum
    Public Enum ExitTypeEnum
        kExitToParent = 1
        kExitToTop = 2
    End Enum
    Public Class ExtrudeDefinition
        Public Function SetDistanceExtent(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
    End Class
    Public Class ExtrudeFeature
        Public Property Definition As Object
        Public Property Extent As Object
        Public Property ExtentType As [PartFeatureExtentEnum]
        Public Property Operation As [PartFeatureOperationEnum]
        Public Property Profile As [Profile]
        Public Property TaperAngle As [Parameter]
    End Class
    Public Class ExtrudeFeatures
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing) As [ExtrudeFeature]
            Return Store(New ExtrudeFeature)
        End Function
        Public Function AddByDistanceExtent(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing) As [ExtrudeFeature]
            Return Store(New ExtrudeFeature)
        End Function
        Public Function AddByThroughAllExtent(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing) As [ExtrudeFeature]
            Return Store(New ExtrudeFeature)
        End Function
        Public Function CreateExtrudeDefinition(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [ExtrudeDefinition]
            Return New ExtrudeDefinition
        End Function
    End Class
    Public Class Face
        Public Property CreatedByFeature As [PartFeature]
        Public Property EdgeLoops As [EdgeLoops] = New EdgeLoops
        Public Property Edges As [Edges] = New Edges
        Public Property Evaluator As [SurfaceEvaluator]
        Public Property FaceShell As [FaceShell]
        Public Property Geometry As Object
        Public Property Parent As Object
        Public Property PointOnFace As [Point]
        Public Property SurfaceType As [SurfaceTypeEnum]
        Public Property TangentFaces As [Faces] = New Faces
        Public Property TangentiallyConnectedFaces As [Faces] = New Faces
        ''' <summary>The type code that the slot tool takes a face by (SlotMidAxisWorker.CheckSelectedObj).</summary>
        Public ReadOnly Property [Type] As ObjectTypeEnum = CType(67119408, ObjectTypeEnum)
    End Class
    Public Class FaceCollection
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing) As Object
            Return Store(a0)
        End Function
        Public Function Clear() As Object
            Items.Clear()
            Return Nothing
        End Function
    End Class
    Public Class FaceProxy
    End Class
    Public Class Faces
        Inherits ItemList
    End Class
    Public Class FaceShell
        Public Function IsPointInside(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property IsVoid As Boolean
    End Class
    Public Class FeaturePatternElement
        Public Property Faces As [Faces] = New Faces
        Public Property ResultFeatures As Object
    End Class
    Public Class FeaturePatternElements
        Inherits ItemList
    End Class
    Public Class File
        Public Property AvailableDocuments As [DocumentsEnumerator] = New DocumentsEnumerator
        Public Property ReferencedDocument As [Document]
    End Class
    Public Class FileDescriptor
        Public Property ReferencedFile As [File]
    End Class
    Public Class FileDialog
        Public Property CancelError As Object
        Public Property FileName As String
        Public Property Filter As Object
        Public Property InitialDirectory As Object
        Public Property MultiSelectEnabled As Object
        Public Function ShowOpen() As Object
            Return Nothing
        End Function
    End Class
    Public Enum FileFormatEnum
        Unset = 0
    End Enum
    Public Enum FileManagementEnum
        Unset = 0
    End Enum
    Public Class FileManager
        Public Function CopyFile(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function DeleteFile(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property FileManagerEvents As [FileManagerEvents]
        Public Function GetExpressGraphicsStatus(Optional a0 As Object = Nothing) As [CachedGraphicsStatusEnum]
            Return Nothing
        End Function
        Public Function GetFullFileName(Optional a0 As Object = Nothing) As String
            Return Nothing
        End Function
        Public Function GetIdentifierFromFileName(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function GetLastActiveDesignViewRepresentation(Optional a0 As Object = Nothing) As String
            Return Nothing
        End Function
        Public Function GetLastActiveModelState(Optional a0 As Object = Nothing) As String
            Return Nothing
        End Function
        Public Function GetModelStateName(Optional a0 As Object = Nothing) As String
            Return Nothing
        End Function
        Public Function GetModelStates(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function GetPositionalRepresentations(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function GetSHXFontList(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function GetTemplateFile(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing) As String
            Return Nothing
        End Function
        Public Function IsInventorComponent(Optional a0 As Object = Nothing) As Boolean
            Return Nothing
        End Function
        Public Function IsInventorDWG(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function ReferencedDocumentCount(Optional a0 As Object = Nothing) As Integer
            Return Nothing
        End Function
        Public Function RefreshAllDocuments() As Object
            Return Nothing
        End Function
    End Class
    Public Class FileManagerEvents
    End Class
    Public Enum FileVersionEnum
        Unset = 0
    End Enum
    Public Class FlangeFeature
    End Class
    Public Class FlangeFeatures
        Inherits ItemList
    End Class
    Public Class FlatBendResults
        Public Property Count As Integer
    End Class
    Public Class FlatPattern
        Public Property Body As [SurfaceBody]
        Public Function [Delete]() As Object
            Return Nothing
        End Function
        Public Function Edit() As Object
            Return Nothing
        End Function
        Public Function ExitEdit() As Object
            Return Nothing
        End Function
        Public Property FlatBendResults As [FlatBendResults]
        Public Property Length As Double
        Public Property Width As Double
    End Class
    Public Enum FrontViewPlaneEnum
        Unset = 0
    End Enum
    Public Class GeneralDimension
        Inherits DrawingDimension
        Public Property IntentOne As GeometryIntent
        Public Property IntentTwo As GeometryIntent
    End Class
    Public Class GeneralDimensions
        Inherits ItemList
        Public Function AddDiameter(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Store(New GeneralDimension With {.IntentOne = a1})
        End Function
        Public Function AddLinear(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing) As [LinearGeneralDimension]
            Return Store(New LinearGeneralDimension With {.IntentOne = a1, .IntentTwo = a2, .DimensionType = a3, .Attached = a1 IsNot Nothing AndAlso a2 IsNot Nothing})
        End Function
        Public ReadOnly Property GetRetrievableDimensions(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [ObjectCollection]
            Get
                Return Nothing
            End Get
        End Property
        Public Function Retrieve(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [GeneralDimensionsEnumerator]
            Return Nothing
        End Function
    End Class
    Public Class GeneralDimensionsEnumerator
        Inherits ItemList
    End Class
    Public Class GeneralNote
        Public Property Color As [Color]
        Public Function [Delete]() As Object
            Return Nothing
        End Function
        Public Property FormattedText As String
        Public Property Height As Double
        Public Property RangeBox As Box2d
        Public Property [Text] As String
        Public Property Width As Double
    End Class
    Public Class GeneralNotes
        Inherits ItemList
        Public Function AddByRectangle(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing) As [GeneralNote]
            Return Store(New GeneralNote)
        End Function
        Public Function AddFitted(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As [GeneralNote]
            Return Store(New GeneralNote)
        End Function
    End Class
    Public Class GeometricConstraints
        Inherits ItemList
        Public Function AddCoincident(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [CoincidentConstraint]
            Return Store(New CoincidentConstraint)
        End Function
        Public Function AddConcentric(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [ConcentricConstraint]
            Return Store(New ConcentricConstraint)
        End Function
        Public Function AddEqualLength(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [EqualLengthConstraint]
            Return Store(New EqualLengthConstraint)
        End Function
        Public Function AddGround(Optional [Entity] As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function AddHorizontal(Optional [AlignUsingClosestPoints] As Object = Nothing, Optional [Entity] As Object = Nothing) As [HorizontalConstraint]
            Return Store(New HorizontalConstraint)
        End Function
        Public Function AddMidPointToArc(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function AddParallel(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [ParallelConstraint]
            Return Store(New ParallelConstraint)
        End Function
        Public Function AddPerpendicular(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [PerpendicularConstraint]
            Return Store(New PerpendicularConstraint)
        End Function
        Public Function AddTangent(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [TangentSketchConstraint]
            Return Store(New TangentSketchConstraint)
        End Function
        Public Function AddVertical(Optional [AlignUsingClosestPoints] As Object = Nothing, Optional [Entity] As Object = Nothing) As [VerticalConstraint]
            Return Store(New VerticalConstraint)
        End Function
    End Class
    Public Class GeometryIntent
        Public Property Geometry As Object
        Public Property Intent As Object
        Public Property PointOnSheet As [Point2d]
    End Class
    Public Enum GroundShadowEnum
        Unset = 0
    End Enum
    Public Enum HandlingCodeEnum
        Unset = 0
    End Enum
    Public Enum HealthStatusEnum
        Unset = 0
    End Enum
    Public Class HemFeatures
    End Class
    Public Class HoleFeature
    End Class
    Public Class HoleFeatures
    End Class
    Public Class HoleThreadNote
        Public Property Attached As Boolean
        Public Function [Delete]() As Object
            Return Nothing
        End Function
        Public Property DimensionLine As [Point2d]
        Public Property Edge As Object
        Public Property FormattedHoleThreadNote As String
        Public Property Intent As Object
        Public Property TapDrill As Boolean
        Public Property [Text] As [DimensionText]
        Public Property UseCustomThreadDesignation As Boolean
        Public Property UseDefaultFormat As Boolean
    End Class
    Public Class HoleThreadNotes
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing) As [HoleThreadNote]
            Return Store(New HoleThreadNote)
        End Function
    End Class
    Public Class HorizontalConstraint
    End Class
    Public Enum InferredTypeEnum
        kInferredPoint = 1
    End Enum
    Public Enum IOMechanismEnum
        kFileBrowseIOMechanism = 1
    End Enum
    Public Class Layer
        Inherits Style
        Public Property Color As [Color]
        Public Function Copy(Optional a0 As Object = Nothing) As [Style]
            Return Nothing
        End Function
        Public Function [Delete]() As Object
            Return Nothing
        End Function
        Public Property InternalName As String
        Public Property InUse As Object
        Public Property LineType As Object
        Public Property LineWeight As Object
        Public Property Name As String
        Public Property Parent As Object
        Public Property Plot As Object
    End Class
    Public Class Leader
        Public ReadOnly Property AllLeafNodes(Optional a0 As Object = Nothing) As [LeaderNodesEnumerator]
            Get
                Return Nothing
            End Get
        End Property
        Public Property AllNodes As [LeaderNodesEnumerator] = New LeaderNodesEnumerator
        Public Property HasRootNode As Boolean
    End Class
    Public Class LeaderNode
        Public Property AttachedEntity As Object
        Public Property Parent As Object
        Public Property Position As [Point2d]
    End Class
    Public Class LeaderNodesEnumerator
        Inherits ItemList
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [LeaderNode]
            Get
                Return ItemAt(a0)
            End Get
        End Property
        Public Property Position As [Point2d]
    End Class
    Public Class LeaderNote
        Public Function [Delete]() As Object
            Return Nothing
        End Function
        Public Property Leader As [Leader]
        Public Property RangeBox As Box2d
    End Class
    Public Class LeaderNotes
        Inherits ItemList
    End Class
    Public Class Line
        Public Property Direction As [UnitVector]
        Public Function IsColinearTo(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Boolean
            Return Nothing
        End Function
        Public Property RootPoint As [Point]
    End Class
    Public Class Line2d
        Public Property Direction As [UnitVector2d]
        Public Function DistanceTo(Optional a0 As Object = Nothing) As Double
            Return Nothing
        End Function
        Public Property RootPoint As [Point2d]
    End Class
    Public Class LinearGeneralDimension
        Inherits GeneralDimension
        Public Property ArrowheadsInside As Object
        Public Property Attached As Boolean
        Public Property DimensionType As DimensionTypeEnum
        Shadows Public Property DimensionLine As [LineSegment2d]
            Get
                Return MyBase.DimensionLine
            End Get
            Set(v As [LineSegment2d])
                MyBase.DimensionLine = v
            End Set
        End Property
    End Class
    Public Class LineSegment
        Public Property EndPoint As [Point]
        Public Property StartPoint As [Point]
    End Class
    Public Class LineSegment2d
        Public Property Direction As [UnitVector2d]
        Public Function DistanceTo(Optional a0 As Object = Nothing) As Double
            Return Nothing
        End Function
        Public Property EndPoint As [Point2d]
        Public Property Evaluator As [Curve2dEvaluator]
        Public ReadOnly Property IntersectWithCurve(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [ObjectsEnumerator]
            Get
                Return Nothing
            End Get
        End Property
        Public Property MidPoint As [Point2d]
        Public Property StartPoint As [Point2d]
    End Class
    Public Enum LineTypeEnum
        kDefaultLineType = 1
    End Enum
    Public Class LoftDefinition
    End Class
    Public Class LoftFeature
        Public Property Operation As [PartFeatureOperationEnum]
        Public Property Sections As [ObjectCollection] = New ObjectCollection
    End Class
    Public Class LoftFeatures
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing) As [LoftFeature]
            Return Store(New LoftFeature)
        End Function
        Public Function CreateLoftDefinition(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [LoftDefinition]
            Return New LoftDefinition
        End Function
    End Class
    Public Class MassProperties
        Public Property Area As Double
        Public Property CenterOfMass As [Point]
        Public Property IsMassOverridden As Boolean
        Public Property Mass As Double
        Public Property Volume As Double
    End Class
    Public Class Matrix
        Public Function SetToIdentity() As Object
            Return Nothing
        End Function
        Public Function SetToRotation(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function SetTranslation(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function TransformBy(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property Translation As [Vector]
        Private ReadOnly cells As New Dictionary(Of String, Double)
        Public Property Cell(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Double
            Get
                Dim v As Double
                cells.TryGetValue(a0 & "," & a1, v)
                Return v
            End Get
            Set(v As Double)
                cells(a0 & "," & a1) = v
            End Set
        End Property
    End Class
    Public Class MeasureTools
        Public Function GetMinimumDistance(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing) As Double
            Return Nothing
        End Function
    End Class
    Public Class MiniToolbar
        Inherits ListMember
        Public Property Controls As [MiniToolbarControls] = New MiniToolbarControls
        Public Property Position As [Point2d]
        Public Property ShowApply As Boolean
        Public Property ShowCancel As Boolean
        Public Property ShowHandle As Boolean
        Public Property ShowOK As Boolean
        Public Property ShowOptionBox As Boolean
        Public Property Visible As Boolean
        Public Event OnApply()
        Public Event OnCancel()
        Public Sub RaiseOnApply()
            RaiseEvent OnApply()
        End Sub
        Public Sub RaiseOnCancel()
            RaiseEvent OnCancel()
        End Sub
    End Class
    Public Class MiniToolbarButton
    End Class
    Public Class MiniToolbarCheckBox
        Public Property Checked As Object
    End Class
    Public Class MiniToolbarComboBox
        Inherits ItemList
        Public Event OnSelect()
        Public Sub RaiseOnSelect()
            RaiseEvent OnSelect()
        End Sub
        Public Function AddItem(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing, Optional a5 As Object = Nothing, Optional a6 As Object = Nothing) As [MiniToolbarListItem]
            Return Store(New MiniToolbarListItem)
        End Function
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [MiniToolbarListItem]
            Get
                Return ItemAt(a0)
            End Get
        End Property
        Public Property SelectedIndex As Object
    End Class
    Public Class MiniToolbarControl
        Public Property Visible As Boolean
    End Class
    Public Class MiniToolbarControls
        Inherits ItemList
        Public Function AddButton(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing) As [MiniToolbarButton]
            Return Store(New MiniToolbarButton)
        End Function
        Public Function AddCheckBox(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing) As [MiniToolbarCheckBox]
            Return Store(New MiniToolbarCheckBox)
        End Function
        Public Function AddComboBox(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing) As [MiniToolbarComboBox]
            Return Store(New MiniToolbarComboBox)
        End Function
        Public Function AddLabel(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing) As [MiniToolbarControl]
            Return Store(New MiniToolbarControl)
        End Function
        Public Function AddNewLine() As [MiniToolbarControl]
            Return Store(New MiniToolbarControl)
        End Function
        Public Function AddValueEditor(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing, Optional a5 As Object = Nothing, Optional a6 As Object = Nothing, Optional a7 As Object = Nothing) As [MiniToolbarValueEditor]
            Return Store(New MiniToolbarValueEditor)
        End Function
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [MiniToolbarControl]
            Get
                Return ItemAt(a0)
            End Get
        End Property
    End Class
    Public Class MiniToolbarListItem
    End Class
    Public Class MiniToolbarValueEditor
        Public Property Expression As String
        Public Function SetFocus() As Object
            Return Nothing
        End Function
    End Class
    Public Class MirrorFeature
    End Class
    Public Class MirrorFeatures
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing) As [MirrorFeature]
            Return Store(New MirrorFeature)
        End Function
    End Class
    Public Class ModelParameter
    End Class
    Public Class ModelParameters
        Inherits ItemList
    End Class
    Public Enum MultiUserModeEnum
        Unset = 0
    End Enum
    Public Class NameValueMap
        Inherits ItemList
        Public ReadOnly Values As New Dictionary(Of String, Object)
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Values(CStr(a0)) = a1
            Return Store(CStr(a0))
        End Function
        Public Property Value(Optional a0 As Object = Nothing) As Object
            Get
                Return Values(CStr(a0))
            End Get
            Set(v As Object)
                If Not Values.ContainsKey(CStr(a0)) Then Store(CStr(a0))
                Values(CStr(a0)) = v
            End Set
        End Property
    End Class
    Public Class ObjectCollection
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing) As Object
            Return Store(a0)
        End Function
        Public Function Clear() As Object
            Items.Clear()
            Return Nothing
        End Function
        Public Function Remove(Optional a0 As Object = Nothing) As Object
            Items.RemoveAt(CInt(a0) - 1)
            Return Nothing
        End Function
        Public Function RemoveByObject(Optional a0 As Object = Nothing) As Object
            Items.Remove(a0)
            Return Nothing
        End Function
    End Class
    Public Class ObjectsEnumerator
        Inherits ItemList
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As Object
            Get
                Return ItemAt(a0)
            End Get
        End Property
    End Class
    Public Enum ObjectTypeEnum
        kBaseDrawingViewObject = 1
        kBOMRowObject = 2
        kBOMViewObject = 3
        kBrowserFolderObject = 4
        kBrowserNodeObject = 5
        kCentermarkObject = 6
        kCircularOccurrencePatternObject = 7
        kComponentOccurrenceObject = 8
        kComponentOccurrenceProxyObject = 9
        kDrawingCurveObject = 10
        kDrawingCurveSegmentObject = 11
        kDrawingNoteCopyObject = 12
        kDrawingSpotfaceNoteObject = 13
        kDrawingSymbolNoteObject = 14
        kDrawingViewObject = 15
        kGeometryIntentObject = 16
        kOrdinateDimensionObject = 17
        kPartsListObject = 18
        kPlanarSketchObject = 19
        kProjectedDrawingView = 20
        kRectangularOccurrencePatternObject = 21
        kSectionDrawingViewObject = 22
        kVirtualComponentDefinitionObject = 23
    End Enum
    Public Class ObjectVisibility
        Public Property AllWorkFeatures As Object
        Public Property Annotations3D As Object
        Public Property ConstructionSurfaces As Object
        Public Property SketchDimensions As Object
        Public Property Sketches As [PlanarSketches] = New PlanarSketches
        Public Property Sketches3D As Object
        Public Property UserWorkAxes As Boolean
        Public Property WeldmentSymbols As Object
        Public Property Welds As Object
    End Class
    Public Class OccurrencePattern
        Public Function [Delete]() As Object
            Return Nothing
        End Function
        Public Property Name As String
        Public Property OccurrencePatternElements As Object
        Public Function Suppress(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function Unsuppress() As Object
            Return Nothing
        End Function
    End Class
    Public Class OccurrencePatterns
        Inherits ItemList
        Public Function AddCircularPattern(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing) As [CircularOccurrencePattern]
            Return Store(New CircularOccurrencePattern)
        End Function
        Public Function AddRectangularPattern(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing, Optional a5 As Object = Nothing, Optional a6 As Object = Nothing, Optional a7 As Object = Nothing, Optional a8 As Object = Nothing) As [RectangularOccurrencePattern]
            Return Store(New RectangularOccurrencePattern)
        End Function
    End Class
    Public Class OrdinateDimension
        Public Function [Delete]() As Object
            Return Nothing
        End Function
        Public Property Intent As Object
        Public Property JogPointOne As [Point2d]
        Public Property JogPointTwo As [Point2d]
        Public Property ModelValue As Double
        Public Property OrdinateDimensionSet As [OrdinateDimensionSet] = New OrdinateDimensionSet
        Public Property [Text] As [DimensionText]
    End Class
    Public Class OrdinateDimensionSet
        Inherits ItemList
        Public Function AddMember(Optional a0 As Object = Nothing) As [OrdinateDimension]
            Return Store(New OrdinateDimension)
        End Function
        Public Property AlignMembers As Boolean
        Public Property ContinuousRunning As Boolean
        Public Function [Delete]() As Object
            Return Nothing
        End Function
        Public Property Members As [ObjectsEnumerator] = New ObjectsEnumerator
        Public Property OriginMember As [OrdinateDimension]
    End Class
    Public Class OrdinateDimensionSets
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing) As [OrdinateDimensionSet]
            Return Store(New OrdinateDimensionSet)
        End Function
    End Class
    Public Enum PageOrientationTypeEnum
        kDefaultPageOrientation = 1
        kLandscapePageOrientation = 2
    End Enum
    Public Class ParallelConstraint
    End Class
    Public Class Parameter
        Private f_Value As Double
        Public Property _Value As Double
            Get
                Return f_Value
            End Get
            Set(v As Double)
                f_Value = v
            End Set
        End Property
        Public Property Comment As String
        Public Function [Delete]() As Object
            Return Nothing
        End Function
        Public Property ExposedAsProperty As Boolean
        Public Property Expression As String
        Public Property ModelValue As Double
        Public Property Name As String
        Public Property ParameterType As [ParameterTypeEnum]
        Public Property Precision As Integer
        Public Property Tolerance As [Tolerance]
        Public Property Units As String
        Private fValue As Object
        Public Property Value As Object
            Get
                Return fValue
            End Get
            Set(v As Object)
                fValue = v
            End Set
        End Property
    End Class
    Public Class Parameters
        Inherits ItemList
        Public Property DerivedParameterTables As [DerivedParameterTables] = New DerivedParameterTables
        Public Function GetValueFromExpression(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function IsExpressionValid(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Boolean
            Return Nothing
        End Function
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [Parameter]
            Get
                Return ItemAt(a0)
            End Get
        End Property
        Public Property ModelParameters As [ModelParameters] = New ModelParameters
        Public Property ReferenceParameters As [ReferenceParameters] = New ReferenceParameters
        Public Property UserParameters As [UserParameters] = New UserParameters
    End Class
    Public Enum ParameterTypeEnum
        kModelParameterType = 1
    End Enum
    Public Class PartComponentDefinition
        Inherits ComponentDefinition
        Public Property Features As [PartFeatures] = New PartFeatures
        Public Function SuppressFeatures(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function UnsuppressFeatures(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property WorkAxes As [WorkAxes] = New WorkAxes
        Public Property WorkPlanes As [WorkPlanes] = New WorkPlanes
        Public Property WorkPoints As [WorkPoints] = New WorkPoints
    End Class
    Public Class PartDocument
        Inherits Document
    End Class
    Public Class PartFeature
        Public Function [Delete](Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property Faces As [Faces] = New Faces
        Public Property HealthStatus As [HealthStatusEnum]
        Public Property Name As String
        Public Property Suppressed As Boolean
        Public Property [Type] As [ObjectTypeEnum]
    End Class
    Public Enum PartFeatureExtentDirectionEnum
        kNegativeExtentDirection = 1
        kPositiveExtentDirection = 2
        kSymmetricExtentDirection = 3
    End Enum
    Public Enum PartFeatureExtentEnum
        kDistanceExtent = 1
    End Enum
    Public Enum PartFeatureOperationEnum
        kCutOperation = 1
        kJoinOperation = 2
    End Enum
    Public Class PartFeatures
        Inherits ItemList
        Public Property CircularPatternFeatures As [CircularPatternFeatures] = New CircularPatternFeatures
        Public Property CoilFeatures As [CoilFeatures] = New CoilFeatures
        Public Property ExtrudeFeatures As [ExtrudeFeatures] = New ExtrudeFeatures
        Public Property HoleFeatures As [HoleFeatures]
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [PartFeature]
            Get
                Return ItemAt(a0)
            End Get
        End Property
        Public Property LoftFeatures As [LoftFeatures] = New LoftFeatures
        Public Property MirrorFeatures As [MirrorFeatures] = New MirrorFeatures
        Public Property RectangularPatternFeatures As [RectangularPatternFeatures] = New RectangularPatternFeatures
        Public Property RevolveFeatures As [RevolveFeatures] = New RevolveFeatures
        Public Property SweepFeatures As [SweepFeatures] = New SweepFeatures
        Public Property ThreadFeatures As [ThreadFeatures]
    End Class
    Public Class PartsList
        Public Function CopyTo(Optional a0 As Object = Nothing) As [PartsList]
            Return Nothing
        End Function
        Public Property DataTextStyle As [TextStyle]
        Public Function [Delete]() As Object
            Return Nothing
        End Function
        Public Function Export(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property Level As [PartsListLevelEnum]
        Public Property ParentView As [View]
        Public Property PartsListColumns As [PartsListColumns] = New PartsListColumns
        Public Property PartsListRows As [PartsListRows] = New PartsListRows
        Public Property Position As [Point2d]
        Public Property RangeBox As Box2d
        Public Property ReferencedDocumentDescriptor As [DocumentDescriptor]
        Public Function Renumber() As Object
            Return Nothing
        End Function
        Public Function SaveItemOverridesToBOM() As Object
            Return Nothing
        End Function
        Public Function Sort(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing, Optional a5 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function Sort2(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing, Optional a5 As Object = Nothing, Optional a6 As Object = Nothing, Optional a7 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property Style As Object
    End Class
    Public Class PartsListCell
        Public Property Value As Object
    End Class
    Public Class PartsListColumn
        Inherits ListMember
        Public Function Remove() As Object
            Return Delete()
        End Function
        Public Property Title As String
        Public Property Width As Double
    End Class
    Public Class PartsListColumns
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing) As [PartsListColumn]
            Return Store(New PartsListColumn)
        End Function
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [PartsListColumn]
            Get
                Return ItemAt(a0)
            End Get
        End Property
    End Class
    Public Enum PartsListFileFormatEnum
        Unset = 0
    End Enum
    Public Enum PartsListLevelEnum
        kPartsOnly = 1
        kStructured = 2
        kStructuredAllLevels = 3
    End Enum
    Public Class PartsListRow
        Inherits ItemList
        Public Property Ballooned As Boolean
        Public Property Expandable As Boolean
        Public Property Expanded As Boolean
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As Object
            Get
                Return ItemAt(a0)
            End Get
        End Property
        Public Property Parent As Object
        Public Function ReferencedFiles(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public ReadOnly Property ReferencedRows As New ItemList
        Public Property Visible As Boolean
    End Class
    Public Class PartsListRows
        Inherits ItemList
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [PartsListRow]
            Get
                Return ItemAt(a0)
            End Get
        End Property
    End Class
    Public Class PartsLists
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing, Optional a5 As Object = Nothing) As [PartsList]
            Return Store(New PartsList)
        End Function
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [PartsList]
            Get
                Return ItemAt(a0)
            End Get
        End Property
    End Class
    Public Class PartsListStyle
        Public Property ColumnHeaderTextStyle As [TextStyle]
        Public Property HeadingGap As Double
    End Class
    Public Class Path
    End Class
    Public Enum PatternComputeTypeEnum
        kAdjustToModelCompute = 1
    End Enum
    Public Enum PatternSpacingTypeEnum
        kDefault = 1
    End Enum
    Public Class PerpendicularConstraint
    End Class
    Public Class PlanarSketch
        Public Function [Delete]() As Object
            Return Nothing
        End Function
        Public Function Edit() As Object
            Return Nothing
        End Function
        Public Function ExitEdit() As Object
            Return Nothing
        End Function
        Public Property GeometricConstraints As [GeometricConstraints] = New GeometricConstraints
        Public Property Name As String
        Public Property Profiles As [Profiles] = New Profiles
        Public Property SketchArcs As [SketchArcs] = New SketchArcs
        Public Property SketchCircles As [SketchCircles] = New SketchCircles
        Public Property SketchEntities As [SketchEntitiesEnumerator]
        Public Property SketchLines As [SketchLines] = New SketchLines
        Public Property SketchPoints As [SketchPoints] = New SketchPoints
        Public Function SketchToModelSpace(Optional a0 As Object = Nothing) As [Point]
            Return Nothing
        End Function
        Public Function Solve() As Object
            Return Nothing
        End Function
        Public Property Visible As Boolean
    End Class
    Public Class PlanarSketches
        Inherits ItemList
        Public Function Add() As [DrawingSketch]
            Return Store(New DrawingSketch)
        End Function
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [PlanarSketch]
            Get
                Return ItemAt(a0)
            End Get
        End Property
    End Class
    Public Class Plane
        Public Function IsParallelTo(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Boolean
            Return Nothing
        End Function
    End Class
    Public Class Point
        Public Property Copy As [Point]
        Public Function DistanceTo(Optional a0 As Object = Nothing) As Double
            Return Nothing
        End Function
        Public Function GetPointData(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function TransformBy(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function TranslateBy(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function VectorTo(Optional a0 As Object = Nothing) As [Vector]
            Return Nothing
        End Function
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
    End Class
    Public Class Point2d
        Public Property Copy As [Point2d]
        Public Function DistanceTo(Optional a0 As Object = Nothing) As Double
            Return Nothing
        End Function
        Public Function GetPointData(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function IsEqualTo(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Boolean
            Return Nothing
        End Function
        Public Function VectorTo(Optional a0 As Object = Nothing) As [Vector2d]
            Return Nothing
        End Function
        Public Property X As Double
        Public Property Y As Double
    End Class
    Public Enum PointIntentEnum
        kCenterPointIntent = 1
        kCircularBottomPointIntent = 2
        kCircularLeftPointIntent = 3
        kCircularRightPointIntent = 4
        kCircularTopPointIntent = 5
        kEndPointIntent = 6
        kMidPointIntent = 7
        kStartPointIntent = 8
    End Enum
    Public Class PresentationDocument
        Inherits Document
        Public Property ActiveExplodedView As [PresentationExplodedView]
        Public Property ActiveScene As [PresentationScene]
    End Class
    Public Class PresentationExplodedView
        Public Property Name As String
    End Class
    Public Class PresentationScene
        Public Property DesignViewAssociative As Boolean
        Public Property Name As String
    End Class
    Public Enum PrivateEventTypeEnum
        kFileNameEvent = 1
    End Enum
    Public Class Profile
    End Class
    Public Class ProfileEntity
        Public Property SketchEntity As [SketchEntity]
    End Class
    Public Class ProfilePath
        Inherits ItemList
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As Object
            Get
                Return ItemAt(a0)
            End Get
        End Property
    End Class
    Public Class Profiles
        Inherits ItemList
        Public Function AddForSolid(Optional a0 As Object = Nothing) As [Profile]
            Return Store(New Profile)
        End Function
        Public Function AddForSurface() As [Profile]
            Return Store(New Profile)
        End Function
    End Class
    Public Class ProgressBar
        Public Function Close() As Object
            Return Nothing
        End Function
        Public Property Message As String
        Public Function UpdateProgress() As Object
            Return Nothing
        End Function
    End Class
    Public Class ProjectPath
        Public Property Path As String
    End Class
    Public Class [Property]
        Public Function [Delete]() As Object
            Return Nothing
        End Function
        Public Property DisplayName As String
        Public Property Expression As String
        Public Property Name As String
        Public Property Parent As Object
        Public Property PropId As Integer
        Public Property Value As Object
    End Class
    Public Class PropertySet
        Inherits ItemList
        Public Function [Delete]() As Object
            Return Nothing
        End Function
        Public Property DisplayName As String
        Public Property InternalName As String
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [Property]
            Get
                Return ItemAt(a0)
            End Get
        End Property
        Public Property Name As String
        ''' <summary>Arguments as the code passes them: value, name.</summary>
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [Property]
            Return Store(New [Property] With {.Value = a0, .Name = a1, .DisplayName = a1, .Parent = Me})
        End Function
    End Class
    Public Class PropertySets
        Inherits ItemList
        Public Function FlushToFile() As Object
            Return Nothing
        End Function
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [PropertySet]
            Get
                Return ItemAt(a0)
            End Get
        End Property
        Public Function RefreshFromFile() As Object
            Return Nothing
        End Function
        Public Function Add(Optional a0 As Object = Nothing) As PropertySet
            Return Store(New PropertySet With {.Name = a0, .DisplayName = a0})
        End Function
        Public Function PropertySetExists(Optional a0 As Object = Nothing) As Boolean
            Try
                Return ItemAt(CStr(a0)) IsNot Nothing
            Catch ex As ArgumentException
                Return False
            End Try
        End Function
    End Class
    Public Enum PropertyTypeEnum
        kFileProperty = 1
    End Enum
    Public Class PublicationComponent
        Public Property SubComponents As Object
    End Class
    Public Class PunchNote
        Public Function [Delete]() As Object
            Return Nothing
        End Function
    End Class
    Public Class PunchNotes
        Inherits ItemList
    End Class
    Public Class PunchToolFeatures
    End Class
    Public Enum RayTracingQualityEnum
        Unset = 0
    End Enum
    Public Class RectangularOccurrencePattern
    End Class
    Public Class RectangularPatternFeature
        Public Property ParentFeatures As [ObjectCollection] = New ObjectCollection
        Public Property PatternElements As [FeaturePatternElements] = New FeaturePatternElements
        Public Property XCount As [Parameter]
        Public Property XSpacing As [Parameter]
    End Class
    Public Class RectangularPatternFeatureDefinition
    End Class
    Public Class RectangularPatternFeatures
        Inherits ItemList
        Public Function AddByDefinition(Optional a0 As Object = Nothing) As [RectangularPatternFeature]
            Return Store(New RectangularPatternFeature)
        End Function
        Public Function CreateDefinition(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing, Optional a5 As Object = Nothing) As [RectangularPatternFeatureDefinition]
            Return New RectangularPatternFeatureDefinition
        End Function
    End Class
    Public Class ReferenceComponents
        Public Property DerivedPartComponents As [DerivedPartComponents] = New DerivedPartComponents
    End Class
    Public Class ReferencedFileDescriptor
        Inherits FileDescriptor
        Public Property FullFileName As String
    End Class
    Public Class ReferenceParameter
        Inherits Parameter
    End Class
    Public Class ReferenceParameters
        Inherits ItemList
    End Class
    Public Class RepresentationsManager
        Public Property ActiveDesignViewRepresentation As [DesignViewRepresentation]
        Public Property DesignViewRepresentations As [DesignViewRepresentations] = New DesignViewRepresentations
    End Class
    Public Class RevisionTable
        Public Function [Delete]() As Object
            Return Nothing
        End Function
        Public Function Export(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Return Nothing
        End Function
    End Class
    Public Class RevisionTables
        Inherits ItemList
    End Class
    Public Class RevolveFeature
        Public Property AxisEntity As Object
        Public Property ExtentType As [PartFeatureExtentEnum]
        Public Property Operation As [PartFeatureOperationEnum]
        Public Property Profile As [Profile]
        Public Function SetAngleExtent(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
    End Class
    Public Class RevolveFeatures
        Inherits ItemList
        Public Function AddByAngle(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing) As [RevolveFeature]
            Return Store(New RevolveFeature)
        End Function
        Public Function AddFull(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As [RevolveFeature]
            Return Store(New RevolveFeature)
        End Function
    End Class
    Public Class Ribbon
        Public Property RibbonTabs As [RibbonTabs] = New RibbonTabs
        Public Property InternalName As String
    End Class
    Public Class RibbonPanel
        Inherits ListMember
        Public Property CommandControls As [CommandControls] = New CommandControls
        Public Property InternalName As String
    End Class
    Public Class RibbonPanels
        Inherits ItemList
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [RibbonPanel]
            Get
                Return ItemAt(a0)
            End Get
        End Property
        ''' <summary>Arguments as the code passes them: display name, internal name, client id, target panel, insert before.</summary>
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing) As RibbonPanel
            Return Store(New RibbonPanel With {.InternalName = a1})
        End Function
    End Class
    Public Class Ribbons
        Inherits ItemList
        ''' <summary>The CAD program has a ribbon for each environment; one is made on the first lookup of its name.</summary>
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As Ribbon
            Get
                For Each r As Ribbon In Items
                    If r.InternalName = CStr(a0) Then Return r
                Next
                Return Store(New Ribbon With {.InternalName = CStr(a0)})
            End Get
        End Property
    End Class
    Public Class RibbonTab
        Inherits ListMember
        Public Property InternalName As String
        Public Property RibbonPanels As [RibbonPanels] = New RibbonPanels
        Public Property Visible As Boolean
    End Class
    Public Class RibbonTabs
        Inherits ItemList
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [RibbonTab]
            Get
                Return ItemAt(a0)
            End Get
        End Property
        ''' <summary>Arguments as the code passes them: display name, internal name, client id, target tab, insert before, contextual.</summary>
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing, Optional a5 As Object = Nothing) As RibbonTab
            Return Store(New RibbonTab With {.InternalName = a1})
        End Function
    End Class
    Public Class SectionDrawingView
        Public Function ReverseDirection() As Object
            Return Nothing
        End Function
        Public Property SectionLineSketch As [DrawingSketch]
    End Class
    Public Enum SelectionDeviceEnum
        Unset = 0
    End Enum
    Public Enum SelectionFilterEnum
        kAssemblyLeafOccurrenceFilter = 1
        kPartFaceFilter = 2
        kWorkPlaneFilter = 3
    End Enum
    Public Class SelectSet
        Inherits ItemList
        Public Function Clear() As Object
            Items.Clear()
            Return Nothing
        End Function
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As Object
            Get
                Return ItemAt(a0)
            End Get
        End Property
        Public Function [Select](Optional a0 As Object = Nothing) As Object
            Return Store(a0)
        End Function
        Public Function SelectMultiple(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
    End Class
    Public Class Sheet
        Public Function Activate() As Object
            Return Nothing
        End Function
        Public Property Balloons As [Balloons] = New Balloons
        Public Property Border As [Border]
        Public Property Centerlines As [Centerlines] = New Centerlines
        Public Property Centermarks As [Centermarks] = New Centermarks
        Public Function CopyTo(Optional a0 As Object = Nothing) As [Sheet]
            Return Nothing
        End Function
        Public Function [Delete](Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property DrawingDimensions As [DrawingDimensions] = New DrawingDimensions
        Public Property DrawingNotes As [DrawingNotes] = New DrawingNotes
        Public Property DrawingViews As [DrawingViews] = New DrawingViews
        Public Property ExcludeFromCount As Boolean
        Public Property ExcludeFromPrinting As Boolean
        Public ReadOnly Property FindUsingPoint(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [ObjectsEnumerator]
            Get
                Return Nothing
            End Get
        End Property
        Public Property Height As Double
        Public Property Name As String
        Public Property Orientation As Object
        Public Property Parent As Object
        Public Property PartsLists As [PartsLists] = New PartsLists
        Public Property Revision As String
        Public Property RevisionTables As [RevisionTables] = New RevisionTables
        Public Property Size As [DrawingSheetSizeEnum]
        Public Property SketchedSymbols As [SketchedSymbols] = New SketchedSymbols
        Public Property Sketches As DrawingSketches = New DrawingSketches
        Public Property SurfaceTextureSymbols As [SurfaceTextureSymbols] = New SurfaceTextureSymbols
        Public Property TitleBlock As [TitleBlock]
        Public Function Update() As Object
            Return Nothing
        End Function
        Public Property Width As Double
        Public Function AddBorder(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Border
            Border = New Border
            Return Border
        End Function
        Public Function AddTitleBlock(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As TitleBlock
            TitleBlock = New TitleBlock
            Return TitleBlock
        End Function
        ''' <summary>Arguments: the geometry and the intent.</summary>
        Public Function CreateGeometryIntent(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As GeometryIntent
            Dim intent As New GeometryIntent With {.Geometry = a0, .Intent = a1}
            ' The start, end or centre point of a drawing curve lies on the sheet where the curve keeps it; any
            ' other point would have to be computed by the CAD program and stays Nothing.
            If TypeOf a0 Is DrawingCurve AndAlso TypeOf a1 Is PointIntentEnum Then
                Select Case a1
                    Case PointIntentEnum.kStartPointIntent : intent.PointOnSheet = a0.StartPoint
                    Case PointIntentEnum.kEndPointIntent : intent.PointOnSheet = a0.EndPoint
                    Case PointIntentEnum.kCenterPointIntent : intent.PointOnSheet = a0.CenterPoint
                End Select
            End If
            Return intent
        End Function
    End Class
    Public Class SheetFormat
        Public Property Size As [DrawingSheetSizeEnum]
    End Class
    Public Class SheetFormats
        Inherits ItemList
    End Class
    Public Class SheetMetalComponentDefinition
        Inherits PartComponentDefinition
        Public Property ActiveSheetMetalStyle As [SheetMetalStyle]
        Public Property BendRadius As [Parameter]
        Public Property DataIO As Object
        Public Property FlatPattern As [FlatPattern]
        Public Property GapSize As [Parameter]
        Public Property HasFlatPattern As Boolean
        Public Property Material As Object
        Public Property MinimumRemnant As [Parameter]
        Public Property SheetMetalStyles As [SheetMetalStyles] = New SheetMetalStyles
        Public Property Thickness As [Parameter]
        Public Function Unfold() As Object
            ' Unfolding makes the flat pattern that the part lacks.
            If FlatPattern Is Nothing Then FlatPattern = New FlatPattern
            HasFlatPattern = True
            Return Nothing
        End Function
        Public Function Unfold2(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property UnfoldMethod As [UnfoldMethod]
    End Class
    Public Class SheetMetalFeatures
        Inherits PartFeatures
        Public Property BendFeatures As [BendFeatures] = New BendFeatures
        Public Property ContourFlangeFeatures As [ContourFlangeFeatures]
        Public Property FlangeFeatures As [FlangeFeatures] = New FlangeFeatures
        Public Property HemFeatures As [HemFeatures]
        Public Property PunchToolFeatures As [PunchToolFeatures]
    End Class
    Public Class SheetMetalStyle
        Public Function Activate() As Object
            Return Nothing
        End Function
        Public Property BendRadius As String
        Public Property Name As String
        Public Property Thickness As String
    End Class
    Public Class SheetMetalStyles
        Inherits ItemList
    End Class
    Public Class Sheets
        Inherits ItemList
        Public Function AddUsingSheetFormat(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing, Optional a5 As Object = Nothing) As [Sheet]
            Return Store(New Sheet)
        End Function
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [Sheet]
            Get
                Return ItemAt(a0)
            End Get
        End Property
        ''' <summary>Arguments as the code passes them: size, orientation, name.</summary>
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Sheet
            Return Store(New Sheet With {.Size = a0, .Orientation = a1, .Name = a2})
        End Function
    End Class
    Public Class Sketch
    End Class
    Public Class Sketch3D
    End Class
    Public Class SketchArc
    End Class
    Public Class SketchArcs
        Inherits ItemList
        Public Function AddByCenterStartEndPoint(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing) As [SketchArc]
            Return Store(New SketchArc)
        End Function
        Public Function AddByFillet(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing) As [SketchArc]
            Return Store(New SketchArc)
        End Function
        Public Function AddByThreePoints(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As [SketchArc]
            Return Store(New SketchArc)
        End Function
    End Class
    Public Class SketchCircle
        Public Property Radius As Double
    End Class
    Public Class SketchCircles
        Inherits ItemList
        Public Function AddByCenterRadius(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [SketchCircle]
            Return Store(New SketchCircle)
        End Function
    End Class
    Public Class SketchedSymbol
        Public Function [Delete]() As Object
            Return Nothing
        End Function
    End Class
    Public Class SketchedSymbols
        Inherits ItemList
    End Class
    Public Class SketchEntitiesEnumerator
        Public Property Count As Integer
    End Class
    Public Class SketchEntity
        Public Property Parent As Object
    End Class
    Public Class SketchLine
        Public Property Layer As [Layer]
        Public Property Length As Double
        Public Property Parent As Object
    End Class
    Public Class SketchLines
        Inherits ItemList
        Public Function AddAsTwoPointRectangle(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [SketchEntitiesEnumerator]
            Return Store(New SketchEntitiesEnumerator)
        End Function
        Public Function AddByTwoPoints(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [SketchLine]
            Return Store(New SketchLine)
        End Function
    End Class
    Public Class SketchPoint
        Public Property Geometry As Object
    End Class
    Public Class SketchPoints
        Inherits ItemList
        Public Function Add(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [SketchPoint]
            Return Store(New SketchPoint)
        End Function
    End Class
    Public Class SoftwareVersion
        Public Property DisplayVersion As Object
        Public Property Major As Object
    End Class
    Public Enum SolutionNatureEnum
        Unset = 0
    End Enum
    Public Class Sphere
        Public Property CenterPoint As Object
    End Class
    Public Class Style
    End Class
    Public Class SurfaceBodies
        Inherits ItemList
    End Class
    Public Class SurfaceBody
        Public Property ConcaveEdges As [EdgeCollection] = New EdgeCollection
        Public Property ConvexEdges As [EdgeCollection] = New EdgeCollection
        Public Property Edges As [Edges] = New Edges
        Public Property Faces As [Faces] = New Faces
        Public Property IsSolid As Boolean
        Public Property Name As String
        Public Property RangeBox As [Box]
        Public Property Visible As Boolean
        Public Property Volume As Double
    End Class
    Public Class SurfaceEvaluator
        Public Property Area As Double
        Public Function GetNormal(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function GetParamAtPoint(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property RangeBox As [Box]
    End Class
    Public Class SurfaceTextureSymbol
        Public Function [Delete]() As Object
            Return Nothing
        End Function
        Public Property Leader As [Leader]
    End Class
    Public Class SurfaceTextureSymbols
        Inherits ItemList
    End Class
    Public Enum SurfaceTypeEnum
        kBSplineSurface = 1
        kConeSurface = 2
        kCylinderSurface = 3
        kSphereSurface = 4
        kTorusSurface = 5
        kUnknownSurface = 6
    End Enum
    Public Class SweepFeature
        Public Property Operation As [PartFeatureOperationEnum]
        Public Property Path As Object
        Public Property Profile As [Profile]
        Public Property TaperAngle As [Parameter]
    End Class
    Public Class SweepFeatures
        Inherits ItemList
        Public Function AddUsingPath(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing, Optional a4 As Object = Nothing) As [SweepFeature]
            Return Store(New SweepFeature)
        End Function
    End Class
    Public Enum SweepProfileOrientationEnum
        kParallelToOriginalProfile = 1
    End Enum
    Public Enum SystemOfMeasureEnum
        kDefaultSystemOfMeasure = 1
    End Enum
    Public Class TangentSketchConstraint
    End Class
    Public Class TextBox
        Public Property FormattedText As String
    End Class
    Public Class TextStyle
        Public Property FontSize As Double
        Public Property InUse As Object
        Public Property Name As String
    End Class
    Public Class TextStylesEnumerator
        Inherits ItemList
    End Class
    Public Class ThreadFeature
        Public Property FullDepth As Object
    End Class
    Public Class ThreadFeatures
        Public Property Count As Integer
    End Class
    Public Class TitleBlock
        Public Property Location As [TitleBlockLocationEnum]
        Public Property RangeBox As Box2d
    End Class
    Public Class TitleBlockDefinition
        Public Property Name As String
        ''' <summary>Stores a copy of this definition, under its name, in drawing a0; a1 True first takes out the one of that name there.</summary>
        Public Function CopyTo(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [TitleBlockDefinition]
            Dim defs As TitleBlockDefinitions = a0.TitleBlockDefinitions
            If a1 Then defs.Items.RemoveAll(Function(d) d.Name = Name)
            Return defs.Store(New TitleBlockDefinition With {.Name = Name})
        End Function
    End Class
    Public Class TitleBlockDefinitions
        Inherits ItemList
    End Class
    Public Enum TitleBlockLocationEnum
        kBottomRightPosition = 1
    End Enum
    Public Class Tolerance
    End Class
    Public Class Torus
        Public Property AxisVector As [UnitVector]
        Public Property CenterPoint As Object
    End Class
    Public Class Transaction
        Public Function Abort() As Object
            Return Nothing
        End Function
        Public Property ChildTransactions As Object
        Public Function [End]() As Object
            Return Nothing
        End Function
    End Class
    Public Class TransactionManager
        Public Property CurrentTransaction As [Transaction]
        Public Function StartGlobalTransaction(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [Transaction]
            Return Nothing
        End Function
        Public Function StartTransaction(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [Transaction]
            Return Nothing
        End Function
        Public Function StartTransactionForDocumentOpen(Optional a0 As Object = Nothing) As [Transaction]
            Return Nothing
        End Function
        Public Function UndoTransaction() As Object
            Return Nothing
        End Function
    End Class
    Public Class TransientGeometry
        Public ReadOnly Property CreateBox As [Box]
            Get
                Return New Box
            End Get
        End Property
        Public ReadOnly Property CreateBox2d As [Box2d]
            Get
                Return New Box2d
            End Get
        End Property
        Public Function CreateLine(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [Line]
            Return New Line
        End Function
        Public Function CreateLine2d(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [Line2d]
            Return New Line2d
        End Function
        Public Function CreateLineSegment(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [LineSegment]
            Return New LineSegment With {.StartPoint = a0, .EndPoint = a1}
        End Function
        Public Function CreateLineSegment2d(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [LineSegment2d]
            Return New LineSegment2d With {.StartPoint = a0, .EndPoint = a1}
        End Function
        Public ReadOnly Property CreateMatrix As [Matrix]
            Get
                Return New Matrix
            End Get
        End Property
        Public Function CreatePoint(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As [Point]
            Return New Point With {.X = a0, .Y = a1, .Z = a2}
        End Function
        Public Function CreatePoint2d(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [Point2d]
            Return New Point2d With {.X = a0, .Y = a1}
        End Function
        Public Function CreateUnitVector(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As [UnitVector]
            Return New UnitVector With {.X = a0, .Y = a1, .Z = a2}
        End Function
        Public Function CreateVector(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As [Vector]
            Return New Vector With {.X = a0, .Y = a1, .Z = a2}
        End Function
    End Class
    Public Class TransientObjects
        Public Function CreateColor(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing) As [Color]
            Return New Color With {.Red = a0, .Green = a1, .Blue = a2}
        End Function
        Public ReadOnly Property CreateDataMedium As [DataMedium]
            Get
                Return New DataMedium
            End Get
        End Property
        Public ReadOnly Property CreateEdgeCollection As [EdgeCollection]
            Get
                Return New EdgeCollection
            End Get
        End Property
        Public ReadOnly Property CreateFaceCollection As [FaceCollection]
            Get
                Return New FaceCollection
            End Get
        End Property
        Public ReadOnly Property CreateNameValueMap As [NameValueMap]
            Get
                Return New NameValueMap
            End Get
        End Property
        Public ReadOnly Property CreateObjectCollection As [ObjectCollection]
            Get
                Return New ObjectCollection
            End Get
        End Property
        Public ReadOnly Property CreateTranslationContext As [TranslationContext]
            Get
                Return New TranslationContext
            End Get
        End Property
    End Class
    Public Class TranslationContext
        Public Property [Type] As [ObjectTypeEnum]
    End Class
    Public Class TranslatorAddIn
        Inherits ApplicationAddIn
        Public Function HasSaveCopyAsOptions(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Boolean
            Return Nothing
        End Function
        Public Function SaveCopyAs(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing) As Object
            Return Nothing
        End Function
    End Class
    Public Class UnfoldMethod
    End Class
    Public Class UnitsOfMeasure
        Public Property AngleUnits As [UnitsTypeEnum]
        Public Function ConvertUnits(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Double
            Return Nothing
        End Function
        Public Function GetLocaleCorrectedExpression(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As String
            Return Nothing
        End Function
        Public Function GetPreciseStringFromValue(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As String
            Return Nothing
        End Function
        Public Function GetValueFromExpression(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Double
            Return Nothing
        End Function
        Public Property LengthDisplayPrecision As Integer
        Public Property LengthUnits As [UnitsTypeEnum]
        Public Property MassUnits As [UnitsTypeEnum]
        Public Property TimeUnits As [UnitsTypeEnum]
    End Class
    Public Enum UnitsTypeEnum
        kCentimeterLengthUnits = 1
        kDatabaseLengthUnits = 2
        kFootLengthUnits = 3
        kInchLengthUnits = 4
        kMeterLengthUnits = 5
        kMicronLengthUnits = 6
        kMileLengthUnits = 7
        kMilLengthUnits = 8
        kMillimeterLengthUnits = 9
        kYardLengthUnits = 10
    End Enum
    Public Class UnitVector
        Public Property AsVector As [Vector]
        Public Function CrossProduct(Optional a0 As Object = Nothing) As [UnitVector]
            Return Nothing
        End Function
        Public Function TransformBy(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
    End Class
    Public Class UnitVector2d
        Public Property AsVector As [Vector2d]
        Public Function IsParallelTo(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Boolean
            Return Nothing
        End Function
        Public Property X As Double
        Public Property Y As Double
    End Class
    Public Class UserInputEvents
    End Class
    Public Class UserInterfaceEvents
        Public Event OnResetRibbonInterface(Context As NameValueMap)
        Public Sub RaiseOnResetRibbonInterface(Context As NameValueMap)
            RaiseEvent OnResetRibbonInterface(Context)
        End Sub
    End Class
    Public Class UserInterfaceManager
        ''' <summary>The ribbon controls that show the definition a0.</summary>
        Public Function AllReferencedControls(Optional a0 As Object = Nothing) As [CommandControlsEnumerator]
            Dim found As New CommandControlsEnumerator
            For Each r As Ribbon In Ribbons
                For Each t As RibbonTab In r.RibbonTabs
                    For Each p As RibbonPanel In t.RibbonPanels
                        For Each c As CommandControl In p.CommandControls
                            If c.ControlDefinition Is a0 Then found.Store(c)
                        Next
                    Next
                Next
            Next
            Return found
        End Function
        Public Property BalloonTips As [BalloonTips] = New BalloonTips
        Public Property DockableWindows As [DockableWindows] = New DockableWindows
        Public Function DoEvents() As Object
            Return Nothing
        End Function
        Public Property Ribbons As [Ribbons] = New Ribbons
        Public Property UserInteractionDisabled As Boolean
        Public Property UserInterfaceEvents As [UserInterfaceEvents] = New UserInterfaceEvents
    End Class
    Public Class UserParameter
        Inherits Parameter
    End Class
    Public Class UserParameters
        Inherits ItemList
        Public Function AddByExpression(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As [UserParameter]
            Return Store(New UserParameter)
        End Function
        Public Function AddByValue(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As [UserParameter]
            Return Store(New UserParameter)
        End Function
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [UserParameter]
            Get
                Return ItemAt(a0)
            End Get
        End Property
    End Class
    Public Enum ValueTypeEnum
        kStringType = 1
    End Enum
    Public Class Vector
        Public Function AddVector(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function AngleTo(Optional a0 As Object = Nothing) As Double
            Return Nothing
        End Function
        Public Property AsUnitVector As [UnitVector]
        Public Property Copy As [Vector]
        Public Function CrossProduct(Optional a0 As Object = Nothing) As [Vector]
            Return Nothing
        End Function
        Public Function DotProduct(Optional a0 As Object = Nothing) As Double
            Return Nothing
        End Function
        Public Property Length As Double
        Public Function Normalize() As Object
            Return Nothing
        End Function
        Public Function ScaleBy(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Function SubtractVector(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
    End Class
    Public Class Vector2d
        Public Property Copy As [Vector2d]
        Public Function IsParallelTo(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As Boolean
            Return Nothing
        End Function
        Public Property Length As Double
        Public Function Normalize() As Object
            Return Nothing
        End Function
        Public Function ScaleBy(Optional a0 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property X As Double
        Public Property Y As Double
    End Class
    Public Class VerticalConstraint
    End Class
    Public Class Vertices
        Inherits ItemList
    End Class
    Public Class View
        Public Property Camera As [Camera]
        Public Property DisplayMode As [DisplayModeEnum]
        Public Property Document As [Document]
        Public Property GroundShadow As [GroundShadowEnum]
        Public Property RayTracing As Object
        Public Property RayTracingQuality As [RayTracingQualityEnum]
        Public Function ResetFront() As Object
            Return Nothing
        End Function
        Public Property ShowAmbientShadows As Object
        Public Property ShowGroundPlane As Object
        Public Property ShowGroundReflections As Object
        Public Property ShowObjectShadows As Object
    End Class
    Public Enum ViewOrientationTypeEnum
        kArbitraryViewOrientation = 1
        kBackViewOrientation = 2
        kBottomViewOrientation = 3
        kDefaultViewOrientation = 4
        kFrontViewOrientation = 5
        kIsoBottomLeftViewOrientation = 6
        kIsoBottomRightViewOrientation = 7
        kIsoTopLeftViewOrientation = 8
        kIsoTopRightViewOrientation = 9
        kLeftViewOrientation = 10
        kRightViewOrientation = 11
        kTopViewOrientation = 12
    End Enum
    Public Class Views
        Inherits ItemList
        Public Function Add() As [View]
            Return Store(New View)
        End Function
        Default Public Shadows ReadOnly Property Item(a0 As Object, Optional a1 As Object = Nothing) As [View]
            Get
                Return ItemAt(a0)
            End Get
        End Property
    End Class
    Public Class WorkAxes
        Inherits ItemList
        Public Function AddByLineAndPoint(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As [WorkAxis]
            Return Store(New WorkAxis)
        End Function
        Public Function AddByTwoPoints(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As [WorkAxis]
            Return Store(New WorkAxis)
        End Function
    End Class
    Public Class WorkAxis
        Public Property Name As String
        Public Property Visible As Boolean
    End Class
    Public Enum WorkAxisDefinitionEnum
        Unset = 0
    End Enum
    Public Class WorkPlane
        Public Property Plane As [Plane]
        Public Property Visible As Boolean
    End Class
    Public Class WorkPlanes
        Inherits ItemList
        Public Function AddByPlaneAndOffset(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As [WorkPlane]
            Return Store(New WorkPlane)
        End Function
        Public Function AddByPlaneAndTangent(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing) As [WorkPlane]
            Return Store(New WorkPlane)
        End Function
        Public Function AddByThreePoints(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing, Optional a3 As Object = Nothing) As [WorkPlane]
            Return Store(New WorkPlane)
        End Function
        Public Function AddByTwoPlanes(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As [WorkPlane]
            Return Store(New WorkPlane)
        End Function
    End Class
    Public Class WorkPoint
        Public Property Definition As Object
        Public Property DefinitionType As Object
        Public Property IsCoordinateSystemElement As Boolean
        Public Property Name As String
        Public Property Visible As Boolean
    End Class
    Public Enum WorkPointDefinitionTypeEnum
        kCentroidWorkPointDefinitionType = 1
    End Enum
    Public Class WorkPoints
        Inherits ItemList
        Public Function AddAtCentroid(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [WorkPoint]
            Return Store(New WorkPoint)
        End Function
        Public Function AddByPoint(Optional a0 As Object = Nothing, Optional a1 As Object = Nothing) As [WorkPoint]
            Return Store(New WorkPoint)
        End Function
    End Class
End Namespace
