' Gathers small helpers that callers use instead of raw framework calls: rich-text "block"
' editing, string handling, math, machine identification and connectivity checks. Most helpers
' wrap one framework call in Try/Catch and return a neutral fallback (empty string, -1, 0, False
' or Nothing) instead of raising, so a failure looks the same as an empty result. The RichTextBox
' helpers cooperate: text wrapped in "<" and ">" is inserted as a highlighted bold block, and the
' KeyDown handler deletes such a block as a whole. The connection check blocks the caller until
' either pings or an HTTP request finish.
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports System.Globalization
Imports System.Math
Imports SolnoFen
Imports Microsoft.Win32

Partial Friend Class InventorHelpers


#Region "RichTextBox"

    ''' <summary>
    ''' Acts on the current selection or insertion point, so text typed afterwards takes these
    ''' settings. A FontStyle left as Nothing is 0, which is FontStyle.Regular.
    ''' </summary>
    Friend Function f_RichTextBox_ResetFormatting(ByRef oRichTextBox As RichTextBox, Optional oSelectionFont As FontStyle = Nothing) As Boolean
        Try
            ' --- Farbe: Entferne die Hervorhebung ---
            oRichTextBox.SelectionBackColor = Color.White
            oRichTextBox.SelectionColor = Color.Black
            ' Builds the font from the control's base font, so only the style changes, not the
            ' family or size.
            oRichTextBox.SelectionFont = New Font(oRichTextBox.Font, oSelectionFont)
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Selects from "&lt;" to "&gt;" inclusive and deletes it. When backspacing, searchPos is the
    ''' "&gt;" and the scan runs backwards for "&lt;"; otherwise searchPos is the "&lt;" and the
    ''' scan runs forwards for "&gt;". Returns False when either bracket is missing.
    ''' </summary>
    Friend Function f_RichTextBox_RemoveFullBlock(ByVal oRichTextBox As System.Windows.Forms.RichTextBox, ByVal searchPos As Integer, ByVal isBackspacing As Boolean) As Boolean
        Try
            Dim startPos As Integer = -1
            Dim endPos As Integer = -1
            If isBackspacing Then
                endPos = searchPos
                ' LastIndexOf with a start index searches from endPos towards the start of the
                ' text.
                startPos = oRichTextBox.Text.LastIndexOf("<"c, endPos)
            Else
                startPos = searchPos
                endPos = oRichTextBox.Text.IndexOf(">"c, startPos)
            End If

            If startPos > -1 AndAlso endPos > -1 Then
                oRichTextBox.SelectionStart = startPos
                ' The +1 makes the selection include the closing bracket: "<" at 2 and ">" at 4
                ' give length 3.
                oRichTextBox.SelectionLength = (endPos - startPos + 1)
                ' ReadOnly is lifted only for the removal and then restored to its earlier value.
                Dim wasReadOnly = oRichTextBox.ReadOnly
                If wasReadOnly Then
                    oRichTextBox.ReadOnly = False
                End If
                oRichTextBox.SelectedText = String.Empty
                If wasReadOnly Then
                    oRichTextBox.ReadOnly = True
                End If
                Return True
            End If
        Catch
            Err.Clear()
        End Try
        Return False
    End Function


    ''' <summary>
    ''' KeyDown handler that turns Backspace after "&gt;" or Delete before "&lt;" into removal of
    ''' the whole "&lt;...&gt;" block. Example: in "ab&lt;X&gt;c" with the caret at 5, Backspace
    ''' finds "&gt;" at 4 and "&lt;" at 2 and removes "&lt;X&gt;".
    ''' </summary>
    Friend Sub S_RichTextBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Try
            Dim oRichTextBox = DirectCast(sender, RichTextBox)
            ' Behandeln beim backSpace und Bearbeiten
            If e.KeyCode = Keys.Back OrElse e.KeyCode = Keys.Delete Then
                Dim currentPos = oRichTextBox.SelectionStart
                If e.KeyCode = Keys.Back AndAlso currentPos > 0 Then
                    ' Backspace needs a character before the caret, so currentPos > 0 guards index
                    ' -1; Delete is likewise guarded by currentPos < TextLength.
                    If oRichTextBox.Text(currentPos - 1) = ">"c Then
                        f_RichTextBox_RemoveFullBlock(oRichTextBox, currentPos - 1, True)
                        ' Handled stops the control's default one-character delete from running
                        ' after the block has been removed.
                        e.Handled = True
                    End If
                ElseIf e.KeyCode = Keys.Delete AndAlso currentPos < oRichTextBox.TextLength Then
                    If oRichTextBox.Text(currentPos) = "<"c Then
                        f_RichTextBox_RemoveFullBlock(oRichTextBox, currentPos, False)
                        e.Handled = True
                    End If
                End If
            End If
            ' Runs after every key, so newly typed text never inherits the block highlight.
            f_RichTextBox_ResetFormatting(oRichTextBox)
        Catch
            Err.Clear()
        End Try
    End Sub


    ''' <summary>
    ''' Inserts oText at the caret as a highlighted bold block, then resets formatting so that later
    ''' typing is plain. Read-only controls are made editable for the insert and restored
    ''' afterwards, including when an exception occurs.
    ''' </summary>
    Friend Function f_RichTextBox_InsertBlock(ByRef oRichTextBox As RichTextBox, ByVal oText As String) As Boolean
        Dim isReadOnly As Boolean = False
        Try
            isReadOnly = oRichTextBox.ReadOnly
            If isReadOnly Then
                oRichTextBox.ReadOnly = False
            End If
            Dim currentPos = oRichTextBox.SelectionStart
            ' Formatting is set before the text is assigned, so the inserted text takes these
            ' colours and the bold style.
            oRichTextBox.SelectionBackColor = Color.LightSteelBlue
            oRichTextBox.SelectionColor = Color.DarkBlue
            oRichTextBox.SelectionFont = New Font(oRichTextBox.Font, FontStyle.Bold)
            oRichTextBox.SelectedText = oText
            f_RichTextBox_ResetFormatting(oRichTextBox)
            ' After the insert the selection is empty at the end of the block. Assigning an empty
            ' string there changes no text, while the reset formatting stays in place for the
            ' caret.
            oRichTextBox.SelectedText = String.Empty
            ' Only an editable control gets focus back; a read-only one is just locked again.
            If isReadOnly Then
                oRichTextBox.ReadOnly = True
            Else
                oRichTextBox.Focus()
            End If
            Return True
        Catch
            Err.Clear()
            Try
                If isReadOnly Then
                    oRichTextBox.ReadOnly = True
                End If
            Catch
                Err.Clear()
            End Try
        End Try
        Return False
    End Function

#End Region

#Region "String"

    ''' <summary>
    ''' Has no Try, so a Nothing string raises. A count at or above the length returns the whole
    ''' string.
    ''' </summary>
    Friend Function f_String_Get_the_first_chars(oString As String, oNoOFChars As Integer) As String
        If oString.Length <= oNoOFChars Then
            Return oString
        End If
        Return oString.Substring(0, oNoOFChars)
    End Function
    ''' <summary>
    ''' An index past the end or below zero returns an empty string instead of raising.
    ''' </summary>
    Friend Function f_String_Substring(oText As String, oIndex As Integer) As String
        Try
            Return oText.Substring(oIndex)
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Nothing as text or as search value gives -1, the same as "not found". The same holds for
    ''' f_String_FirstIndexOf below.
    ''' </summary>
    Friend Function f_String_LastIndexOf(oText As String, oSearchChar As String) As Integer
        Try
            Return oText.LastIndexOf(oSearchChar)
        Catch
            Err.Clear()
        End Try
        Return -1
    End Function

    Friend Function f_String_FirstIndexOf(oText As String, oSearchChar As String) As Integer
        Try
            Return oText.IndexOf(oSearchChar)
        Catch
            Err.Clear()
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' True only for text that has at least one non-whitespace character; Nothing, "" and "   " all
    ''' give False.
    ''' </summary>
    Friend Function f_String_IsNotEmptyAndNotNothing(oString As String) As Boolean
        Try
            If String.IsNullOrEmpty(oString) Then Return False
            ' Whitespace-only text also counts as empty; the check above catches only Nothing and
            ' "".
            If String.IsNullOrWhiteSpace(oString) Then Return False
        Catch
            Err.Clear()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Drops the last "\" and everything after it, so "C:\a\b.txt" becomes "C:\a". With no
    ''' backslash, Remove(-1) raises and the result is an empty string.
    ''' </summary>
    Friend Function f_String_Get_Previous_Path(oCurrentPath As String) As String

        If Not f_String_IsNotEmptyAndNotNothing(oCurrentPath) Then
            Return String.Empty
        End If

        Try

            Dim iCountChars As Integer = oCurrentPath.Length
            Dim ioPos As Integer = oCurrentPath.LastIndexOf("\")
            Return oCurrentPath.Remove(ioPos)
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function


    ''' <summary>
    ''' CInt uses the current culture and rounds to even: "2.5" gives 2 and "3.5" gives 4. On
    ''' failure the ByRef target keeps its old value and False is returned.
    ''' </summary>
    Friend Function f_String_ConvertTo_Integer(oStrValue As String, ByRef oINteger As Integer) As Boolean
        Try
            Dim x = CInt(oStrValue)
            oINteger = x
            Return True
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Blank values never match, not even each other. Otherwise an exact match wins, and unless
    ''' oSensetive is set, "Abc" and "aBC" match by comparing lower-cased copies.
    ''' </summary>
    Friend Function f_String_Compare_2Value(oVal1 As String, oVal2 As String, Optional oSensetive As Boolean = False) As Boolean

        'Prüfen ob die Werte nicht leer sind
        If Not f_String_IsNotEmptyAndNotNothing(oVal1) Then
            Return False
        End If

        If Not f_String_IsNotEmptyAndNotNothing(oVal2) Then
            Return False
        End If

        ' Wenn beide gleich sind
        If oVal1 = oVal2 Then
            Return True
        End If

        'Wenn Gleich sein oll, die gleiche Grossschreibung
        If oSensetive Then
            Return False
        End If

        Return f_String_ToLower(oVal1) = f_String_ToLower(oVal2)

    End Function


    ''' <summary>
    ''' Unlike f_String_Compare_2Value, this matches two Nothing values and two empty strings, and
    ''' it ignores case by default through the ordinal comparison.
    ''' </summary>
    Friend Function f_String_Equals(A As String, B As String, Optional oStringComparison As StringComparison = StringComparison.OrdinalIgnoreCase) As Boolean
        Try
            Return String.Equals(A, B, oStringComparison)
        Catch
            Err.Clear()
        End Try
        Return False
    End Function

    Friend Function f_String_ToLower(oString As String) As String
        Try
            Return oString.ToLower
        Catch
            Err.Clear()
        End Try

        Return String.Empty
    End Function


    ''' <summary>
    ''' A negative count, the default, cuts from oStartIndex to the end. An index or count out of
    ''' range gives an empty string.
    ''' </summary>
    Friend Function f_String_Remove(oText As String, oStartIndex As Integer, Optional oNrOfCharsToDelete As Integer = -1) As String
        Try
            If oNrOfCharsToDelete < 0 Then
                Return oText.Remove(oStartIndex)
            End If

            Return oText.Remove(oStartIndex, oNrOfCharsToDelete)
        Catch
            Err.Clear()
        End Try

        Return String.Empty
    End Function


    ''' <summary>
    ''' Returns True only when oOldChars occurs and a replacement was done. Otherwise
    ''' oReturnedString gets the input unchanged and the result is False. A Nothing oNewChars
    ''' deletes the matches.
    ''' </summary>
    Friend Function f_String_ReplaceCharsInString(oInputStr As String, ByRef oReturnedString As String, _
                                                  oOldChars As String, Optional oNewChars As String = Nothing, _
                                                  Optional oCaseSensitive As Boolean = True) As Boolean

        Try
            'wenn String enthällt
            If f_String_Contains(oInputStr, oOldChars, oCaseSensitive) Then

                If oCaseSensitive Then
                    oReturnedString = oInputStr.Replace(oOldChars, oNewChars)
                Else
                    ' Escaping makes the regex match oOldChars literally, so characters such as
                    ' "." or "(" are not treated as patterns.
                    Dim OldString As String = System.Text.RegularExpressions.Regex.Escape(oOldChars)
                    oReturnedString = System.Text.RegularExpressions.Regex.Replace(oInputStr, OldString, If(oNewChars, String.Empty), Text.RegularExpressions.RegexOptions.IgnoreCase)
                End If

                Return True

            Else
                oReturnedString = oInputStr
            End If
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

    Friend Function f_String_Replace(oOriginalText As String, oOldChars As String, Optional oNewChars As String = Nothing) As String
        Try
            Return oOriginalText.Replace(oOldChars, oNewChars)
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' NoInlining keeps this method as its own stack frame, so GetCallingAssembly reports the
    ''' assembly that called it. Example: name "Logo", extension ".png", caller assembly "Foo" gives
    ''' "Foo_Resources_Logo.png".
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Friend Function f_String_Resources_AddAssemblyNameToResourceName(oName As String, Optional oExtension As String = "") As String
        Try
            Dim asm = System.Reflection.Assembly.GetCallingAssembly()
            Return If(asm Is Nothing, String.Empty, asm.GetName().Name) & "_Resources_" & oName & oExtension
        Catch
            Err.Clear()
        End Try
        ' On failure the bare name is returned, without the assembly prefix.
        Return oName
    End Function


    Friend Function f_String_Trim(oOriginalText As String) As String
        Try
            Return oOriginalText.Trim
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' The case-insensitive path lowercases both strings before Contains. A Nothing for either
    ''' argument ends in the Catch and gives False.
    ''' </summary>
    Friend Function f_String_Contains(oTSeting As String, oTValue As String, Optional oCaseSensitive As Boolean = True) As Boolean
        Try
            If oCaseSensitive Then
                Return oTSeting.Contains(oTValue)
            Else
                Dim xLc As String = oTSeting.ToLower
                Dim iLc As String = oTValue.ToLower
                Return xLc.Contains(iLc)
            End If
        Catch
            Err.Clear()
        End Try

        Return False
    End Function

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Friend Function f_String_UpdateProgressMsg(Optional oTMsg As String = "", Optional oTi As Integer = 0, Optional oTCount As Integer = 0, Optional oTDigit As Integer = 0) As String
        Try
            Dim aAssemblyName As String = f_CallingAssemblyDisplayName()
            Dim aMsg As String
            ' With no count or no index, only the plain message follows the prefix. Otherwise the
            ' percentage text from f_String_StatusBar_ProcentToText is used. Both results share
            ' the same prefix and suffix.
            If oTCount = 0 Or oTi = 0 Then
                aMsg = aAssemblyName & StringLookup.GetString(-703980872) & oTMsg
            Else
                aMsg = aAssemblyName & StringLookup.GetString(-703980872) & f_String_StatusBar_ProcentToText(oTMsg, oTi, oTCount, oTDigit)
            End If
            Return aMsg & StringLookup.GetString(-703980881)
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Puts the value from f_Math_GetProcent for oTi of oTCount, with oTDigit passed on, before a
    ''' separator and the message.
    ''' </summary>
    Friend Function f_String_StatusBar_ProcentToText(Optional oTMsg As String = "", Optional oTi As Integer = 0, Optional oTCount As Integer = 0, Optional oTDigit As Integer = 0) As String
        Try
            Return f_Math_GetProcent(oTi, oTCount, oTDigit).ToString() & StringLookup.GetString(-703962905) & oTMsg
        Catch
            Err.Clear()
        End Try
        Return String.Empty
    End Function

#End Region

#Region "List"

    ''' <summary>
    ''' Adds items in order and skips any already present, including repeats within oItems itself,
    ''' because each added item is checked for the next one.
    ''' </summary>
    Friend Sub S_List_Add_strings_to_list(ByRef oList As List(Of String), oItems As String())
        For Each oItem As String In oItems
            If Not oList.Contains(oItem) Then
                oList.Add(oItem)
            End If
        Next
    End Sub

#End Region

#Region "System"

    Friend Function f_System_Globalization_CultureInfo_InvariantCulture() As CultureInfo
        Try
            Return CultureInfo.InvariantCulture
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads one value from the 64-bit registry view of the local machine hive, even in a 32-bit
    ''' process, and returns it trimmed and upper-cased.
    ''' </summary>
    Friend Function f_System_GetMachineID() As String
        Try
            Dim aKeyPath As String = StringLookup.GetString(-703962980)
            Dim aValueName As String = StringLookup.GetString(-703962954)
            Using aBaseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                Using aSubKey As RegistryKey = aBaseKey.OpenSubKey(aKeyPath)
                    If aSubKey IsNot Nothing Then
                        Dim aValue As Object = aSubKey.GetValue(aValueName)
                        If aValue IsNot Nothing Then
                            Return aValue.ToString().Trim().ToUpper()
                        End If
                    End If
                End Using
            End Using
        Catch
            ' An exception during the registry read falls back to the hashed machine name, while a
            ' missing key or value falls through to the fixed string below.
            Return f_System_Environment_MachineName()
        End Try
        Return StringLookup.GetString(-703962972)
    End Function

    ''' <summary>
    ''' Returns the hash code of the machine name formatted with a looked-up format string, not the
    ''' name itself.
    ''' </summary>
    Friend Function f_System_Environment_MachineName() As String
        Try
            Return Environment.MachineName.GetHashCode().ToString(StringLookup.GetString(-703979499))
        Catch
            Err.Clear()
        End Try
        Return StringLookup.GetString(-703962972)
    End Function

    ''' <summary>
    ''' Nothing, DBNull and blank or whitespace strings count as void; any other value, including 0
    ''' or False, does not.
    ''' </summary>
    Friend Function f_Value_IsVoid(oValue As Object) As Boolean
        Try
            If oValue Is Nothing Then Return True
            If Convert.IsDBNull(oValue) Then Return True
            If TypeOf oValue Is String AndAlso Not f_String_IsNotEmptyAndNotNothing(CStr(oValue)) Then Return True
            Return False
        Catch
            Err.Clear()
        End Try
        Return True
    End Function

#End Region

#Region "MathFunktions"

    Friend Function f_Math_ABSValue(ByVal oCorVal As Double) As Double

        Try

            Return Abs(oCorVal)


        Catch
            Err.Clear()
        End Try

        Return 0.0

    End Function


    Friend Function f_Math_ConvertToDecimal(oVal As Object) As Decimal
        Try
            Return Convert.ToDecimal(oVal)
        Catch
            Err.Clear()
        End Try
        Return Decimal.Zero
    End Function

    ''' <summary>
    ''' Rounds upwards at the given decimal place by scaling with 10^oDigits. Example: 1.231 with 2
    ''' digits gives 123.1, ceiling 124, result 1.24. Zero or negative digits round up to a whole
    ''' number.
    ''' </summary>
    Friend Function f_Math_Ceil(oVal As Double, Optional oDigits As Integer = 2) As Double
        Dim x As Integer = 1
        If oDigits > 0 Then
            For i = 1 To oDigits
                x = x * 10
            Next
        End If
        Return CeilingValue(oVal * x) / x

    End Function

    Private Function CeilingValue(a As Double) As Double
        Try
            Return Math.Ceiling(a)
        Catch
            Err.Clear()
        End Try
        Return 0.0

    End Function

    ''' <summary>
    ''' Math.Round uses rounding to even at the midpoint, so 2.5 with 0 decimals gives 2. Decimals
    ''' outside 0 to 15 make it raise, and the result is 0.0.
    ''' </summary>
    Friend Function f_Math_Round(oVal As Double, Optional oDecimals As Integer = 3) As Double
        Try
            Return Math.Round(oVal, oDecimals)
        Catch
            Err.Clear()
        End Try
        Return 0.0
    End Function


    ''' <summary>
    ''' Conversion failures return 0, which callers cannot tell apart from a real 0.
    ''' </summary>
    Friend Function f_Math_ConvertToInteger(oExpression As Object) As Integer
        Try
            Return CInt(oExpression)
        Catch
            Err.Clear()
        End Try
        Return 0
    End Function


    ''' <summary>
    ''' Checks each array on its own: all X values must be identical, and likewise Y and Z when
    ''' given. Values are not compared across arrays, and no tolerance is used. An empty or Nothing
    ''' oTX ends in the Catch and gives False.
    ''' </summary>
    Friend Function f_Math_ValuesAreEqual(oTX As Double(), Optional oTY As Double() = Nothing, Optional oTZ As Double() = Nothing) As Boolean
        Try

            If Not AllValuesEqual(oTX) Then Return False

            If oTY IsNot Nothing Then
                If Not AllValuesEqual(oTY) Then Return False
            End If

            If oTZ IsNot Nothing Then
                If Not AllValuesEqual(oTZ) Then Return False
            End If

            Return True
        Catch
            Err.Clear()
        End Try

        Return False
    End Function


    ''' <summary>
    ''' The difference must be strictly below tol: 1.00005 against 1 is equal, while a difference of
    ''' exactly 0.0001 is not.
    ''' </summary>
    Friend Function f_Math_IsEqual(val1 As Double, val2 As Double, Optional tol As Double = 0.0001) As Boolean
        Try
            Return f_Math_ABSValue(val1 - val2) < tol
        Catch
            Err.Clear()
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Compares every element with the first one by exact equality. An empty array raises when it
    ''' reads index 0.
    ''' </summary>
    Private Function AllValuesEqual(oValues As Double()) As Boolean
        Dim OldVal As Double = oValues(0)
        For Each myDouble In oValues
            If myDouble <> OldVal Then
                Return False
            End If
        Next
        Return True
    End Function


    ''' <summary>
    ''' Multiplies by pi/180, so 180 gives about 3.14159.
    ''' </summary>
    Friend Function f_Math_ConvertdegreesToRadians(ByVal oRotationAngleDegrees As Double) As Double
        Dim Pi_ As Double = 3.14159265358979 / 180
        Return oRotationAngleDegrees * Pi_
    End Function


    ''' <summary>
    ''' Atan(1) is pi/4, so each count adds 45 degrees in radians: a count of 2 gives pi/2.
    ''' </summary>
    Friend Function f_Math_RotationAngle_By45(Optional oCount As Integer = 1) As Double
        Return oCount * Atan(1)
    End Function


    Friend Function f_Math_PI() As Double
        Try
            Return Math.PI
        Catch
            Err.Clear()
        End Try
        Return 0.0
    End Function

    Friend Function f_Math_Cos(AngleRad As Double) As Double
        Try
            Return Math.Cos(AngleRad)
        Catch
            Err.Clear()
        End Try
        Return 0.0
    End Function

    Friend Function f_Math_Sin(AngleRad As Double) As Double
        Try
            Return Math.Sin(AngleRad)
        Catch
            Err.Clear()
        End Try
        Return 0.0
    End Function


    ''' <summary>
    ''' With Object arguments the Max overload is chosen at run time from the actual types. When
    ''' none fits, Nothing is returned; f_Math_Min works the same way.
    ''' </summary>
    Friend Function f_Math_Max(oBJ1 As Object, oBJ2 As Object) As Object
        Try
            Return System.Math.Max(oBJ1, oBJ2)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_Math_Min(oBJ1 As Object, oBJ2 As Object) As Object
        Try
            Return System.Math.Min(oBJ1, oBJ2)
        Catch
            Err.Clear()
        End Try
        Return Nothing
    End Function

    Friend Function f_Math_IsNumeric(oValue As Object) As Boolean
        Try
            Return IsNumeric(oValue)
        Catch
            Err.Clear()
        End Try
        Return False
    End Function


    ''' <summary>
    ''' "D" pads with leading zeros to the given width but never cuts: 7 with 3 digits gives "007",
    ''' and 12345 stays "12345".
    ''' </summary>
    Friend Function f_Math_FormatNumber(number As Integer, Optional digits As Integer = 3) As String
        Return number.ToString("D" & digits)
    End Function


    ''' <summary>
    ''' Counts decimal digits: 120 gives floor(2.08)+1 = 3, 1000 gives 4, and anything up to 1 gives
    ''' 1. Its result fits the digits argument of f_Math_FormatNumber.
    ''' </summary>
    Friend Function f_Math_GetRequiredDigits(totalCount As Integer) As Integer
        If totalCount <= 1 Then Return 1
        Return CInt(Math.Floor(Math.Log10(totalCount))) + 1
    End Function

#End Region

#Region "Internet"

    ''' <summary>
    ''' Blocks the calling thread until the check completes. Task.Run keeps the awaited work off the
    ''' caller's synchronization context. An exception from the HTTP path is not caught here and
    ''' comes out of .Result as an AggregateException.
    ''' </summary>
    Friend Function f_Internet_Connection_Check(Optional oWithMsg As Boolean = False, Optional oCheckPing As Boolean = True) As Boolean
        Dim aReturnValue As Boolean = Task.Run(Async Function() Await CheckConnectionAsync(oCheckPing)).Result

        If Not aReturnValue And oWithMsg Then
            S_Msgbox("connection failed", MsgBoxStyle.Information, "No Internet Connection")
        End If

        Return aReturnValue
    End Function

    ''' <summary>
    ''' The ping branch runs synchronously despite the Async signature. The HTTP branch counts only
    ''' status 204 as connected; any other status gives False.
    ''' </summary>
    Private Async Function CheckConnectionAsync(oCheckPing As Boolean) As Task(Of Boolean)

        If Not oCheckPing Then
            Using aClient As New Net.Http.HttpClient()
                Using aResponse = Await aClient.GetAsync("http://google.com/generate_204")
                    Return aResponse.StatusCode = 204
                End Using
            End Using
        Else
            Return f_Connection_Ping_Check()
        End If

    End Function

    ''' <summary>
    ''' Pings two public hosts in turn with a 5000 ms timeout each and stops at the first success.
    ''' An exception for one host moves on to the next, so the worst case waits for both timeouts
    ''' before returning False.
    ''' </summary>
    Friend Function f_Connection_Ping_Check() As Boolean

        Dim hostnames As String() = {"8.8.8.8", "1.1.1.1"}

        For Each hostname In hostnames
            Try
                Using ping As New Ping()
                Dim reply As PingReply = ping.Send(hostname, 5000)

                If reply.Status = IPStatus.Success Then
                    ' (Ping was successful to hostname)
                    Return True
                End If
                End Using

            Catch
                Err.Clear()
            End Try
        Next
        Return False
    End Function

#End Region

End Class
