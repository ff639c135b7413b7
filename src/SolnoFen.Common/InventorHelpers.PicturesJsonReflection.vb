' Shared helpers for a partial class: safe dictionary lookups, image conversion between GDI+
' images, byte arrays, icons and COM IPictureDisp, loading pictures from embedded assembly
' resources, JSON list serialization with optional GZip plus Base64 packing, and thin reflection
' and late-binding wrappers. The resource loaders find a manifest stream, turn it into a Bitmap
' through f_PIC_CreateBitmap, and may then pass it on to the IPictureDisp conversion. The JSON
' path runs serialize, UTF-8 encode, compress and Base64 encode, and f_Json_DeSerializeObject
' undoes those steps in reverse order, so both sides must agree on compression. Most helpers catch
' their own exceptions and return Nothing or an empty string instead of throwing.
Imports System.IO
Imports System.IO.Compression
Imports System.Drawing.Imaging
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports stdole

Partial Friend Class InventorHelpers


#Region "List: Dictionary"

    ''' <summary>
    ''' Looks up oKey and returns its value, or the default of TValue when the key is missing, so a
    ''' missing key and a stored default look the same to the caller; for an Integer value both give
    ''' 0.
    ''' </summary>
    Friend Function f_List_Dictionary_TryGetValue(Of TKey, TValue)(ByVal dict As Dictionary(Of TKey, TValue), ByVal oKey As TKey) As TValue

        Try

            ' A dictionary that the shared list check reports as Nothing yields Nothing without
            ' reaching TryGetValue.
            If f_List_CheckListIsNothing(dict) Then
                Return Nothing
            End If

            Dim oValue As TValue = Nothing
            ' The Boolean result of TryGetValue is ignored; on a miss it leaves oValue at its
            ' default. A Nothing key makes it throw, and the Catch turns that into Nothing.
            dict.TryGetValue(oKey, oValue)
            Return oValue

        Catch
            Err.Clear()
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the pair at position oIndex in the dictionary's enumeration order through LINQ
    ''' ElementAt, which walks the entries one by one. An index outside 0 to Count-1, or a Nothing
    ''' dictionary, is caught and gives the default pair, whose Key and Value are both defaults.
    ''' </summary>
    Friend Function f_List_Dictionary_KeyValuePair_ElementAt(Of TKey, TValue)(ByVal oDict As Dictionary(Of TKey, TValue), ByVal oIndex As Integer) As KeyValuePair(Of TKey, TValue)

        Try
            Return oDict.ElementAt(oIndex)
        Catch
            Err.Clear()
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the pair's Key; a default pair gives the default of TKey.
    ''' </summary>
    Friend Function f_List_Dictionary_KeyValuePair_Key(Of TKey, TValue)(ByVal oKeyValuePair As KeyValuePair(Of TKey, TValue)) As TKey

        Try
            Return oKeyValuePair.Key
        Catch
            Err.Clear()
        End Try
        Return Nothing

    End Function

    Friend Function f_List_Dictionary_KeyValuePair_Value(Of TKey, TValue)(ByVal oKeyValuePair As KeyValuePair(Of TKey, TValue)) As TValue

        Try
            Return oKeyValuePair.Value
        Catch
            Err.Clear()
        End Try
        Return Nothing

    End Function

#End Region

#Region "PIC: PictureInterop Tests"

    ''' <summary>
    ''' Converts a COM picture to a GDI+ image by its OLE picture type. Type 1 is a bitmap, rebuilt
    ''' with FromHbitmap using the picture's palette handle, and type 2 is a metafile wrapped with
    ''' an empty placeable header. Any other type, or a Nothing picture, returns Nothing. Unlike
    ''' most helpers here it has no Try, so GDI+ errors reach the caller.
    ''' </summary>
    Friend Function f_PIC_PictureDispToImage(ByVal pictureDisp As IPictureDisp) As Drawing.Image

        Dim oImage As Drawing.Image = Nothing
        If pictureDisp IsNot Nothing Then
            If pictureDisp.Type = 1 Then
                Dim hpal As IntPtr = New IntPtr(pictureDisp.hPal)
                oImage = Drawing.Bitmap.FromHbitmap(New IntPtr(pictureDisp.Handle), hpal)
            End If

            If pictureDisp.Type = 2 Then
                oImage = New Metafile(New IntPtr(pictureDisp.Handle), New WmfPlaceableFileHeader)
            End If
        End If

        Return oImage

    End Function

    ''' <summary>
    ''' Builds a Bitmap from a Stream, a file path String or an existing Image; any other source
    ''' type gives Nothing. Resizing happens only when both width and height are above zero, so the
    ''' defaults of -1, or a call with width 32 and height 0, return the image at its original size.
    ''' Any exception, such as an unreadable file, returns Nothing.
    ''' </summary>
    Friend Function f_PIC_CreateBitmap(ByVal source As Object,
                                       Optional ByVal width As Integer = -1,
                                       Optional ByVal height As Integer = -1) As Drawing.Image

        Try

            Dim bmp As Drawing.Bitmap = Nothing

            'Create a base bitmap.
            If TypeOf source Is IO.Stream Then
                bmp = New Drawing.Bitmap(TryCast(source, IO.Stream))
            ElseIf TypeOf source Is String Then
                bmp = New Drawing.Bitmap(TryCast(source, String))
            ElseIf TypeOf source Is Drawing.Image Then
                bmp = New Drawing.Bitmap(TryCast(source, Drawing.Image))
            End If

            If bmp IsNot Nothing AndAlso width > 0 AndAlso height > 0 Then
                'Create the resized bitmap.
                Dim result As New Drawing.Bitmap(bmp, width, height)
                'Dispose of the base bitmap.
                bmp.Dispose()
                'Finally, return the resized bitmap.
                Return result
            Else
                Return bmp
            End If

        Catch
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Collects every embedded .bmp, .png or .ico resource of the assembly that holds this code
    ''' into a dictionary of Bitmaps keyed by resource name. It returns Nothing when the assembly,
    ''' its resource list or the filtered list is missing or empty, and when anything throws.
    ''' Resources whose stream or bitmap can't be made are skipped.
    ''' </summary>
    Friend Function f_PIC_Resources_GetAllPics(Optional ByVal oRemoveAssemblyName As Boolean = True) As Dictionary(Of String, Drawing.Image)

        Try

            Dim oAsm As Assembly = f_System_Reflection_ASM_GetExecutingAssembly()
            If oAsm Is Nothing Then Return Nothing

            Dim oAsmName As String = f_System_Reflection_ASM_GetName_Name(oAsm)
            Dim oResList As List(Of String) = f_System_Reflection_ASM_GetManifestResourceNames(oAsm)

            If f_List_CheckListIsNothingOrEmpty(oResList) Then Return Nothing
            Dim oExtList() As String = {".bmp", ".png", ".ico"}
            ' Each extension is used as an unanchored, case-insensitive regex, so a name matches
            ' when it contains any character followed by bmp, png or ico anywhere, e.g.
            ' "Addin.Icons.Save.PNG".
            Dim oPicResNames As List(Of String) = f_List_Where(oResList, Function(x) oExtList.Any(Function(y) Regex.Match(x, y, RegexOptions.IgnoreCase).Success))
            If f_List_CheckListIsNothingOrEmpty(oPicResNames) Then Return Nothing

            Dim oDict As New Dictionary(Of String, Image)

            For Each oPicResFullName As String In oPicResNames

                Dim oStm As Stream = f_System_Reflection_ASM_GetManifestResourceStream(oPicResFullName, , oAsm)
                If oStm Is Nothing Then Continue For
                ' The stream goes to the Bitmap and is not closed here, because a GDI+ bitmap
                ' built from a stream relies on that stream for its lifetime.
                Dim oPicBmp As Bitmap = f_PIC_CreateBitmap(oStm)
                If oPicBmp Is Nothing Then Continue For

                Dim oKey As String = oPicResFullName
                ' Strips the assembly-name prefix, e.g. the resource "Addin.Icons.Save.png" in
                ' assembly "Addin" gets the key "Icons.Save.png".
                If oRemoveAssemblyName Then
                    oKey = f_String_Replace(oKey, oAsmName & ".", Nothing)
                End If

                Call Me.f_List_Dictionary_Add(oDict, oKey, oPicBmp)

            Next

            Return oDict

        Catch
            Err.Clear()
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Loads one embedded image by its full manifest name from the assembly that called this
    ''' method. NoInlining keeps this method as its own stack frame, so GetCallingAssembly sees the
    ''' real caller and not the caller's caller. A missing resource or any error returns Nothing.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Function f_PIC_Resources_GetImageFromName(ByVal resName As String) As Drawing.Image

        Try

            Dim oAsm As Assembly = assembly.getcallingassembly()
            Dim oStm As Stream = f_System_Reflection_ASM_GetManifestResourceStream(resName, , oAsm)
            If oStm IsNot Nothing Then
                Return f_PIC_CreateBitmap(oStm)
            End If

        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Uses the same lookup as the image loader but builds an Icon. The Icon reads the stream in
    ''' its constructor, so the Using can close it before the return. A Nothing stream passes
    ''' through the Using without error and falls to Return Nothing.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Function f_PIC_Resources_GetIconFromName(ByVal resName As String) As Drawing.Icon

        Try

            Dim oAsm As Assembly = assembly.getcallingassembly()
            Using oStm As Stream = f_System_Reflection_ASM_GetManifestResourceStream(resName, , oAsm)
                If oStm IsNot Nothing Then
                    Return New Drawing.Icon(oStm)
                End If
            End Using

        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Loads an embedded image from the calling assembly and converts it to an IPictureDisp for COM
    ''' consumers that take pictures in that form. A missing resource, a failed bitmap or any
    ''' exception gives Nothing.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Function f_PIC_Resources_GetIPictureDispFromName(ByVal resName As String) As stdole.IPictureDisp

        Try

            Dim oAsm As Assembly = assembly.getcallingassembly()
            Dim oStm As Stream = f_System_Reflection_ASM_GetManifestResourceStream(resName, , oAsm)

            If oStm Is Nothing Then Return Nothing

            Dim oImg As Image = f_PIC_CreateBitmap(oStm)
            If oImg Is Nothing Then Return Nothing

            Return f_PIC_ImageToIPictureDisp(oImg)

        Catch
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Converts any Image to an IPictureDisp through f_bitmapToIPictureDisp, which takes a Bitmap;
    ''' other images, such as a Metafile, are first copied into a new Bitmap. Errors return Nothing.
    ''' </summary>
    Friend Function f_PIC_ImageToIPictureDisp(ByVal oImage As Image) As stdole.IPictureDisp

        If oImage Is Nothing Then
            Return Nothing
        End If

        Try

            Dim oBmp As Bitmap = TryCast(oImage, Bitmap)
            If oBmp Is Nothing Then
                oBmp = New Bitmap(oImage)
            End If

            Return f_bitmapToIPictureDisp(oBmp)

        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Encodes the image in the given format into a byte array through a MemoryStream. A Nothing
    ''' image, or a Save that throws, for example because there is no encoder for the format,
    ''' returns Nothing.
    ''' </summary>
    Friend Function f_PIC_ImageToBytes(ByVal img As Image, ByVal format As ImageFormat) As Byte()

        Try

            If img Is Nothing Then
                Return Nothing
            End If

            Using ms As New MemoryStream()
                img.Save(ms, format)
                Return ms.ToArray()
            End Using

        Catch
            Err.Clear()
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Decodes bytes into an image. The decoded image is copied into a new Bitmap so the result
    ''' stays valid after the Using blocks dispose of the temporary image and the MemoryStream it
    ''' was read from. Nothing or zero-length input, or undecodable data, returns Nothing.
    ''' </summary>
    Friend Function f_PIC_BytesToImage(ByVal imageBytes() As Byte) As Image

        Try

            If imageBytes Is Nothing OrElse imageBytes.Length = 0 Then
                Return Nothing
            End If

            Using ms As New MemoryStream(imageBytes)
                Using oTmpImage As Image = Image.FromStream(ms)
                    Return New Bitmap(oTmpImage)
                End Using
            End Using

        Catch
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Maps an ImageFormat to a lower-case file extension with a leading dot.
    ''' </summary>
    Friend Function f_PIC_GetExtensionFromFormat(ByVal format As ImageFormat) As String

        Try

            ' Icon is checked first because the lookup below searches only image encoders.
            If format.Guid = ImageFormat.Icon.Guid Then
                Return ".ico"
            End If

            Dim codecs As ImageCodecInfo() = ImageCodecInfo.GetImageEncoders()
            Dim codec As ImageCodecInfo = codecs.FirstOrDefault(Function(c) c.FormatID = format.Guid)
            If codec IsNot Nothing Then
                ' Takes the first pattern of the codec's list, e.g. "*.JPG;*.JPEG;*.JPE;*.JFIF"
                ' becomes ".jpg".
                Return codec.FilenameExtension.Split(";"c).First().Trim().ToLower().Replace("*", String.Empty)
            End If

        Catch
        End Try

        ' Falls back to ".png" when no encoder matches, or when format is Nothing, because reading
        ' its Guid throws and the Catch handles it.
        Return ".png"

    End Function

    ''' <summary>
    ''' Converts an image to an Icon through a GDI+ icon handle; Nothing in gives Nothing out.
    ''' </summary>
    Friend Function f_PIC_ImageToIcon(ByVal img As Image) As Icon
        If img Is Nothing Then
            Return Nothing
        End If

        Using bmp As New Bitmap(img)
            Dim hIcon = bmp.GetHicon()

            Try
                ' The clone is returned so the result doesn't depend on hIcon, which the Finally
                ' hands to DestroyIcon even if cloning throws.
                Return TryCast(Icon.FromHandle(hIcon).Clone(), Icon)
            Finally
                DestroyIcon(hIcon)
            End Try
        End Using
    End Function

#End Region

#Region "Json"

    ''' <summary>
    ''' Serializes a list to JSON with the given type-name handling. With oCompress True, the JSON
    ''' is UTF-8 encoded, GZip compressed and Base64 encoded so it can be stored as plain text, and
    ''' f_Json_DeSerializeObject reverses this only when called with the same compression flag. Any
    ''' failure returns an empty string.
    ''' </summary>
    Friend Function f_Json_SerializeObject(Of TTarget)(ByVal oTList As List(Of TTarget),
                                                       Optional ByVal oTypeNameHandling As TypeNameHandling = TypeNameHandling.Auto,
                                                       Optional ByVal oCompress As Boolean = True) As String

        Try

            Dim oSettings As JsonSerializerSettings = f_Json_JsonSerializerSettings()
            ' The settings come from the shared factory, so the TemplateSerializationBinder stays
            ' in place and only TypeNameHandling is replaced.
            If oSettings IsNot Nothing Then oSettings.TypeNameHandling = oTypeNameHandling
            Dim oJsonString As String = f_Json_JsonConvert_SerializeObject(oTList, oSettings)

            If oCompress = False Then
                Return oJsonString
            End If

            Dim oBytes As Byte() = f_Json_Encoding_UTF8_GetBytes(oJsonString)
            Return f_Base64_Convert_ToBase64String_Bytes((f_GZipStream_Compress(oBytes)))

        Catch
            Err.Clear()
        End Try
        Return String.Empty

    End Function

    ''' <summary>
    ''' Builds the settings used by every JSON helper here. TypeNameHandling.Auto writes $type only
    ''' where the declared type differs from the actual one, and Json.NET asks the binder to map
    ''' those type names on both serialize and deserialize.
    ''' </summary>
    Friend Function f_Json_JsonSerializerSettings() As JsonSerializerSettings

        Try

            Dim oSettings As New JsonSerializerSettings()
            oSettings.TypeNameHandling = TypeNameHandling.Auto
            oSettings.SerializationBinder = New TemplateSerializationBinder()

            Return oSettings

        Catch
            Err.Clear()
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds a list from text made by f_Json_SerializeObject. With oDeCompress True, the text
    ''' must be Base64 of GZip data, and plain JSON fails the Base64 decoding and returns Nothing.
    ''' Empty or Nothing input, and any failure, also return Nothing. The default settings are used,
    ''' so type names are read with TypeNameHandling.Auto and the shared binder.
    ''' </summary>
    Friend Function f_Json_DeSerializeObject(Of TTarget)(ByVal oJsonString As String,
                                                         Optional ByVal oDeCompress As Boolean = True) As List(Of TTarget)

        Try

            If f_String_IsNotEmptyAndNotNothing(oJsonString) = False Then
                Return Nothing
            End If

            Dim oJsonString_FromCompressedBytes As String = oJsonString
            If oDeCompress = True Then
                Dim oComprBytes As Byte() = f_Base64_Convert_FromBase64String(oJsonString)
                Dim oUnComprBytes As Byte() = f_GZipStream_DeCompress(oComprBytes)
                oJsonString_FromCompressedBytes = f_Json_Encoding_UTF8_GetString(oUnComprBytes)
            End If

            Return f_Json_JsonConvert_DeserializeObject_ToList(Of TTarget)(oJsonString_FromCompressedBytes)

        Catch
            Err.Clear()
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Serializes any value with the supplied settings, or with the shared defaults when none are
    ''' given; returns an empty string on failure.
    ''' </summary>
    Friend Function f_Json_JsonConvert_SerializeObject(ByVal oValue As Object,
                                                    Optional ByVal oJsonSerializerSettings As JsonSerializerSettings = Nothing) As String

        Try

            If oJsonSerializerSettings Is Nothing Then
                oJsonSerializerSettings = f_Json_JsonSerializerSettings()
            End If

            Dim oJsonString As String = JsonConvert.SerializeObject(oValue, oJsonSerializerSettings)
            Return oJsonString

        Catch
            Err.Clear()
        End Try
        Return String.Empty

    End Function

    ''' <summary>
    ''' Deserializes JSON into a List(Of TTarget) using the supplied or default settings; malformed
    ''' JSON or any deserialization error gives Nothing.
    ''' </summary>
    Friend Function f_Json_JsonConvert_DeserializeObject_ToList(Of TTarget)(ByVal oString As String,
                                                                            Optional ByVal oJsonSerializerSettings As JsonSerializerSettings = Nothing) As List(Of TTarget)

        Try

            If oJsonSerializerSettings Is Nothing Then
                oJsonSerializerSettings = f_Json_JsonSerializerSettings()
            End If

            Dim oList As List(Of TTarget) = JsonConvert.DeserializeObject(Of List(Of TTarget))(oString, oJsonSerializerSettings)

            Return oList

        Catch
            Err.Clear()
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' UTF-8 encodes the string; a Nothing string throws inside and returns Nothing.
    ''' </summary>
    Friend Function f_Json_Encoding_UTF8_GetBytes(ByVal oJsonString As String) As Byte()

        Try
            Dim oBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(oJsonString)
            Return oBytes

        Catch
            Err.Clear()
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Decodes UTF-8 bytes; Nothing bytes give an empty string.
    ''' </summary>
    Friend Function f_Json_Encoding_UTF8_GetString(ByVal oBytes As Byte()) As String

        Try

            Dim oString As String = System.Text.Encoding.UTF8.GetString(oBytes)
            Return oString

        Catch
            Err.Clear()
        End Try
        Return String.Empty

    End Function
    Friend Function f_GZipStream_Compress(ByVal oJsonBytes As Byte()) As Byte()

        Try

            Using ms As New MemoryStream
                Using gzip As New GZipStream(ms, CompressionMode.Compress)
                    gzip.Write(oJsonBytes, 0, oJsonBytes.Length)
                End Using
                ' ToArray is read only after the GZipStream's Using ends, because disposing it
                ' writes the final compressed block and the GZip footer; reading earlier would
                ' give truncated data. ToArray still works on the MemoryStream after it has been
                ' closed.
                Return ms.ToArray
            End Using

        Catch
            Err.Clear()
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Decompresses a whole GZip byte array; CopyTo reads until the compressed data ends. Corrupt
    ''' data or Nothing input returns Nothing.
    ''' </summary>
    Friend Function f_GZipStream_DeCompress(ByVal oCompressedBytes As Byte()) As Byte()

        Try

            Using oStreamForCompressed As New MemoryStream(oCompressedBytes)
                Using oStreamForUncompressed As New MemoryStream
                    Using zip As New GZipStream(oStreamForCompressed, CompressionMode.Decompress)
                        zip.CopyTo(oStreamForUncompressed)
                    End Using
                    Return oStreamForUncompressed.ToArray
                End Using
            End Using

        Catch
            Err.Clear()
        End Try
        Return Nothing

    End Function
    ''' <summary>
    ''' Base64 encodes the bytes; Nothing bytes give an empty string.
    ''' </summary>
    Friend Function f_Base64_Convert_ToBase64String_Bytes(ByVal oBytes As Byte()) As String

        Try

            Dim oBase64String As String = Convert.ToBase64String(oBytes)
            Return oBase64String

        Catch
            Err.Clear()
        End Try
        Return String.Empty

    End Function
    ''' <summary>
    ''' Base64 decodes the text; a Nothing string or text that isn't valid Base64 returns Nothing.
    ''' </summary>
    Friend Function f_Base64_Convert_FromBase64String(ByVal oString As String) As Byte()

        Try

            Dim abc = Convert.FromBase64String(oString)
            Return abc

        Catch
            Err.Clear()
        End Try
        Return Nothing

    End Function

#End Region

#Region "System.Reflection"

    ''' <summary>
    ''' Returns the assembly holding this code, whichever assembly called it.
    ''' </summary>
    Friend Function f_System_Reflection_ASM_GetExecutingAssembly() As Assembly

        Try
            Return Assembly.GetExecutingAssembly()
        Catch
            Err.Clear()
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the simple name of the given assembly, or of this code's assembly when none is
    ''' passed, e.g. "Addin" without version or culture.
    ''' </summary>
    Friend Function f_System_Reflection_ASM_GetName_Name(Optional ByVal oASM As Assembly = Nothing) As String

        Try

            If oASM Is Nothing Then oASM = f_System_Reflection_ASM_GetExecutingAssembly()

            Return oASM.GetName.Name

        Catch
            Err.Clear()
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Lists all embedded resource names; a Nothing assembly returns Nothing.
    ''' </summary>
    Friend Function f_System_Reflection_ASM_GetManifestResourceNames(ByVal oASM As Assembly) As List(Of String)

        Try

            Return oASM.GetManifestResourceNames.tolist

        Catch
            Err.Clear()
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Opens an embedded resource stream from oASM, defaulting to this code's assembly. With oType,
    ''' the name is scoped by that type's namespace, so "Logo.png" with a type in namespace
    ''' Addin.Icons looks up "Addin.Icons.Logo.png"; without it, oName must be the full manifest
    ''' name. A missing resource gives Nothing.
    ''' </summary>
    Friend Function f_System_Reflection_ASM_GetManifestResourceStream(ByVal oName As String,
                                                                      Optional ByVal oType As Type = Nothing,
                                                                      Optional ByVal oASM As Assembly = Nothing) As Stream

        Try

            If oASM Is Nothing Then oASM = f_System_Reflection_ASM_GetExecutingAssembly()

            If oType IsNot Nothing Then
                Return oASM.GetManifestResourceStream(oType, oName)
            End If

            Return oASM.GetManifestResourceStream(oName)

        Catch
            Err.Clear()
        End Try
        Return Nothing

    End Function
    ''' <summary>
    ''' Returns the runtime type of the object; Nothing input gives Nothing.
    ''' </summary>
    Friend Function f_Object_GetType(ByVal oObject As Object) As Type
        Try
            Return oObject.GetType()
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the assembly that defines the type; a Nothing type gives Nothing.
    ''' </summary>
    Friend Function f_Object_Type_Assembly(ByVal oType As Type) As Assembly
        Try
            Return oType.Assembly
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' With a name, returns that type from the assembly, or Nothing if it isn't found. Without a
    ''' name, Object.GetType on the Assembly returns the runtime type of the Assembly object itself,
    ''' not a type defined in it.
    ''' </summary>
    Friend Function f_Reflection_Assembly_GetType(ByVal oAssembly As Assembly, Optional ByVal oName As String = "") As Type
        Try
            If f_String_IsNotEmptyAndNotNothing(oName) = False Then
                Return oAssembly.GetType()
            End If
            Return oAssembly.GetType(oName)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_Reflection_Type_GetConstructors(ByVal oType As Type,
                                                      Optional ByVal oBindingAttr As BindingFlags = -1) As ConstructorInfo()

        Try

            ' -1 is the sentinel for no flags given and calls the overload that returns public
            ' instance constructors; any other value is passed through as BindingFlags.
            If oBindingAttr < 0 Then
                Return oType.GetConstructors()
            End If

            Return oType.GetConstructors(oBindingAttr)

        Catch
            Err.Clear()
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Shorthand overload that invokes with public instance binding, the default binder and the
    ''' given arguments.
    ''' </summary>
    Friend Function f_Reflection_ConstructorInfo_Invoke(ByVal oCtor As ConstructorInfo, ByVal ParamArray parameters() As Object) As Object

        Dim oInvokeAttr As BindingFlags = BindingFlags.Instance Or BindingFlags.Public
        Return f_Reflection_ConstructorInfo_Invoke(oCtor, oInvokeAttr, Nothing, parameters)

    End Function

    Friend Function f_Reflection_ConstructorInfo_Invoke(ByVal oCtor As ConstructorInfo,
                                                        ByVal invokeAttr As BindingFlags,
                                                        ByVal binder As Binder,
                                                        ByVal parameters() As Object) As Object

        ' A Nothing constructor, mismatched arguments and a constructor that throws all give
        ' Nothing, so the caller can't tell these cases apart.
        If oCtor Is Nothing Then
            Return Nothing
        End If

        Try

            'Alle Parameter übergeben:
            ' wenn parameters = Nothing
            ' wenn args.Length == 0

            Dim args() As Object = parameters
            If args Is Nothing Then
                args = Array.Empty(Of Object)()
            End If

            ' The Nothing culture makes Invoke use the current thread culture for any argument
            ' conversions.
            Return oCtor.Invoke(invokeAttr, binder, args, Nothing)

        Catch
        End Try
        Return Nothing
    End Function

#End Region

#Region "Object: TryCast (as)"

    ''' <summary>
    ''' TryCast needs the Class constraint; an object of another type, or Nothing, gives Nothing.
    ''' </summary>
    Friend Function f_Object_TryCast(Of T As Class)(ByVal oObject As Object) As T
        Return TryCast(oObject, T)
    End Function

#End Region

#Region "_LateBinding"


    ''' <summary>
    ''' Liest eine Eigenschaft eines Objekts per Name.
    ''' Gleichwertig zu: obj.Property
    ''' </summary>
    Friend Function f_LB_CallByName_Get(ByVal target As Object,
                                        ByVal memberName As String,
                                        ByVal ParamArray args() As Object) As Object
        ' A Nothing target returns Nothing before any late-bound call is tried.
        If target Is Nothing Then Return Nothing


        Try

            Return CallByName(target, memberName, CallType.Get, args)

        Catch
            ' If the property read fails for any reason, the member is retried as a method call
            ' with the same arguments, so a method name also works here; if that fails too, the
            ' result is Nothing.
            Return f_LB_CallByName_Method(target, memberName, args)
        End Try

    End Function


    ''' <summary>
    ''' Ruft eine Methode eines Objekts per Name auf.
    ''' Gleichwertig zu: obj.Method(...)
    ''' </summary>
    Friend Function f_LB_CallByName_Method(ByVal target As Object,
                                           ByVal memberName As String,
                                           ByVal ParamArray args() As Object) As Object

        If target Is Nothing Then Return Nothing

        Try

            Return CallByName(target, memberName, CallType.Method, args)

        Catch
            ' Any failure in the late-bound call, such as a missing member or wrong arguments,
            ' gives Nothing, the same result as a method that returns Nothing.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Setzt eine Eigenschaft eines Objekts per Name.
    ''' Gleichwertig zu: obj.Property = value
    ''' </summary>
    Friend Sub S_LB_CallByName_Set(ByVal target As Object,
                                   ByVal memberName As String,
                                   ByVal value As Object)

        ' A Nothing target, a missing or read-only member, and a failing setter all end in the
        ' Catch, so the caller gets no sign of whether the value was set.
        Try
            CallByName(target, memberName, CallType.Set, value)
        Catch
            Err.Clear()
        End Try

    End Sub


#End Region

End Class
