' Stand-in for the client of the organisation's Active Directory sign-in web service (ADirectory).
' The real service can't be had here. This one checks the pair against the users listed in Web.config's
' appSettings, one key a user: key "ADirectory.usuario", value "1|contraseña" (1 related, 0 not related).
Namespace ADirectory
    Public Class ADirectorySoapClient

        ' Answers "1" for a pair that is not listed, "0" for a listed user who is not related, else the user's name.
        Public Function ValidaUsuario(ByVal ps_Usuario As String, ByVal ps_Contrasena As String) As String
            Dim ls_Registro As String = System.Configuration.ConfigurationManager.AppSettings("ADirectory." + ps_Usuario)

            If ls_Registro Is Nothing OrElse ls_Registro.IndexOf("|") < 0 OrElse ls_Registro.Substring(ls_Registro.IndexOf("|") + 1) <> ps_Contrasena Then
                Return "1"
            End If
            If ls_Registro.StartsWith("0") Then
                Return "0"
            End If
            Return ps_Usuario
        End Function

        ' This stand-in holds no channel, so there is nothing to close.
        Public Sub Close()
        End Sub

    End Class
End Namespace
