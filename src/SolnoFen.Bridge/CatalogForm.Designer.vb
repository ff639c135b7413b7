Partial Friend NotInheritable Class CatalogForm
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(x_disposing As Boolean)
        Try
            If x_disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(x_disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer = Nothing

    Friend WithEvents TitleLabel As Label
    Friend WithEvents ModulesGrid As DataGridView
    Friend WithEvents InstallButton As Button
    Friend WithEvents UpdateAllButton As Button
    Friend WithEvents RefreshButton As Button
    Friend WithEvents CloseButton As Button
    Friend WithEvents StatusLabel As Label
    Friend WithEvents LoadProgressBar As ProgressBar

End Class
