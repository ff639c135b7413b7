Imports Inventor

Partial Friend Class InventorHelpers


#Region "		            TG"
#Region "		            TG_Matrix"
#Region "		            TG_Matrix_Transform"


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
