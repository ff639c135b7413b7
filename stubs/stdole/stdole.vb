' Stand-in for the OLE picture interface of the stdole interop assembly (a COM type of the Windows
' shell, not served here): only the members that the code reads.
Namespace Global.stdole
    Public Interface IPictureDisp
        ReadOnly Property Handle As Integer
        ReadOnly Property hPal As Integer
        ReadOnly Property Type As Short
    End Interface
End Namespace
