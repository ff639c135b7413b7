' Wraps Inventor bill-of-materials, application and document calls in Friend functions that
' swallow exceptions. Each call runs inside Try, and any exception clears Err and returns a
' fallback: False, 0, Nothing or a fixed enum value. A typical chain starts from a BOM or
' assembly, gets a BOMView, then that view's rows enumerator and individual BOMRow objects, and
' finally each row's component definition, document and BOMQuantity. Because the fallbacks can
' equal real results, a failed getter cannot always be told apart from a genuine False, 0 or
' default enum. The application and document helpers all reach Inventor through GetApplication()
' or other helpers of this class, so that shared application reference must be available first.
Option Strict Off
Option Explicit On

Imports Inventor
Imports System.Runtime.InteropServices

Partial Friend Class InventorHelpers


#Region "BOM"

    ''' <summary>
    ''' Returns True only when the assignment did not throw. A Nothing BOM or a rejected value
    ''' raises an exception, which is caught and reported as False.
    ''' </summary>
    Friend Function f_AI_BOM_SetPartsOnlyViewEnabled(oTBOM As BOM, oEnable As Boolean) As Boolean
        Try

            oTBOM.PartsOnlyViewEnabled = oEnable
            f_AI_BOM_SetPartsOnlyViewEnabled = True

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_SetPartsOnlyViewEnabled = False
        End Try
    End Function
    ''' <summary>
    ''' CObj makes this a late-bound COM call, resolved at run time because Option Strict is Off. If
    ''' the property is missing or the call fails, the result is False, which matches a genuine
    ''' False, so callers needing certainty must check the BOM beforehand.
    ''' </summary>
    Friend Function f_AI_BOM_GetHideSuppressedComponents(oTBOM As BOM) As Boolean
        Try

            f_AI_BOM_GetHideSuppressedComponents = CObj(oTBOM).HideSuppressedComponents

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_GetHideSuppressedComponents = False
        End Try
    End Function
    ''' <summary>
    ''' Uses the same late-bound pattern as the getter above, and returns False on any failure
    ''' instead of raising.
    ''' </summary>
    Friend Function f_AI_BOM_SetHideSuppressedComponents(oTBOM As BOM, oHide As Boolean) As Boolean
        Try

            CObj(oTBOM).HideSuppressedComponents = oHide
            f_AI_BOM_SetHideSuppressedComponents = True

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_SetHideSuppressedComponents = False
        End Try
    End Function
    ''' <summary>
    ''' Returns False both when sequential renumbering is off and when the late-bound read fails.
    ''' </summary>
    Friend Function f_AI_BOM_GetRenumberItemsSequentially(oTBOM As BOM) As Boolean
        Try

            f_AI_BOM_GetRenumberItemsSequentially = CObj(oTBOM).RenumberItemsSequentially

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_GetRenumberItemsSequentially = False
        End Try
    End Function
    ''' <summary>
    ''' Late-bound write that reports True or False. The row numbers change only later, when a view
    ''' is renumbered, for example through f_AI_BOM_RenumberView.
    ''' </summary>
    Friend Function f_AI_BOM_SetRenumberItemsSequentially(oTBOM As BOM, oSequential As Boolean) As Boolean
        Try

            CObj(oTBOM).RenumberItemsSequentially = oSequential
            f_AI_BOM_SetRenumberItemsSequentially = True

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_SetRenumberItemsSequentially = False
        End Try
    End Function
    ''' <summary>
    ''' Returns 0 for an empty collection and also for a Nothing or failing argument, so 0 alone
    ''' does not mean the BOM has no views.
    ''' </summary>
    Friend Function f_AI_BOM_BOMViewsCount(oTBOMViews As BOMViews) As Integer
        Try

            f_AI_BOM_BOMViewsCount = oTBOMViews.Count

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_BOMViewsCount = 0
        End Try
    End Function
    ''' <summary>
    ''' The key is typed Object and passed unchanged to Item, so any key form that collection's Item
    ''' accepts works here. A bad key yields Nothing.
    ''' </summary>
    Friend Function f_AI_BOM_GetBOMViewByIndex(oTBOMViews As BOMViews, oIndex As Object) As BOMView
        Try

            f_AI_BOM_GetBOMViewByIndex = oTBOMViews.Item(oIndex)

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_GetBOMViewByIndex = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Only adds exception handling around f_BOM_View: whatever that helper returns is passed
    ''' through, and any exception it raises becomes Nothing.
    ''' </summary>
    Friend Function f_AI_BOM_GetBOMViewByType(oTBOM As BOM, oViewType As BOMViewTypeEnum) As BOMView
        Try

            f_AI_BOM_GetBOMViewByType = f_BOM_View(oTBOM, oViewType)

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_GetBOMViewByType = Nothing
        End Try
    End Function
    ''' <summary>
    ''' The assembly is passed ByRef into f_BOM_View_Activation, so any reassignment that helper
    ''' makes is visible to the caller. The level argument is forwarded without being checked.
    ''' </summary>
    Friend Function f_AI_BOM_EnableAndGetView(ByRef oTAssembly As AssemblyDocument, oLevel As Integer) As BOMView
        Try

            f_AI_BOM_EnableAndGetView = f_BOM_View_Activation(oTAssembly, oLevel)

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_EnableAndGetView = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the rows enumerator used by f_AI_BOM_RowsCount, f_AI_BOM_GetRow and
    ''' f_AI_BOM_ListRows, or Nothing when the view is Nothing or the read fails.
    ''' </summary>
    Friend Function f_AI_BOM_GetViewRows(oTBOMView As BOMView) As BOMRowsEnumerator
        Try

            f_AI_BOM_GetViewRows = oTBOMView.BOMRows

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_GetViewRows = Nothing
        End Try
    End Function
    Friend Function f_AI_BOM_GetViewName(oTBOMView As BOMView) As String
        Try

            f_AI_BOM_GetViewName = oTBOMView.Name

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_GetViewName = Nothing
        End Try
    End Function
    ''' <summary>
    ''' On failure this returns kModelDataBOMViewType, which is also a real view type. Check the
    ''' view for Nothing before trusting the result.
    ''' </summary>
    Friend Function f_AI_BOM_GetViewType(oTBOMView As BOMView) As BOMViewTypeEnum
        Try

            f_AI_BOM_GetViewType = oTBOMView.ViewType

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_GetViewType = BOMViewTypeEnum.kModelDataBOMViewType
        End Try
    End Function
    ''' <summary>
    ''' Both optional arguments go straight to BOMView.Renumber. With the defaults the items are
    ''' numbered 1, 2, 3; with start 10 and increment 10 they become 10, 20, 30.
    ''' </summary>
    Friend Function f_AI_BOM_RenumberView(oTBOMView As BOMView, Optional oStartValue As Integer = 1, Optional oIncrement As Integer = 1) As Boolean
        Try

            oTBOMView.Renumber(oStartValue, oIncrement)
            f_AI_BOM_RenumberView = True

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_RenumberView = False
        End Try
    End Function
    ''' <summary>
    ''' The file format enum chooses the output written to oFileName. A bad path, an unsupported
    ''' format or a Nothing view all give False.
    ''' </summary>
    Friend Function f_AI_BOM_ExportView(oTBOMView As BOMView, oFileName As String, oFileFormat As FileFormatEnum) As Boolean
        Try

            oTBOMView.Export(oFileName, oFileFormat)
            f_AI_BOM_ExportView = True

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_ExportView = False
        End Try
    End Function
    ''' <summary>
    ''' Returns 0 for an empty enumerator and also for Nothing, in the same way as
    ''' f_AI_BOM_BOMViewsCount.
    ''' </summary>
    Friend Function f_AI_BOM_RowsCount(oTRows As BOMRowsEnumerator) As Integer
        Try

            f_AI_BOM_RowsCount = oTRows.Count

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_RowsCount = 0
        End Try
    End Function
    ''' <summary>
    ''' The index is passed unchanged to Item, so it follows the collection's 1-based numbering, as
    ''' the Item(1) call in f_AI_BOM_RowComponentDefinition shows. An index out of range gives
    ''' Nothing.
    ''' </summary>
    Friend Function f_AI_BOM_GetRow(oTRows As BOMRowsEnumerator, oIndex As Integer) As BOMRow
        Try

            f_AI_BOM_GetRow = oTRows.Item(oIndex)

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_GetRow = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies the COM enumerator into a .NET list so callers can use list operations on it. If the
    ''' iteration throws partway through, the partly filled list is discarded and the caller gets
    ''' Nothing, not an incomplete list.
    ''' </summary>
    Friend Function f_AI_BOM_ListRows(oTRows As BOMRowsEnumerator) As List(Of BOMRow)
        Try

            Dim oList As New List(Of BOMRow)
            For Each oTRow As BOMRow In oTRows
                oList.Add(oTRow)
            Next
            f_AI_BOM_ListRows = oList

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_ListRows = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Item numbers are returned as strings. Nothing here means the read failed.
    ''' </summary>
    Friend Function f_AI_BOM_RowItemNumber(oTRow As BOMRow) As String
        Try

            f_AI_BOM_RowItemNumber = oTRow.ItemNumber

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_RowItemNumber = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Assigns the item number directly; False means the assignment threw.
    ''' </summary>
    Friend Function f_AI_BOM_SetRowItemNumber(oTRow As BOMRow, oItemNumber As String) As Boolean
        Try

            oTRow.ItemNumber = oItemNumber
            f_AI_BOM_SetRowItemNumber = True

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_SetRowItemNumber = False
        End Try
    End Function
    ''' <summary>
    ''' Reads the per-item count as an Integer. A failure gives 0, which callers should treat as
    ''' unknown, not as a real quantity.
    ''' </summary>
    Friend Function f_AI_BOM_RowItemQuantity(oTRow As BOMRow) As Integer
        Try

            f_AI_BOM_RowItemQuantity = oTRow.ItemQuantity

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_RowItemQuantity = 0
        End Try
    End Function
    ''' <summary>
    ''' Total quantity is read as a String rather than a number, and Nothing marks a failure, so
    ''' callers must parse the text themselves.
    ''' </summary>
    Friend Function f_AI_BOM_RowTotalQuantity(oTRow As BOMRow) As String
        Try

            f_AI_BOM_RowTotalQuantity = oTRow.TotalQuantity

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_RowTotalQuantity = Nothing
        End Try
    End Function
    ''' <summary>
    ''' On failure this returns kDefaultBOMStructure, which cannot be told apart from a row that
    ''' really has the default structure.
    ''' </summary>
    Friend Function f_AI_BOM_RowGetBOMStructure(oTRow As BOMRow) As BOMStructureEnum
        Try

            f_AI_BOM_RowGetBOMStructure = oTRow.BOMStructure

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_RowGetBOMStructure = BOMStructureEnum.kDefaultBOMStructure
        End Try
    End Function
    ''' <summary>
    ''' Changes the row's BOM structure and reports whether the assignment threw.
    ''' </summary>
    Friend Function f_AI_BOM_RowSetBOMStructure(oTRow As BOMRow, oStructure As BOMStructureEnum) As Boolean
        Try

            oTRow.BOMStructure = oStructure
            f_AI_BOM_RowSetBOMStructure = True

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_RowSetBOMStructure = False
        End Try
    End Function
    ''' <summary>
    ''' Gives the nested rows enumerator used for walking the BOM recursively. It returns Nothing
    ''' both when the call fails and when the Inventor API itself returns Nothing.
    ''' </summary>
    Friend Function f_AI_BOM_RowChildRows(oTRow As BOMRow) As BOMRowsEnumerator
        Try

            f_AI_BOM_RowChildRows = oTRow.ChildRows

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_RowChildRows = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Only the first definition in the row's collection is used, and any others are ignored. The
    ''' Count check returns Nothing for a Nothing or empty collection before Item(1) is reached.
    ''' </summary>
    Friend Function f_AI_BOM_RowComponentDefinition(oTRow As BOMRow) As ComponentDefinition
        Try

            Dim oTCompDefs As ComponentDefinitionsEnumerator
            oTCompDefs = oTRow.ComponentDefinitions
            If oTCompDefs Is Nothing OrElse oTCompDefs.Count < 1 Then
                Return Nothing
            End If
            f_AI_BOM_RowComponentDefinition = oTCompDefs.Item(1)

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_RowComponentDefinition = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds on f_AI_BOM_RowComponentDefinition, so a row with no definition yields Nothing
    ''' without throwing.
    ''' </summary>
    Friend Function f_AI_BOM_RowReferencedDocument(oTRow As BOMRow) As Document
        Try

            Dim oTCompDef As ComponentDefinition = f_AI_BOM_RowComponentDefinition(oTRow)
            If oTCompDef Is Nothing Then
                Return Nothing
            End If
            f_AI_BOM_RowReferencedDocument = oTCompDef.Document

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_RowReferencedDocument = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads the descriptor straight from the row instead of going through the component
    ''' definition, so it does not depend on f_AI_BOM_RowComponentDefinition.
    ''' </summary>
    Friend Function f_AI_BOM_RowReferencedFileDescriptor(oTRow As BOMRow) As FileDescriptor
        Try

            f_AI_BOM_RowReferencedFileDescriptor = oTRow.ReferencedFileDescriptor

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_RowReferencedFileDescriptor = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the component definition's BOMQuantity, which is the input for all the quantity
    ''' helpers below.
    ''' </summary>
    Friend Function f_AI_BOM_GetQuantity(oTCompDef As ComponentDefinition) As BOMQuantity
        Try

            f_AI_BOM_GetQuantity = oTCompDef.BOMQuantity

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_GetQuantity = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the base units string, or Nothing on failure.
    ''' </summary>
    Friend Function f_AI_BOM_QuantityGetBaseUnits(oTQty As BOMQuantity) As String
        Try

            f_AI_BOM_QuantityGetBaseUnits = oTQty.BaseUnits

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_QuantityGetBaseUnits = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Assigns the base units directly. A value Inventor rejects shows up as False.
    ''' </summary>
    Friend Function f_AI_BOM_QuantitySetBaseUnits(oTQty As BOMQuantity, oBaseUnits As String) As Boolean
        Try

            oTQty.BaseUnits = oBaseUnits
            f_AI_BOM_QuantitySetBaseUnits = True

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_QuantitySetBaseUnits = False
        End Try
    End Function
    ''' <summary>
    ''' Returns the unit quantity as text, or Nothing when the read fails.
    ''' </summary>
    Friend Function f_AI_BOM_QuantityGetUnitQuantity(oTQty As BOMQuantity) As String
        Try

            f_AI_BOM_QuantityGetUnitQuantity = oTQty.UnitQuantity

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_QuantityGetUnitQuantity = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Both ByRef arguments are filled by GetBaseQuantity. On failure they keep whatever values the
    ''' caller passed in, so check the Boolean result before reading them.
    ''' </summary>
    Friend Function f_AI_BOM_QuantityGetBaseQuantity(oTQty As BOMQuantity, ByRef oQuantityType As BOMQuantityTypeEnum, ByRef oQuantity As Object) As Boolean
        Try

            oTQty.GetBaseQuantity(oQuantityType, oQuantity)
            f_AI_BOM_QuantityGetBaseQuantity = True

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_QuantityGetBaseQuantity = False
        End Try
    End Function
    ''' <summary>
    ''' The type is set to kEachBOMQuantity before the call so that a value exists even if the call
    ''' fails. The result is therefore kEachBOMQuantity both for a real "each" quantity and for any
    ''' failure.
    ''' </summary>
    Friend Function f_AI_BOM_QuantityGetBaseQuantityType(oTQty As BOMQuantity) As BOMQuantityTypeEnum
        Try

            Dim oQtyType As BOMQuantityTypeEnum = BOMQuantityTypeEnum.kEachBOMQuantity
            Dim oQty As Object = Nothing
            If f_AI_BOM_QuantityGetBaseQuantity(oTQty, oQtyType, oQty) Then
                Return oQtyType
            End If
            f_AI_BOM_QuantityGetBaseQuantityType = BOMQuantityTypeEnum.kEachBOMQuantity

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_QuantityGetBaseQuantityType = BOMQuantityTypeEnum.kEachBOMQuantity
        End Try
    End Function
    ''' <summary>
    ''' Reuses f_AI_BOM_QuantityGetBaseQuantity and keeps only the value, returned as an untyped
    ''' Object, or Nothing when the call fails.
    ''' </summary>
    Friend Function f_AI_BOM_QuantityGetBaseQuantityValue(oTQty As BOMQuantity) As Object
        Try

            Dim oQtyType As BOMQuantityTypeEnum = BOMQuantityTypeEnum.kEachBOMQuantity
            Dim oQty As Object = Nothing
            If f_AI_BOM_QuantityGetBaseQuantity(oTQty, oQtyType, oQty) Then
                Return oQty
            End If
            f_AI_BOM_QuantityGetBaseQuantityValue = Nothing

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_QuantityGetBaseQuantityValue = Nothing
        End Try
    End Function
    ''' <summary>
    ''' The quantity type comes back through the ByRef argument and the evaluated amount as a
    ''' Double. A failure returns 0 and leaves the type argument as the caller passed it.
    ''' </summary>
    Friend Function f_AI_BOM_QuantityGetEvaluatedBaseQuantity(oTQty As BOMQuantity, ByRef oQuantityType As BOMQuantityTypeEnum) As Double
        Try

            f_AI_BOM_QuantityGetEvaluatedBaseQuantity = oTQty.GetEvaluatedBaseQuantity(oQuantityType)

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_QuantityGetEvaluatedBaseQuantity = 0
        End Try
    End Function
    ''' <summary>
    ''' Writes the type and value together in one SetBaseQuantity call. An invalid combination
    ''' surfaces as False, not as an exception.
    ''' </summary>
    Friend Function f_AI_BOM_QuantitySetBaseQuantity(oTQty As BOMQuantity, oQuantityType As BOMQuantityTypeEnum, oQuantity As Object) As Boolean
        Try

            oTQty.SetBaseQuantity(oQuantityType, oQuantity)
            f_AI_BOM_QuantitySetBaseQuantity = True

        Catch ex As Exception
            Err.Clear()
            f_AI_BOM_QuantitySetBaseQuantity = False
        End Try
    End Function
#End Region
#Region "Application"
    ''' <summary>
    ''' Adds exception handling around f_Doc_Get_Active_Doc and returns Nothing on any failure.
    ''' </summary>
    Friend Function f_AI_App_GetActiveDocument() As Document
        Try

            f_AI_App_GetActiveDocument = f_Doc_Get_Active_Doc()

        Catch ex As Exception
            Err.Clear()
            f_AI_App_GetActiveDocument = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads ActiveEditDocument from the application. While a component is being edited in place
    ''' this can be a different document from the active one.
    ''' </summary>
    Friend Function f_AI_App_GetActiveEditDocument() As Document
        Try

            f_AI_App_GetActiveEditDocument = GetApplication().ActiveEditDocument

        Catch ex As Exception
            Err.Clear()
            f_AI_App_GetActiveEditDocument = Nothing
        End Try
    End Function
    ''' <summary>
    ''' A failure is reported as kUnknownDocumentObject, the same value used for an unrecognised
    ''' document type.
    ''' </summary>
    Friend Function f_AI_App_GetActiveDocumentType() As DocumentTypeEnum
        Try

            f_AI_App_GetActiveDocumentType = f_Active_Doc_Type()

        Catch ex As Exception
            Err.Clear()
            f_AI_App_GetActiveDocumentType = DocumentTypeEnum.kUnknownDocumentObject
        End Try
    End Function
    Friend Function f_AI_App_GetDocuments() As Documents
        Try

            f_AI_App_GetDocuments = GetApplication().Documents

        Catch ex As Exception
            Err.Clear()
            f_AI_App_GetDocuments = Nothing
        End Try
    End Function
    Friend Function f_AI_App_GetFileManager() As FileManager
        Try

            f_AI_App_GetFileManager = GetApplication().FileManager

        Catch ex As Exception
            Err.Clear()
            f_AI_App_GetFileManager = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Assigning Nothing to a Boolean result gives False, so a failed read looks the same as silent
    ''' operation being off.
    ''' </summary>
    Friend Function f_AI_App_GetSilentOperation() As Boolean
        Try

            f_AI_App_GetSilentOperation = GetApplication().SilentOperation

        Catch ex As Exception
            Err.Clear()
            f_AI_App_GetSilentOperation = Nothing
        End Try
    End Function
    ''' <summary>
    ''' This does not remember the previous setting. Read it first with f_AI_App_GetSilentOperation
    ''' if it must be restored afterwards. On failure the Nothing assignment becomes False.
    ''' </summary>
    Friend Function f_AI_App_SetSilentOperation(oSilent As Boolean) As Boolean
        Try

            GetApplication().SilentOperation = oSilent
            f_AI_App_SetSilentOperation = True

        Catch ex As Exception
            Err.Clear()
            f_AI_App_SetSilentOperation = Nothing
        End Try
    End Function
    ''' <summary>
    ''' As with silent operation, a failed read turns Nothing into False and so looks like screen
    ''' updating is off.
    ''' </summary>
    Friend Function f_AI_App_GetScreenUpdating() As Boolean
        Try

            f_AI_App_GetScreenUpdating = GetApplication().ScreenUpdating

        Catch ex As Exception
            Err.Clear()
            f_AI_App_GetScreenUpdating = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Keep the earlier value from f_AI_App_GetScreenUpdating if it is to be restored later. A
    ''' failure returns False through the Nothing conversion.
    ''' </summary>
    Friend Function f_AI_App_SetScreenUpdating(oUpdating As Boolean) As Boolean
        Try

            GetApplication().ScreenUpdating = oUpdating
            f_AI_App_SetScreenUpdating = True

        Catch ex As Exception
            Err.Clear()
            f_AI_App_SetScreenUpdating = Nothing
        End Try
    End Function

#End Region
#Region "Document"
    ''' <summary>
    ''' Passes the path and visibility flag straight to Documents.Open. A missing file or a failed
    ''' open gives Nothing.
    ''' </summary>
    Friend Function f_AI_Doc_Open(oFullDocumentName As String, Optional oVisible As Boolean = True) As Document
        Try

            f_AI_Doc_Open = GetApplication().Documents.Open(oFullDocumentName, oVisible)

        Catch ex As Exception
            Err.Clear()
            f_AI_Doc_Open = Nothing
        End Try
    End Function
    ''' <summary>
    ''' The NameValueMap options are forwarded unchanged to OpenWithOptions, so their accepted keys
    ''' are whatever that call supports.
    ''' </summary>
    Friend Function f_AI_Doc_OpenWithOptions(oFullDocumentName As String, oOptions As NameValueMap, Optional oVisible As Boolean = True) As Document
        Try

            f_AI_Doc_OpenWithOptions = GetApplication().Documents.OpenWithOptions(oFullDocumentName, oOptions, oVisible)

        Catch ex As Exception
            Err.Clear()
            f_AI_Doc_OpenWithOptions = Nothing
        End Try
    End Function
    ''' <summary>
    ''' The template name and visibility flag are passed straight through to Documents.Add, and any
    ''' failure to create the document gives Nothing.
    ''' </summary>
    Friend Function f_AI_Doc_Add(oDocumentType As DocumentTypeEnum, Optional oTemplateFileName As String = Nothing, Optional oCreateVisible As Boolean = True) As Document
        Try

            f_AI_Doc_Add = GetApplication().Documents.Add(oDocumentType, oTemplateFileName, oCreateVisible)

        Catch ex As Exception
            Err.Clear()
            f_AI_Doc_Add = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns 0 when no documents are open and also when the application cannot be reached.
    ''' </summary>
    Friend Function f_AI_Doc_Count() As Integer
        Try

            f_AI_Doc_Count = GetApplication().Documents.Count

        Catch ex As Exception
            Err.Clear()
            f_AI_Doc_Count = 0
        End Try
    End Function
    ''' <summary>
    ''' ItemByName searches only the documents already open, so a path that is not loaded yields
    ''' Nothing rather than opening the file.
    ''' </summary>
    Friend Function f_AI_Doc_GetByName(oFullDocumentName As String) As Document
        Try

            f_AI_Doc_GetByName = GetApplication().Documents.ItemByName(oFullDocumentName)

        Catch ex As Exception
            Err.Clear()
            f_AI_Doc_GetByName = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies the visible documents into a .NET list at the time of the call. Documents opened or
    ''' closed later are not reflected, and a failure returns Nothing.
    ''' </summary>
    Friend Function f_AI_App_GetVisibleDocuments() As List(Of Document)
        Try

            Dim oList As New List(Of Document)
            For Each oTDoc As Document In GetApplication().Documents.VisibleDocuments
                oList.Add(oTDoc)
            Next
            f_AI_App_GetVisibleDocuments = oList

        Catch ex As Exception
            Err.Clear()
            f_AI_App_GetVisibleDocuments = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the application's view collection, or Nothing when it cannot be read.
    ''' </summary>
    Friend Function f_AI_App_GetViews() As Views
        Try

            f_AI_App_GetViews = GetApplication().Views

        Catch ex As Exception
            Err.Clear()
            f_AI_App_GetViews = Nothing
        End Try
    End Function
    ''' <summary>
    ''' With the default False every open document is closed. Passing True limits the call to
    ''' documents that nothing else references.
    ''' </summary>
    Friend Function f_AI_Doc_CloseAll(Optional oUnreferencedOnly As Boolean = False) As Boolean
        Try

            GetApplication().Documents.CloseAll(oUnreferencedOnly)
            f_AI_Doc_CloseAll = True

        Catch ex As Exception
            Err.Clear()
            f_AI_Doc_CloseAll = False
        End Try
    End Function
    ''' <summary>
    ''' Adds exception handling around f_Document_FullFileName and returns Nothing if that helper
    ''' throws.
    ''' </summary>
    Friend Function f_AI_Doc_GetFullFileName(oTDoc As Document) As String
        Try

            f_AI_Doc_GetFullFileName = f_Document_FullFileName(oTDoc)

        Catch ex As Exception
            Err.Clear()
            f_AI_Doc_GetFullFileName = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Assigns the new full file name directly. A Nothing document or a name Inventor rejects gives
    ''' False.
    ''' </summary>
    Friend Function f_AI_Doc_SetFullFileName(oTDoc As Document, oFullFileName As String) As Boolean
        Try

            oTDoc.FullFileName = oFullFileName
            f_AI_Doc_SetFullFileName = True

        Catch ex As Exception
            Err.Clear()
            f_AI_Doc_SetFullFileName = False
        End Try
    End Function
    ''' <summary>
    ''' Returns the name Inventor displays for the document, or Nothing when the read fails.
    ''' </summary>
    Friend Function f_AI_Doc_GetDisplayName(oTDoc As Document) As String
        Try

            f_AI_Doc_GetDisplayName = oTDoc.DisplayName

        Catch ex As Exception
            Err.Clear()
            f_AI_Doc_GetDisplayName = Nothing
        End Try
    End Function
#End Region

End Class
