' Shows license candidates in a grid, one row per candidate that has a key. The caller's functions
' mask each key and format its status. The raw key stays in the row Tag, and the row matching the
' active key is bolded. Window styling runs later from the handle-created and shown overrides, and
' its failures are ignored.
Imports SolnoFen.Common
Imports SolnoFen.[Global]

''' <summary>Lists the available license candidates; the active one is highlighted.</summary>
Partial Friend NotInheritable Class CandidateDialog

    Private ReadOnly attOnActivate As Action(Of String)
    Private ReadOnly attOnRemove As Action(Of String)
    ''' <summary>
    ''' Accent colour for the first cell of the active row; shared by all instances.
    ''' </summary>
    Private Shared ReadOnly attAccent As System.Drawing.Color = System.Drawing.Color.FromArgb(11, 27, 58)

    Friend Sub New(title As String,
                   candidates As List(Of C_LicenseCandidate),
                   activeKey As String,
                   subtitle As String,
                   maskKey As Func(Of String, String),
                   formatStatus As Func(Of String, Date?, Boolean, String),
                   onActivate As Action(Of String),
                   onRemove As Action(Of String),
                   windowIcon As System.Drawing.Icon)
        attOnActivate = onActivate
        attOnRemove = onRemove
        InitializeComponent()
        ' Set after InitializeComponent, since the label exists only once the designer code has
        ' run.
        m_labelDialogTitle.Text = title

        Try
            If windowIcon IsNot Nothing Then
                MyBase.Icon = windowIcon
            End If
        Catch
        End Try

        ' A Nothing list is treated as empty, which gives a dialog with no rows.
        For Each candidate As C_LicenseCandidate In If(candidates, New List(Of C_LicenseCandidate)())
            If candidate IsNot Nothing AndAlso Not String.IsNullOrEmpty(candidate.Key) Then
                ' Matching ignores case, so an active key "ab12" marks a candidate keyed "AB12";
                ' every matching candidate is highlighted.
                Dim isActive As Boolean = String.Equals(candidate.Key, activeKey, StringComparison.OrdinalIgnoreCase)
                Dim planText As String = If(String.IsNullOrEmpty(candidate.PlanLabel), StringResolver.Resolve(-2098233343), candidate.PlanLabel)
                Dim statusText As String = formatStatus(candidate.State, candidate.GoodUntil, isActive)
                Dim rowIndex As Integer = m_gridCandidates.Rows.Add(planText, maskKey(candidate.Key), statusText, StringResolver.Resolve(-2098238493), StringResolver.Resolve(-2098232904))
                ' The grid shows only the masked key, so the unmasked key is kept on the row
                ' itself.
                m_gridCandidates.Rows(rowIndex).Tag = candidate.Key
                If isActive Then
                    m_gridCandidates.Rows(rowIndex).DefaultCellStyle.Font = New System.Drawing.Font(m_gridCandidates.Font, System.Drawing.FontStyle.Bold)
                    m_gridCandidates.Rows(rowIndex).Cells(0).Style.ForeColor = attAccent
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Chrome is applied only once the window handle exists; a failure here still lets the dialog
    ''' open.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        Try
            M_FormStyle.s_applyWindowChrome(Me)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Text fitting runs after the form is first displayed; failures are ignored.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Try
            M_FormStyle.s_fitTextSweep(Me)
        Catch
        End Try
    End Sub

End Class
