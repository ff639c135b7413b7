Namespace Global.SolnoFen.Shield
    ''' <summary>The shared library module that the helper pieces import.</summary>
    Friend Module M_Librarys
    End Module
End Namespace
