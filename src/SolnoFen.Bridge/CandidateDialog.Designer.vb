Partial Friend NotInheritable Class CandidateDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>Required designer variable.</summary>
    Private components As System.ComponentModel.IContainer = Nothing

    ''' <summary>
    ''' Clean up any resources being used.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    '--- Layout panels ---
    Friend WithEvents m_headerPanel As System.Windows.Forms.Panel
    Friend WithEvents m_labelMessage As System.Windows.Forms.Label
    Friend WithEvents m_labelDialogTitle As System.Windows.Forms.Label
    Friend WithEvents m_contentPanel As System.Windows.Forms.Panel
    Friend WithEvents m_gridPanel As System.Windows.Forms.Panel

    '--- Candidate grid ---
    Friend WithEvents m_gridCandidates As System.Windows.Forms.DataGridView

    '--- Buttons ---
    Friend WithEvents m_buttonPanel As System.Windows.Forms.Panel
    Friend WithEvents m_buttonOk As System.Windows.Forms.Button
    Friend WithEvents m_buttonCancel As System.Windows.Forms.Button

    '--- Grid columns ---
    Friend WithEvents m_colPlan As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents m_colKey As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents m_colStatus As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents m_colActivate As System.Windows.Forms.DataGridViewButtonColumn
    Friend WithEvents m_colRemove As System.Windows.Forms.DataGridViewButtonColumn

End Class
