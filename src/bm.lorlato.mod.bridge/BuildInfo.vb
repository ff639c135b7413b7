Friend NotInheritable Class BuildInfo

    ''' <summary>
    ''' Each value is computed once, on first use of the class, and never refreshed.
    ''' </summary>
    Friend Shared ReadOnly ProductName As String = f_GetAppName()
    Friend Shared ReadOnly VersionText As String = f_GetVersion()
    Friend Shared ReadOnly BuildStamp As String = f_GetAssemblyVersion()

    Public Sub New()
    End Sub

    Private Shared Function f_GetAppName() As String
        Return "LORLATO-VAULT-INV" ' à paraméter
    End Function

    Private Shared Function f_GetVersion() As String
        Try
            Dim verInfo As Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
            If verInfo IsNot Nothing Then
                Return String.Format("v{0}.{1}.{2}", verInfo.Major, verInfo.Minor, verInfo.Build)
            End If
        Catch ex As Exception
        End Try
        Return "v0.0"
    End Function

    Private Shared Function f_GetAssemblyVersion() As String
        Try
            Dim versionAtt() As Object
            Dim plusIndex As Integer
            Dim verAss As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()

            versionAtt = verAss.GetCustomAttributes(GetType(Reflection.AssemblyInformationalVersionAttribute), False)

            If versionAtt IsNot Nothing AndAlso versionAtt.Length > 0 Then
                Dim fullVersion As String = CType(versionAtt(0), Reflection.AssemblyInformationalVersionAttribute).InformationalVersion

                If Not String.IsNullOrEmpty(fullVersion) Then
                    ' Keeps only the text after "+", e.g. "1.4.0+abc123" gives "abc123"; with no
                    ' "+" or nothing after it, the assembly file's write time is used.
                    plusIndex = fullVersion.IndexOf("+"c)
                    If plusIndex > -1 AndAlso plusIndex < fullVersion.Length - 1 Then
                        Return fullVersion.Substring(plusIndex + 1)
                    End If
                End If
            End If

            Try
                Return System.IO.File.GetLastWriteTime(verAss.Location).ToString("yyyy-MM-dd HH-mm-ss")
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try
        ' Reached only when both the attribute and the file time fail.
        Return "0000-00-00 00-00-00"
    End Function

    ''' <summary>
    ''' Fonction qui permet de créer une version plus propre et plus cohérente
    ''' </summary>
    Friend Shared Function GetVersionLabel() As String
        ' Gives e.g. "FW LORLATO-VAULT-360 v2.3.1 rev abc123".
        Return String.Format("{0} {1} {2} {3} {4}", "FW", "LORLATO-VAULT-360", VersionText, "rev", BuildStamp)
    End Function

End Class
