Imports Xunit

' Sign-in through the ADirectory stand-in, with the users that Web.config lists, and the session it keeps.
Public Class SesionTests

    ''' <summary>
    ''' Llama returns the text of the &lt;string&gt; element, and that text is JSON, so it is
    ''' deserialized again into the "|"-separated answer that the tests split.
    ''' </summary>
    Private Function Valida(ByVal ps_Usuario As String, ByVal ps_Contrasena As String, ByVal ps_DireccionIp As String, ByVal ps_Consecutivo As String) As String
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of String)(Llama("ValidaUsuarioActiveDirectory", "ps_Usuario", ps_Usuario, "ps_Constrasena", ps_Contrasena, _
                    "Ps_DireccionIp", ps_DireccionIp, "Ps_NombreHost", "equipo", "ps_idioma", "es", "ps_estructura", "menu", "ps_accion", "entrar", _
                    "ps_consecutivo", ps_Consecutivo, "ps_mensaje", ""))
    End Function

    <Fact>
    Public Sub UsuarioListado_EntraYSuSesionQuedaGuardada()
        ' An empty consecutive starts a new session, and the third field of the answer is that
        ' session's consecutive.
        Dim la_Respuesta As String() = Valida("Usuario.Prueba", "Prueba.2026", "127.0.0.10", "").Split("|"c)

        ' The user was sent as "Usuario.Prueba" but comes back as "usuario.prueba", so later
        ' queries match the lowercase form.
        Assert.Equal({"true", "usuario.prueba"}, la_Respuesta.Take(2))
        ' Ejecuta binds la_Respuesta(2) to @p0 and returns the first column of the first row.
        Assert.Equal("127.0.0.10", Ejecuta("SELECT DireccionIp FROM sesiones WHERE Consecutivo = @p0 AND Usuario = 'usuario.prueba'", la_Respuesta(2)))
    End Sub

    <Fact>
    Public Sub ConElConsecutivo_ActualizaLaMismaSesion()
        Dim ls_Consecutivo As String = Valida("usuario.prueba", "Prueba.2026", "127.0.0.11", "").Split("|"c)(2)
        ' The row count is taken before the second sign-in so the later count can show that no
        ' session row was added.
        Dim ll_Sesiones As Long = Ejecuta("SELECT COUNT(*) FROM sesiones")

        ' Sending the consecutive back returns the same consecutive and rewrites that session's
        ' address to 127.0.0.12.
        Assert.Equal("true|usuario.prueba|" + ls_Consecutivo, Valida("usuario.prueba", "Prueba.2026", "127.0.0.12", ls_Consecutivo))
        Assert.Equal(ll_Sesiones, Ejecuta("SELECT COUNT(*) FROM sesiones"))
        Assert.Equal("127.0.0.12", Ejecuta("SELECT DireccionIp FROM sesiones WHERE Consecutivo = @p0", ls_Consecutivo))
    End Sub

    <Fact>
    Public Sub ContrasenaErroneaYUsuarioNoRelacionado_ContestanFalse()
        ' A wrong password and a user who is not listed give different messages, both after
        ' "false|".
        Assert.Equal("false|Usuario o contraseña inválida", Valida("usuario.prueba", "otra", "127.0.0.13", ""))
        Assert.Equal("false|Usuario no relacionado", Valida("usuario.externo", "Externo.2026", "127.0.0.13", ""))
    End Sub

End Class

' Mono has no Service Control Manager nor advapi32: each switch answers its own error message, once the caller's credentials pass.
Public Class ControladorTests

    <Fact>
    Public Sub CadaControlador_PideCredencialesYContestaSuPropioMensajeDeError()
        ' Each name gets the prefix "Controlador" to form the web method name.
        For Each ls_Controlador As String In {"HumidificadorProduccion", "HumidificadorAltoAlcance", "BarometroAltoAlcance", "BarometroBajoAlcance", "BarometroProduccion", _
                                              "HigroAltoAlcance", "HigroBajoAlcance", "HigroProduccion", "ValidacionLecturas"}
            Dim ls_Respuesta As String = Newtonsoft.Json.JsonConvert.DeserializeObject(Of String)(Llama("Controlador" + ls_Controlador, "ps_Idioma", "es", "ps_NoLog", "", _
                                         "ps_Usuario", "usuario.prueba", "ps_Contrasena", "Prueba.2026", "pi_RetVal", "0", "pb_IsMovil", "false"))
            ' With valid credentials the request gets past the permission check and fails when it
            ' tries to reach the service.
            Assert.StartsWith("false|0|Error intentando accesar al ", ls_Respuesta)
            ' The wrong password, sent with pi_RetVal "1", gets the permission-denied answer
            ' instead.
            ls_Respuesta = Newtonsoft.Json.JsonConvert.DeserializeObject(Of String)(Llama("Controlador" + ls_Controlador, "ps_Idioma", "es", "ps_NoLog", "", _
                                         "ps_Usuario", "usuario.prueba", "ps_Contrasena", "otra", "pi_RetVal", "1", "pb_IsMovil", "false"))
            Assert.StartsWith("false|0|Permiso denegado", ls_Respuesta)
        Next
    End Sub

End Class
