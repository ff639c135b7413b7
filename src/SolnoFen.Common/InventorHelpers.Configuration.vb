' Reads and writes settings for a plug-in through System.Configuration and System.Text.Json. An
' appSettings collection comes from one of three files: the active DLL's own .config, a
' per-project copy of it, or any mapped file. Callers then read, seed, prune, save, copy or delete
' that collection, and its CurrentConfiguration links each change back to the file it came from.
' Per-module XML storage files sit under the user's application-data folder and are created with
' an empty root on first use before being mapped. Small reflection helpers create objects and list
' enum values, and flat JSON objects are read, updated and merged as string fields. Most helpers
' catch exceptions and report failure as Nothing, False or an empty string instead of throwing.
Imports System.Configuration
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Runtime.InteropServices

Partial Friend Class InventorHelpers

#Region "Late Bound Instance Creation"

    ''' <summary>
    ''' Activator.CreateInstance picks the constructor that matches the runtime types of args. Any
    ''' failure, such as no matching constructor, a Nothing type or an exception in the constructor,
    ''' returns Nothing instead of throwing.
    ''' </summary>
    Public Function f_LB_New(targetType As Type, ParamArray args() As Object) As Object
        Try
            Return Activator.CreateInstance(targetType, args)
        Catch
            Return Nothing
        End Try
    End Function

    Friend Function f_LB_CreateLateBoundInstance(originObject As Object,
                                               fullTypeName As String,
                                               ParamArray args() As Object) As Object
        Try
            ' The type is looked up by full name only inside the assembly that defines
            ' originObject's type. Assembly.GetType returns Nothing when the name is not found,
            ' and f_LB_New then returns Nothing. A Nothing originObject is handled by the Catch.
            Dim t As Type = originObject.GetType().Assembly.GetType(fullTypeName)
            Return f_LB_New(t, args)
        Catch
            Return Nothing
        End Try
    End Function

#End Region

#Region "enums"

    Friend Function f_Enum_GetEnumValues(Of T)() As List(Of T)
        Try
            ' A type argument that is not an enum returns Nothing, not an empty list, so callers
            ' must check for Nothing.
            If Not GetType(T).IsEnum Then Return Nothing
            Return [Enum].GetValues(GetType(T)).Cast(Of T).ToList()

        Catch
            Err.Clear()
            Return Nothing
        End Try
    End Function

#End Region

#Region "Config"

    ''' <summary>
    ''' Uses the passed collection, or loads the DLL or project appSettings and hands that
    ''' collection back through ByRef, then writes oDefaultList into it. When oInput is 4, existing
    ''' keys are overwritten. The empty-list check runs only on the other path, but the writer also
    ''' returns False for an empty list.
    ''' </summary>
    Friend Function f_Config_Simplified_Configs(ByRef oDefaultList As List(Of Tuple(Of String, String)),
                            Optional oInput As Integer = 0,
                            Optional oUseProjects As Boolean = False,
                            Optional ByRef oKeyValConfigColl As KeyValueConfigurationCollection = Nothing,
                            Optional oTSilent As Boolean = False) As Boolean


        If oKeyValConfigColl Is Nothing Then
            oKeyValConfigColl = f_KeyValConfiguration(oUseProjects)
        End If

        If oKeyValConfigColl Is Nothing Then
            ' oTSilent is passed to the message helper, so the report can be suppressed before the
            ' method returns False.
            f_Msgbox_WithSilentCheck(BMsg(81), oTSilent)
            Return False
        End If

        If oInput = 4 Then
            Return f_Config_Add_Important_values_to_Main_config_FromTupleList(oDefaultList, oKeyValConfigColl, True)
        End If

        If f_List_CheckListIsNothingOrEmpty(oDefaultList) Then Return False

        ' This default path only adds missing keys (overwrite False), so values already in the
        ' file are kept.
        Return f_Config_Add_Important_values_to_Main_config_FromTupleList(oDefaultList, oKeyValConfigColl, False)

    End Function

    Friend Function f_KeyValConfiguration(Optional oUseProjects As Boolean = False) As KeyValueConfigurationCollection
        Dim oMapConfig As Boolean = True
        Dim oConfig As Configuration = Nothing

        Select Case oUseProjects
            Case False
                oConfig = OpenActiveDllConfiguration()
                If oConfig Is Nothing Then Return Nothing

            Case True
                oConfig = OpenProjectConfiguration()
                If oConfig Is Nothing Then Return Nothing

        End Select

        ' The returned collection keeps its Configuration in CurrentConfiguration. The save,
        ' SaveAs, path and delete helpers below rely on that reference.
        Return GetAppSettingsCollection(oConfig)

    End Function

    ''' <summary>
    ''' A missing file returns Nothing; this path never creates the file.
    ''' </summary>
    Friend Function f_Configs_Mapped_KeyvalCollection(oConfigFullFileName As String) As KeyValueConfigurationCollection
        Dim oConfig As Configuration = OpenMappedConfiguration(oConfigFullFileName)

        If oConfig Is Nothing Then Return Nothing

        Return GetAppSettingsCollection(oConfig)


    End Function

#Region "Module Storage"

    ''' <summary>
    ''' Computes the storage file path for a module and makes sure its directory exists.
    ''' </summary>
    Friend Function f_Module_Config_Path(moduleId As String, Optional useProject As Boolean = False) As String

        ' The folder is ApplicationData followed by the four configured folder names and then
        ' moduleId, so each module gets its own folder.
        Dim oDir = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                                   es_Dir_Parent, es_Dir_Sub, es_Dir_Storage, es_Dir_Ext, moduleId)
        Try
            ' CreateDirectory does nothing if the folder already exists. If it fails, the storage
            ' file cannot be written, and callers later receive Nothing.
            IO.Directory.CreateDirectory(oDir)
        Catch
        End Try

        ' With useProject, the active project name is appended. For example, moduleId "Bom" and
        ' project "Frame" give config_Bom_Frame.xml; without useProject the name is
        ' config_Bom.xml.
        Dim oFileName = If(useProject, String.Format("config_{0}_{1}.xml", moduleId, f_Active_Project_Name()), String.Format("config_{0}.xml", moduleId))
        Return IO.Path.Combine(oDir, oFileName)

    End Function

    ''' <summary>Loads the storage file for a module into a key-value collection.</summary>
    Friend Function f_Module_Config_Load(moduleId As String, Optional useProject As Boolean = False) _
            As KeyValueConfigurationCollection

        Dim oPath = f_Module_Config_Path(moduleId, useProject)

        ' Create the file if it does not yet exist, so first-time callers always get a usable collection
        Try
            If Not IO.File.Exists(oPath) Then
                IO.File.WriteAllText(oPath, "<?xml version='1.0' encoding='utf-8' ?><configuration></configuration>")
            End If
        Catch
            Err.Clear()
        End Try

        ' The minimal configuration root is enough for OpenMappedExeConfiguration, which then
        ' shows an empty appSettings collection. If the file could not be written, the mapped open
        ' finds no file and returns Nothing.
        Return f_Configs_Mapped_KeyvalCollection(oPath)

    End Function

    ''' <summary>
    ''' Opens the storage <see cref="Configuration"/> of a module, creating the backing file if it
    ''' does not yet exist. Returns Nothing if the Configuration cannot be opened.
    ''' </summary>
    Friend Function f_Module_Config_Open(moduleId As String, Optional useProject As Boolean = False) As Configuration

        ' Uses the same path and first-use seeding as f_Module_Config_Load, but returns the
        ' Configuration itself, so callers can reach sections other than appSettings.
        Dim oPath = f_Module_Config_Path(moduleId, useProject)

        Try
            If Not IO.File.Exists(oPath) Then
                IO.File.WriteAllText(oPath, "<?xml version='1.0' encoding='utf-8' ?><configuration></configuration>")
            End If
        Catch
            Err.Clear()
        End Try

        Return OpenMappedConfiguration(oPath)

    End Function

#End Region

    ''' <summary>
    ''' OpenExeConfiguration(path) opens the path plus ".config" next to the DLL, which is why the
    ''' DLL file itself must exist. EnsurePluginName has to succeed before the path is computed.
    ''' </summary>
    Private Function OpenActiveDllConfiguration() As Configuration

        If Not EnsurePluginName() Then Return Nothing

        Dim oDLLPath As String = f_Dll_ActiveDllFullFileName()

        If Not f_File_exists(oDLLPath) Then Return Nothing

        Dim oConfig As Configuration


        Try
            oConfig = ConfigurationManager.OpenExeConfiguration(oDLLPath)

        Catch
            Return Nothing

        End Try

        Return oConfig

    End Function

    ''' <summary>
    ''' Looks the section up by the name held in es_AppSettingsSectionName. A Nothing oConfig, a
    ''' lookup error or a section of another type all return Nothing.
    ''' </summary>
    Private Function GetAppSettingsSection(oConfig As Configuration) As AppSettingsSection

        Dim oConfigAppSettings As AppSettingsSection

        Try
            oConfigAppSettings = oConfig.GetSection(es_AppSettingsSectionName)
        Catch
            oConfigAppSettings = Nothing
        End Try
        Return oConfigAppSettings


    End Function

    Private Function GetAppSettingsCollection(oConfig As Configuration) _
            As KeyValueConfigurationCollection

        Dim oKeyValConfigCollection As KeyValueConfigurationCollection

        Try
            ' A Nothing oConfig throws inside the Try and returns Nothing.
            oKeyValConfigCollection = oConfig.AppSettings.Settings

        Catch
            oKeyValConfigCollection = Nothing

        End Try

        Return oKeyValConfigCollection

    End Function

    ''' <summary>
    ''' The per-project file sits in the folder returned by f_File_Path and is named after the DLL's
    ''' base name and the active project. For example, a DLL named Tools and a project Frame give
    ''' Tools_Frame.config.
    ''' </summary>
    Private Function OpenProjectConfiguration() As Configuration

        If Not EnsurePluginName() Then Return Nothing

        Dim oDLLPath = f_Dll_ActiveDllFullFileName()
        Dim oConfigPath As String

        Dim oMapFileName = f_FileNameWithoutExtension(oDLLPath)
        Dim oFilePath = f_File_Path(oDLLPath, False)
        Dim oActProj As String = f_Active_Project_Name()

        oConfigPath = $"{oFilePath}\{oMapFileName}_{oActProj}.config"

        ' The first time a project is used, its file is created as a copy of the DLL's main
        ' config, so the project starts with the main settings.
        If Not EnsureConfigurationFile(oConfigPath) Then Return Nothing


        Return OpenMappedConfiguration(oConfigPath)

    End Function

    ''' <summary>
    ''' ConfigurationUserLevel.None maps only the given exe-level file, with no roaming or local
    ''' user files layered on top.
    ''' </summary>
    Private Function OpenMappedConfiguration(oConfigFullPath As String) As Configuration

        If Not f_File_exists(oConfigFullPath) Then Return Nothing

        Dim oExeConfigPath As New ExeConfigurationFileMap()
        oExeConfigPath.ExeConfigFilename = oConfigFullPath

        Try
            Return ConfigurationManager.OpenMappedExeConfiguration(oExeConfigPath, ConfigurationUserLevel.None)

        Catch
            Return Nothing

        End Try

    End Function

    Private Function EnsureConfigurationFile(oConfigPath As String) As Boolean

        If f_File_exists(oConfigPath) Then Return True

        Dim oMainConfig As Configuration = OpenActiveDllConfiguration()

        If oMainConfig Is Nothing Then Return False

        Try
            ' ConfigurationSaveMode.Full writes every property, not just changed ones, so the copy
            ' is complete even when nothing was modified.
            oMainConfig.SaveAs(oConfigPath, ConfigurationSaveMode.Full)
            Return True

        Catch
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Removes every key and returns True only if the collection ends up empty. The removals stay
    ''' in memory until f_Save_configuration is called.
    ''' </summary>
    Friend Function f_Clear_keys(ByRef oKeyValConfigCollection As KeyValueConfigurationCollection) As Boolean
        ' AllKeys returns a new array, so removing keys inside the loop does not disturb the
        ' iteration.
        For Each oKey In oKeyValConfigCollection.AllKeys

            RemoveKey(oKeyValConfigCollection, oKey)
        Next

        If oKeyValConfigCollection.AllKeys.Length = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function RemoveKey(ByRef oKeyValConfigCollection As KeyValueConfigurationCollection,
                               oName As String) As Boolean
        Try
            oKeyValConfigCollection.Remove(oName)
            Return True

        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False instead of throwing when Add fails, for example on a Nothing collection.
    ''' f_Add_Important_values_to_config uses the result as its flag for whether a save is needed.
    ''' </summary>
    Friend Function f_Add_Missing_Key(ByRef oKeyValConfigCollection As KeyValueConfigurationCollection,
                                     oName As String,
                                     oValue As String) As Boolean

        Try
            oKeyValConfigCollection.Add(oName, oValue)
            Return True

        Catch
            Err.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves through the Configuration the collection came from, back to the file it was opened
    ''' from. Save() uses ConfigurationSaveMode.Modified, and a Nothing collection or a write error
    ''' returns False.
    ''' </summary>
    Friend Function f_Save_configuration(ByRef oKeyValConfigCollection As KeyValueConfigurationCollection) As Boolean

        Try
            Dim oCurrentConfiguration = oKeyValConfigCollection.CurrentConfiguration
            oCurrentConfiguration.Save()
            Return True
        Catch
            Err.Clear()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes the collection's whole Configuration to another file, in Full mode by default.
    ''' Success is judged by whether that file exists afterwards.
    ''' </summary>
    Friend Function f_Config_KeyValueConfigurationCollection_SaveAs(
           oKeyValConfigCollection As KeyValueConfigurationCollection, oNewConfigFile As String,
           Optional oConfigSaveMode As ConfigurationSaveMode = ConfigurationSaveMode.Full) As Boolean

        Try

            Dim oCurrentConfiguration = oKeyValConfigCollection.CurrentConfiguration
            oCurrentConfiguration.SaveAs(oNewConfigFile, oConfigSaveMode)

            Return f_File_exists(oNewConfigFile)

        Catch
            Err.Clear()
            Return False

        End Try

    End Function

    Friend Function f_Confing_CurrentConfiguration_FilePath(ByRef oKeyValConfigCollection As KeyValueConfigurationCollection) As String

        Try

            Dim oCurrentConfiguration = oKeyValConfigCollection.CurrentConfiguration
            Return oCurrentConfiguration.FilePath


        Catch
            Err.Clear()
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' oValue(i) pairs with oKeyName(i), and missing values become empty strings. For example,
    ''' names {A,B,C} with values {1,2} give A=1, B=2 and C="". Missing keys are added, and existing
    ''' keys are replaced only when oOverwrite is True. If no collection is passed, the DLL's
    ''' appSettings are loaded and handed back through ByRef.
    ''' </summary>
    Friend Function f_Add_Important_values_to_config(
                    oKeyName() As String,
                    Optional oValue() As String = Nothing,
                    Optional ByRef oKeyValConfigCollection As KeyValueConfigurationCollection = Nothing,
                    Optional oOverwrite As Boolean = True) As Boolean

        If oKeyValConfigCollection Is Nothing Then
            oKeyValConfigCollection = f_KeyValConfiguration()

        End If
        If oKeyValConfigCollection Is Nothing Then Return False

        Dim i As Integer = 0
        Dim oNeedToSave As Boolean = False, oOkValueToSave As String

        For Each oK In oKeyName

            ' The counter i advances in step with the For Each over the same array, so oKeyName(i)
            ' is always the current oK.
            Dim oKeyValConf = GetElement(oKeyValConfigCollection, oKeyName(i))
            oOkValueToSave = String.Empty
            If oValue IsNot Nothing Then
                If oValue.Length - 1 >= i Then
                    oOkValueToSave = oValue(i)

                End If


            End If
            If oKeyValConf Is Nothing Then
                oNeedToSave = f_Add_Missing_Key(oKeyValConfigCollection, oK, oOkValueToSave)


            ElseIf oOverwrite Then
                oKeyValConf.Value = oOkValueToSave
                oNeedToSave = True

            End If
            i += 1
        Next

        ' Returns False both when the save fails and when nothing needed saving, so callers cannot
        ' tell these two cases apart.
        If oNeedToSave Then
            Return f_Save_configuration(oKeyValConfigCollection)

        Else
            Return False

        End If

    End Function

    ''' <summary>
    ''' Splits the tuples into name and value arrays (Item1 and Item2) in list order. A name that
    ''' appears twice is processed twice: the first time it is added, the second time it is found.
    ''' With overwrite the last value wins; without it the first value stays.
    ''' </summary>
    Friend Function f_Config_Add_Important_values_to_Main_config_FromTupleList(oDefaultConfigs As List(Of Tuple(Of String, String)),
                                   Optional ByRef oKeyValConfigCollection As KeyValueConfigurationCollection = Nothing,
                                   Optional oOverwrite As Boolean = True) As Boolean
        Try

            If f_List_CheckListIsNothingOrEmpty(oDefaultConfigs) Then Return False

            Dim oKeyNames() As String = oDefaultConfigs.Select(Function(t) t.Item1).ToArray()
            Dim oValues() As String = oDefaultConfigs.Select(Function(t) t.Item2).ToArray()


            Return f_Add_Important_values_to_config(oKeyNames, oValues, oKeyValConfigCollection, oOverwrite)
        Catch
            Err.Clear()
            Return False

        End Try

    End Function

    ''' <summary>
    ''' The indexer returns Nothing for an unknown key rather than throwing, which is how the caller
    ''' detects a key it must add.
    ''' </summary>
    Private Function GetElement(oKeyValConfigCollection As KeyValueConfigurationCollection, oName As String) As KeyValueConfigurationElement

        Return oKeyValConfigCollection.Item(oName)

    End Function

    Friend Function f_Config_ALLKeys(oKeyValConfigCollection As KeyValueConfigurationCollection) As String()

        Try
            Dim oAllKeys As String() = oKeyValConfigCollection.AllKeys
            Return oAllKeys

        Catch
            Err.Clear()
            Return Nothing

        End Try


    End Function

    ''' <summary>
    ''' Pairs each requested name with its current value, in the order given. When no names are
    ''' passed, every key in the collection is used. An empty key list returns Nothing rather than
    ''' an empty list.
    ''' </summary>
    Friend Function f_Config_KeysAndTheirValues(oKeyValConfigCollection As KeyValueConfigurationCollection,
                                              Optional oKeyNames() As String = Nothing) As List(Of Tuple(Of String, String))
        If oKeyNames Is Nothing Then
            oKeyNames = f_Config_ALLKeys(oKeyValConfigCollection)


        End If

        If oKeyNames.Count < 1 Then Return Nothing

        Dim oList As New List(Of Tuple(Of String, String))

        For Each oKey As String In oKeyNames
            Dim oConfElem = GetElement(oKeyValConfigCollection, oKey)
            Dim oTuple = Tuple.Create(oKey, oConfElem.Value)
            oList.Add(oTuple)

        Next

        Return oList


    End Function

    ''' <summary>
    ''' When oAllValues is True (the default), all pairs come back unfiltered and oDefaultKeyNames
    ''' is not consulted. Otherwise only keys listed in oDefaultKeyNames are kept, and with
    ''' oRemoveNonDefault the rest are removed and the collection is saved. For example, keys
    ''' {A,B,X} with defaults {A,B} return A and B, and remove X when asked.
    ''' </summary>
    Friend Function f_Config_Get_DefaultOrAll_ConfigValues(ByRef oKeyValConfigCollection As KeyValueConfigurationCollection, oDefaultKeyNames() As String, Optional oAllValues As Boolean = True, Optional oRemoveNonDefault As Boolean = False) As List(Of Tuple(Of String, String))

        Dim oListTuplesKeyValue As New List(Of Tuple(Of String, String))
        oListTuplesKeyValue = f_Config_KeysAndTheirValues(oKeyValConfigCollection)

        If oListTuplesKeyValue Is Nothing Then Return Nothing

        If oListTuplesKeyValue.Count < 1 Then Return Nothing

        If oAllValues Then Return oListTuplesKeyValue


        Dim oNewListTuplesKeyValue As New List(Of Tuple(Of String, String))

        Dim oNeedToSave As Boolean = False
        For Each oTup As Tuple(Of String, String) In oListTuplesKeyValue
            Dim oKeyName As String = oTup.Item1
            ' Contains here is the LINQ array test, which compares names exactly, including case.
            If oDefaultKeyNames.Contains(oKeyName) Then
                oNewListTuplesKeyValue.Add(oTup)

            ElseIf oRemoveNonDefault Then

                oNeedToSave = RemoveKey(oKeyValConfigCollection, oKeyName)

            End If

        Next

        If oNeedToSave Then f_Save_configuration(oKeyValConfigCollection)

        Return oNewListTuplesKeyValue

    End Function


    ''' <summary>
    ''' Returns one path per collection, in the same order. An entry is Nothing where that
    ''' collection's path cannot be read.
    ''' </summary>
    Friend Function f_Config_ConfigsFilePaths(oKeyValConfigs As KeyValueConfigurationCollection()) As String()

        If oKeyValConfigs Is Nothing Then Return Nothing

        Dim oMapfiles(oKeyValConfigs.Length - 1) As String

        For i As Integer = 0 To oKeyValConfigs.Length - 1
            Dim oCol As KeyValueConfigurationCollection = oKeyValConfigs(i)

            oMapfiles(i) = f_Confing_CurrentConfiguration_FilePath(oCol)

        Next

        Return oMapfiles

    End Function

    ''' <summary>
    ''' Same lookup as GetElement, but a Nothing collection also returns Nothing instead of
    ''' throwing.
    ''' </summary>
    Friend Function f_Config_GetSpecificKeyBYName(oKeyValConfigCollection As KeyValueConfigurationCollection,
                                                   oName As String) As KeyValueConfigurationElement

        Try
            Dim oSpecificElement = oKeyValConfigCollection(oName)
            Return oSpecificElement

        Catch
            Err.Clear()

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Deletes the file behind the collection and returns True only when the file is gone
    ''' afterwards. Whether or not the delete worked, the caller's reference is set to Nothing
    ''' through ByRef.
    ''' </summary>
    Friend Function f_Config_Delete(ByRef oKeyValConfigCollection As KeyValueConfigurationCollection) As Boolean

        Try
            S_File_Delete(oKeyValConfigCollection.CurrentConfiguration.FilePath)
            If Not f_File_exists(oKeyValConfigCollection.CurrentConfiguration.FilePath) Then
                oKeyValConfigCollection = Nothing
                Return True

            End If

        Catch
            Err.Clear()

        End Try

        oKeyValConfigCollection = Nothing
        Return False

    End Function

#End Region

#Region "AI Json"




    ''' <summary>
    ''' Returns the string value of a top-level property in a JSON object file. A missing file,
    ''' blank text, a root that is not an object, or an absent or null field all give an empty
    ''' string, so a missing field looks the same as an empty one.
    ''' </summary>
    Friend Function f_AI_Json_Node_ReadField(filePath As String, fieldName As String) As String

        Try

            If String.IsNullOrEmpty(filePath) OrElse Not f_File_exists(filePath) Then Return String.Empty
            If String.IsNullOrEmpty(fieldName) Then Return String.Empty

            Dim jsonText = IO.File.ReadAllText(filePath, Encoding.UTF8)
            If String.IsNullOrWhiteSpace(jsonText) Then Return String.Empty

            Dim rootNode As JsonNode = JsonNode.Parse(jsonText)
            If rootNode Is Nothing Then Return String.Empty

            Dim rootAsObject = TryCast(rootNode, JsonObject)
            If rootAsObject Is Nothing Then Return String.Empty

            Dim targetNode As JsonNode = Nothing
            If Not rootAsObject.TryGetPropertyValue(fieldName, targetNode) OrElse targetNode Is Nothing Then
                Return String.Empty
            End If

            ' GetValue(Of String) throws for numbers, booleans, arrays and objects, and the Catch
            ' turns that into an empty string.
            Return If(targetNode.GetValue(Of String)(), String.Empty)

        Catch
            Return String.Empty

        End Try

    End Function


    ''' <summary>
    ''' Sets string fields in a top-level JSON object file from alternating name and value
    ''' arguments. For example, ("model","x","temp","0.2") sets model and temp, and an odd count is
    ''' rejected. Fields not named are kept, but an unreadable file or a root that is not an object
    ''' is replaced by a new object, losing its old content.
    ''' </summary>
    Friend Function s_AI_Json_Node_WriteFields(filePath As String, ParamArray fieldsAndValues() As String) As Boolean

        Try

            If String.IsNullOrEmpty(filePath) Then Return False
            If fieldsAndValues Is Nothing OrElse fieldsAndValues.Length = 0 Then Return False
            If fieldsAndValues.Length Mod 2 <> 0 Then Return False

            Dim folder = IO.Path.GetDirectoryName(filePath)
            ' Creates the parent folder so that a first write to a new location can succeed.
            If Not String.IsNullOrEmpty(folder) AndAlso Not f_Directory_exists(folder) Then

                IO.Directory.CreateDirectory(folder)
            End If


            Dim rootObject As JsonObject = Nothing
            If f_File_exists(filePath) Then
                Try

                    Dim existingJson = IO.File.ReadAllText(filePath, Encoding.UTF8)
                    rootObject = TryCast(JsonNode.Parse(existingJson), JsonObject)


                Catch
                    rootObject = Nothing

                End Try
            End If

            If rootObject Is Nothing Then rootObject = New JsonObject()

            Dim i As Integer = 0
            ' Stopping at Length - 1 keeps i + 1 inside the array.
            Do While i < fieldsAndValues.Length - 1

                Dim fieldName = fieldsAndValues(i)
                Dim fieldValue = fieldsAndValues(i + 1)

                If Not String.IsNullOrEmpty(fieldName) Then
                    ' Every value is stored as a JSON string, so "0.2" stays text. Nothing values
                    ' become "", and empty names are skipped.
                    rootObject(fieldName) = JsonValue.Create(If(fieldValue, String.Empty))
                End If

                i += 2
            Loop

            Dim writeOptions As New JsonSerializerOptions With {
            .WriteIndented = True
        }

            Dim jsonToWrite = rootObject.ToJsonString(writeOptions)

            IO.File.WriteAllText(filePath, jsonToWrite, Encoding.UTF8)
            Return True

        Catch
            Return False


        End Try

    End Function


    ''' <summary>
    ''' Copies every top-level string property of a JSON object into dict, replacing entries with
    ''' the same name; non-string properties are skipped. Returns True only if at least one string
    ''' was copied, so {"a":1} returns False and leaves dict unchanged.
    ''' </summary>
    Friend Function f_AI_Json_Node_MergeFlatStringDict(jsonText As String,
                                           dict As Dictionary(Of String, String),
                                           Optional onError As Action(Of Exception) = Nothing) As Boolean
        Try
            If String.IsNullOrWhiteSpace(jsonText) OrElse dict Is Nothing Then Return False

            ' The Using block disposes the JsonDocument's pooled memory. GetString returns a
            ' separate string, so the values in dict stay valid after disposal.
            Using doc As JsonDocument = JsonDocument.Parse(jsonText)
                Dim oRoot = doc.RootElement
                If oRoot.ValueKind <> JsonValueKind.Object Then Return False

                Dim oAny As Boolean = False
                For Each jv In doc.RootElement.EnumerateObject()
                    If jv.Value.ValueKind = JsonValueKind.String Then
                        dict(jv.Name) = jv.Value.GetString()
                        oAny = True
                    End If
                Next
                Return oAny
            End Using
        Catch ex As Exception
            Try
                ' The exception is passed to onError if one is given. An exception thrown by the
                ' callback itself is swallowed, so the method still returns False.
                onError?.Invoke(ex)
            Catch
            End Try
            Return False
        End Try
    End Function

#End Region

End Class
