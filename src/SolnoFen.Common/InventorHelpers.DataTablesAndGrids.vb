Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports SolnoFen.Shield
Imports Inv = Autodesk.Inventor.Interop.Inventor
Imports os = System.IO
Imports W = System.Windows.Forms


Partial Class InventorHelpers

#Region "W = System.Windows.Forms"

    Private Function TryGetMainFrameWindow() As W.IWin32Window
        Try
            ' This is Nothing when g_inventorApplication is unset or the call fails, so callers
            ' must accept a Nothing owner window.
            Return New C_WindowWrapper(New IntPtr(g_inventorApplication.MainFrameHWND))
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Retourne l'objet du Parent MainFrame Window de l'application Inventor.
    ''' </summary>
    ''' <returns></returns>
    Friend Function f_AI_App_GetMainFrameWindow() As W.IWin32Window
        Try
            ' Same result as TryGetMainFrameWindow: Nothing if the Inventor application cannot
            ' give its frame handle.
            Return New C_WindowWrapper(New IntPtr(g_inventorApplication.MainFrameHWND))
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function
    Friend Function f_Forms_Form_Close(Optional ByRef oTForm As W.Form = Nothing, Optional oFormName As String = "") As Boolean
        Try
            ' A lookup by name happens only when no form is passed in.
            If oTForm Is Nothing And f_String_IsNotEmptyAndNotNothing(oFormName) Then oTForm = f_Form_OpenedForms_GetLoadedForm(oFormName)
            If oTForm Is Nothing Then Return False

            oTForm.Close()
            ' oTForm is ByRef, so the caller's variable is cleared after a successful Close.
            oTForm = Nothing

            Return True
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

    ''' <summary>
    ''' retourne l'état de la fenètre. Si oWindowState est renseigné, la fenètre est redimentionnée avec l'état spécifié
    ''' </summary>
    ''' <param name="oTForm">Objet de type Forms.Form</param>
    ''' <param name="oWindowState">etat de la fenètre à mettre exempes Form.WindowState.Minimized</param>
    ''' <returns>etat de la fenètre exemples Form.WindowState.Minimized</returns>
    Friend Function f_Form_WindowState(ByRef oTForm As W.Form, Optional oWindowState As W.FormWindowState = -1) As W.FormWindowState
        Try
            ' -1 is not a FormWindowState value, so it marks "read only". It is also what comes
            ' back on failure.
            If Not oWindowState = -1 Then oTForm.WindowState = oWindowState
            Return oTForm.WindowState
        Catch
            Err.Clear()
        End Try

        Return -1
    End Function

    Friend Function f_Form_Controler_Image(ByRef oControler As Object, Optional oImage As System.Drawing.Image = Nothing) As System.Drawing.Image
        Try
            ' This is late bound, so it works on any object with an image property. Anything else
            ' returns Nothing.
            If oImage IsNot Nothing Then oControler.image = oImage
            Return oControler.image
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function
#End Region

#Region "DataTable"
    'Dico/Data
    Friend Function f_DataTable_Create(Optional oTableName As String = "", Optional oTableNamespace As String = "") As System.Data.DataTable
        Try
            Return New System.Data.DataTable(oTableName, oTableNamespace)
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Permet de retourner un objet EnumerableRowCollection
    ''' </summary>
    ''' <param name="oDT">Objet DataTable à convertir en objet EnumerableRowCollection</param>
    ''' <returns>Retourne un objet EnumerableRowCollection. Sinon retourne Nothing</returns>
    Friend Function f_DataTable_AsEnumerable(oDT As System.Data.DataTable) As System.Data.EnumerableRowCollection(Of System.Data.DataRow)
        Try
            Return oDT.AsEnumerable
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_DataTable_Columns_Add(ByRef oDT As System.Data.DataTable, Optional oColumnOrName As Object = Nothing, Optional oType As Type = Nothing, Optional oExpression As String = "") As System.Data.DataColumn
        Try
            Dim oDataColumn As System.Data.DataColumn = Nothing
            If oColumnOrName IsNot Nothing Then
                If oType Is Nothing Then
                    ' Without a type, a DataColumn is added as it is, and any other value is
                    ' taken as the new column's name.
                    If TypeOf oColumnOrName Is System.Data.DataColumn Then
                        oDataColumn = DirectCast(oColumnOrName, System.Data.DataColumn)
                        oDT.Columns.Add(oDataColumn)
                    Else
                        oDataColumn = oDT.Columns.Add(oColumnOrName)
                    End If
                Else
                    If f_String_IsNotEmptyAndNotNothing(oExpression) Then
                        ' A non-empty expression makes this a computed column.
                        oDataColumn = oDT.Columns.Add(CStr(oColumnOrName), oType, oExpression)
                    Else
                        oDataColumn = oDT.Columns.Add(CStr(oColumnOrName), oType)
                    End If
                End If
            Else
                ' With no name, the table gives the column its default name.
                oDataColumn = oDT.Columns.Add
            End If

            Return oDataColumn
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_DataTable_Column(oDT As Data.DataTable, oColumnOrNameOrIndex As Object) As Data.DataColumn
        Try
            ' A DataColumn passed in is returned as is. It is not checked to belong to oDT.
            If TypeOf oColumnOrNameOrIndex Is System.Data.DataColumn Then
                Return DirectCast(oColumnOrNameOrIndex, System.Data.DataColumn)
            End If
            Return oDT.Columns(oColumnOrNameOrIndex)
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_DataTable_Column_ColumnName(ByRef oDataColumn As System.Data.DataColumn, Optional oName As String = "") As String
        Try
            If f_String_IsNotEmptyAndNotNothing(oName) Then oDataColumn.ColumnName = oName
            Return oDataColumn.ColumnName
        Catch
            Err.Clear()
        End Try

        Return String.Empty
    End Function

    Friend Function f_DataTable_Column_AddSequence(ByRef dt As DataTable,
                                                   oColumnOrNameOrIndex As Object,
                                                   Optional startValue As Integer = 1,
                                                   Optional oMoveToFirstPos As Boolean = True) As Boolean
        Try
            If dt Is Nothing Then Return False

            ' Récupération de la colonne ID
            Dim idCol As DataColumn = f_DataTable_Column(dt, oColumnOrNameOrIndex)
            If idCol Is Nothing Then Return False

            ' Déplacement de la colonne ID en première position si demandé
            If oMoveToFirstPos Then
                ' A failed move is swallowed inside f_DataTable_Column_SetOrdinal, and numbering
                ' still goes ahead.
                f_DataTable_Column_SetOrdinal(idCol, 0)
            End If

            ' Incrémentation des valeurs de la colonne ID avec le startValue spécifié
            Dim id As Integer = startValue
            For Each row As DataRow In dt.Rows
                ' Deleted rows are skipped and get no number, so the numbers stay contiguous. With
                ' startValue 1 and rows [r0, deleted r1, r2], r0 gets 1 and r2 gets 2.
                If Not row.RowState = DataRowState.Deleted Then
                    f_DataTable_CellValue(row, idCol, , id)
                    id += 1
                End If
            Next
            Return True
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_DataTable_Column_AutoIncrement(ByRef oColumn As Data.DataColumn,
                                                     Optional AutoIncrement As Object = Nothing,
                                                     Optional AutoIncrementSeed As Long = 1,
                                                     Optional AutoIncrementStep As Long = 1) As Boolean
        Try
            ' Seed and step are applied only when AutoIncrement is given. Otherwise this only
            ' reads the flag.
            If AutoIncrement IsNot Nothing Then
                oColumn.AutoIncrement = CBool(AutoIncrement)
                oColumn.AutoIncrementSeed = AutoIncrementSeed
                oColumn.AutoIncrementStep = AutoIncrementStep
            End If

            Return oColumn.AutoIncrement
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_DataTable_Column_SetOrdinal(oColumn As Data.DataColumn, oNewIndex As Integer) As Boolean
        Try
            oColumn.SetOrdinal(oNewIndex)
            Return True
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

    Friend Function f_DataTable_Rows(oDT As Data.DataTable) As Data.DataRowCollection
        Try
            Return oDT.Rows
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_DataTable_Rows_add(oDT_Rows As Data.DataRowCollection, Optional oRow As Data.DataRow = Nothing, Optional Values() As Object = Nothing) As Data.DataRow
        Try
            ' When both oRow and Values are given, oRow wins. When neither is given, the result is
            ' Nothing and no row is added.
            If oRow IsNot Nothing Then
                ' The row must have been created by NewRow on the same table, or Add throws and
                ' Nothing is returned.
                oDT_Rows.Add(oRow)
                Return oRow
            ElseIf Values IsNot Nothing Then
                Return oDT_Rows.Add(Values)
            End If
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_DataTable_NewRow(oDT As Data.DataTable) As Data.DataRow
        Try
            Return oDT.NewRow
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_DataTable_Rows_Row(oDT_Rows As Data.DataRowCollection, oRowInex As Integer) As Data.DataRow
        Try
            Return oDT_Rows.Item(oRowInex)
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Insère la ligne spécifié à la position spécifiée dans la collection Data.DataRowCollection
    ''' </summary>
    ''' <param name="oDT_Rows"></param>
    ''' <param name="oRowToInsert">Ligne de type Data.DataRow à insérer </param>
    ''' <param name="oPositionOrIndex">Index ou position à laquelle insérer la ligne donnée (L'index est placé à partir de de 0, la position sera égale à Index + 1</param>
    ''' <returns></returns>
    Friend Function f_DataTable_Rows_InsertAt(oDT_Rows As Data.DataRowCollection, oRowToInsert As Data.DataRow, oPositionOrIndex As Integer) As Boolean
        Try
            ' A position greater than the row count adds the row at the end.
            oDT_Rows.InsertAt(oRowToInsert, oPositionOrIndex)
            Return True
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

    Friend Function f_DataTable_CellValue(oRow As System.Data.DataRow, oColumnOrNameOrIndex As Object, Optional oVersion As System.Data.DataRowVersion = -1, Optional oNewValue As Object = Nothing) As Object
        Try
            ' A oVersion of -1 means current value. A oNewValue of Nothing means read only, so
            ' Nothing can never be written through here. Use DBNull.Value to clear a cell.
            If oVersion < 0 Then
                If oNewValue IsNot Nothing Then oRow.Item(oColumnOrNameOrIndex) = oNewValue

                Return oRow.Item(oColumnOrNameOrIndex)
            Else
                If oNewValue IsNot Nothing Then oRow.Item(oColumnOrNameOrIndex) = oNewValue

                Return oRow.Item(oColumnOrNameOrIndex, oVersion)
            End If
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Public Function f_DataTable_Sort_CreateRulesFromDictionary(sortSettings As Dictionary(Of DataColumn, Boolean)) As List(Of SortRule(Of DataRow))
        Dim rules As New List(Of SortRule(Of DataRow))()

        ' The order in which the dictionary enumerates its entries sets the rule priority.
        For Each kvp As KeyValuePair(Of DataColumn, Boolean) In sortSettings
            Dim col As DataColumn = kvp.Key
            Dim isAscending As Boolean = kvp.Value

            ' Capturer le nom de la colonne dans une variable locale pour la closure
            Dim colName As String = f_DataTable_Column_ColumnName(col, String.Empty)

            Call f_List_Add(rules, New SortRule(Of DataRow)(Function(r) r(colName), isAscending), True)
        Next

        Return rules
    End Function

    Friend Function f_DataTable_Sort(dt As DataTable, rules As List(Of SortRule(Of DataRow))) As DataTable
        ' An empty table or a missing rule list returns the same dt instance, not a copy.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return dt
        If rules Is Nothing OrElse rules.Count = 0 Then Return dt

        ' Charger toutes les lignes dans un IEnumerable
        Dim query As EnumerableRowCollection(Of DataRow) = dt.AsEnumerable()

        Dim ordered As OrderedEnumerableRowCollection(Of DataRow) = Nothing

        Dim first = rules(0)
        ' The first rule is the primary key. Later rules only break ties, in list order.
        If Not first.IsAsscending Then
            ordered = query.OrderByDescending(first.Selector)
        Else
            ordered = query.OrderBy(first.Selector)
        End If

        Dim i As Integer = 1
        While i <= rules.Count - 1
            Dim r = rules(i)
            If Not r.IsAsscending Then
                ordered = ordered.ThenByDescending(r.Selector)
            Else
                ordered = ordered.ThenBy(r.Selector)
            End If
            i += 1
        End While

        ' This is a new table. The source dt is left unsorted, so callers must use the returned
        ' table. There is no Try here, so a selector that cannot compare its values raises to the
        ' caller.
        Return ordered.CopyToDataTable()
    End Function

#End Region

#Region "DataTable((Rows... => InsertGroupSeparatorRows)"
    ''' <summary>
    ''' Insère des lignes vides entre des groupes de données basés sur les changements de valeur
    ''' dans la colonne spécifiée.
    ''' </summary>
    ''' <param name="dt">DataTable EspionPart à modifier</param>
    ''' <param name="oNameOrIndex">Nom de la colonne ou index de la colonne pour détecter les changements</param>
    ''' <returns>True si l'opération réussit, False sinon</returns>
    Friend Function f_DataTable_InsertGroupSeparatorRows(ByRef dt As DataTable, oNameOrIndex As Object, Optional oVersion As System.Data.DataRowVersion = -1) As Boolean
        Try
            Dim col As DataColumn = f_DataTable_Column(dt, oNameOrIndex)

            ' Vérifier si la colonne existe
            If col Is Nothing Then Return False

            Dim i As Integer = 1

            ' Rows.Count is read again on every pass because each inserted separator makes the
            ' table grow.
            While i < dt.Rows.Count
                Dim rows As DataRowCollection = f_DataTable_Rows(dt)
                Dim currentValue As Object = f_DataTable_CellValue(f_DataTable_Rows_Row(rows, i), col, oVersion)
                Dim previousValue As Object = f_DataTable_CellValue(f_DataTable_Rows_Row(rows, i - 1), col, oVersion)

                ' Conversion des valeurs en texte
                Dim Val_A As String = If(f_Value_IsVoid(currentValue), String.Empty, currentValue.ToString())
                Dim Val_B As String = If(f_Value_IsVoid(previousValue), String.Empty, previousValue.ToString())

                ' Comparaison sensible à la casse
                If Val_A <> Val_B Then
                    ' Crée une ligne vide pour insérer dans le groupe entre les valeurs différentes
                    Dim newRow As DataRow = f_DataTable_NewRow(dt)

                    ' Initialise toutes les colonnes avec NULL
                    For Each column As DataColumn In dt.Columns
                        ' DBNull.Value is not Nothing, so f_DataTable_CellValue writes it rather
                        ' than only reading.
                        f_DataTable_CellValue(newRow, column, oVersion, DBNull.Value)
                    Next

                    ' The row that was at i moves to i + 1. Skipping it, together with the
                    ' increment below, compares the next row with the old current row. For A, A,
                    ' B: a separator goes in at index 2, B moves to 3, and the loop goes on at 4.
                    f_DataTable_Rows_InsertAt(rows, newRow, i)
                    i += 1
                End If
                i += 1
            End While

            Return True
        Catch
            Err.Clear()
        End Try

        ' Nothing becomes False in a Boolean function, so any exception reads as failure.
        Return Nothing
    End Function

#End Region

#Region "Data.DataGridView"

    Friend Function f_DGView_AutoResize(ByRef oDGV As W.DataGridView,
                                        Optional oAutoSizeColumnsMode As W.DataGridViewAutoSizeColumnsMode = W.DataGridViewAutoSizeColumnsMode.AllCells,
                                        Optional oAutoResizeRows As W.DataGridViewAutoSizeRowsMode = W.DataGridViewAutoSizeRowsMode.AllCells) As Boolean
        Try
            oDGV.AutoResizeColumns(oAutoSizeColumnsMode)
            oDGV.AutoResizeRows(oAutoResizeRows)

            Return True
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_DGView_Columns_GetColumn(oDGV As W.DataGridView, oColumnNameOrIndex As Object) As W.DataGridViewColumn
        Try
            Return oDGV.Columns(oColumnNameOrIndex)
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Rafraîchit l'affichage du DataGridView
    ''' </summary>
    ''' <param name="oDGV"></param>
    ''' <returns></returns>
    Friend Function f_DGView_Refresh(ByRef oDGV As W.DataGridView) As Boolean
        Try
            oDGV.Refresh()
            Return True
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_DGView_Rows_GetRow(oDGV As W.DataGridView, oIndex As Integer) As W.DataGridViewRow
        Try
            Return oDGV.Rows(oIndex)
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_DGView_IsEmpty(oDGV As W.DataGridView) As Boolean
        Try
            ' Rows.Count includes the new-row placeholder when users may add rows, so such a grid
            ' never counts as empty. A grid that fails to read also counts as empty.
            If oDGV.Rows.Count > 0 Then Return False
        Catch
            Err.Clear()
        End Try

        Return True
    End Function

    Friend Function f_DGView_GetCell(oTRow As W.DataGridViewRow, oCellIndexOrColumnName As Object) As W.DataGridViewCell
        Try
            Return oTRow.Cells(oCellIndexOrColumnName)
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_DGView_AutoGenerateColumns(ByRef oDGV As W.DataGridView, Optional oGetOrSetVal As Object = Nothing) As Boolean
        Try
            ' Nothing leaves the setting as it is. The value is assigned only when it differs from
            ' the current one.
            If oGetOrSetVal IsNot Nothing AndAlso oDGV.AutoGenerateColumns <> oGetOrSetVal Then oDGV.AutoGenerateColumns = oGetOrSetVal
        Catch
            Err.Clear()
        End Try

        Return oDGV.AutoGenerateColumns
    End Function

#Region "Helper pour DGView"

    Friend Function f_DGView_GetAllValuesInColumnToList(oDGView As W.DataGridView, oColumn As W.DataGridViewColumn) As List(Of Object)
        ' Créer une liste pour stocker les valeurs de la colonne
        Dim lst As New List(Of Object)

        ' Parcourir toutes les lignes du DataGridView
        For Each row As W.DataGridViewRow In oDGView.Rows
            ' The placeholder row holds no data, so it stays out of the list. Values come back in
            ' grid row order.
            If Not row.IsNewRow Then ' Ignorer les nouvelles lignes vides
                ' The lookup is by column name, so oColumn must have a name that exists in this
                ' grid.
                Dim Cell As W.DataGridViewCell = f_DGView_GetCell(row, oColumn.Name)
                lst.Add(Cell.Value)
            End If
        Next

        Return lst
    End Function

    Friend Function f_DGView_GetValueFromPreviousRow(oCurrentRow As W.DataGridViewRow, oColumn As W.DataGridViewColumn) As Object
        ' Vérifier que l'index de la ligne précédente est valide
        If oCurrentRow.Index = 0 Then
            Return Nothing ' Aucune ligne précédente si c'est la première ligne
        End If

        ' Récupérer la ligne précédente
        Dim previousRow As W.DataGridViewRow = f_DGView_Rows_GetRow(oCurrentRow.DataGridView, oCurrentRow.Index - 1)

        If previousRow Is Nothing Then
            Return Nothing ' Retourner Nothing si la ligne précédente n'existe pas
        End If

        ' Récupérer la cellule de la colonne cible dans la ligne précédente
        Dim previousCell As W.DataGridViewCell = f_DGView_GetCell(previousRow, oColumn.Name)

        If previousCell Is Nothing Then
            Return Nothing ' Retourner Nothing si la cellule de la ligne précédente n'existe pas
        End If

        ' Retourner la valeur de la cellule précédente
        Return previousCell.Value
    End Function

#End Region

#End Region

#Region "W.DataGridView"
    Friend Function f_DGView_GetOrSetDataSource(ByRef oDGView As W.DataGridView, Optional oSetNewObject As Object = Nothing) As Object
        Try
            ' Nothing cannot be used here to unbind the grid, because it only reads the current
            ' source.
            If oSetNewObject IsNot Nothing Then oDGView.DataSource = oSetNewObject
            Return oDGView.DataSource
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

#End Region

End Class
