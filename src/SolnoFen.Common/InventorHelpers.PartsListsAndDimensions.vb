Option Strict Off
Option Explicit On
Imports Inventor
Imports SolnoFen.Shield

Partial Friend Class InventorHelpers

#Region "PARTS LISTS"
    ''' <summary>
    ''' Returns True when no row has a non-empty value in the column. When oSkipHidden is set, only
    ''' visible rows are checked. A parts list with no rows counts as empty.
    ''' </summary>
    Private Function IsPartsListColumnEmpty(ByVal oPL As PartsList, ByVal oColumnIndex As Integer,
                                            ByVal oSkipHidden As Boolean) As Boolean

        '-------------------------------------------------------------------
        '<DOCU>
        '   'EN: Checks if a BOM column is empty.
        '</DOCU>
        '-------------------------------------------------------------------
        '   RETURN OBJECT      : True = column is empty
        '                        False = column has at least one value
        '<DOCU>
        '   'IT: Controlla se una colonna della BOM è vuota.
        '</DOCU>
        '-------------------------------------------------------------------

        '   DIMENSIONE VARIABILI
        '----------------------------
        Dim oPLRow As PartsListRow
        Dim oPLCell As PartsListCell

        For Each oPLRow In oPL.PartsListRows

            ' OrElse means the visibility check runs only when hidden rows are to be skipped.
            If ((oSkipHidden = False) OrElse (f_Sheet_PL_PartsListRow_Visible(oPLRow, Nothing))) Then

                oPLCell = f_PL_RowCell(oPLRow, oColumnIndex)

                ' Rows that have no cell at this index are ignored rather than treated as
                ' non-empty.
                If (Not oPLCell Is Nothing) Then
                    If (f_String_IsNotEmptyAndNotNothing(oPLCell.Value)) Then
                        ' The first non-empty value is enough, so the scan stops here.
                        Return False
                    End If
                End If

            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' The column is passed ByRef so that the caller's variable can be cleared once the column is
    ''' gone.
    ''' </summary>
    Friend Function f_sheet_Partslist_PartsListColumns_DeleteColumn(ByRef oColumn As PartsListColumn) As Boolean

        '-------------------------------------------------------------------
        '   <DOCU>
        '       'EN: removes a partslist column
        '   </DOCU>
        '   'it: rimuove una colonna
        '</DOCU>
        '-------------------------------------------------------------------
        '   INPUT: oColumn 	            : <PartsListColumn>
        '
        '   CAN RAISE ERROR MESSAGE?    : No
        '
        '   CREATION DATE               : 01/05/2023
        '-------------------------------------------------------------------
        '   RETURN OBJECT               :	<True/False>
        '-------------------------------------------------------------------
        '<DOCU>
        '   <version Num="27.0.0.0" Date="01/05/2023">
        ' 27.0  : First release
        '</version>
        '</DOCU>
        '-------------------------------------------------------------------

        '   TRY
        Try

            'REMOVE COLUMN
            oColumn.Remove()

            ' This line is reached only after Remove succeeded. If Remove fails, the caller's
            ' reference is left untouched and the function returns False.
            oColumn = Nothing

            Return True

            '   SE ERRORE...
        Catch
            Err.Clear()
        End Try

        'RETURN ERROR ON REMOVING COLUMN
        Return False

    End Function

    Friend Function f_sheet_Partslist_PartsListColumns_ColumnHeader(ByRef oColumn As PartsListColumn) As String

        '-------------------------------------------------------------------
        '   <DOCU>
        '       'EN: Gets the column HeaderText
        '   </DOCU>
        '   <DOCU>
        '       'IT: Dato una colonna, ne restituisce l'intestazione
        '   </DOCU>
        '-------------------------------------------------------------------
        '   CREATION DATE              : 20/08/19
        '   LAST REVISION              : 06/05/2023
        '-------------------------------------------------------------------
        '   RETURN OBJECT      : column title
        '   ERROR              : empty string
        '<DOCU>
        '   <version Num="22.1.1.1" Date="20/08/19">
        ' 22.1 : First release
        '</version>
        '</DOCU>
        '-------------------------------------------------------------------

        '   TRY
        Try

            'RETURN COLUMN HEADERTEXT
            Return oColumn.Title

            '   SE ERRORE...
        Catch
            Err.Clear()
        End Try

        ' On failure this returns an empty string, which cannot be told apart from a column whose
        ' title is empty.
        Return String.Empty

    End Function

    ''' <summary>
    ''' When oPL is Nothing, every parts list on the sheet is fitted. Otherwise only the given one
    ''' is fitted.
    ''' </summary>
    Friend Function f_sheet_Partslist_AutoFit_AllOrSpecific(ByRef oTSheet As Sheet, Optional oSKipHidden As Boolean = False, Optional ByRef oPL As PartsList = Nothing) As Boolean

        '-------------------------------------------------------------------
        '<DOCU>
        '	<en>fits the columns of all part lists of the sheet, or of the given one</en>
        '	<it>adatta le colonne di tutti i PL del foglio, oppure di quello dato</it>
        '</DOCU>
        '-------------------------------------------------------------------
        '   CREATION DATE               : 05/05/2023
        '-------------------------------------------------------------------
        '   RETURN OBJECT               : True
        '-------------------------------------------------------------------
        '<DOCU>
        '   <version Num="27.0.0.0" Date="06/01/2023">
        ' 27.0  : First Release
        '</version>
        '</DOCU>
        '-------------------------------------------------------------------

        '   DEFINE VARIABLES
        '-----------------------
        Dim oPL_ As PartsList

        If oPL Is Nothing Then

            '   SET TO FIT EVERYTHING
            For Each oPL_ In oTSheet.PartsLists
                f_Sheet_Partslist_AutoFit(oTSheet, oPL_, oSKipHidden)
            Next

        Else

            f_Sheet_Partslist_AutoFit(oTSheet, oPL, oSKipHidden)

        End If

        ' True is returned whatever each fit returned, because those results are not checked.
        Return True

    End Function


    '-------------------------------------------------------------------
    '<DOCU>
    '   <en>returns the text style used for Data cells</en>
    '</DOCU>
    '-------------------------------------------------------------------
    '   INPUT: 		oPartsList      	        as PartsList
    '
    '   CREATION DATE              : 18/11/2021
    '-------------------------------------------------------------------
    '   RETURN OBJECT      : [TextStyle or Nothing]
    '<DOCU>
    '   <version Num="24.3.1.0" Date="<18/11/2021>">
    '       24.3: First Release
    '   </version>
    '</DOCU>
    '-------------------------------------------------------------------
    Friend Function f_sheet_PartsList_DataTextStyle(ByVal oPL As PartsList) As TextStyle

        '   TRY
        Try

            ' On failure this returns Nothing, so callers must check the result before using it.
            Return oPL.DataTextStyle

            '   SE ERRORE...
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_sheet_PartsList_Style(ByVal oTPL As PartsList) As PartsListStyle

        '-------------------------------------------------------------------
        '<DOCU>
        '	<en>returns the  part list style or nothing</en>
        '	<it>ritorna lo stile del PL oppure nothing</it>
        '</DOCU>
        '-------------------------------------------------------------------
        '   CREATION DATE               : 05/05/2023
        '-------------------------------------------------------------------
        '   RETURN OBJECT               : PartsListStyle or Nothing
        '-------------------------------------------------------------------
        '<DOCU>
        '   <version Num="27.0.0.0" Date="06/01/2023">
        ' 27.0  : First Release
        '</version>
        '</DOCU>
        '-------------------------------------------------------------------

        '   TRY
        Try

            Return oTPL.Style

            '   SE ERRORE...
        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

    '-------------------------------------------------------------------
    '<DOCU>
    '   <en>returns the text style used for Column Header</en>
    '</DOCU>
    '-------------------------------------------------------------------
    '   INPUT: 		oPLStyle                	as PartsListStyle
    '
    '   CREATION DATE              : 18/11/2021
    '-------------------------------------------------------------------
    '   RETURN OBJECT      : [TextStyle or Nothing]
    '<DOCU>
    '   <version Num="24.3.1.0" Date="<18/11/2021>">
    '       24.3: First Release
    '   </version>
    '</DOCU>
    '-------------------------------------------------------------------
    Friend Function f_sheet_PartsList_ColumnHeaderTextStyle(ByVal oPLStyle As PartsListStyle) As TextStyle

        '   TRY
        Try

            Return oPLStyle.ColumnHeaderTextStyle

            '   SE ERRORE...
        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    Friend Function f_sheet_PartsList_HeadingGap(ByVal oPLStyle As PartsListStyle, Optional oVal_Double As Object = Nothing) As Double

        '-------------------------------------------------------------------
        '   <DOCU>
        '       'EN: Gets the gap between the header row and the First Row of Data
        '   </DOCU>
        '   <DOCU>
        '       'IT: Dato uno stile di Partslist, ne recupera lo spazio vuoto
        '   </DOCU>
        '-------------------------------------------------------------------
        '   CREATION DATE              : 20/08/19
        '-------------------------------------------------------------------
        '   RETURN OBJECT      : gap
        '   ERROR              : 0
        '<DOCU>
        '   <version Num="22.1.1.1" Date="20/08/19">
        ' 22.1 : First release
        '</version>
        '</DOCU>
        '-------------------------------------------------------------------

        '   TRY
        Try

            Return oPLStyle.HeadingGap

            '   SE ERRORE...
        Catch
            Err.Clear()
        End Try

        ' On failure this returns 0, which cannot be told apart from a real zero gap.
        Return 0

    End Function

    ''' <summary>
    ''' The Object parameter lets Item take either a column title or a 1-based index.
    ''' </summary>
    Friend Function f_sheet_PartsList_PartsListColumn(ByVal oTPL As PartsList, ByVal oNameOrIndex As Object) As PartsListColumn

        '-------------------------------------------------------------------
        '   <DOCU>
        '       'EN: retrieve a partslist column
        '   </DOCU>
        '   'it: recupera un colonna
        '</DOCU>
        '-------------------------------------------------------------------
        '   INPUT: otPL 	            : <Inventor.PartsList>
        '
        '   CAN RAISE ERROR MESSAGE?    : No
        '
        '   CREATION DATE               : 01/05/2023
        '-------------------------------------------------------------------
        '   RETURN OBJECT               :	<PartsListColumn/nothing>
        '-------------------------------------------------------------------
        '<DOCU>
        '   <version Num="27.0.0.0" Date="01/05/2023">
        ' 27.0  : First release
        '</version>
        '</DOCU>
        '-------------------------------------------------------------------

        '   TRY
        Try

            'GET COLUMN
            Return oTPL.PartsListColumns.Item(oNameOrIndex)

            '   SE ERRORE...
        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' When oDoubleWidth is Nothing, this only reads the width. Otherwise it sets the width first
    ''' and then returns the value the column reports.
    ''' </summary>
    Friend Function f_sheet_PartsList_PartsListColumn_Width(ByRef oPLColumn As PartsListColumn, Optional ByVal oDoubleWidth As Object = Nothing) As Double

        '-------------------------------------------------------------------
        '   <DOCU>
        '       'EN: gets or sets column width
        '   </DOCU>
        '   'it: recupera o setta il valore della larghezza
        '</DOCU>
        '-------------------------------------------------------------------
        '   INPUT: oColumn 	            : <PartsListColumn>
        '
        '   CAN RAISE ERROR MESSAGE?    : no
        '
        '   CREATION DATE               : 02/05/2023
        '-------------------------------------------------------------------
        '   RETURN OBJECT               :	<Double/0>
        '-------------------------------------------------------------------
        '<DOCU>
        '   <version Num="27.0.0.0" Date="01/05/2023">
        ' 27.0  : First release
        '</version>
        '</DOCU>
        '-------------------------------------------------------------------

        '   TRY
        Try

            '   IF WIDTH IS GIVEN. ASSIGN VALUE
            If Not oDoubleWidth Is Nothing Then

                ' The Object value is converted to Double at run time under Option Strict Off. A
                ' value that cannot be converted throws, and the Catch turns that into 0.
                oPLColumn.Width = oDoubleWidth

            End If

            Return oPLColumn.Width

            '   SE ERRORE...
        Catch
            Err.Clear()
        End Try

        ' Nothing returned from a Double function becomes 0, so a failure reads as zero width.
        Return Nothing

    End Function

    ''' <summary>
    ''' Each column width is found by writing the header and every cell text into temporary general
    ''' notes and reading back their widths.
    ''' </summary>
    Friend Function f_Sheet_Partslist_AutoFit(ByRef oTSheet As Sheet, ByRef oTPL As PartsList, Optional oSkipHidden As Boolean = False) As Boolean

        '-------------------------------------------------------------------
        '   <DOCU>
        '       'EN: Adjust PartsList column width so that the text fits
        '   </DOCU>
        '   <DOCU>
        '       'IT: Dato un PartsList ne centra le colonne in modo che il contenuto delle celle sia visibile per intero
        '   </DOCU>
        '-------------------------------------------------------------------
        '   CREATION DATE              : 20/08/19
        '   LAST REVISION              : 06/05/2023
        '-------------------------------------------------------------------
        '   RETURN OBJECT      : True =  OK
        '   ERROR              : False
        '<DOCU>
        '   <version Num="22.1.1.1" Date="20/08/19">
        ' 22.1 : First release
        '</version>
        '</DOCU>
        '-------------------------------------------------------------------

        '   DIMENSIONS
        '----------------------------
        Dim oColumnNView As PartsListColumn
        Dim oGN_Header As GeneralNote
        Dim oGN_Data As GeneralNote
        Dim w As Double
        Dim wTemp As Object
        Dim i As Integer
        Dim oPosX As Double
        Dim oPosY As Double
        Dim oPoint As Point2d
        Dim sHeader As String
        Dim sData As String
        Dim oTextStyleHeader As TextStyle
        Dim oTextStyleData As TextStyle
        Dim oStyle As PartsListStyle
        Dim oPLRow As PartsListRow

        '   DEFINE VALUES
        '-------------------------------
        If (oTPL Is Nothing) Then Return False

        'DEFINE TEXT STYLES
        oTextStyleData = f_sheet_PartsList_DataTextStyle(oTPL)
        ' Both styles are needed below: the data style for the cell notes, and the parts list
        ' style for the header text style.
        oStyle = f_sheet_PartsList_Style(oTPL)
        ' This return happens before any temporary note exists, so there is nothing to clean up.
        If (oStyle Is Nothing) OrElse (oTextStyleData Is Nothing) Then
            Return False
        End If

        oTextStyleHeader = f_sheet_PartsList_ColumnHeaderTextStyle(oStyle)

        'SET DUMMY GN
        oGN_Header = Nothing
        oGN_Data = Nothing

        'DEFINE DUMMY POINT HERE
        oPosX = 0
        oPosY = 0
        ' The measuring notes sit at the sheet origin. They are only used to read a width and are
        ' deleted at the end, so their position does not affect the result.
        oPoint = f_Points_CreatePoint2D(oPosX, oPosY)

        '   FOR ALL COLUMNS...
        '-----------------------------------
        For i = 1 To oTPL.PartsListColumns.Count()

            '   ALLOW SAFE EXIT
            '-----------------------
            S_App_UserInterfaceManager_DoEvents()

            oColumnNView = f_sheet_PartsList_PartsListColumn(oTPL, i)

            ' A column that cannot be fetched is skipped and keeps its current width.
            If Not oColumnNView Is Nothing Then

                ' The width is reset for each column so that one column's result does not carry
                ' into the next.
                w = 0
                sHeader = oColumnNView.Title
                f_StatusBar(StringLookup.GetString(-703955972) + sHeader)

                '   ON FIRST COLUMN: CREATE ONE GN
                '------------------------------------
                If oGN_Header Is Nothing Then

                    oGN_Header = f_Sheet_DrawingNotes_GeneralNotes_AddFitted(oTSheet, oPoint, sHeader, oTextStyleHeader)

                    ApplyScreenColorToNote(oGN_Header)

                Else

                    f_Sheet_DrawingNotes_GeneralNotes_FormattedText(oGN_Header, sHeader)

                End If

                'GET WIDTH
                wTemp = f_Sheet_DrawingNotes_GeneralNote_Width(oGN_Header)

                ' If the header width cannot be read, the rows are not scanned and the column
                ' width is left unchanged.
                If Not wTemp Is Nothing Then

                    ' The header note width plus half the header font size is the starting width.
                    ' The rows can only widen the column from here, so a column is never narrower
                    ' than its padded header.
                    w = wTemp + (oTextStyleHeader.FontSize / 2)

                    '   FOR ALL ROWS...
                    '---------------------
                    For Each oPLRow In oTPL.PartsListRows

                        '   ALLOW SAFE EXIT
                        '-----------------------
                        S_App_UserInterfaceManager_DoEvents()

                        ' Hidden rows are skipped only when oSkipHidden is True. With the default
                        ' False, hidden rows can still widen the column.
                        If oSkipHidden = False OrElse (f_Sheet_PL_PartsListRow_Visible(oPLRow, Nothing)) Then
                            '   IF ROW CELL IS VISIBLE
                            '---------------------------------
                            sData = f_PL_RowCell_Value(f_PL_RowCell(oPLRow, i), Nothing)

                            'verbose
                            f_StatusBar(StringLookup.GetString(-703955972) + sData)

                            ' The data note is created for the first visible cell of the first
                            ' scanned column. Every later cell in every column only rewrites its
                            ' text.
                            If oGN_Data Is Nothing Then

                                'CREATE FIRST GN AS FIT
                                oGN_Data = f_Sheet_DrawingNotes_GeneralNotes_AddFitted(oTSheet, oPoint, sData, oTextStyleData)

                                ApplyScreenColorToNote(oGN_Data)

                            Else

                                f_Sheet_DrawingNotes_GeneralNotes_FormattedText(oGN_Data, sData)

                            End If

                            'GET WIDTH
                            wTemp = f_Sheet_DrawingNotes_GeneralNote_Width(oGN_Data)

                            ' A cell whose note width cannot be read does not affect the column
                            ' width.
                            If Not wTemp Is Nothing Then
                                wTemp = wTemp + (oTextStyleData.FontSize / 2)

                                'IF WIDER THAN ORIGINAL, SET NEW WIDTH AS (EXTENDED) DATA
                                If (wTemp > w) Then
                                    w = wTemp
                                End If
                            End If
                        End If

                    Next

                    'RESET WIDTH
                    Dim oWidth As Double = w + (oTextStyleHeader.FontSize / 2)
                    ' The final width is the widest measured text, which already includes half of
                    ' its own font size, plus half the header font size. For example, a header 2.0
                    ' wide at font size 0.35 gives 2.175. A widest cell of 3.0 at data font size
                    ' 0.25 gives 3.125. The column is then set to 3.125 + 0.175 = 3.3.
                    f_sheet_PartsList_PartsListColumn_Width(oColumnNView, oWidth)

                End If

            End If

        Next

        'DELETE GN
        f_Sheet_DrawingNotes_GeneralNote_Delete(oGN_Header)
        ' The temporary notes are deleted only here, after every column has been processed.
        f_Sheet_DrawingNotes_GeneralNote_Delete(oGN_Data)

        ' True is returned even if some columns were skipped above.
        Return True

    End Function

    Private Function ApplyScreenColorToNote(ByRef oGN As GeneralNote) As Boolean

        '-------------------------------------------------------------------
        '<DOCU>
        '   <en>Sets general note text to screen color</en>
        '   <it>Imposta il testo della nota al colore di schermo</it>
        '</DOCU>
        '-------------------------------------------------------------------
        '   INPUT: 		oGN                    as GeneralNote
        '
        '   CREATION DATE              : 19/06/2023
        '-------------------------------------------------------------------
        '   RETURN OBJECT      : [Boolean]
        '<DOCU>
        '   <version Num="27.0.0.0" Date="<19/06/2023>">
        '   27.0: First release
        '   </version>
        '</DOCU>
        '-------------------------------------------------------------------

        '   DEFINE VARIABLES
        '------------------------
        Dim cr As Inventor.Color
        Dim nCol As Inventor.Color

        '   TRY
        Try

            'get default color
            cr = f_Application_ActiveColorScheme().ScreenColor2D
            ' The red, green and blue values of the scheme's 2D screen colour are copied into a
            ' new colour with an opacity of 1.
            nCol = f_Application_TransientObjects_CreateColor(cr.Red, cr.Green, cr.Blue, 1)

            'set color source type
            f_Application_TransientObjects_ColorSourceTypeEnum(nCol, ColorSourceTypeEnum.kOverrideColor)

            f_Sheet_DrawingNotes_GeneralNote_Color(oGN, nCol)

            Return True

            '   SE ERRORE...
        Catch
            Err.Clear()
        End Try

        ' On failure the note keeps whatever colour it already had.
        Return False

    End Function

    ''' <summary>
    ''' Empty or Nothing text returns 0.0 without creating a note. Nothing is returned only when the
    ''' note cannot be created. The Object return type lets callers tell a failure apart from a zero
    ''' width.
    ''' </summary>
    Friend Function f_Sheet_MeasureTextWidth_UsingGeneralNote(ByRef oTSheet As Sheet, ByVal textToMeasure As String, ByVal textStyle As TextStyle) As Object

        '-------------------------------------------------------------------
        '   <DOCU>
        '       'EN: measure length of a text string using a general note
        '   </DOCU>
        '   'it: misura la larghezza di una stringa usando una nota generica
        '</DOCU>
        '-------------------------------------------------------------------
        '   INPUT: oTSheet				as Sheet
        '			textToMeasure		as string
        '           textStyle           as TextStyle
        '
        '   CAN RAISE ERROR MESSAGE?    : No
        '
        '   CREATION DATE               : 18/11/2021
        '   LAST REVISION               : 27.0.0.0
        '-------------------------------------------------------------------
        '   RETURN OBJECT               :	<Double> or Nothing, in case of Error
        '-------------------------------------------------------------------
        '<DOCU>
        '   <version Num="24.4.0.0" Date="<18/11/2021>">
        ' 24.4  : First Release
        '   </version>
        '   <version Num="27.0.0.0" Date="<02/05/2023>">
        ' 27.0  : REPLACE MEASURE AND GENERAL NOTE WITH GET RETRIEVED WIDTH
        '   </version>
        '</DOCU>
        '-------------------------------------------------------------------
        Dim oGN As GeneralNote = Nothing

        'CHECK INPUT
        If Not f_String_IsNotEmptyAndNotNothing(textToMeasure) Then

            'RETURN ZERO
            Return 0.0

        End If

        'VARIABLES
        Dim oPoint2d As Point2d = f_Points_CreatePoint2D(0, 0)

        'CREATE TEXT
        oGN = f_Sheet_DrawingNotes_GeneralNotes_AddFitted(oTSheet, oPoint2d, textToMeasure, textStyle)

        ' No note exists at this point, so there is nothing to delete.
        If oGN Is Nothing Then

            '   RETURN ERROR
            '------------------
            Return Nothing

        End If

        ' The width must be read before the note is deleted below.
        Dim oWidth As Double
        oWidth = f_Sheet_DrawingNotes_GeneralNote_Width(oGN)

        'DELETE TEXT
        f_Sheet_DrawingNotes_GeneralNote_Delete(oGN)

        Return oWidth

    End Function

    Friend Function f_sheet_PartsList_RangeBox(ByVal oPL As PartsList) As Box2d

        '   TRY
        Try

            Return oPL.RangeBox

            '   SE ERRORE...
        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

    Friend Function f_sheet_PartsList_WidthAndHeight(ByVal oPL As PartsList) As SizeD

        '-------------------------------------------------------------------
        '   <DOCU>
        '       'EN: GETS PARTSLIST OVERALL WIDTH AND HEIGHT
        '		returns a structure with width and height
        '   </DOCU>
        '</DOCU>
        '-------------------------------------------------------------------
        '   INPUT: oPL 	                : <Inventor.PartsList>
        '
        '   CAN RAISE ERROR MESSAGE?    : No
        '
        '   CREATION DATE               : 19/08/2025
        '-------------------------------------------------------------------
        '   RETURN OBJECT               :	<SizeD>
        '-------------------------------------------------------------------
        '<DOCU>
        '   <version Num="27.4.2.0" Date="<19/08/2025>">
        '   27.4: First release
        '   </version>
        '</DOCU>
        '-------------------------------------------------------------------

        '   DEFINE VARIABLES
        '------------------------
        Dim oBox As Box2d
        Dim dX As Double
        Dim dY As Double

        'TRY
        Try

            ' If the range box is Nothing, reading MaxPoint throws and the Catch returns Nothing.
            oBox = f_sheet_PartsList_RangeBox(oPL)

            ' The absolute difference makes the size positive whichever corner is larger. For
            ' example, min (10, 5) and max (25, 12) give a width of 15 and a height of 7.
            dX = f_Math_ABSValue(oBox.MaxPoint.X - oBox.MinPoint.X)
            dY = f_Math_ABSValue(oBox.MaxPoint.Y - oBox.MinPoint.Y)

            ' The size is built from width and height only, with zero as the third value.
            Return New SizeD(dX, dY, 0)

            'SE ERRORE...
        Catch
            'RETURN ERROR
            Err.Clear()
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' The secondary and tertiary titles are passed to Sort exactly as given, including when they
    ''' are empty. Any error from Sort makes this return False.
    ''' </summary>
    Friend Function f_Sheet_PartsList_Sort(ByRef oPL As PartsList,
                                           ByVal oPrimaryColumnTitle As String,
                                           Optional oPrimaryColumnAscending As Boolean = True,
                                           Optional oSecondaryColumnTitle As String = "",
                                           Optional oSecondaryColumnAscending As Boolean = True,
                                           Optional oTertiaryColumnTitle As String = "",
                                           Optional oTertiaryColumnAscending As Boolean = True
                                           ) As Boolean

        '-------------------------------------------------------------------
        '<DOCU>
        '	<en>sorts a partslist by up to 3 columns
        '	using the data in the specified columns.
        '</en>
        '</DOCU>
        '-------------------------------------------------------------------
        '   INPUT:	ByRef oPL 			                As Inventor.PartsList,
        '           ByVal oPrimaryColumnTitle           As String,
        '           Optional oPrimaryColumnAscending    As Boolean = True,
        '           Optional oSecondaryColumnTitle      As String = "",
        '           Optional oSecondaryColumnAscending  As Boolean = True,
        '           Optional oTertiaryColumnTitle       As String = "",
        '           Optional oTertiaryColumnAscending   As Boolean = True
        '           )
        '
        '   CREATION DATE              : 28/02/2025
        '-------------------------------------------------------------------
        '   RETURN OBJECT      : Boolean
        '<DOCU>
        '   <version Num="26.1.0.0" Date="<28/02/2025>">
        '       26.1: First Release
        '   </version>
        '</DOCU>
        '-------------------------------------------------------------------
        'TRY
        Try

            'NOTE: THE COLUMNS MUST BE PLACED IN THE ORDER OF SORTING. THIS MEANS THAT ON THE MAIN COLUMN, YOU LOOK FOR SECONDARY COLUMN VALUE AND THEN YOU
            'LOOK FOR THE TERTIATY COLUMN VALUE OF THE SAME OBJECTS. PRIMARY COLUMN VALUE MUST BE SIMILAR TO PROCEED.

            '   SORT PARTS->LIST
            oPL.Sort(oPrimaryColumnTitle,
                     oPrimaryColumnAscending,
                     oSecondaryColumnTitle,
                     oSecondaryColumnAscending,
                     oTertiaryColumnTitle,
                     oTertiaryColumnAscending
                     )

            Return True

            '   SE ERRORE...
        Catch
            Err.Clear()
        End Try

        Return False

    End Function

    ''' <summary>
    ''' This is the same as the function above, but also passes oSortByString and oAutoSortOnUpdate
    ''' on to Sort2.
    ''' </summary>
    Friend Function f_Sheet_PartsList_Sort2(ByRef oPL As PartsList,
                                           ByVal oPrimaryColumnTitle As String,
                                           Optional oPrimaryColumnAscending As Boolean = True,
                                           Optional oSecondaryColumnTitle As String = "",
                                           Optional oSecondaryColumnAscending As Boolean = True,
                                           Optional oTertiaryColumnTitle As String = "",
                                           Optional oTertiaryColumnAscending As Boolean = True,
                                           Optional oSortByString As Boolean = True,
                                           Optional oAutoSortOnUpdate As Boolean = False) As Boolean

        '-------------------------------------------------------------------
        '<DOCU>
        '	<en>sorts a partslist by up to 3 columns
        '	using the data in the specified columns.
        '   Note: the columns in the partslist must be arranged in the same
        '   order as the sort criteria
        '</en>
        '</DOCU>
        '-------------------------------------------------------------------
        '   INPUT:	ByRef oPL 			                As Inventor.PartsList,
        '           ByVal oPrimaryColumnTitle           As String,
        '           Optional oPrimaryColumnAscending    As Boolean = True,
        '           Optional oSecondaryColumnTitle      As String = "",
        '           Optional oSecondaryColumnAscending  As Boolean = True,
        '           Optional oTertiaryColumnTitle       As String = "",
        '           Optional oTertiaryColumnAscending   As Boolean = True,
        '           Optional oSortByString              As Boolean = True, 
        '           Optional oAutoSortOnUpdate          As Boolean = False,
        '
        '   CREATION DATE              : 07/01/2026
        '-------------------------------------------------------------------
        '   RETURN OBJECT      : Boolean
        '<DOCU>
        '   <version Num="27.4.3.0" Date="<07/01/2026>">
        '       27.4: First Release
        '   </version>
        '</DOCU>
        '-------------------------------------------------------------------
        'TRY
        Try

            'NOTE: THE COLUMNS MUST BE PLACED IN THE ORDER OF SORTING. THIS MEANS THAT ON THE MAIN COLUMN, YOU LOOK FOR SECONDARY COLUMN VALUE AND THEN YOU
            'LOOK FOR THE TERTIATY COLUMN VALUE OF THE SAME OBJECTS. PRIMARY COLUMN VALUE MUST BE SIMILAR TO PROCEED.

            '   SORT PARTS->LIST
            oPL.Sort2(oPrimaryColumnTitle,
                     oPrimaryColumnAscending,
                     oSecondaryColumnTitle,
                     oSecondaryColumnAscending,
                     oTertiaryColumnTitle,
                     oTertiaryColumnAscending,
                     oSortByString,
                     oAutoSortOnUpdate
                     )

            Return True

            '   SE ERRORE...
        Catch
            Err.Clear()
        End Try

        Return False

    End Function

    Friend Function f_Sheet_PartsList_Renumber(ByRef oPL As PartsList) As Boolean

        '-------------------------------------------------------------------
        '<DOCU>
        '	<en>renumbers the Item column 
        '	in the Parts List.
        '</en>
        '</DOCU>
        '-------------------------------------------------------------------
        '   INPUT:	ByRef oPL 			                As Inventor.PartsList,
        '
        '   CREATION DATE              : 15/04/2024
        '-------------------------------------------------------------------
        '   RETURN OBJECT      : Boolean
        '<DOCU>
        '   <version Num="26.1.0.0" Date="<28/02/2025>">
        '       26.1: First Release
        '   </version>
        '</DOCU>
        '-------------------------------------------------------------------
        'TRY
        Try

            'RENUMBER
            oPL.Renumber()

            Return True

            '   SE ERRORE...
        Catch
            Err.Clear()
        End Try

        Return False

    End Function

    Friend Function f_Sheet_PartsList_SaveItemOverridesToBOM(ByRef oPL As PartsList) As Boolean

        '-------------------------------------------------------------------
        '<DOCU>
        '	<en>Save Item Overrides in the Bill of Materials, 
        '   note: will be disabled when working in editsheet (i.e.: create bom to proceed)
        '</en>
        '</DOCU>
        '-------------------------------------------------------------------
        '   INPUT:	ByRef oPL 			                As Inventor.PartsList,
        '
        '   CREATION DATE              : 22/08/2025
        '-------------------------------------------------------------------
        '   RETURN OBJECT      : Boolean
        '<DOCU>
        '   <version Num="27.4.2.0" Date="<22/08/2025>">
        '       27.4: First Release
        '   </version>
        '</DOCU>
        '-------------------------------------------------------------------
        'TRY
        Try

            'SAVE ITEM OVERRIDES
            oPL.SaveItemOverridesToBOM()

            Return True

            '   SE ERRORE...
        Catch
            Err.Clear()
        End Try

        Return False

    End Function


#End Region



#Region "DIMS"

    ''' <summary>
    ''' Centring is done first, on every dimension of the sheet, because Nothing is passed in place
    ''' of a collection. Arranging follows as a separate call.
    ''' </summary>
    Friend Sub Draw_Center_ArrangeAllDims(ByRef oTSheet As Sheet)

        '-------------------------------------------------------------------------------------------------
        '<DOCU>
        '   <en>   Centers and Arranges Dims/>
        '</DOCU>
        '-------------------------------------------------------------------------------------------------
        '   INPUT: 	    oTSheet             as sheet
        '   CREATION DATE                   : 17/08/18        
        '-------------------------------------------------------------------------------------------------
        '   RETURN VALUE      	:     Nothing
        '<DOCU>
        '   <version Num="00.02" Date="23/10/2017">
        ' 0.1: First Release
        '</version>
        '</DOCU>
        '-------------------------------------------------------------------------------------------------

        'NOTA: DA TENERE SEPARATE PER BUGS ABBASTANZA APPURATI DI IV STESSO NEI LOOP. DO NOT MERGE

        '   CENTER DIMS
        S_Draw_CenterDims(oTSheet, Nothing)

        '   ARR DIM
        S_Draw_Dims_ArrangeAllDims(oTSheet)

    End Sub

    ''' <summary>
    ''' The refresh is applied to the same dimensions in two full passes.
    ''' </summary>
    Friend Sub S_Draw_CenterDims(Optional ByRef oTSheet As Sheet = Nothing,
                                 Optional oDims As ObjectCollection = Nothing)

        '-------------------------------------------------------------------------------------------------
        '<DOCU>
        '   <en>   Centers Dims/>
        '</DOCU>
        '-------------------------------------------------------------------------------------------------
        '   INPUT: 	    oTSheet             as sheet
        '               oDims               as ObjectCollection
        '   CREATION DATE                   : 17/08/18        
        '-------------------------------------------------------------------------------------------------
        '   RETURN VALUE      	:     Nothing
        '<DOCU>
        '   <version Num="00.02" Date="23/10/2017">
        ' 0.1: First Release
        '</version>
        '</DOCU>
        '-------------------------------------------------------------------------------------------------

        '   DEFINE VARIABLES
        '------------------------
        Dim i As Integer
        Dim oDim As DrawingDimension
        Dim oDim_OBJ As Object

        'TWICE
        For i = 0 To 1

            ' When no collection is given, or it is empty, every dimension on the sheet is
            ' refreshed instead.
            If f_OBJColl_IsNothingOrEmpty(oDims) Then
                ' Without a sheet and without dimensions there is nothing to process, so neither
                ' pass runs.
                If oTSheet Is Nothing Then Exit Sub

                For Each oDim In oTSheet.DrawingDimensions

                    RefreshLinearDimension(oDim)

                Next

            Else

                For Each oDim_OBJ In oDims

                    ' This is a late-bound conversion from Object. A non-dimension item throws,
                    ' and there is no Try here, so the exception reaches the caller.
                    oDim = oDim_OBJ
                    RefreshLinearDimension(oDim)

                Next

            End If

        Next

    End Sub

    ''' <summary>
    ''' Returns Nothing when the sheet has no dimensions or when an error occurs.
    ''' </summary>
    Friend Function f_Draw_Dims_ViewDimensions(ByVal oRefView As DrawingView) As ObjectCollection

        '-------------------------------------------------------------------------------------------------
        '<DOCU>
        '   <en>Function dedicated to: Gets all dims linked to a view or nothing/>
        '</DOCU>
        '-------------------------------------------------------------------------------------------------
        '   INPUT: 	    oRefView                        as drawingview
        '   OUTPUT: 	oViewDimensions_OrdinateObjects as ObjectCollection
        '
        '   CREATION DATE                   : 17/08/18        
        '-------------------------------------------------------------------------------------------------
        '<DOCU>
        '   <version Num="00.02" Date="23/10/2017">
        ' 0.1: First Release
        '</version>
        '</DOCU>
        '-------------------------------------------------------------------------------------------------
        Dim oSheet As Sheet
        Dim oViewDimensions_OrdinateObjects As ObjectCollection
        Dim oDim As DrawingDimension

        '   TRY
        Try

            'CHECK INPUT
            oSheet = f_Sheet_View_Parent(oRefView)

            'CHECK IF ANY DIMS
            If (oSheet.DrawingDimensions.Count < 1) Then Return Nothing

            oViewDimensions_OrdinateObjects = f_OBJColl_Create_New_OBJColl()

            'ELENCO DIMENSIONI IN VISTA
            '--------------------------------
            For Each oDim In oSheet.DrawingDimensions

                ' This uses a reference comparison with Is, so only dimensions whose parent is
                ' this very view object are collected.
                If f_Draw_Dims_Check_Entity_Parent(oDim) Is oRefView Then

                    S_OBJColl_add_OBJ(oViewDimensions_OrdinateObjects, oDim)

                End If

            Next

            S_OBJColl_UpdateIfEmpty(oViewDimensions_OrdinateObjects)

            Return oViewDimensions_OrdinateObjects

            '   SE ERRORE...
        Catch
            Err.Clear()
        End Try

        'INNER ERROR
        Return Nothing

    End Function

    Friend Function f_Sheet_Dims_ViewsDimensionsToDrawViews(ByVal oTSheet As Sheet) As Dictionary(Of DrawingView, ObjectCollection)

        '-------------------------------------------------------------------------------------------------
        '<DOCU>
        '   <en>Function dedicated to: Gets all dims of the sheet grouped by the view they are linked to, or nothing/>
        '
        '   REMARKS: Dims that are not linked to any view are dropped.
        '</DOCU>
        '-------------------------------------------------------------------------------------------------
        '   INPUT: 	    oTSheet         as sheet
        '               
        '   CREATION DATE               : 17/08/18        
        '   LAST REVISION               : 27/08/2023
        '-------------------------------------------------------------------------------------------------
        '   RETURN OBJECT      : Nothing or <Dictionary(Of DrawingView, ObjectCollection)>
        '<DOCU>
        '   <version Num="00.02" Date="23/10/2017">
        '       00.02
        '   </version>
        '   <version Num="01.00" Date="17/08/2018">
        '		01.0: First Release  
        '   </version>
        '   <Version Num="22.0.0.0" Date="11/05/2019">
        '       22.0: checks is a <DrawingView> has any associated dims
        '   </Version>
        '</DOCU>
        '-------------------------------------------------------------------------------------------------

        'IMPORTANT, IN THE DRAWING VIEW WE SEE THE LINEAR DIMENSIONS BUT NEVER THE DIAMETER DIMENSIONS
        'THEY MUST BE RETRIEVED WITH AN ENUMERATOR LIKE THAT: ---> sketchEnum = Document.DrawingDimensions.GeneralDimensions.Retrieve(oDWView, oDiamDim.Dimension)
        'AND NEED TO BE IN THE VIEW AS WELL
        ' THE INTENTS DO NOT FUCNTION HERE.


        Dim oDDim As DrawingDimension
        Dim oOBJ As Object
        Dim objCollection As ObjectCollection
        Dim dictReturn As Dictionary(Of DrawingView, ObjectCollection)

        'TRY
        Try

            'CHECK INPUT
            '--------------
            If oTSheet.DrawingDimensions.Count < 1 Then Return Nothing

            'VARIABLES
            '------------------------
            dictReturn = New Dictionary(Of DrawingView, ObjectCollection)

            'CHECK ALL DIMS
            '----------------------
            For Each oDDim In oTSheet.DrawingDimensions

                ' Dimensions whose parent comes back Nothing are dropped and do not appear under
                ' any view.
                oOBJ = f_Draw_Dims_Check_Entity_Parent(oDDim)

                If Not oOBJ Is Nothing Then

                    ' oOBJ is passed as Object where a DrawingView is expected, so it is converted
                    ' at run time. A parent that is not a DrawingView throws, and the Catch makes
                    ' the whole function return Nothing.
                    objCollection = Me.f_List_Dictionary_TryGetValue(Of DrawingView, ObjectCollection)(dictReturn, oOBJ)

                    If Not objCollection Is Nothing Then

                        S_OBJColl_add_OBJ(objCollection, oDDim)

                    Else

                        'CREATE IT
                        objCollection = f_OBJColl_Create_New_OBJColl_AndAddItem(oDDim)

                        'ADD
                        f_List_Dictionary_Add(Of DrawingView, ObjectCollection)(dictReturn, oOBJ, objCollection)

                    End If

                End If

            Next

            ' The dictionary can be empty when no dimension has a parent. That is different from
            ' Nothing, which means the sheet has no dimensions or an error occurred.
            Return dictReturn

            '   SE ERRORE...
        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

    Friend Function f_Sheet_Dims_Retrieve(ByRef oTSheet As Sheet, ByVal oViewOrSketch As Object, Optional ByVal oDimensionsToRetrive As Object = Nothing) As GeneralDimensionsEnumerator

        '-------------------------------------------------------------------
        '   NOTE: Retrieves in enums the general dimensions of a DrawingView or of sketch object.
        '         The respective DrawingDimension has a link to the intent that genrated the dim.
        '-------------------------------------------------------------------
        '   INPUT: 	    oTSheet                 as Sheet
        '               oViewOrSketch           as DrawingView or sketch
        '               oDimensionsToRetrive    as ObjectCollection
        '-------------------------------------------------------------------
        '   RETURN OBJECT      : GeneralDimensionsEnumerator or Nothing
        '-------------------------------------------------------------------
        '<DOCU>
        '   <version Num="00.02" Date="23/10/2017">
        ' 0.1:  First Release
        '</version>
        'EXAMPLE
        '	get the sketch sketchEnum = Document.DrawingDimensions.GeneralDimensions.Retrieve(drawingView, oDiamDim.Dimension)
        '</DOCU>
        '-------------------------------------------------------------------

        'TRY
        Try

            Return oTSheet.DrawingDimensions.GeneralDimensions.Retrieve(oViewOrSketch, oDimensionsToRetrive)

            '   IF ERROR...
        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' This works in two steps. First it asks which dimensions can be retrieved for the view, then
    ''' it retrieves exactly those. Nothing is returned when either step yields nothing.
    ''' </summary>
    Friend Function f_Sheet_View_Dims_Retrieve(ByVal oDView As DrawingView, Optional oModelObject As Object = Nothing) As ObjectCollection

        '----------------------------------------------------------
        '   <DOCU>
        '       'EN: Looks in a view for all the associated dims
        '	</DOCU>
        '-------------------------------------------------------------------
        '   INPUT: 	oView           as DrawingView
        '
        '   CREATION DATE              : 28/06/2022
        '-------------------------------------------------------------------
        '   RETURN OBJECT      : ObjectCollection or Nothing
        '<DOCU>
        '   <version Num="25.0.0.0">
        '   <en> 25.0: First release</en>
        '   </version>
        '</DOCU>
        '-------------------------------------------------------------------

        '   DEFINE VARIABLES
        '-----------------------
        Dim oInputObjs As ObjectCollection
        Dim oRetObjs As GeneralDimensionsEnumerator
        Dim oTSheet As Sheet

        'TRY
        Try


            oTSheet = f_Sheet_View_Parent(oDView)

            oInputObjs = f_Sheet_GeneralDimensions_GetRetrievableDimensions(oDView, oModelObject)

            If f_OBJColl_IsNothingOrEmpty(oInputObjs) Then

                Return Nothing

            End If

            ' The input collection comes from GetRetrievableDimensions for the same view. Retrieve
            ' therefore only receives dimensions it can bring into this view.
            oRetObjs = f_Sheet_Dims_Retrieve(oTSheet, oDView, oInputObjs)

            'CHECK RESULT
            If f_OBJColl_IsNothingOrEmpty(oRetObjs) Then

                Return Nothing

            End If

            'COPY TO COLL
            Return f_OBJColl_CopyValuesFromOBJEnumsToObJColl(oRetObjs)

            '   SE ERRORE...
        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

    Friend Function f_Sheet_Dims_Retrieve_Delete_HolesAndThreadValues(ByVal oGeneralDimensionsEnumerator As Object) As Boolean

        '-------------------------------------------------------------------------------------------------
        '  <DOCU>
        '       'EN: Deletes the hole and thread dims of an OBJECT ENUMERATOR 
        '	</DOCU>
        '   <DOCU>
        '		'IT: elimina le dimensioni di fori e filetti date dall'array
        '	</DOCU>
        '-------------------------------------------------------------------
        '   INPUT: 	    oGeneralDimensionsEnumerator   as ObjectsEnumerator
        '
        '   CAN RAISE ERROR MESSAGE?   : No
        '
        '   CREATION DATE              : 18/05/2021        
        '-------------------------------------------------------------------
        '   RETURN OBJECT      : Boolean [true or false]
        '<DOCU>
        '   <version Num="00.02" Date="23/10/2017">
        '       00.02
        '   </version>
        '</DOCU>
        '-------------------------------------------------------------------------------------------------
        'TRY
        Try

            ' Each dimension has its own Try, so a failure reading or deleting one dimension does
            ' not stop the others.
            For Each oDrawDim As DrawingDimension In oGeneralDimensionsEnumerator

                Try

                    ' Dimensions for which this late-bound property reads False are skipped
                    ' without being inspected further.
                    If CallByName(oDrawDim, StringLookup.GetString(-703955988), CallType.Get) = False Then Continue For

                    Dim oDimSource As Object = CallByName(oDrawDim, StringLookup.GetString(-703986903), CallType.Get)

                    'MAKE SURE HOLE FEATURE
                    Select Case True

                        ' Both cases read the same property of the dimension source. The dimension
                        ' is deleted only when that value is a HoleFeature or a ThreadFeature.
                        Case TypeOf CallByName(oDimSource, StringLookup.GetString(-703978960), CallType.Get) Is HoleFeature, TypeOf CallByName(oDimSource, StringLookup.GetString(-703978960), CallType.Get) Is ThreadFeature

                            f_Draw_Dims_delete_dimension(oDrawDim)

                    End Select

                Catch
                    Err.Clear()
                End Try

            Next

            ' True means the loop completed. Failures on individual dimensions are swallowed above
            ' and do not change the result.
            Return True

            '   If error...
        Catch
            Err.Clear()
        End Try

        'RETURN STATUS
        Return False

    End Function

#Region "Dim.Parent"
    ''' <summary>
    ''' The parent is read late-bound, so an object without that property returns Nothing instead of
    ''' raising an error.
    ''' </summary>
    Friend Function f_Object_Parent(ByVal oTObject As Object) As Object

        '-------------------------------------------------------------------
        '   <DOCU>
        '       'EN: returns an object parent
        '   </DOCU>
        '   <DOCU>
        '       'IT: Restituisce il genitore dell'oggetto dato input
        '   </DOCU>
        '-------------------------------------------------------------------
        '   INPUT: 	    oTObject                as Object
        '
        '   CAN RAISE ERROR MESSAGE?   : No
        '
        '   CREATION DATE              : 08/06/2021        
        '-------------------------------------------------------------------
        '   RETURN OBJECT      : <Base> (parent)
        '<DOCU>
        '   <version Num="00.02" Date="23/10/2017">
        '       00.02
        '   </version>
        '</DOCU>
        '-------------------------------------------------------------------
        'TRY
        Try

            Return CallByName(oTObject, StringLookup.GetString(-703956068), CallType.Get)

            '   If error...
        Catch
            Err.Clear()
        End Try

        'RETURN NOTHING
        Return Nothing

    End Function

    Friend Function f_Sheet_GeneralDimensions_GetRetrievableDimensions(ByVal oDrawView As DrawingView,
                                                                       Optional oModelObject As Object = Nothing
                                                                       ) As ObjectCollection

        '-------------------------------------------------------------------------------------------------
        '<DOCU>
        '   <en>Description: gets all dims which can be retrieved for a view.</en>
        '</DOCU>
        '-------------------------------------------------------------------------------------------------
        '   INPUT: 	    oDrawView 	As DrawingView
        '               oModelObject As Object
        '
        '   CREATION DATE              : 06/12/2020       
        '-------------------------------------------------------------------------------------------------
        '   RETURN OBJECT      : ObjectCollection or Nothing
        '<DOCU>
        '   <version Num="24.0.1.0" Date="06/12/2020">
        '   <en> 24.1: First release</en>
        '   </version>
        '</DOCU>
        '-------------------------------------------------------------------------------------------------
        'DEFINE VARIABLES
        '---------------------------
        Dim oTSheet As Sheet
        Dim oColl As ObjectCollection

        'TRY
        Try

            'API HELPER
            'When you ask for the values of a Parameter object using a GUIString, the value is returned in the "Data Entry Units".
            'For example, if you create a new length parameter and set its value to "1 inch" or "25.4 mm," 
            'the return value will be "25.4" if you ask for the value with units of "mm," but the 
            'return value will be "1" if you ask for the value with units of "in." However, if all units are already
            ' in the Data Entry format, the GUIString and ModelUnitString will be identical. The values and valueGuiStrings are In Data Entry units, by Default. But Can be changed.

            'INVENTOR STORES VALUES INTERNALLY IN A SPECIFIC UNIT AND WHENEVER DATA IS ACCESSED, IT IS AUTOMATICALLY CONVERTED TO THE DISPLAY UNITS SET BY THE USER AT OPENING( DEFAULT IS MM.)

            'DIMENSION VALUE OBTEIN
            'When using any of the methods to modify or inquire about a dimension. The value is automatically converted form display units to internal units.
            'If the value is inquired, it is returned in internal units. If it is set it is assumed to be in display units and automatically converted down

            'TEXT VALUES
            'Dimension text can be accessed using the GetText and SetText methods if the dimension on the model object is driven by a parameter equation.
            'The text values for the dimension follow the value formatting set by the user. DimensionPrecision and PrimaryRounding.

            oTSheet = f_Sheet_View_Parent(oDrawView)

            ' Without a parent sheet there is no dimensions collection to ask, so this returns
            ' Nothing.
            If oTSheet Is Nothing Then Return Nothing


            'GET RETRIEVABLE DIMENSIONS
            oColl = oTSheet.DrawingDimensions.GeneralDimensions.GetRetrievableDimensions(oDrawView, oModelObject)

            'ENSURE THE COLLECTION IS INITIALIZED
            S_OBJColl_UpdateIfEmpty(oColl)

            Return oColl

            '   If error...
        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

#End Region

    ''' <summary>
    ''' Intents 1 to 3 are requested in order, and any that come back Nothing are left out. The
    ''' collection therefore holds 0 to 3 items, and positions shift: if intent 1 is missing, intent
    ''' 2 becomes the first item.
    ''' </summary>
    Friend Function f_Sheet_Dims_GeneralDimension_Intents(ByVal oDDim As Object) As ObjectCollection

        '-------------------------------------------------------------------
        '   <DOCU>
        '       'EN: gets all intents of DDim
        '   </DOCU>
        '   <DOCU>
        '       'IT: Dato un GeneralDimension, resittuisce gli intenti che lo descrivono
        '   </DOCU>
        '-------------------------------------------------------------------
        '   INPUT: oDDim                       as GeneralDimension
        '
        '   CREATION DATE              : 18/05/2021        
        '   LAST REVISION              : 18/05/2021
        '-------------------------------------------------------------------
        '   RETURN OBJECT      : Nothing or <ObjectCollection(Of GeometryIntent)>
        '<DOCU>
        '   <version Num="00.02" Date="18/10/2017">
        ' 0.1: First Release
        '</version>
        '</DOCU>
        '-------------------------------------------------------------------

        'Win2019 Returns an error if a general dimension is not existing somewhere: OrdinateDimension: Generic Failure"

        'all dimension types can have 3 intents. technically not but there is always three 
        'the first two defines the points, the third defines the line or lines
        'in linear the intents defines two points and the line
        'in angular, the intents define the origin vertex and the two directional points and third is the line.


        'TRY
        Try

            Dim oIntents As ObjectCollection = f_OBJColl_Create_New_OBJColl()
            Dim o As GeometryIntent

            'GET ALL THREE
            For i As Integer = 1 To 3

                o = f_Sheet_Dims_GeneralDimension_Intent(oDDim, i)

                If Not o Is Nothing Then

                    'LOAD
                    S_OBJColl_add_OBJ(oIntents, o)

                End If

            Next

            Return oIntents


        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Only indices 1, 2 and 3 are mapped. Any other index, or a failing property read, returns
    ''' Nothing.
    ''' </summary>
    Friend Function f_Sheet_Dims_GeneralDimension_Intent(ByVal oDDim As Object, Optional ByVal oIndex As Integer = 1) As GeometryIntent

        '-------------------------------------------------------------------
        '   <DOCU>
        '       'EN: gets the intent of DDim
        '   </DOCU>
        '   <DOCU>
        '       'IT: Dato un GeneralDimension, resittuisce l'intento specificato
        '   </DOCU>
        '-------------------------------------------------------------------
        '   CREATION DATE              : 19/05/2021        
        '-------------------------------------------------------------------
        '   RETURN OBJECT      : Nothing or <GeometryIntent>
        '<DOCU>
        '   <version Num="21.0.1.0" Date="19/05/2021"> 
        '21.0.1: First release, introduced changes: No need to check base parent.
        '</version>
        '</DOCU>
        '-------------------------------------------------------------------

        'Win2019 Returns an error if a general dimension is not existing somewhere: OrdinateDimension: Generic Failure"

        'all dimension types can have 3 intents. technically not but there is always three 
        'the first two defines the points, the third defines the line or lines
        'in linear the intents defines two points and the line
        'in angular, the intents define the origin vertex and the two directional points and third is the line.


        'TRY
        Try

            Select Case oIndex
                Case 1
                    Return CallByName(oDDim, StringLookup.GetString(-703986731), CallType.Get)

                Case 2
                    Return CallByName(oDDim, StringLookup.GetString(-703986747), CallType.Get)
                Case 3
                    Return CallByName(oDDim, StringLookup.GetString(-703956079), CallType.Get)
                ' Unmapped indices fall through to the Nothing return below.
                Case Else
            End Select


        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

    Friend Function f_Sheet_Dims_OrdinateDimension_Intent(ByVal oDDim As Object, Optional ByVal oIndex As Integer = 1) As GeometryIntent

        '-------------------------------------------------------------------
        '   <DOCU>
        '       'EN: gets OrdinateDimension intent
        '   </DOCU>
        '   <DOCU>
        '       'IT: Dato un DimensioneOrdinata restituisce l'intent che lo determina
        '   </DOCU>
        '-------------------------------------------------------------------
        '   CAN RAISE ERROR MESSAGE?    : --
        '
        '   CREATION DATE               : 06/06/2019        
        '-------------------------------------------------------------------
        '   RETURN OBJECT      : Nothing or <GeometryIntent>
        '<DOCU>
        '   <version Num="02.00" Date="18/09/2018">
        ' 0.1: First Release
        '</version>
        '</DOCU>
        '-------------------------------------------------------------------

        'Win2019 Returns an error if a general dimension is not existing somewhere: OrdinateDimension: Generic Failure"


        'TRY
        Try

            Return CallByName(oDDim, StringLookup.GetString(-703956033), CallType.Get)

        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

#End Region

End Class
