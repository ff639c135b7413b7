Imports Inventor
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports File = System.IO.File
Imports Path = System.IO.Path

Partial Friend Class InventorHelpers


#Region "Action Indication Inventor Feature Functions"

#Region "Inventor Part Feature Thread Prepare"


   ''' <summary> Set The ThreadFeature FullDepth State. </summary>
   Friend Function f_AI_Feat_ThreadSetFullDepth(ByVal oThread As Inventor.ThreadFeature, ByVal oFullDepth As Boolean) As Boolean
      ' A rejected change returns False instead of raising, and any exception lands here.
      ' Err.Clear resets the VB Err object so this caught failure is not seen by later code that
      ' checks Err.
      Try
         oThread.FullDepth = oFullDepth
         Return True
      Catch
         Err.Clear()
         Return False
      End Try
   End Function


#End Region


#Region "Inventor Part Feature Pattern Rectangular Add"



#Region "Inventor Part Feature Pattern Rectangular Read"

   '''<summary> Generates a list of Rectangular Pattern Features. </summary>
   Friend Function f_AI_Feat_RectPatternList(ByVal oTDoc As Inventor.Document) As List(Of Inventor.RectangularPatternFeature)
      Try
         ' A Nothing result from the helper, or any exception, gives Nothing. An empty list means
         ' the part has no rectangular patterns, so callers can tell these two cases apart.
         Dim oTPartFts As Inventor.PartFeatures = f_AI_Feat_GetPartFeatures(oTDoc)
         If oTPartFts Is Nothing Then Return Nothing

         Dim oPatternList As New List(Of Inventor.RectangularPatternFeature)
         For Each oPattern As Inventor.RectangularPatternFeature In oTPartFts.RectangularPatternFeatures
            oPatternList.Add(oPattern)
         Next
         Return oPatternList
      Catch
         Err.Clear()
         Return Nothing
      End Try
   End Function


   '''<summary> Amount of Rectangular Pattern Feature Objects. </summary>
   Friend Function f_AI_Feat_RectPatternCount(ByVal oTDoc As Inventor.Document) As Integer
      Try
         ' The count is 0 both when the document yields no part features and when it has no
         ' rectangular patterns.
         Dim oTPartFts As Inventor.PartFeatures = f_AI_Feat_GetPartFeatures(oTDoc)
         If oTPartFts Is Nothing Then Return 0

         Return oTPartFts.RectangularPatternFeatures.Count
      Catch
         Err.Clear()
         Return 0
      End Try
   End Function

#End Region

#Region "Inventor Part Feature Pattern Rectangular Add"

   ''' <summary> Add new rectangular pattern. </summary>
   Friend Function f_AI_Feat_RectPatternAdd(ByVal oTDoc As Inventor.Document,
                                            ByVal oParentFeatures As Inventor.ObjectCollection,
                                            ByVal oXDirectionEntity As Object,
                                            ByVal oNaturalXDirection As Boolean,
                                            ByVal oXCount As Object,
                                            ByVal oXSpacing As Object) As Inventor.RectangularPatternFeature
      Try
         Dim oTPartFts As Inventor.PartFeatures = f_AI_Feat_GetPartFeatures(oTDoc)
         If oTPartFts Is Nothing Then Return Nothing

         ' The definition is built first and then added. kDefault is the spacing type passed for
         ' the X direction.
         Dim oPatternDefinition As Inventor.RectangularPatternFeatureDefinition = oTPartFts.RectangularPatternFeatures.CreateDefinition _
                                (oParentFeatures, oXDirectionEntity, oNaturalXDirection,
                                oXCount, oXSpacing,
                                Inventor.PatternSpacingTypeEnum.kDefault)
         If oPatternDefinition Is Nothing Then Return Nothing

         ' Only the X direction is set. Any failure, including an invalid direction entity or
         ' count, returns Nothing.
         Return oTPartFts.RectangularPatternFeatures.AddByDefinition(oPatternDefinition)
      Catch
         Err.Clear()
         Return Nothing
      End Try
   End Function


   '''<summary> Returns the amount of the RectangularPattern. </summary>
   Friend Function f_AI_Feat_RectPatternGetXCount(ByVal oPattern As Inventor.RectangularPatternFeature) As Double
      Try
         ' The count comes back as a Double in the parameter's value, so 4 occurrences read 4.0. A
         ' failure also reads 0.0, the same as a real zero.
         Return oPattern.XCount._Value
      Catch
         Err.Clear()
         Return 0.0#
      End Try
   End Function

   '''<summary> Returns the spacing of the RectangularPattern. </summary>
   Friend Function f_AI_Feat_RectPatternGetXSpacing(ByVal oPattern As Inventor.RectangularPatternFeature) As Double
      Try
         ' The spacing is in the internal length unit, centimetres, so a 10 mm spacing reads 1.0.
         Return oPattern.XSpacing._Value
      Catch
         Err.Clear()
         Return 0.0#
      End Try
   End Function

   '''<summary> Set new Amount of XCount. </summary>
   Friend Function f_AI_Feat_RectPatternSetXCount(ByVal oPattern As Inventor.RectangularPatternFeature, ByVal oCount As Double) As Boolean
      Try
         ' Returns False when the parameter rejects the value.
         oPattern.XCount._Value = oCount
         Return True
      Catch
         Err.Clear()
         Return False
      End Try
   End Function

#End Region

#End Region


#Region "Inventor Part Feature Pattern Circular Add"

#Region "Inventor Part Feature Pattern Circular Read"

   '''<summary> Generates a list of Circular Pattern Features. </summary>
   Friend Function f_AI_Feat_CircPatternList(ByVal oTDoc As Inventor.Document) As List(Of Inventor.CircularPatternFeature)
      Try
         Dim oTPartFts As Inventor.PartFeatures = f_AI_Feat_GetPartFeatures(oTDoc)
         ' A Nothing result means failure. An empty list means the part has no circular patterns.
         If oTPartFts Is Nothing Then Return Nothing

         Dim oPatternList As New List(Of Inventor.CircularPatternFeature)
         For Each oPattern As Inventor.CircularPatternFeature In oTPartFts.CircularPatternFeatures
            oPatternList.Add(oPattern)
         Next
         Return oPatternList
      Catch
         Err.Clear()
         Return Nothing
      End Try
   End Function

   '''<summary> Amount of Circular Pattern Feature Objects. </summary>
   Friend Function f_AI_Feat_CircPatternCount(ByVal oTDoc As Inventor.Document) As Integer
      Try
         Dim oTPartFts As Inventor.PartFeatures = f_AI_Feat_GetPartFeatures(oTDoc)
         If oTPartFts Is Nothing Then Return 0

         Return oTPartFts.CircularPatternFeatures.Count
      Catch
         Err.Clear()
         Return 0
      End Try
   End Function

   ''' <summary> Add new Circular Pattern. </summary>
   Friend Function f_AI_Feat_CircPatternAdd(ByVal oTDoc As Inventor.Document,
                                            ByVal oParentFeatures As Inventor.ObjectCollection,
                                            ByVal oAxisEntity As Object,
                                            ByVal oNaturalAxisDirection As Boolean,
                                            ByVal oCount As Object,
                                            ByVal oAngle As Object,
                                            ByVal oFitWithinAngle As Boolean) As Inventor.CircularPatternFeature
      Try
         Dim oTPartFts As Inventor.PartFeatures = f_AI_Feat_GetPartFeatures(oTDoc)
         If oTPartFts Is Nothing Then Return Nothing

         ' Any failure, including an invalid axis entity, returns Nothing.
         Return oTPartFts.CircularPatternFeatures.Add _
                (oParentFeatures, oAxisEntity, oNaturalAxisDirection,
                oCount, oAngle, oFitWithinAngle,
                Inventor.PatternComputeTypeEnum.kAdjustToModelCompute)
      Catch
         Err.Clear()
         Return Nothing
      End Try
   End Function

   '''<summary> Returns the amount of the CircularPattern. </summary>
   Friend Function f_AI_Feat_CircPatternGetCount(ByVal oPattern As Inventor.CircularPatternFeature) As Double
      Try
         ' The count is read as a Double, so 6 occurrences read 6.0. A failure also reads 0.0.
         Return oPattern.Count._Value
      Catch
         Err.Clear()
         Return 0.0#
      End Try
   End Function

   '''<summary> Returns the Angle of the CircularPattern. </summary>
   Friend Function f_AI_Feat_CircPatternGetAngle(ByVal oPattern As Inventor.CircularPatternFeature) As Double
      Try
         ' The angle is in radians, so a full 360 degree pattern reads about 6.2832. A failure
         ' also reads 0.0.
         Return oPattern.Angle._Value
      Catch
         Err.Clear()
         Return 0.0#
      End Try
   End Function

   '''<summary> Set new Amount (count) of Pattern. </summary>
   Friend Function f_AI_Feat_CircPatternSetCount(ByVal oPattern As Inventor.CircularPatternFeature, ByVal oCount As Double) As Boolean
      Try
         ' Returns False when the parameter rejects the value.
         oPattern.Count._Value = oCount
         Return True
      Catch
         Err.Clear()
         Return False
      End Try
   End Function

#End Region


#Region "Inventor Part Feature Pattern Mirror Read"


   '''<summary> Generates a list of Mirror Pattern Features. </summary>
   Friend Function f_AI_Feat_MirrorList(ByVal oTDoc As Inventor.Document) As List(Of Inventor.MirrorFeature)
      Try
         Dim oTPartFts As Inventor.PartFeatures = f_AI_Feat_GetPartFeatures(oTDoc)
         ' A Nothing result means failure. An empty list means the part has no mirror features.
         If oTPartFts Is Nothing Then Return Nothing
         Dim oPatternList As New List(Of Inventor.MirrorFeature)
         For Each oPattern As Inventor.MirrorFeature In oTPartFts.MirrorFeatures
            oPatternList.Add(oPattern)
         Next
         Return oPatternList
      Catch
         Err.Clear()
         Return Nothing
      End Try
   End Function

   '''<summary> Amount of Mirror Pattern Feature Objects. </summary>
   Friend Function f_AI_Feat_MirrorCount(ByVal oTDoc As Inventor.Document) As Integer
      Try
         Dim oTPartFts As Inventor.PartFeatures = f_AI_Feat_GetPartFeatures(oTDoc)
         If oTPartFts Is Nothing Then Return 0
         Return oTPartFts.MirrorFeatures.Count
      Catch
         Err.Clear()
         Return 0
      End Try
   End Function

#End Region

#Region "Inventor Part Feature Pattern Mirror Add"

   ''' <summary> Add new Mirror Pattern Feature. </summary>
   Friend Function f_AI_Feat_MirrorAdd(ByVal oTDoc As Inventor.Document,
                                       ByVal oParentFeatures As Inventor.ObjectCollection,
                                       ByVal oMirrorPlaneEntity As Object) As Inventor.MirrorFeature
      Try
         Dim oTPartFts As Inventor.PartFeatures = f_AI_Feat_GetPartFeatures(oTDoc)
         If oTPartFts Is Nothing Then Return Nothing

         ' The mirror is built directly with a fixed third argument and compute type. Any failure
         ' returns Nothing.
         Return oTPartFts.MirrorFeatures.Add _
               (oParentFeatures, oMirrorPlaneEntity, False,
                Inventor.PatternComputeTypeEnum.kAdjustToModelCompute)
      Catch
         Err.Clear()
         Return Nothing
      End Try
   End Function

#End Region

#End Region


#Region "Inventor Part Document Mass Properties"

   ''' <summary> Read the Mass of this Part Document. </summary>
   Friend Function f_AI_Mass_GetMass(ByVal oTDoc As Inventor.Document) As Double
      Try
         ' Document has no ComponentDefinition member of its own, so this is resolved at run time
         ' on the actual document. The mass is in kilograms, and a failure reads 0.0.
         Return oTDoc.ComponentDefinition.MassProperties.Mass
      Catch
         Err.Clear()
         Return 0.0#
      End Try
   End Function

   ''' <summary> Read the Volume of this Part Document. </summary>
   Friend Function f_AI_Mass_GetVolume(ByVal oTDoc As Inventor.Document) As Double
      Try
         ' The volume is in cubic centimetres, and a failure reads 0.0.
         Return oTDoc.ComponentDefinition.MassProperties.Volume
      Catch
         Err.Clear()
         Return 0.0#
      End Try
   End Function

   ''' <summary> Read the Surface Area of this Part Document. </summary>
   Friend Function f_AI_Mass_GetArea(ByVal oTDoc As Inventor.Document) As Double
      Try
         ' The area is in square centimetres, and a failure reads 0.0.
         Return oTDoc.ComponentDefinition.MassProperties.Area
      Catch
         Err.Clear()
         Return 0.0#
      End Try
   End Function

   ''' <summary> Read the Center of Mass of this Part Document. </summary>
   Friend Function f_AI_Mass_GetCenterOfMass(ByVal oTDoc As Inventor.Document) As Inventor.Point
      Try
         ' Returns Nothing when the document has no mass properties to read.
         Return oTDoc.ComponentDefinition.MassProperties.CenterOfMass
      Catch
         Err.Clear()
         Return Nothing
      End Try
   End Function

   ''' <summary> Is this Part Document Mass Override iproperty to True.
   ''' <para> True if overridden, False if mass value is actual value from model </para> </summary>
   Friend Function f_AI_Mass_IsMassOverridden(ByVal oTDoc As Inventor.Document) As Boolean
      Try
         ' A failure reads False, the same as a mass that is not overridden.
         Return oTDoc.ComponentDefinition.MassProperties.IsMassOverridden
      Catch
         Err.Clear()
         Return False
      End Try
   End Function


#Region "Inventor Part Document Mass Properties Object Readings"

   '''<summary> Provides read/write access to the mass properties including mass, volume and area. </summary>
   Friend Function f_AI_Mass_GetMassProperties(ByVal oTDoc As Inventor.Document) As Inventor.MassProperties
      Try
         ' The object is returned as is, so writes through it change the document's mass
         ' properties.
         Return oTDoc.ComponentDefinition.MassProperties
      Catch
         Err.Clear()
         Return Nothing
      End Try
   End Function

   '''<summary> The mass of a modeled and suppressed solid. A modeled solid returns actual mass.</summary>
   Friend Function f_AI_Mass_MassFrom(ByVal oMassProps As Inventor.MassProperties) As Double
      Try
         Return oMassProps.Mass
      Catch
         Err.Clear()
         Return 0.0#
      End Try
   End Function

   '''<summary> The volume of a modeled and suppressed solid. A modeled solid returns actual volume,</summary>
   Friend Function f_AI_Mass_VolumeFrom(ByVal oMassProps As Inventor.MassProperties) As Double
      Try
         Return oMassProps.Volume
      Catch
         Err.Clear()
         Return 0.0#
      End Try
   End Function

   '''<summary> The surface area of a modeled and suppressed solid.</summary>
   Friend Function f_AI_Mass_AreaFrom(ByVal oMassProps As Inventor.MassProperties) As Double
      Try
         Return oMassProps.Area
      Catch
         Err.Clear()
         Return 0.0#
      End Try
   End Function

#End Region

#End Region


#End Region


#Region "File Functions"

   ''' <summary> If File Exist, then return True. </summary>
   Friend Function f_File_exists(ByVal oFl_File_Name As String) As Boolean
      Try
         ' File.Exists gives False for a null or empty name and for a path that names a directory.
         If File.Exists(oFl_File_Name) Then
            Return True
         End If
      Catch
         Err.Clear()
      End Try
      Return False
   End Function

   ''' <summary> If no file exists, then create a new file and return True. </summary>
   Friend Function f_File_GetOrCreate(ByVal oTFullFileName As String, Optional ByVal oTAddIfMissing As Boolean = True) As Boolean
      If f_File_exists(oTFullFileName) = True Then
         Return True
      Else
         If oTAddIfMissing = False Then
            Return False
         End If
         Try
            ' File.Create returns an open stream. Disposing it at once releases the handle and
            ' leaves an empty, zero-length file.
            File.Create(oTFullFileName).Dispose()
         Catch
            Err.Clear()
            Return False
         End Try
         Return True
      End If
   End Function

   ''' <summary> Return the Path of the file oFl_File_Name. </summary>
   ''' <param name="oSkipFileExitCheck">If the file is not existing, then no path is returned.</param>
   Friend Function f_File_Path(ByVal oFl_File_Name As String, Optional ByVal oSkipFileExitCheck As Boolean = False) As String

      ' In VB the = comparison treats Nothing as equal to an empty string, so a null name also
      ' returns empty here.
      If oFl_File_Name = String.Empty Then
         Return String.Empty ' is not a file

      ElseIf oSkipFileExitCheck = False AndAlso _
             f_File_exists(oFl_File_Name) = False Then
         Return String.Empty ' file name is incorrect
      End If

      ' With the existence check skipped, the name is only parsed. For a root such as C:\ the
      ' result is Nothing rather than empty.
      Return Path.GetDirectoryName(oFl_File_Name)
   End Function

   ''' <summary> Compute single file Hash. </summary>
   Friend Function f_File_CalculateFileHash(ByVal oFullFileName As String) As String
      Try
         Using shaCryptographicProvider As SHA256 = SHA256.Create()
            ' Both the hash object and the stream are disposed, even when an exception is raised.
            ' A missing or locked file gives an empty string.
            Using fs As FileStream = File.OpenRead(oFullFileName)
               Dim hash() As Byte = shaCryptographicProvider.ComputeHash(fs)

               Dim hashValue As New StringBuilder
               Dim byteNum As Int32
               For byteNum = 0 To hash.Length - 1
                  ' The "x2" format writes each byte as two lowercase hex digits, so the 32 byte
                  ' SHA-256 result becomes 64 characters.
                  hashValue.Append(hash(byteNum).ToString("x2"))
               Next byteNum
               Return hashValue.ToString
            End Using
         End Using
      Catch
         Err.Clear()
      End Try
      Return String.Empty
   End Function

   ''' <summary> Extract the File Name without extension. </summary>
   Friend Function f_FileNameWithoutExtension(ByVal oFullName As String) As String
      Try
         ' Only the last extension is dropped, so C:\a\b.part.ipt gives b.part.
         Return System.IO.Path.GetFileNameWithoutExtension(oFullName)
      Catch
         Return String.Empty
      End Try
   End Function

   ''' <summary> Extract the File Name without extension. </summary>
   Friend Function f_File_FullFileNameWithoutExtension(ByVal oFullName As String) As String
      Try
         ' The extension includes its leading dot, for example .ipt.
         Dim oExt As String = f_File_extension(oFullName)
         If oFullName.Contains(oExt) Then

            Dim oRslt As String = String.Empty
            f_String_ReplaceCharsInString(oFullName, oRslt, oExt, , True)
            Return oRslt

         End If
         Return oFullName ' no file extension
      Catch
         Err.Clear()
      End Try
      Return String.Empty
   End Function

   ''' <summary> Extract the File Name and Extension. </summary>
   Friend Function f_FileNameWithExtension(ByVal oFullName As String) As String
      Try
         Return System.IO.Path.GetFileName(oFullName)
      Catch
         Return String.Empty
      End Try
   End Function

   ''' <summary> Extract the single Document file name without the extension. (No File Check). </summary>
   Friend Function f_DocNameWithoutExtension(ByVal oTDoc As Document) As String
      Try
         ' An empty FullFileName gives an empty result.
         Return System.IO.Path.GetFileNameWithoutExtension(oTDoc.FullFileName)
      Catch
         Return String.Empty
      End Try
   End Function

   ''' <summary> Get the Documents Extension. </summary>
   Friend Function f_File_Extension_OFFile_Existscheck(ByVal oFlFIName As String) As String
      If f_File_exists(oFlFIName) Then
         Return f_File_extension(oFlFIName)
      End If
      Return String.Empty
   End Function

   ''' <summary> Read a File Extension (No File Check). </summary>
   Friend Function f_File_extension(ByVal oFullName As String) As String
      Try
         ' Returns the extension with its dot, so a.ipt gives .ipt. A name with no extension gives
         ' an empty string.
         Return Path.GetExtension(oFullName)
      Catch
         Return String.Empty
      End Try
   End Function

   ''' <summary> Copy a File and return true if successful.
   ''' <para> If the file exists then the copy fails. </para> </summary>
   Friend Function f_File_Copy(ByVal oSourceFileName As String, ByVal oDestFileName As String) As Boolean
      Try
         ' Without the overwrite flag, an existing destination makes the copy throw, so the result
         ' is False.
         File.Copy(oSourceFileName, oDestFileName)
         ' Success is confirmed by checking that the destination file now exists.
         Return f_File_exists(oDestFileName)
      Catch
         Err.Clear()
      End Try
      Return False
   End Function

   ''' <summary> Copy a File and return true if successful.
   ''' <para> If the file exists then it will be overwritten. </para> </summary>
   Friend Function f_AI_File_CopyOverwrite(ByVal oSourceFileName As String, ByVal oDestFileName As String) As Boolean
      Try
         File.Copy(oSourceFileName, oDestFileName, True)
         Return f_File_exists(oDestFileName)
      Catch
         Err.Clear()
      End Try
      Return False
   End Function

   ''' <summary> Move a File and return true if successful. </summary>
   Friend Function f_AI_File_MoveOverwrite(ByVal oSourceFileName As String, ByVal oDestFileName As String) As Boolean
      Try
         If f_File_exists(oDestFileName) Then
            ' File.Move in .NET Framework 4.8 cannot overwrite, so an existing destination is
            ' overwritten by a copy and the source is deleted afterwards. If the copy fails, the
            ' existing destination stays in place and the result is False.
            System.IO.File.Copy(oSourceFileName, oDestFileName, True)
            System.IO.File.Delete(oSourceFileName)
         Else
            System.IO.File.Move(oSourceFileName, oDestFileName)
         End If
         Return f_File_exists(oDestFileName)
      Catch
         Err.Clear()
      End Try
      Return False
   End Function

#Region "File Attributes"

   ''' <summary> Set the Read Only property Read Only to normal state. </summary>
   Friend Function f_File_SetAttributes(ByVal oPath As String, Optional ByVal oFileAttributes As System.IO.FileAttributes = IO.FileAttributes.Normal) As Boolean
      Try
         ' The default, Normal, clears every attribute, including ReadOnly. Normal is valid only
         ' when it is used alone.
         File.SetAttributes(oPath, oFileAttributes)
         Return True
      Catch
         Err.Clear()
      End Try
      Return False
   End Function

#End Region

#End Region

#Region "Directory Functions"

   ''' <summary> If Directory Exist,then return True. </summary>
   Friend Function f_Directory_exists(ByVal oDirectory As String) As Boolean
      Try
         If Directory.Exists(oDirectory) Then
            Return True
         End If
      Catch
         Err.Clear()
      End Try
      Return False
   End Function

   ''' <summary> Remove and Delete a Directory and it's Subdirectory's with Files. </summary>
   Friend Function f_Directory_Remove(ByVal oDirectory As String, Optional ByVal orecursive As Boolean = True) As Boolean
      Try
         ' When recursive is False, a directory that still has contents throws, and the result is
         ' False.
         Directory.Delete(oDirectory, orecursive)
         Return True
      Catch
         Err.Clear()
      End Try
      Return False
   End Function

#Region "Directory Info Object"

   ''' <summary> Initialize A Directory Info Object with the specified path. </summary>
   Friend Function f_New_DirectoryInfo(ByVal oDirectory As String) As DirectoryInfo
      Try
         ' The constructor does not require the directory to exist. A null or malformed path gives
         ' Nothing.
         Dim objDir As New IO.DirectoryInfo(oDirectory)

         Return objDir
      Catch
         Err.Clear()
      End Try
      Return Nothing
   End Function

#End Region

   ''' <summary> Comparing two Paths (Objects). </summary>
   Friend Function f_DirectoryEquals(ByVal oDirectory1 As String, oDirectory2 As String) As Boolean
      Try
         ' This is an exact, case-sensitive string match with no path normalization, so C:\A and
         ' c:\a\ do not match. Two Nothing values are equal.
         Return Object.Equals(oDirectory1, oDirectory2)
      Catch
         Err.Clear()
      End Try
      Return False
   End Function


#End Region

End Class
