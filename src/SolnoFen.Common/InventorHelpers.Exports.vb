' Exports Inventor documents to other formats: sheet-metal flat patterns to DXF, drawings to PDF
' through the PDF translator add-in, a selected face to DXF by driving UI commands, and models to
' Parasolid through the translator helpers. Each export first passes the source name, an extension
' and the optional folder to f_File_Copy_NewFileChecks. It stops with False when that leaves no
' target name. Errors are caught and reported as a False result rather than thrown to the caller.
Imports SolnoFen.Shield
Imports Inventor
Imports System.IO
Imports System.Environment
Imports System.Runtime.InteropServices


Partial Friend Class InventorHelpers


    ''' <summary>
    ''' Returns False without writing when the document is not sheet metal, when no target name
    ''' results, or when there is no flat pattern. Returns True only when WriteDataToFile completes
    ''' without throwing.
    ''' </summary>
    Friend Function f_Export_DXF(ByVal oTDoc As Inventor.Document, Optional ByVal oUse_Source_path As Boolean = False, Optional ByVal oTPath As String = "", Optional ByVal oExportDocFullName As String = "", Optional ByVal oShowBend As Boolean = True) As Boolean
        If Not f_Is_Doc_a_Sheet_Metal(oTDoc) Then Return False
        f_File_Copy_NewFileChecks(oTDoc.FullFileName, cExtension_4_DXF, oTPath, oExportDocFullName)

        If Not f_String_IsNotEmptyAndNotNothing(oExportDocFullName) Then Return False

        f_StatusBar("Export file to : " & oExportDocFullName)
        ' The format string is a flat-pattern format name followed by query-style options:
        ' "FLAT PATTERN DXF?" then key=value pairs joined with "&".
        Dim oIni As String = "FLAT PATTERN DXF?"
        ' With oShowBend True the string becomes "FLAT PATTERN
        ' DXF?MfgReadableGeometry.ShowBends=Yes"; any extra option appended later would need a
        ' leading "&".
        If oShowBend Then
            oIni = oIni & "MfgReadableGeometry.ShowBends=Yes"  ' Add  "Yes" to show Bends              
        Else
            oIni = oIni & "MfgReadableGeometry.ShowBends=No"    ' Add  "No" to Don´t show Bends                  
        End If

        ' The flat pattern check and the write below both go through this sheet-metal definition.
        Dim oCDEF As SheetMetalComponentDefinition = f_Document_CDEF(oTDoc)

        ' Verify that the current Document has unfold model 
        If f_SM_FP(oCDEF) Is Nothing Then Return False

        Try
            ' Written through the definition's DataIO, which is why the flat pattern check above
            ' must pass first.
            oCDEF.DataIO.WriteDataToFile(oIni, oExportDocFullName)

            Return True
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Gets the translator by class id and activates it if needed. Context, options and data medium
    ''' all come from the application's TransientObjects. When the target exists and oAskOvwerwrite
    ''' is set, any answer other than Yes ends the export with False.
    ''' </summary>
    Friend Function f_ExportToPDF_usingAddIn(ByVal oDrawing As Inventor.DrawingDocument, Optional ByVal oTFile As String = "", Optional ByVal oAskOvwerwrite As Boolean = True) As Boolean
        Try
            Dim PDFTranslator As TranslatorAddIn = f_Application_Plugin(cTranslatorClassId_PDF)
            If PDFTranslator Is Nothing Then Return False
            If PDFTranslator.Activated = False Then PDFTranslator.Activate()

            With QuaneRia.g_inventorApplication.TransientObjects
                Dim oContext As TranslationContext = .CreateTranslationContext
                oContext.Type = IOMechanismEnum.kFileBrowseIOMechanism

                Dim oPDFOptions As NameValueMap = .CreateNameValueMap
                Dim oDataMedium As DataMedium = .CreateDataMedium


                'Check the target File full name
                f_File_Copy_NewFileChecks(oDrawing.FullFileName, cExtension_4_DRAWING_PDF, String.Empty, oTFile)
                If Not f_String_IsNotEmptyAndNotNothing(oTFile) Then Return False

                ' Check if the Target file already exist to Ask user what to do
                If f_File_exists(oTFile) Then
                    If oAskOvwerwrite Then If f_ASK_User(c_SPACE_Warning & oTFile & " - already exist - " & "Do you wish to overwrite it?", MsgBoxStyle.Question + MsgBoxStyle.OkCancel + MsgBoxStyle.AbortRetryIgnore, String.Empty) <> MsgBoxResult.Yes Then Return False
                End If

                'Execute command
                oDataMedium.FileName = oTFile
                ' The option values are set only when the translator reports that it has
                ' SaveCopyAs options for this drawing; they are fixed here and not taken from the
                ' caller.
                If PDFTranslator.HasSaveCopyAsOptions(oDrawing, oContext, oPDFOptions) Then
                    oPDFOptions.Value("All_Color_AS_Black") = 1
                    oPDFOptions.Value("Remove_Line_Weights") = 0
                    oPDFOptions.Value("Vector_Resolution") = 720
                    oPDFOptions.Value("Sheet_Range") = 0
                End If

                Try
                    ' 6. Call Publish document to export the PDF.
                    PDFTranslator.SaveCopyAs(oDrawing, oContext, oPDFOptions, oDataMedium)

                    Return True

                Catch
                    Err.Clear()
                End Try

            End With

        Catch ex As Exception

        End Try

        ' Reached when SaveCopyAs throws or when an exception anywhere above is swallowed by the
        ' outer Try.
        Return False
    End Function

    ''' <summary>
    ''' Exports by running UI commands rather than a translator: it selects the face, runs the
    ''' look-at command, selects the face again, posts the file name and then executes the
    ''' geometry-to-DXF command. Returns True once the command is started; it does not check that
    ''' the file was written. Without oVerwrite, an existing target gives False.
    ''' </summary>
    Friend Function f_ExportFaceToDXF(ByVal oTDoc As Document, ByVal oTFace As Object, Optional ByVal oTPath As String = "", Optional ByVal oExportDocFullName As String = "", Optional ByVal oVerwrite As Boolean = False) As Boolean
        f_File_Copy_NewFileChecks(oTDoc.FullFileName, cExtension_4_DXF, oTPath, oExportDocFullName)

        If Not f_String_IsNotEmptyAndNotNothing(oExportDocFullName) Then Return False

        If oVerwrite = False Then If f_File_exists(oExportDocFullName) Then Return False

        If Not f_Document_SelectSet_Select(f_Document_SelectSet(oTDoc), oTFace) Then Return False

        ' The DoEvents calls let the user interface process pending work between command steps.
        S_App_UserInterfaceManager_DoEvents()
        S_App_CommandManager_LookAtSelectedCMD()

        S_App_UserInterfaceManager_DoEvents()

        S_App_UserInterfaceManager_DoEvents()

        ' The face is selected again after the look-at command so the export command starts with
        ' it in the select set; a failed selection still returns False.
        If Not f_Document_SelectSet_Select(f_Document_SelectSet(oTDoc), oTFace) Then Return False

        S_App_UserInterfaceManager_DoEvents()
        ' The file name is posted as a file-name event before the command runs, so the command's
        ' file dialog can take it instead of prompting.
        S_CMDMgr_PostPrivateEvent(oExportDocFullName, PrivateEventTypeEnum.kFileNameEvent)

        f_StatusBar("Export file to : " & oExportDocFullName)

        S_App_CommandManager_ControlDefinition_Excute(f_CMDMgr_GeomToDXFCommand, True, True)

        Return True
    End Function

    ''' <summary>
    ''' The extension defaults to ".x_b" and is passed through to pick the output name.
    ''' f_App_Translator supplies the context and options ByRef. The result is True only when the
    ''' file name returned by SaveWithTranslator exists on disk.
    ''' </summary>
    Friend Function f_Export_XT_XB_ParaSolid(ByVal oTDoc As Inventor.Document, Optional ByVal oExtension As String = ".x_b", Optional ByVal oTPath As String = "", Optional ByVal oExportDocFullName As String = "") As Boolean
        f_File_Copy_NewFileChecks(oTDoc.FullFileName, oExtension, oTPath, oExportDocFullName)

        If Not f_String_IsNotEmptyAndNotNothing(oExportDocFullName) Then Return False

        f_StatusBar("Exporting " & c_AddinID_ParaSolidTranslator & " to : " & oExportDocFullName)

        Dim oTranslator As TranslatorAddIn
        Dim oExportedFile As String
        Dim oContext As Inventor.TranslationContext
        Dim oNameValueMap As Inventor.NameValueMap

        oTranslator = f_App_Translator(c_AddinID_ParaSolidTranslator, oContext, oNameValueMap)

        If oTranslator Is Nothing Then Return False

        oExportedFile = SaveWithTranslator(oTranslator, oTDoc, oExportDocFullName, oContext, oNameValueMap)

        Return f_File_exists(oExportedFile)
    End Function

End Class
