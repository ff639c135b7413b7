Namespace Global.SolnoFen.Shield
    ''' <summary>The shared library module that the helper pieces import.</summary>
    Friend Module M_Librarys
    End Module

    ''' <summary>The CAD program's process name and the prefix of the warnings about its processes.</summary>
    Friend Module BmConst
        Friend Const InventorProcessString As String = "Inventor"
        Friend Const EmojiMultuple As String = "⚠ "
    End Module
End Namespace
