Imports Inventor

Partial Friend Class InventorHelpers


#Region "		            TG"
#Region "		            TG_Matrix"
#Region "		            TG_Matrix_Transform"

    ''' <summary>
    ''' Win32 DestroyIcon frees an icon handle owned by unmanaged code. The garbage collector never
    ''' releases such handles, so each one needs an explicit call.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Auto)>
    Private Shared Function DestroyIcon(p0 As IntPtr) As Boolean
    End Function

#End Region
#Region "		            TG_Matrix_Transform_ApplyToMatrix"

#End Region
#Region "		            TG_Object_Transform"

#End Region
#Region "		            TG_Object_Transform_Translate"

#End Region
#Region "		            TG_Vector"
#Region "		            TG_Vector_Angle"

#End Region
#End Region
#End Region
#End Region

End Class
