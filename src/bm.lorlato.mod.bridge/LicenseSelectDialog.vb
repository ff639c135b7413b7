' Shows the available licenses as rows of a grid and reports the user's choice through the two
' callbacks passed to the constructor. The constructor fills the grid, storing each raw key in its
' row's Tag and showing the tokenKey-formatted key instead. A cell click reads that Tag back and
' either activates the license or confirms and resets its activations. The footer button activates
' with an empty key. Both paths close the dialog with OK. Window styling and text fitting run when
' the handle is created and when the form is first shown, and their failures are ignored.
Imports SolnoFen.Common
Imports SolnoFen.Global

' ---------------------------------------------------------------------------- '
Friend NotInheritable Class LicenseSelectDialog

	' Navy accent used for the active plan.
	Private Shared ReadOnly s_Navy As Color = Color.FromArgb(&H0B, &H1B, &H3A)

	' Called with the chosen license key (empty from the footer button).
	Private ReadOnly s_onSignIn As Action(Of String)

	' Called with the license key once resetting its activations is confirmed.
	Private ReadOnly s_onDeactivate As Action(Of String)

	Friend Sub New(ByVal title As String, ByVal candidates As List(Of C_LicenseCandidate), ByVal activeToken As String, ByVal message As String, ByVal tokenKey As Func(Of String, String), ByVal tokenStatus As Func(Of String, Date?, Boolean, String), ByVal onSignIn As Action(Of String), ByVal onDeactivate As Action(Of String), ByVal formIcon As Icon)
		MyBase.New()
		s_onSignIn = onSignIn
		s_onDeactivate = onDeactivate
		Me.InitializeComponent()
		Me.TitleLabel.Text = title
		Try
			If formIcon IsNot Nothing Then Me.Icon = formIcon
		Catch
		End Try
		' A null candidate list is treated as empty, and entries with a null or empty key are
		' skipped, so every row's Tag holds a non-empty key.
		For Each lo_cand As C_LicenseCandidate In If(candidates, New List(Of C_LicenseCandidate)())
			If lo_cand Is Nothing OrElse String.IsNullOrEmpty(lo_cand.Key) Then Continue For
			' The match ignores case, so a candidate key "abc" is marked active when activeToken
			' is "ABC".
			Dim lo_active As Boolean = String.Equals(lo_cand.Key, activeToken, StringComparison.OrdinalIgnoreCase)
			Dim lo_plan As String = If(String.IsNullOrEmpty(lo_cand.PlanLabel), "Plan", lo_cand.PlanLabel)
			Dim lo_status As String = tokenStatus.Invoke(lo_cand.State, lo_cand.GoodUntil, lo_active)
			' The cell order must stay plan, key, status, Activate, Reset, because the click
			' handler recognises the two action cells by column indexes 3 and 4.
			Dim lo_rowIndex As Integer = Me.PlanGrid.Rows.Add(lo_plan, tokenKey.Invoke(lo_cand.Key), lo_status, "Activate", "Reset activations")
			Me.PlanGrid.Rows(lo_rowIndex).Tag = lo_cand.Key
			If lo_active Then
				Me.PlanGrid.Rows(lo_rowIndex).DefaultCellStyle.Font = New Font(Me.PlanGrid.Font, FontStyle.Bold)
				Me.PlanGrid.Rows(lo_rowIndex).Cells(0).Style.ForeColor = s_Navy
			End If
		Next
	End Sub

	Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
		MyBase.OnHandleCreated(e)
		Try
			' If styling fails here, the exception is swallowed and the dialog still opens
			' unstyled.
			M_FormStyle.s_applyWindowChrome(Me)
		Catch
		End Try
	End Sub

	Protected Overrides Sub OnShown(ByVal e As EventArgs)
		MyBase.OnShown(e)
		Try
			M_FormStyle.s_fitTextSweep(Me)
		Catch
		End Try
	End Sub

	' ============================================================================ '
	' Event Handlers (EH)
	' ============================================================================ '

	Private Sub eh_SignInClick(ByVal sender As Object, ByVal e As EventArgs) Handles ContinueButton.Click
		' An empty string lets the caller tell the footer choice apart from a row's Activate,
		' which always passes a non-empty key.
		s_onSignIn?.Invoke(String.Empty)
		Me.DialogResult = DialogResult.OK
		Me.Close()
	End Sub

	Private Sub eh_GridCellClick(sender As Object, e As DataGridViewCellEventArgs) Handles PlanGrid.CellContentClick
		Try
			' Header cells report index -1, so clicks on them are ignored.
			If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
			Dim lo_cId As String = TryCast(Me.PlanGrid.Rows(e.RowIndex).Tag, String)
			If String.IsNullOrEmpty(lo_cId) Then Return
			If e.ColumnIndex = 3 Then
				s_onSignIn?.Invoke(lo_cId)
				Me.DialogResult = DialogResult.OK
				Me.Close()
			ElseIf e.ColumnIndex = 4 Then
				' If the user answers No, nothing is invoked and the dialog stays open.
				Dim lo_confirm As DialogResult = MessageBox.Show(Me, "Reset all device registrations and Activations for this license?" & Environment.NewLine & Environment.NewLine & "It will not reset access to other JALRERIX software.", "Reset activations?", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
				If lo_confirm = DialogResult.Yes Then
					s_onDeactivate?.Invoke(lo_cId)
					Me.DialogResult = DialogResult.OK
					Me.Close()
				End If
			End If
		Catch
		End Try
	End Sub
End Class
' ---------------------------------------------------------------------------- '
