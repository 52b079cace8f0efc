Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Security.Principal
Imports System.Runtime.InteropServices

''' <summary>
''' Serves laboratory environmental readings and statistics over ASMX SOAP, handles user login with
''' session recording, and lets authorised users query or toggle the Windows services behind lab
''' instruments. Each reading method builds a c_cn_graficacondicionesambientales object, forwards
''' its arguments unchanged, and turns the returned sResultDt into text: dtValor as JSON when
''' IsValid is set, otherwise Message. Login runs f_valida_usuario against the ADirectory SOAP
''' service, then CreaActualizaSesionUsuario. Each controller method checks the caller's
''' credentials, impersonates a fixed account through impersonateValidUser, works a
''' ServiceController, and then reverts through undoImpersonation. The impersonationContext field
''' carries the impersonation between those steps.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class wsmmonitoreo
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns temperature readings for one laboratory between two dates. On success the caller
    ''' gets dtValor serialized by Json.NET. When the business layer sets IsValid = False, the
    ''' caller gets its Message as plain text, not JSON-encoded, so clients must tell the two reply
    ''' shapes apart, for example by checking for a leading "false|". pb_RealCorregida is declared
    ''' As String here, unlike the Boolean of the statistics methods, so any text a client sends is
    ''' accepted and passed on unchanged.
    ''' </summary>
    <WebMethod()> _
    Public Function temperatura(ByVal ps_IdLaboratorio As String, _
                                ByVal ps_FechaInicial As String, _
                                ByVal ps_FechaFinal As String, _
                                ByVal ps_Idioma As String, _
                                ByVal ps_TipoMonitoreo As String, _
                                ByVal pb_RealCorregida As String, _
                                ByVal ps_NoLog As String, _
                                ByVal ps_Usuario As String,
                                ByVal pb_IsMovil As Boolean) As String
        ' A fresh business-layer instance is created on every call, and this method keeps no
        ' reference to it after returning. It is built outside the Try, so a failure in its
        ' constructor is not turned into a "false|" message.
        Dim lo_Graficas As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = Nothing

        Try
            lr_ResultDt.Message = "true|"
            lr_ResultDt.IsValid = True

            ' All arguments are positional and forwarded in declaration order. A change to the
            ' business-layer signature must be mirrored here and in every wrapper that shares it.
            lr_ResultDt = lo_Graficas.RecuperaTemperatura(ps_IdLaboratorio, _
                                                          ps_FechaInicial, _
                                                          ps_FechaFinal, _
                                                          ps_Idioma, _
                                                          ps_TipoMonitoreo, _
                                                          pb_RealCorregida, _
                                                          ps_NoLog, _
                                                          ps_Usuario,
                                                          pb_IsMovil)
            ' The branch follows IsValid as set by the business layer, not whether dtValor holds
            ' any rows, so a valid but empty result is still serialized. If dtValor is Nothing,
            ' Json.NET writes the text null.
            If lr_ResultDt.IsValid Then
                Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.dtValor)
            Else
                ' This Message is whatever the business layer produced. It is returned raw, so its
                ' prefix and wording are decided there, not here.
                Return lr_ResultDt.Message
            End If
        Catch ex As Exception
            ' Any exception inside the Try becomes a "false|" message with the exception text
            ' trimmed and appended. For example, a timeout message "Timeout " gives "false|Error
            ' recuperando lecturas de temperatura Timeout".
            lr_ResultDt.Message = "false|Error recuperando lecturas de temperatura " + ex.Message.Trim
            Return lr_ResultDt.Message
        End Try
    End Function

    ''' <summary>
    ''' Humidity counterpart of temperatura. It forwards the same nine arguments in the same order
    ''' to RecuperaHumedad and returns JSON rows on success or the plain Message otherwise. Like
    ''' temperatura, it takes pb_RealCorregida as a String.
    ''' </summary>
    <WebMethod()> _
    Public Function humedad(ByVal ps_IdLaboratorio As String, _
                                ByVal ps_FechaInicial As String, _
                                ByVal ps_FechaFinal As String, _
                                ByVal ps_Idioma As String, _
                                ByVal ps_TipoMonitoreo As String, _
                                ByVal pb_RealCorregida As String, _
                                ByVal ps_NoLog As String, _
                                ByVal ps_Usuario As String,
                                ByVal pb_IsMovil As Boolean) As String

        Dim lo_Graficas As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = Nothing

        Try
            lr_ResultDt.Message = "true|"
            lr_ResultDt.IsValid = True

            ' The call's argument list must stay aligned with RecuperaHumedad's parameter order,
            ' since nothing here maps arguments by name.
            lr_ResultDt = lo_Graficas.RecuperaHumedad(ps_IdLaboratorio, _
                                                          ps_FechaInicial, _
                                                          ps_FechaFinal, _
                                                          ps_Idioma, _
                                                          ps_TipoMonitoreo, _
                                                          pb_RealCorregida, _
                                                          ps_NoLog, _
                                                          ps_Usuario, pb_IsMovil)
            If lr_ResultDt.IsValid Then
                Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.dtValor)
            Else
                Return lr_ResultDt.Message
            End If
        Catch ex As Exception
            ' The error text names humidity, so a client that shows Message can tell which series
            ' failed when it loads several at once.
            lr_ResultDt.Message = "false|Error recuperando lecturas de humedad " + ex.Message.Trim
            Return lr_ResultDt.Message
        End Try
    End Function

    ''' <summary>
    ''' Pressure readings differ from temperature and humidity in their forwarding. Only laboratory,
    ''' dates, language, monitoring type and the mobile flag reach RecuperaPresion.
    ''' pb_RealCorregida, ps_NoLog and ps_Usuario are accepted in the SOAP request but not passed
    ''' on, so changing them has no effect on the reply.
    ''' </summary>
    <WebMethod()> _
    Public Function presion(ByVal ps_IdLaboratorio As String, _
                                ByVal ps_FechaInicial As String, _
                                ByVal ps_FechaFinal As String, _
                                ByVal ps_Idioma As String, _
                                ByVal ps_TipoMonitoreo As String, _
                                ByVal pb_RealCorregida As String, _
                                ByVal ps_NoLog As String, _
                                ByVal ps_Usuario As String,
                                ByVal pb_IsMovil As Boolean) As String
        Dim lo_Graficas As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = Nothing

        Try
            lr_ResultDt.Message = "true|"
            lr_ResultDt.IsValid = True

            ' Six arguments are passed, against nine for temperatura and humedad. A client
            ' switching series can send the same request body, but the extra fields are ignored.
            lr_ResultDt = lo_Graficas.RecuperaPresion(ps_IdLaboratorio, _
                                                          ps_FechaInicial, _
                                                          ps_FechaFinal, _
                                                          ps_Idioma, _
                                                          ps_TipoMonitoreo,
                                                          pb_IsMovil)
            If lr_ResultDt.IsValid Then
                Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.dtValor)
            Else
                Return lr_ResultDt.Message
            End If
        Catch ex As Exception
            ' Same failure shape as the other reading methods: a "false|" prefix, a fixed
            ' description, then the trimmed exception text.
            lr_ResultDt.Message = "false|Error recuperando lecturas de presion " + ex.Message.Trim
            Return lr_ResultDt.Message
        End Try
    End Function

    ''' <summary>
    ''' Forwards language, laboratory and property id to the business method of the same name and
    ''' returns its rows as JSON, or the plain Message on failure. The language parameter comes
    ''' first here, unlike the reading methods where the laboratory id leads. pb_IsMovil is declared
    ''' As String, so the SOAP element carries text rather than a boolean.
    ''' </summary>
    <WebMethod()> _
    Public Function recuperaPropiedadesArea(ByVal ps_ParmIdioma As String, _
                                                   ByVal ps_IdLaboratorio As String, _
                                                   ByVal ps_IdPropiedad As String, _
                                                   ByVal pb_IsMovil As String) As String
        Dim lo_Graficas As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = Nothing

        Try
            lr_ResultDt.Message = "true|"
            lr_ResultDt.IsValid = True

            ' The argument order is language, laboratory, property, mobile flag, matching the
            ' declaration. Swapping the first two would still compile because both are strings.
            lr_ResultDt = lo_Graficas.recuperaPropiedadesArea(ps_ParmIdioma, _
                                                              ps_IdLaboratorio, _
                                                              ps_IdPropiedad, _
                                                              pb_IsMovil)
            If lr_ResultDt.IsValid Then
                Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.dtValor)
            Else
                Return lr_ResultDt.Message
            End If
        Catch ex As Exception
            ' Exceptions inside the Try are reported as "false|Error recuperando propiedades del
            ' area " followed by the trimmed exception message.
            lr_ResultDt.Message = "false|Error recuperando propiedades del area " + ex.Message.Trim
            Return lr_ResultDt.Message
        End Try
    End Function

    ''' <summary>
    ''' Takes no date range. Only laboratory, language and the mobile flag reach the business call,
    ''' which decides which reading is returned. The result is JSON rows on success, or the plain
    ''' Message.
    ''' </summary>
    <WebMethod()> _
    Public Function RecuperaUltimaTemperatura(ByVal ps_IdLaboratorio As String, _
                                              ByVal ps_Idioma As String, _
                                              ByVal pb_IsMovil As Boolean) As String

        Dim lo_Temperatura As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = Nothing

        Try
            lr_ResultDt.Message = "true|"
            lr_ResultDt.IsValid = True

            ' The three arguments are passed in declaration order. This is the only call in the
            ' method that can change IsValid before the branch below.
            lr_ResultDt = lo_Temperatura.RecuperaUltimaTemperatura(ps_IdLaboratorio, ps_Idioma, pb_IsMovil)

            If lr_ResultDt.IsValid Then
                Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.dtValor)
            Else
                Return lr_ResultDt.Message
            End If
        Catch ex As Exception
            ' Failure text for the single-reading call. It differs from temperatura's text, so a
            ' client can tell which request failed.
            lr_ResultDt.Message = "false|Error recuperando última lectura de temperatura " + ex.Message.Trim
            Return lr_ResultDt.Message
        End Try
    End Function

    ''' <summary>
    ''' Humidity counterpart of RecuperaUltimaTemperatura, with the same three-argument call and the
    ''' same reply: JSON rows or a plain Message.
    ''' </summary>
    <WebMethod()> _
    Public Function RecuperaUltimaHumedad(ByVal ps_IdLaboratorio As String, _
                                          ByVal ps_Idioma As String, _
                                          ByVal pb_IsMovil As Boolean) As String

        Dim lo_Humedad As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = Nothing

        Try
            lr_ResultDt.Message = "true|"
            lr_ResultDt.IsValid = True

            ' The variable name differs from the other wrappers, but the object type and its
            ' per-call lifetime are the same.
            lr_ResultDt = lo_Humedad.RecuperaUltimaHumedad(ps_IdLaboratorio, ps_Idioma, pb_IsMovil)

            If lr_ResultDt.IsValid Then
                Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.dtValor)
            Else
                Return lr_ResultDt.Message
            End If
        Catch ex As Exception
            lr_ResultDt.Message = "false|Error recuperando última lectura de humedad " + ex.Message.Trim
            Return lr_ResultDt.Message
        End Try
    End Function

    ''' <summary>
    ''' Pressure counterpart of RecuperaUltimaTemperatura. Unlike presion, nothing is dropped here:
    ''' all three arguments are forwarded.
    ''' </summary>
    <WebMethod()> _
     Public Function RecuperaUltimaPresion(ByVal ps_IdLaboratorio As String, _
                                           ByVal ps_Idioma As String, _
                                           ByVal pb_IsMovil As Boolean) As String

        Dim lo_Presion As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = Nothing

        Try
            lr_ResultDt.Message = "true|"
            lr_ResultDt.IsValid = True

            ' The call shape matches RecuperaUltimaTemperatura and RecuperaUltimaHumedad, so the
            ' three methods stay interchangeable for a client that polls the latest values.
            lr_ResultDt = lo_Presion.RecuperaUltimaPresion(ps_IdLaboratorio, ps_Idioma, pb_IsMovil)

            If lr_ResultDt.IsValid Then
                Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.dtValor)
            Else
                Return lr_ResultDt.Message
            End If
        Catch ex As Exception
            lr_ResultDt.Message = "false|Error recuperando última lectura de presion " + ex.Message.Trim
            Return lr_ResultDt.Message
        End Try
    End Function

    ''' <summary>
    ''' The first of the statistics wrappers, which forward nine arguments in declaration order to
    ''' the business method of the same name. pb_RealCorregida is a Boolean here, so a SOAP client
    ''' must send true or false; text that temperatura would accept is rejected before the method
    ''' runs.
    ''' </summary>
    <WebMethod()> _
    Public Function RecuperaDesviacionEstandarTemperatura(ByVal ps_IdLaboratorio As String, _
                                                         ByVal ps_FechaInicial As String, _
                                                         ByVal ps_FechaFinal As String, _
                                                         ByVal ps_Idioma As String, _
                                                         ByVal ps_TipoMonitoreo As String, _
                                                         ByVal pb_RealCorregida As Boolean, _
                                                         ByVal ps_NoLog As String, _
                                                         ByVal ps_Usuario As String, _
                                                         ByVal pb_IsMovil As Boolean) As String

        Dim lo_Graficas As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = Nothing

        Try
            lr_ResultDt.Message = "true|"
            lr_ResultDt.IsValid = True

            ' The laboratory id and start date share the first line of the call. Order still
            ' follows the declaration, and because most arguments are strings, a swap would
            ' compile without complaint.
            lr_ResultDt = lo_Graficas.RecuperaDesviacionEstandarTemperatura(ps_IdLaboratorio, ps_FechaInicial, _
                                                          ps_FechaFinal, _
                                                          ps_Idioma, _
                                                          ps_TipoMonitoreo, _
                                                          pb_RealCorregida, _
                                                          ps_NoLog, _
                                                          ps_Usuario, _
                                                          pb_IsMovil)
            ' As in the reading methods, only IsValid decides between JSON rows and the plain
            ' Message.
            If lr_ResultDt.IsValid Then
                Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.dtValor)
            Else
                Return lr_ResultDt.Message
            End If
        Catch ex As Exception
            lr_ResultDt.Message = "false|Error recuperando desviacion estandar de temperatura" + ex.Message.Trim
            Return lr_ResultDt.Message
        End Try

    End Function

    ''' <summary>
    ''' Same shape and argument list as RecuperaDesviacionEstandarTemperatura. Only the business
    ''' method and the error text differ, so the columns in the JSON depend entirely on
    ''' RecuperaVariacionTemperatura.
    ''' </summary>
    <WebMethod()> _
    Public Function RecuperaVariacionTemperatura(ByVal ps_IdLaboratorio As String, _
                                                        ByVal ps_FechaInicial As String, _
                                                        ByVal ps_FechaFinal As String, _
                                                        ByVal ps_Idioma As String, _
                                                        ByVal ps_TipoMonitoreo As String, _
                                                        ByVal pb_RealCorregida As Boolean, _
                                                        ByVal ps_NoLog As String, _
                                                        ByVal ps_Usuario As String, _
                                                        ByVal pb_IsMovil As Boolean) As String

        Dim lo_Graficas As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = Nothing

        Try
            lr_ResultDt.Message = "true|"
            lr_ResultDt.IsValid = True

            ' The Boolean pb_RealCorregida is forwarded as is; no conversion happens in this
            ' layer.
            lr_ResultDt = lo_Graficas.RecuperaVariacionTemperatura(ps_IdLaboratorio, ps_FechaInicial, _
                                                          ps_FechaFinal, _
                                                          ps_Idioma, _
                                                          ps_TipoMonitoreo, _
                                                          pb_RealCorregida, _
                                                          ps_NoLog, _
                                                          ps_Usuario, _
                                                          pb_IsMovil)
            If lr_ResultDt.IsValid Then
                Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.dtValor)
            Else
                Return lr_ResultDt.Message
            End If
        Catch ex As Exception
            lr_ResultDt.Message = "false|Error recuperando variación de temperatura" + ex.Message.Trim
            Return lr_ResultDt.Message
        End Try

    End Function

    ''' <summary>
    ''' Forwards to RecuperaPromedioTemperatura with the same nine arguments. The reply shape is
    ''' identical to the other statistics wrappers.
    ''' </summary>
    <WebMethod()> _
    Public Function RecuperaPromedioTemperatura(ByVal ps_IdLaboratorio As String, _
                                                           ByVal ps_FechaInicial As String, _
                                                           ByVal ps_FechaFinal As String, _
                                                           ByVal ps_Idioma As String, _
                                                           ByVal ps_TipoMonitoreo As String, _
                                                           ByVal pb_RealCorregida As Boolean, _
                                                           ByVal ps_NoLog As String, _
                                                           ByVal ps_Usuario As String, _
                                                           ByVal pb_IsMovil As Boolean) As String

        Dim lo_Graficas As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = Nothing

        Try
            lr_ResultDt.Message = "true|"
            lr_ResultDt.IsValid = True

            ' A business-layer failure reported through IsValid = False reaches the caller as its
            ' raw Message, with no prefix added here.
            lr_ResultDt = lo_Graficas.RecuperaPromedioTemperatura(ps_IdLaboratorio, ps_FechaInicial, _
                                                          ps_FechaFinal, _
                                                          ps_Idioma, _
                                                          ps_TipoMonitoreo, _
                                                          pb_RealCorregida, _
                                                          ps_NoLog, _
                                                          ps_Usuario, _
                                                          pb_IsMovil)
            If lr_ResultDt.IsValid Then
                Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.dtValor)
            Else
                Return lr_ResultDt.Message
            End If
        Catch ex As Exception
            lr_ResultDt.Message = "false|Error recuperando promedio  de temperatura" + ex.Message.Trim
            Return lr_ResultDt.Message
        End Try

    End Function

    ''' <summary>
    ''' Any working-hours selection implied by the name happens in the business method. This wrapper
    ''' passes the same date range and flags as the other temperature statistics calls.
    ''' </summary>
    <WebMethod()> _
    Public Function RecuperaDesviacionTemperaturaHorarioLaboral(ByVal ps_IdLaboratorio As String, _
                                                                ByVal ps_FechaInicial As String, _
                                                                ByVal ps_FechaFinal As String, _
                                                                ByVal ps_Idioma As String, _
                                                                ByVal ps_TipoMonitoreo As String, _
                                                                ByVal pb_RealCorregida As Boolean, _
                                                                ByVal ps_NoLog As String, _
                                                                ByVal ps_Usuario As String, _
                                                                ByVal pb_IsMovil As Boolean) As String

        Dim lo_Graficas As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = Nothing

        Try
            lr_ResultDt.Message = "true|"
            lr_ResultDt.IsValid = True

            ' The dates go through as strings, exactly as received. Any parsing or validation of
            ' the range happens after this call.
            lr_ResultDt = lo_Graficas.RecuperaDesviacionTemperaturaHorarioLaboral(ps_IdLaboratorio, ps_FechaInicial, _
                                                          ps_FechaFinal, _
                                                          ps_Idioma, _
                                                          ps_TipoMonitoreo, _
                                                          pb_RealCorregida, _
                                                          ps_NoLog, _
                                                          ps_Usuario, _
                                                          pb_IsMovil)
            If lr_ResultDt.IsValid Then
                Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.dtValor)
            Else
                Return lr_ResultDt.Message
            End If
        Catch ex As Exception
            lr_ResultDt.Message = "false|Error recuperando desviación de temperatura horario laboral" + ex.Message.Trim
            Return lr_ResultDt.Message
        End Try

    End Function

    ''' <summary>
    ''' Companion to RecuperaDesviacionTemperaturaHorarioLaboral with the same arguments. Which
    ''' readings fall outside working hours is decided by
    ''' RecuperaDesviacionTemperaturaHorarioNOLaboral, not here.
    ''' </summary>
    <WebMethod()> _
    Public Function RecuperaDesviacionTemperaturaHorarioNOLaboral(ByVal ps_IdLaboratorio As String, _
                                                    ByVal ps_FechaInicial As String, _
                                                    ByVal ps_FechaFinal As String, _
                                                    ByVal ps_Idioma As String, _
                                                    ByVal ps_TipoMonitoreo As String, _
                                                    ByVal pb_RealCorregida As Boolean, _
                                                    ByVal ps_NoLog As String, _
                                                    ByVal ps_Usuario As String, _
                                                    ByVal pb_IsMovil As Boolean) As String

        Dim lo_Graficas As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = Nothing

        Try
            lr_ResultDt.Message = "true|"
            lr_ResultDt.IsValid = True

            ' The call mirrors the working-hours version argument for argument. Changing one
            ' signature normally means changing both.
            lr_ResultDt = lo_Graficas.RecuperaDesviacionTemperaturaHorarioNOLaboral(ps_IdLaboratorio, ps_FechaInicial, _
                                                          ps_FechaFinal, _
                                                          ps_Idioma, _
                                                          ps_TipoMonitoreo, _
                                                          pb_RealCorregida, _
                                                          ps_NoLog, _
                                                          ps_Usuario, _
                                                          pb_IsMovil)
            If lr_ResultDt.IsValid Then
                Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.dtValor)
            Else
                Return lr_ResultDt.Message
            End If
        Catch ex As Exception
            lr_ResultDt.Message = "false|Error recuperando desviación de temperatura horario NO laboral" + ex.Message.Trim
            Return lr_ResultDt.Message
        End Try

    End Function

    ''' <summary>
    ''' First of the humidity statistics wrappers. It mirrors RecuperaDesviacionEstandarTemperatura
    ''' exactly, but calls RecuperaDesviacionEstandarHumedad.
    ''' </summary>
    <WebMethod()> _
    Public Function RecuperaDesviacionEstandarHumedad(ByVal ps_IdLaboratorio As String, _
                                                     ByVal ps_FechaInicial As String, _
                                                     ByVal ps_FechaFinal As String, _
                                                     ByVal ps_Idioma As String, _
                                                     ByVal ps_TipoMonitoreo As String, _
                                                     ByVal pb_RealCorregida As Boolean, _
                                                     ByVal ps_NoLog As String, _
                                                     ByVal ps_Usuario As String, _
                                                     ByVal pb_IsMovil As Boolean) As String

        Dim lo_Graficas As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = Nothing

        Try
            lr_ResultDt.Message = "true|"
            lr_ResultDt.IsValid = True

            ' Nine positional arguments are forwarded in declaration order, with the Boolean
            ' pb_RealCorregida passed unchanged.
            lr_ResultDt = lo_Graficas.RecuperaDesviacionEstandarHumedad(ps_IdLaboratorio, ps_FechaInicial, _
                                                         ps_FechaFinal, _
                                                         ps_Idioma, _
                                                         ps_TipoMonitoreo, _
                                                         pb_RealCorregida, _
                                                         ps_NoLog, _
                                                         ps_Usuario, _
                                                         pb_IsMovil)
            If lr_ResultDt.IsValid Then
                Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.dtValor)
            Else
                Return lr_ResultDt.Message
            End If
        Catch ex As Exception
            ' The failure text names the standard deviation of humidity, followed by the trimmed
            ' exception message.
            lr_ResultDt.Message = "false|Error recuperando desviación estandar de humedad  " + ex.Message.Trim
            Return lr_ResultDt.Message
        End Try

    End Function

    ''' <summary>
    ''' Humidity variation wrapper. The argument list and reply shape are the same as
    ''' RecuperaVariacionTemperatura.
    ''' </summary>
    <WebMethod()> _
    Public Function RecuperaVariacionHumedad(ByVal ps_IdLaboratorio As String, _
                                                        ByVal ps_FechaInicial As String, _
                                                        ByVal ps_FechaFinal As String, _
                                                        ByVal ps_Idioma As String, _
                                                        ByVal ps_TipoMonitoreo As String, _
                                                        ByVal pb_RealCorregida As Boolean, _
                                                        ByVal ps_NoLog As String, _
                                                        ByVal ps_Usuario As String, _
                                                        ByVal pb_IsMovil As Boolean) As String

        Dim lo_Graficas As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = Nothing

        Try
            lr_ResultDt.Message = "true|"
            lr_ResultDt.IsValid = True

            ' Forwards to RecuperaVariacionHumedad. The JSON columns returned are whatever that
            ' method puts in dtValor.
            lr_ResultDt = lo_Graficas.RecuperaVariacionHumedad(ps_IdLaboratorio, ps_FechaInicial, _
                                                          ps_FechaFinal, _
                                                          ps_Idioma, _
                                                          ps_TipoMonitoreo, _
                                                          pb_RealCorregida, _
                                                          ps_NoLog, _
                                                          ps_Usuario, _
                                                          pb_IsMovil)
            If lr_ResultDt.IsValid Then
                Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.dtValor)
            Else
                Return lr_ResultDt.Message
            End If
        Catch ex As Exception
            lr_ResultDt.Message = "false|Error recuperando variación de humedad " + ex.Message.Trim
            Return lr_ResultDt.Message
        End Try

    End Function

    ''' <summary>
    ''' Humidity average wrapper, parallel to RecuperaPromedioTemperatura.
    ''' </summary>
    <WebMethod()> _
    Public Function RecuperaPromedioHumedad(ByVal ps_IdLaboratorio As String, _
                                                        ByVal ps_FechaInicial As String, _
                                                        ByVal ps_FechaFinal As String, _
                                                        ByVal ps_Idioma As String, _
                                                        ByVal ps_TipoMonitoreo As String, _
                                                        ByVal pb_RealCorregida As Boolean, _
                                                        ByVal ps_NoLog As String, _
                                                        ByVal ps_Usuario As String, _
                                                        ByVal pb_IsMovil As Boolean) As String

        Dim lo_Graficas As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = Nothing

        Try
            lr_ResultDt.Message = "true|"
            lr_ResultDt.IsValid = True

            ' The same nine arguments in the same order. Only the business method differs from the
            ' other humidity wrappers.
            lr_ResultDt = lo_Graficas.RecuperaPromedioHumedad(ps_IdLaboratorio, ps_FechaInicial, _
                                                          ps_FechaFinal, _
                                                          ps_Idioma, _
                                                          ps_TipoMonitoreo, _
                                                          pb_RealCorregida, _
                                                          ps_NoLog, _
                                                          ps_Usuario, _
                                                          pb_IsMovil)
            If lr_ResultDt.IsValid Then
                Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.dtValor)
            Else
                Return lr_ResultDt.Message
            End If
        Catch ex As Exception
            lr_ResultDt.Message = "false|Error recuperando promedio de humedad " + ex.Message.Trim
            Return lr_ResultDt.Message
        End Try

    End Function

    ''' <summary>
    ''' Working-hours humidity deviation. The user parameter is spelled ps_usuario here. VB names
    ''' are case-insensitive, but ASMX uses the parameter name as the SOAP element name, and XML
    ''' names are case-sensitive, so clients must send it as written.
    ''' </summary>
    <WebMethod()> _
    Public Function RecuperaDesviacionHumedadHorarioLaboral(ByVal ps_IdLaboratorio As String, _
                                                        ByVal ps_FechaInicial As String, _
                                                        ByVal ps_FechaFinal As String, _
                                                        ByVal ps_Idioma As String, _
                                                        ByVal ps_TipoMonitoreo As String, _
                                                        ByVal pb_RealCorregida As Boolean, _
                                                        ByVal ps_NoLog As String, _
                                                        ByVal ps_usuario As String, _
                                                        ByVal pb_IsMovil As Boolean) As String

        Dim lo_Graficas As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = Nothing

        Try
            lr_ResultDt.Message = "true|"
            lr_ResultDt.IsValid = True

            ' ps_usuario is passed in the same position as ps_Usuario in the sibling wrappers, so
            ' only the SOAP element name differs.
            lr_ResultDt = lo_Graficas.RecuperaDesviacionHumedadHorarioLaboral(ps_IdLaboratorio, ps_FechaInicial, _
                                                          ps_FechaFinal, _
                                                          ps_Idioma, _
                                                          ps_TipoMonitoreo, _
                                                          pb_RealCorregida, _
                                                          ps_NoLog, _
                                                          ps_usuario, _
                                                          pb_IsMovil)
            If lr_ResultDt.IsValid Then
                Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.dtValor)
            Else
                Return lr_ResultDt.Message
            End If
        Catch ex As Exception
            lr_ResultDt.Message = "false|Error recuperando desviación de humedad en horario laboral " + ex.Message.Trim
            Return lr_ResultDt.Message
        End Try

    End Function

    ''' <summary>
    ''' Non-working-hours humidity deviation, the companion of
    ''' RecuperaDesviacionHumedadHorarioLaboral, with the user parameter spelled ps_Usuario again.
    ''' </summary>
    <WebMethod()> _
    Public Function RecuperaDesviacionHumedadHorarioNOLaboral(ByVal ps_IdLaboratorio As String, _
                                                    ByVal ps_FechaInicial As String, _
                                                    ByVal ps_FechaFinal As String, _
                                                    ByVal ps_Idioma As String, _
                                                    ByVal ps_TipoMonitoreo As String, _
                                                    ByVal pb_RealCorregida As Boolean, _
                                                    ByVal ps_NoLog As String, _
                                                    ByVal ps_Usuario As String, _
                                                    ByVal pb_IsMovil As Boolean) As String

        Dim lo_Graficas As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = Nothing

        Try
            lr_ResultDt.Message = "true|"
            lr_ResultDt.IsValid = True

            ' Forwards to RecuperaDesviacionHumedadHorarioNOLaboral. As with all these wrappers,
            ' IsValid from that call picks the reply shape.
            lr_ResultDt = lo_Graficas.RecuperaDesviacionHumedadHorarioNOLaboral(ps_IdLaboratorio, ps_FechaInicial, _
                                                          ps_FechaFinal, _
                                                          ps_Idioma, _
                                                          ps_TipoMonitoreo, _
                                                          pb_RealCorregida, _
                                                          ps_NoLog, _
                                                          ps_Usuario, _
                                                          pb_IsMovil)
            If lr_ResultDt.IsValid Then
                Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.dtValor)
            Else
                Return lr_ResultDt.Message
            End If
        Catch ex As Exception
            lr_ResultDt.Message = "false|Error recuperando desviación de humedad en horario NO laboral " + ex.Message.Trim
            Return lr_ResultDt.Message
        End Try

    End Function

    ''' <summary>
    ''' Logs a user in and records a session. f_valida_usuario checks the credentials, and only on
    ''' success is CreaActualizaSesionUsuario called with the trimmed identifier it returned. The
    ''' reply is a JSON-encoded string: "true|&lt;user&gt;|&lt;session value&gt;" on success,
    ''' "false|&lt;reason&gt;" otherwise. Parameter names such as ps_Constrasena and Ps_DireccionIp
    ''' become SOAP element names exactly as spelled.
    ''' </summary>
    <WebMethod()> _
    Public Function ValidaUsuarioActiveDirectory(ByVal ps_Usuario As String, _
                                                 ByVal ps_Constrasena As String, _
                                                 ByVal Ps_DireccionIp As String, _
                                                 ByVal Ps_NombreHost As String, _
                                                 ByVal ps_idioma As String, _
                                                 ByVal ps_estructura As String, _
                                                 ByVal ps_accion As String, _
                                                 ByVal ps_consecutivo As String, _
                                                 ByVal ps_mensaje As String) As String


        Dim entry As New System.DirectoryServices.DirectoryEntry("LDAP://dominio.example", ps_Usuario, ps_Constrasena)
        Dim searcher As New System.DirectoryServices.DirectorySearcher(entry)
        Dim ls_usuario As String
        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = New Calculos.cEstructura.sResultDt
        Dim lr_Result As Calculos.cEstructura.sResult = New Calculos.cEstructura.sResult

        Try

            lr_Result.Message = "false|Iniciando validacion de usuario"
            lr_Result.IsValid = False

            ' f_valida_usuario catches nothing itself, so a failed directory request or a null
            ' user name surfaces as an exception and is handled by the catch below.
            lr_Result = f_valida_usuario(ps_Usuario, ps_Constrasena)

            If lr_Result.IsValid Then
                ' On success, Valor holds the directory service's reply, which serves as the user
                ' identifier. Trimming keeps padding out of the pipe-separated reply.
                ls_usuario = lr_Result.Valor.Trim

                ' lr_Result is reused. After this call it describes the session, not the login, so
                ' its Valor is the session value and its Message the session error.
                lr_Result = CreaActualizaSesionUsuario(Ps_DireccionIp, Ps_NombreHost, ls_usuario, ps_idioma, ps_estructura, ps_accion, ps_consecutivo, ps_mensaje)

                If lr_Result.IsValid Then
                    lr_Result.Valor = "true|" + ls_usuario.Trim + "|" + lr_Result.Valor.Trim
                Else
                    ' On session failure, the business message is prefixed with "false|". If
                    ' CreaActualizaSesionUsuario's own catch built that message, it already starts
                    ' with "false|", so the reply reads "false|false|Error validando usuario...".
                    lr_Result.Valor = "false|" + lr_Result.Message.Trim
                End If
            Else
                ' On login failure, Valor becomes "false|Usuario no relacionado" for directory
                ' reply "0", or "false|Usuario o contraseña inválida" for reply "1".
                lr_Result.Valor = "false|" + lr_Result.Message.Trim
            End If

        Catch ex As Exception
            lr_Result.IsValid = False
            lr_Result.Valor = "false|Error intentando validar usuario " + ex.Message.Trim
        End Try

        ' Serializing a String makes Json.NET emit a quoted JSON string with escapes. Clients must
        ' decode it before splitting on "|".
        Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_Result.Valor.Trim)
    End Function

    ''' <summary>
    ''' Public but not marked WebMethod, so ASMX does not expose it over SOAP; it serves
    ''' ValidaUsuarioActiveDirectory and other server code. It forwards client address, host name,
    ''' user and the remaining session fields to the business method of the same name and returns
    ''' that sResult unchanged. Only an exception alters the outcome.
    ''' </summary>
    Public Function CreaActualizaSesionUsuario(ByVal Ps_DireccionIp As String, _
                                        ByVal Ps_NombreHost As String, _
                                        ByVal ps_usuario As String, _
                                        ByVal ps_idioma As String, _
                                        ByVal ps_estructura As String, _
                                        ByVal ps_accion As String, _
                                        ByVal ps_consecutivo As String, _
                                        ByVal ps_mensaje As String) As Calculos.cEstructura.sResult
        Dim lo_Graficas As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales
        Dim lr_Result As Calculos.cEstructura.sResult = New Calculos.cEstructura.sResult

        Try
            lr_Result.Message = "true|"
            lr_Result.IsValid = True


            lr_Result = lo_Graficas.CreaActualizaSesionUsuario(Ps_DireccionIp, Ps_NombreHost, ps_usuario, ps_idioma, ps_estructura, ps_accion, ps_consecutivo, ps_mensaje)

        Catch ex As Exception
            ' On an exception, IsValid = False makes ValidaUsuarioActiveDirectory report Message,
            ' which carries the "false|" prefix built here.
            lr_Result.IsValid = False
            lr_Result.Message = "false|Error validando usuario" + ex.Message.Trim
            lr_Result.Valor = "-1"
        End Try
        Return lr_Result
    End Function

    ''' <summary>
    ''' Checks a user name and password against the ADirectory SOAP service and maps the reply to an
    ''' sResult. The user name is lower-cased and trimmed and the password trimmed, so "ABC " and
    ''' "abc" are sent identically. Replies "0" and "1" fail with different messages; any other
    ''' reply counts as success and becomes Valor. Nothing is caught here, so service errors and
    ''' null arguments reach the caller's Try.
    ''' </summary>
    Public Function f_valida_usuario(ByVal ls_usuario As String, ByVal ls_password As String) As Calculos.cEstructura.sResult
        Dim ls_Resultado As String
        Dim lo_wsValidaUsuario As New ADirectory.ADirectorySoapClient
        Dim lr_Resultado As Calculos.cEstructura.sResult = New Calculos.cEstructura.sResult


        ' A null user name or password makes the ToLower or Trim call throw before any request is
        ' sent.
        ls_Resultado = lo_wsValidaUsuario.ValidaUsuario(ls_usuario.ToLower.Trim, ls_password.Trim)
        ' The client is created per call and closed right after its single request. If
        ' ValidaUsuario throws, execution leaves before this line.
        lo_wsValidaUsuario.Close()
        ' Valor is preset so both failure cases carry a fixed marker instead of Nothing. Only the
        ' success case overwrites it.
        lr_Resultado.Valor = "<invalid>"
        Select Case ls_Resultado.Trim
            Case "0"
                lr_Resultado.IsValid = False
                lr_Resultado.Message = "Usuario no relacionado"
            Case "1"
                lr_Resultado.IsValid = False
                lr_Resultado.Message = "Usuario o contraseña inválida"
            Case Else
                ' Every reply other than "0" or "1" lands here and is treated as the user
                ' identifier returned by the directory service.
                lr_Resultado.IsValid = True
                ' The success case reuses the text of the "0" case as Message. Callers read Valor
                ' on success, and the controller methods read only IsValid, so this text does not
                ' reach any reply shown here.
                lr_Resultado.Message = "Usuario no relacionado"
                lr_Resultado.Valor = ls_Resultado
        End Select

        Return lr_Resultado
    End Function

    ''' <summary>
    ''' Returns notifications for a user in one language. Unlike the reading methods, the failure
    ''' branch also goes through Json.NET, so both outcomes are JSON: rows on success, a quoted
    ''' string on failure. The serialization is outside the Try, so exceptions there are not turned
    ''' into a message.
    ''' </summary>
    <WebMethod()> _
    Public Function RecuperaNotificaciones(ByVal ps_Usuario As String, _
                                           ByVal ps_Idioma As String) As String

        Dim lr_Retorno As Calculos.cEstructura.sResultDt = New Calculos.cEstructura.sResultDt

        Dim lo_Notificaciones As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Try
            lr_Retorno.IsValid = True
            lr_Retorno = lo_Notificaciones.RecuperaNotificaciones(ps_Usuario, ps_Idioma)
        Catch ex As Exception
            lr_Retorno.IsValid = False
            ' The error text puts a line break (vbCrLf) before the exception message and carries
            ' no "false|" prefix, unlike the reading methods. Clients have to detect failure some
            ' other way than the prefix.
            lr_Retorno.Message = "Error al iniciar la recuperación de las notificaciones " + vbCrLf + _
                                ex.Message
        End Try

        If lr_Retorno.IsValid Then
            Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_Retorno.dtValor)
        Else
            ' The message is JSON-encoded here, so a client receives it quoted, with the line
            ' break escaped as \r\n.
            Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_Retorno.Message)
        End If
    End Function

    ''' <summary>
    ''' Returns readings the business layer flags as out of limits for one laboratory. Both outcomes
    ''' are JSON, as in RecuperaNotificaciones. The mobile flag is named pb_EsMovil and the user
    ''' ps_usuario, so their SOAP element names differ from the pb_IsMovil and ps_Usuario used
    ''' elsewhere.
    ''' </summary>
    <WebMethod()> _
    Public Function RecuperaRegistrosFueraDeLimites(ByVal ps_IdLaboratorio As String, _
                                                    ByVal ps_Idioma As String, _
                                                    ByVal ps_NoLog As String, _
                                                    ByVal ps_usuario As String, _
                                                    ByVal pb_EsMovil As Boolean) As String

        Dim lr_Retorno As Calculos.cEstructura.sResultDt = New Calculos.cEstructura.sResultDt

        Dim lo_RegistosFuera As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Try
            lr_Retorno.IsValid = True
            ' Five arguments are forwarded in declaration order, and the business layer's IsValid
            ' decides the branch below.
            lr_Retorno = lo_RegistosFuera.RecuperaRegistrosFueraDeLimites(ps_IdLaboratorio, ps_Idioma, ps_NoLog, ps_usuario, pb_EsMovil)
        Catch ex As Exception
            lr_Retorno.IsValid = False
            ' As in RecuperaNotificaciones, failures carry a line break before the exception text
            ' and no "false|" prefix.
            lr_Retorno.Message = "Error al iniciar la recuperación de lecturas fuera de limites " + vbCrLf + _
                                ex.Message
        End Try

        If lr_Retorno.IsValid Then
            Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_Retorno.dtValor)
        Else
            Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_Retorno.Message)
        End If
    End Function

    <WebMethod()> _
    Public Function ControladorHumidificadorProduccion(ByVal ps_Idioma As String, _
                                         ByVal ps_NoLog As String, _
                                         ByVal ps_Usuario As String, _
                                         ByVal ps_Contrasena As String, _
                                         ByVal pi_RetVal As Integer, _
                                         ByVal pb_IsMovil As Boolean) As String

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = New Calculos.cEstructura.sResultDt
        Dim lo_Controlador As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Try


            ' AndAlso matters here: impersonation is attempted only after the caller's own
            ' credentials pass f_valida_usuario, so a rejected caller never triggers the logon. If
            ' either step fails, the Else branch returns the same permission-denied text, so the
            ' two causes cannot be told apart.
            If f_valida_usuario(ps_Usuario, ps_Contrasena).IsValid AndAlso impersonateValidUser("USUARIO_SERVICIO", "DOMINIO", "PASSWORD_PLACEHOLDER") Then
                Using lobj_ControladorHumidificador As ServiceProcess.ServiceController = New ServiceProcess.ServiceController("Monitoreo OnOff Humidificador produccion", "servidor-monitoreo.example")

                lr_ResultDt.IsValid = True

                If Not lobj_ControladorHumidificador Is Nothing Then

                    ' Only zero means "read status". Negative values toggle just like positive
                    ' ones.
                    If pi_RetVal = 0 Then
                        ' ServiceController caches Status after the first read until Refresh is
                        ' called, so the successive comparisons in this chain see the same value.
                        If lobj_ControladorHumidificador.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            lr_ResultDt.Message = "true|1|Controlador automatico del Humidificador de producción activado"
                        ElseIf lobj_ControladorHumidificador.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                            lr_ResultDt.Message = "true|0|Controlador automatico del Humidificador de producción desactivado"
                        Else
                            ' Query mode with a status other than Running or Stopped, such as a
                            ' pending or paused state. Nothing is changed, and the state digit is
                            ' 0.
                            lr_ResultDt.Message = "false|0|Error, no e ha podido determinar el estatus del controlador automatico del Humidificador de produccion "
                        End If
                    Else
                        If lobj_ControladorHumidificador.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            ' Start and Stop return once the request is sent, and nothing here
                            ' waits for the new status. The state digit in the reply is therefore
                            ' the requested state, not a confirmed one.
                            lobj_ControladorHumidificador.Stop()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "true|0|Controlador automatico del Humidificador de produccion detenido correctamente"
                        ElseIf lobj_ControladorHumidificador.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                            lobj_ControladorHumidificador.Start()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "true|1|Controlador automatico del Humidificador de produccion encendido correctamente"
                        Else
                            ' For any status other than Running or Stopped, Stop is requested. If
                            ' the service cannot accept Stop in that state, ServiceController
                            ' throws, and the catch below reports it.
                            lobj_ControladorHumidificador.Stop()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "false|0|Estatus del controlador automatico del humidificador de producción incorrecto, se detendrá automaticamente en 5 segundos, si el problema continúa pongase en contacto con su administrador del sistema"
                        End If
                    End If
                Else
                    lr_ResultDt.IsValid = False
                    lr_ResultDt.Message = "false|0|Error no se pudo establecer comunicación con el controlador automático del humidifcador de produccion"
                End If
                End Using

                ' Reverts to the process identity after the service work. It is reached only when
                ' impersonateValidUser returned True, which the If guarantees.
                undoImpersonation()
            Else
                ' Reached when credentials or impersonation fail. No service is contacted, and the
                ' reply carries state 0.
                lr_ResultDt.Message = "false|0|Permiso denegado, sus credenciales son insuficientes para ejectucar esta aplicación"
            End If


        Catch ex As Exception
            ' An exception may come from f_valida_usuario before any impersonation, in which case
            ' impersonationContext is Nothing and the undo is skipped. After a successful
            ' impersonation, this reverts it so the rest of the request does not run as the
            ' impersonated account.
            If Not impersonationContext Is Nothing Then undoImpersonation()
            lr_ResultDt.IsValid = False
            lr_ResultDt.Message = "false|0|Error intentando accesar al controlador automatico del humidificador de produccion " + vbCrLf + _
                                ex.Message.Trim
        End Try

        ' Only Message is returned, as a JSON string. IsValid is not part of the reply.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.Message)

    End Function

    <WebMethod()> _
    Public Function ControladorHumidificadorAltoAlcance(ByVal ps_Idioma As String, _
                                         ByVal ps_NoLog As String, _
                                         ByVal ps_Usuario As String, _
                                         ByVal ps_Contrasena As String, _
                                         ByVal pi_RetVal As Integer, _
                                         ByVal pb_IsMovil As Boolean) As String

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = New Calculos.cEstructura.sResultDt
        Dim lo_Controlador As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Try


            ' Credentials are checked on every call, including pure status queries with pi_RetVal
            ' = 0, so a monitoring screen that only shows status still needs a valid user and
            ' password.
            If f_valida_usuario(ps_Usuario, ps_Contrasena).IsValid AndAlso impersonateValidUser("USUARIO_SERVICIO", "DOMINIO", "PASSWORD_PLACEHOLDER") Then
                ' The service name and machine are fixed in the constructor. Pointing this method
                ' at another service means editing this literal.
                Using lobj_ControladorHumidificador As ServiceProcess.ServiceController = New ServiceProcess.ServiceController("Monitoreo OnOff Humidificador AltAlc", "servidor-monitoreo.example")

                lr_ResultDt.IsValid = True

                If Not lobj_ControladorHumidificador Is Nothing Then

                    ' Zero reads status. Any other integer toggles, as in the other controller
                    ' methods.
                    If pi_RetVal = 0 Then
                        If lobj_ControladorHumidificador.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            lr_ResultDt.Message = "true|1|Controlador automatico del Humidificador de alto alcance activado"
                        ElseIf lobj_ControladorHumidificador.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                            lr_ResultDt.Message = "true|0|Controlador automatico del Humidificador de alto alcance desactivado"
                        Else
                            lr_ResultDt.Message = "false|0|Error, no se ha podido determinar el estatus del controlador automatico del Humidificador de alto alcance "
                        End If
                    Else
                        If lobj_ControladorHumidificador.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            ' Stopping a Running service reports state 0 straight away, without
                            ' waiting for the stop to finish.
                            lobj_ControladorHumidificador.Stop()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "true|0|Controlador automatico del Humidificador de alto alcance detenido correctamente"
                        ElseIf lobj_ControladorHumidificador.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                            ' Starting a Stopped service reports state 1. A service that fails
                            ' right after starting is not detected here.
                            lobj_ControladorHumidificador.Start()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "true|1|Controlador automatico del Humidificador de alto alcance encendido correctamente"
                        Else
                            ' A pending or paused status is answered with Stop and a "false|0|"
                            ' message. Stop may throw in such states, which the catch turns into
                            ' an error reply.
                            lobj_ControladorHumidificador.Stop()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "false|0|Estatus del controlador automatico del humidificador de alto alcance incorrecto, se detendrá automaticamente en 5 segundos, si el problema continúa pongase en contacto con su administrador del sistema"
                        End If
                    End If
                Else
                    lr_ResultDt.IsValid = False
                    lr_ResultDt.Message = "false|0|Error no se pudo establecer comunicación con el controlador automático del humidifcador de alto alcance"
                End If
                End Using

                ' Impersonation ends here on the normal path. The Using block has already released
                ' the controller.
                undoImpersonation()
            Else
                lr_ResultDt.Message = "false|0|Permiso denegado, sus credenciales son insuficientes para ejectucar esta aplicación"
            End If


        Catch ex As Exception
            ' The same guard as in the other controller methods: revert only when an impersonation
            ' context exists.
            If Not impersonationContext Is Nothing Then undoImpersonation()
            lr_ResultDt.IsValid = False
            lr_ResultDt.Message = "false|0|Error intentando accesar al controlador automatico del humidificador de alto alcance " + vbCrLf + _
                                ex.Message.Trim
        End Try

        ' The reply is the Message alone, JSON-encoded. Its first two "|" fields are the success
        ' flag and the state digit.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.Message)

    End Function

    <WebMethod()> _
    Public Function ControladorBarometroAltoAlcance(ByVal ps_Idioma As String, _
                                         ByVal ps_NoLog As String, _
                                         ByVal ps_Usuario As String, _
                                         ByVal ps_Contrasena As String, _
                                         ByVal pi_RetVal As Integer, _
                                         ByVal pb_IsMovil As Boolean) As String

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = New Calculos.cEstructura.sResultDt
        Dim lo_Controlador As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Try


            ' The caller's credentials go to the same f_valida_usuario as login. A user who can
            ' log in can therefore also start and stop this service.
            If f_valida_usuario(ps_Usuario, ps_Contrasena).IsValid AndAlso impersonateValidUser("USUARIO_SERVICIO", "DOMINIO", "PASSWORD_PLACEHOLDER") Then
                ' Service names with accented characters are passed exactly as written. They must
                ' match the service name on the remote machine.
                Using lobj_ControladorBarometro As ServiceProcess.ServiceController = New ServiceProcess.ServiceController("Monitoreo Barómetro Alto Alcance", "servidor-monitoreo.example")

                lr_ResultDt.IsValid = True

                If Not lobj_ControladorBarometro Is Nothing Then

                    ' In query mode the service is never touched, but impersonation still happens,
                    ' because Status is read under the impersonated account.
                    If pi_RetVal = 0 Then
                        If lobj_ControladorBarometro.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            lr_ResultDt.Message = "true|1|Registro automático de presion atmosferica en el laboratorio de alto alcance activado"
                        ElseIf lobj_ControladorBarometro.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                            lr_ResultDt.Message = "true|0|Registro automático de presion atmosferica en el laboratorio de alto alcance desactivado"
                        Else
                            lr_ResultDt.Message = "false|0|Error, no se ha podido determinar el estatus del Registro automático de presion atmosferica en el laboratorio de alto alcance "
                        End If
                    Else
                        If lobj_ControladorBarometro.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            ' Running becomes a Stop request, with reply state 0.
                            lobj_ControladorBarometro.Stop()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "true|0|Registro automático de presion atmosferica en el laboratorio de alto alcance detenido correctamente"
                        ElseIf lobj_ControladorBarometro.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                            ' Stopped becomes a Start request, with reply state 1.
                            lobj_ControladorBarometro.Start()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "true|1|Registro automático de presion atmosferica en el laboratorio de alto alcance encendido correctamente"
                        Else
                            ' Any other status is sent Stop, and the reply starts with "false|0|".
                            lobj_ControladorBarometro.Stop()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "false|0|Estatus del Registro automático de presion atmosferica en el laboratorio de alto alcance incorrecto, se detendrá automaticamente en 5 segundos, si el problema continúa pongase en contacto con su administrador del sistema"
                        End If
                    End If
                Else
                    lr_ResultDt.IsValid = False
                    lr_ResultDt.Message = "false|0|Error no se pudo establecer comunicación con Registro automático de presion atmosferica en el laboratorio de alto alcance"
                End If
                End Using

                ' Reverting here keeps the thread from staying impersonated after the SOAP reply.
                undoImpersonation()
            Else
                lr_ResultDt.Message = "false|0|Permiso denegado, sus credenciales son insuficientes para ejectucar esta aplicación"
            End If


        Catch ex As Exception
            If Not impersonationContext Is Nothing Then undoImpersonation()
            lr_ResultDt.IsValid = False
            lr_ResultDt.Message = "false|0|Error intentando accesar al Registro automático de presion atmosferica en el laboraorio de alto alcance " + vbCrLf + _
                                ex.Message.Trim
        End Try

        ' Only the Message string is sent back, JSON-encoded.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.Message)

    End Function

    <WebMethod()> _
    Public Function ControladorBarometroBajoAlcance(ByVal ps_Idioma As String, _
                                         ByVal ps_NoLog As String, _
                                         ByVal ps_Usuario As String, _
                                         ByVal ps_Contrasena As String, _
                                         ByVal pi_RetVal As Integer, _
                                         ByVal pb_IsMovil As Boolean) As String

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = New Calculos.cEstructura.sResultDt
        Dim lo_Controlador As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Try


            ' Impersonation runs only after the caller's credentials validate. A failed logon of
            ' the fixed account also leads to the permission-denied reply.
            If f_valida_usuario(ps_Usuario, ps_Contrasena).IsValid AndAlso impersonateValidUser("USUARIO_SERVICIO", "DOMINIO", "PASSWORD_PLACEHOLDER") Then
                ' The controller is tied to one named service on one machine. Its lifetime is the
                ' Using block.
                Using lobj_ControladorBarometro As ServiceProcess.ServiceController = New ServiceProcess.ServiceController("Monitoreo Barómetro Bajo Alcance", "servidor-monitoreo.example")

                lr_ResultDt.IsValid = True

                If Not lobj_ControladorBarometro Is Nothing Then

                    ' The mode is chosen by pi_RetVal alone. ps_Idioma, ps_NoLog and pb_IsMovil do
                    ' not influence anything in this method.
                    If pi_RetVal = 0 Then
                        If lobj_ControladorBarometro.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            lr_ResultDt.Message = "true|1|Registro automático de presion atmosferica en el laboratorio de bajo alcance activado"
                        ElseIf lobj_ControladorBarometro.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                            lr_ResultDt.Message = "true|0|Registro automático de presion atmosferica en el laboratorio de bajo alcance desactivado"
                        Else
                            lr_ResultDt.Message = "false|0|Error, no se ha podido determinar el estatus del Registro automático de presion atmosferica en el laboratorio de bajo alcance "
                        End If
                    Else
                        If lobj_ControladorBarometro.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            ' The Stop request is issued while still impersonating, which is why
                            ' the Using block sits inside the impersonated section.
                            lobj_ControladorBarometro.Stop()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "true|0|Registro automático de presion atmosferica en el laboratorio de bajo alcance detenido correctamente"
                        ElseIf lobj_ControladorBarometro.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                            ' Start is likewise issued under the impersonated account.
                            lobj_ControladorBarometro.Start()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "true|1|Registro automático de presion atmosferica en el laboratorio de bajo alcance encendido correctamente"
                        Else
                            ' For a status that is neither Running nor Stopped, Stop is requested.
                            lobj_ControladorBarometro.Stop()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "false|0|Estatus del Registro automático de presion atmosferica en el laboratorio de bajo alcance incorrecto, se detendrá automaticamente en 5 segundos, si el problema continúa pongase en contacto con su administrador del sistema"
                        End If
                    End If
                Else
                    lr_ResultDt.IsValid = False
                    lr_ResultDt.Message = "false|0|Error no se pudo establecer comunicación con Registro automático de presion atmosferica en el laboratorio de bajo alcance"
                End If
                End Using

                ' The normal-path revert. Exceptions take the catch path instead.
                undoImpersonation()
            Else
                lr_ResultDt.Message = "false|0|Permiso denegado, sus credenciales son insuficientes para ejectucar esta aplicación"
            End If


        Catch ex As Exception
            ' If the failure happened before impersonation, there is no context and nothing is
            ' undone.
            If Not impersonationContext Is Nothing Then undoImpersonation()
            lr_ResultDt.IsValid = False
            lr_ResultDt.Message = "false|0|Error intentando accesar al Registro automático de presion atmosferica en el laboraorio de bajo alcance " + vbCrLf + _
                                ex.Message.Trim
        End Try

        ' JSON-encoded Message only.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.Message)

    End Function

    <WebMethod()> _
    Public Function ControladorBarometroProduccion(ByVal ps_Idioma As String, _
                                         ByVal ps_NoLog As String, _
                                         ByVal ps_Usuario As String, _
                                         ByVal ps_Contrasena As String, _
                                         ByVal pi_RetVal As Integer, _
                                         ByVal pb_IsMovil As Boolean) As String

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = New Calculos.cEstructura.sResultDt
        Dim lo_Controlador As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Try


            ' Validation and impersonation both run on every request. There is no caching of
            ' either between calls.
            If f_valida_usuario(ps_Usuario, ps_Contrasena).IsValid AndAlso impersonateValidUser("USUARIO_SERVICIO", "DOMINIO", "PASSWORD_PLACEHOLDER") Then
                ' The literal holds an accented service name, matched against the service on the
                ' remote machine.
                Using lobj_ControladorBarometro As ServiceProcess.ServiceController = New ServiceProcess.ServiceController("Monitoreo Barómetro Producción", "servidor-monitoreo.example")

                lr_ResultDt.IsValid = True

                If Not lobj_ControladorBarometro Is Nothing Then

                    ' pi_RetVal = 0 reports status: Running gives "true|1|...", Stopped gives
                    ' "true|0|...".
                    If pi_RetVal = 0 Then
                        If lobj_ControladorBarometro.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            lr_ResultDt.Message = "true|1|Registro automático de presion atmosferica en el laboratorio de Producción activado"
                        ElseIf lobj_ControladorBarometro.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                            lr_ResultDt.Message = "true|0|Registro automático de presion atmosferica en el laboratorio de Producción desactivado"
                        Else
                            lr_ResultDt.Message = "false|0|Error, no se ha podido determinar el estatus del Registro automático de presion atmosferica en el laboratorio de Producción "
                        End If
                    Else
                        If lobj_ControladorBarometro.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            ' A toggle on a Running service stops it and reports state 0.
                            lobj_ControladorBarometro.Stop()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "true|0|Registro automático de presion atmosferica en el laboratorio de Producción detenido correctamente"
                        ElseIf lobj_ControladorBarometro.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                            ' A toggle on a Stopped service starts it and reports state 1.
                            lobj_ControladorBarometro.Start()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "true|1|Registro automático de presion atmosferica en el laboratorio de Producción encendido correctamente"
                        Else
                            lobj_ControladorBarometro.Stop()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "false|0|Estatus del Registro automático de presion atmosferica en el laboratorio de Producción incorrecto, se detendrá automaticamente en 5 segundos, si el problema continúa pongase en contacto con su administrador del sistema"
                        End If
                    End If
                Else
                    lr_ResultDt.IsValid = False
                    lr_ResultDt.Message = "false|0|Error no se pudo establecer comunicación con Registro automático de presion atmosferica en el laboratorio de Producción"
                End If
                End Using

                ' Reverts impersonation after the Using block has disposed the controller.
                undoImpersonation()
            Else
                lr_ResultDt.Message = "false|0|Permiso denegado, sus credenciales son insuficientes para ejectucar esta aplicación"
            End If


        Catch ex As Exception
            ' Same conditional revert as the other controller methods.
            If Not impersonationContext Is Nothing Then undoImpersonation()
            lr_ResultDt.IsValid = False
            lr_ResultDt.Message = "false|0|Error intentando accesar al Registro automático de presion atmosferica en el laboraorio de Producción " + vbCrLf + _
                                ex.Message.Trim
        End Try

        ' The reply is the JSON-encoded Message.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.Message)

    End Function

    <WebMethod()> _
    Public Function ControladorHigroAltoAlcance(ByVal ps_Idioma As String, _
                                         ByVal ps_NoLog As String, _
                                         ByVal ps_Usuario As String, _
                                         ByVal ps_Contrasena As String, _
                                         ByVal pi_RetVal As Integer, _
                                         ByVal pb_IsMovil As Boolean) As String

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = New Calculos.cEstructura.sResultDt
        Dim lo_Controlador As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Try


            ' As in every controller method, the fixed account is logged on only after the caller
            ' passes f_valida_usuario.
            If f_valida_usuario(ps_Usuario, ps_Contrasena).IsValid AndAlso impersonateValidUser("USUARIO_SERVICIO", "DOMINIO", "PASSWORD_PLACEHOLDER") Then
                ' The controller targets one named service on the remote machine, under the
                ' impersonated identity.
                Using lobj_ControladorHigrotermometro As ServiceProcess.ServiceController = New ServiceProcess.ServiceController("Monitoreo Higrotermómetro Alto Alcance", "servidor-monitoreo.example")

                lr_ResultDt.IsValid = True

                If Not lobj_ControladorHigrotermometro Is Nothing Then

                    ' Query mode: no Start or Stop is issued, only Status is read.
                    If pi_RetVal = 0 Then
                        If lobj_ControladorHigrotermometro.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            lr_ResultDt.Message = "true|1|Controlador automático del higrotermometro del laboratorio de alto alcance activado"
                        ElseIf lobj_ControladorHigrotermometro.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                            lr_ResultDt.Message = "true|0|Controlador automático del higrotermometro del laboratorio de alto alcance desactivado"
                        Else
                            lr_ResultDt.Message = "false|0|Error, no se ha podido determinar el estatus del Controlador automático del higrotermometro del laboratorio de alto alcance "
                        End If
                    Else
                        If lobj_ControladorHigrotermometro.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            ' Running is stopped, with reply state 0.
                            lobj_ControladorHigrotermometro.Stop()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "true|0|Controlador automático del higrotermometro del laboratorio de alto alcance detenido correctamente"
                        ElseIf lobj_ControladorHigrotermometro.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                            ' Stopped is started, with reply state 1.
                            lobj_ControladorHigrotermometro.Start()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "true|1|Controlador automático del higrotermometro del laboratorio de alto alcance activado correctamente"
                        Else
                            ' Other statuses are sent Stop, with a "false|0|" reply.
                            lobj_ControladorHigrotermometro.Stop()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "false|0|Estatus Controlador automático del higrotermometro del laboratorio de alto alcance incorrecto, se detendrá automaticamente en 5 segundos, si el problema continúa pongase en contacto con su administrador del sistema"
                        End If
                    End If
                Else
                    lr_ResultDt.IsValid = False
                    lr_ResultDt.Message = "false|0|Error no se pudo establecer comunicación con el Controlador automático del higrotermometro del laboratorio de alto alcance"
                End If
                End Using

                undoImpersonation()
            Else
                lr_ResultDt.Message = "false|0|Permiso denegado, sus credenciales son insuficientes para ejectucar esta aplicación"
            End If


        Catch ex As Exception
            ' The exception-path revert, skipped when impersonation never began.
            If Not impersonationContext Is Nothing Then undoImpersonation()
            lr_ResultDt.IsValid = False
            lr_ResultDt.Message = "false|0|Error intentando accesar al Controlador automático del higrotermometro del laboratorio de alto alcance  " + vbCrLf + _
                                ex.Message.Trim
        End Try

        ' JSON-encoded Message only.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.Message)

    End Function

    <WebMethod()> _
    Public Function ControladorHigroBajoAlcance(ByVal ps_Idioma As String, _
                                         ByVal ps_NoLog As String, _
                                         ByVal ps_Usuario As String, _
                                         ByVal ps_Contrasena As String, _
                                         ByVal pi_RetVal As Integer, _
                                         ByVal pb_IsMovil As Boolean) As String

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = New Calculos.cEstructura.sResultDt
        Dim lo_Controlador As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Try


            ' Credential check first, then impersonation. A failure in either gives the
            ' permission-denied reply.
            If f_valida_usuario(ps_Usuario, ps_Contrasena).IsValid AndAlso impersonateValidUser("USUARIO_SERVICIO", "DOMINIO", "PASSWORD_PLACEHOLDER") Then
                ' The service and machine names are fixed literals.
                Using lobj_ControladorHigrotermometro As ServiceProcess.ServiceController = New ServiceProcess.ServiceController("Monitoreo Higrotermómetro Bajo Alcance", "servidor-monitoreo.example")

                lr_ResultDt.IsValid = True

                If Not lobj_ControladorHigrotermometro Is Nothing Then

                    ' Zero reads status. Any other value toggles.
                    If pi_RetVal = 0 Then
                        If lobj_ControladorHigrotermometro.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            lr_ResultDt.Message = "true|1|Controlador automático del higrotermometro del laboratorio de bajo alcance activado"
                        ElseIf lobj_ControladorHigrotermometro.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                            lr_ResultDt.Message = "true|0|Controlador automático del higrotermometro del laboratorio de bajo alcance desactivado"
                        Else
                            lr_ResultDt.Message = "false|0|Error, no se ha podido determinar el estatus del Controlador automático del higrotermometro del laboratorio de bajo alcance "
                        End If
                    Else
                        If lobj_ControladorHigrotermometro.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            ' Running is stopped, with reply state 0.
                            lobj_ControladorHigrotermometro.Stop()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "true|0|Controlador automático del higrotermometro del laboratorio de bajo alcance detenido correctamente"
                        ElseIf lobj_ControladorHigrotermometro.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                            ' Stopped is started, with reply state 1.
                            lobj_ControladorHigrotermometro.Start()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "true|1|Controlador automático del higrotermometro del laboratorio de bajo alcance activado correctamente"
                        Else
                            ' Any other status is sent Stop, with a "false|0|" reply.
                            lobj_ControladorHigrotermometro.Stop()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "false|0|Estatus Controlador automático del higrotermometro del laboratorio de bajo alcance incorrecto, se detendrá automaticamente en 5 segundos, si el problema continúa pongase en contacto con su administrador del sistema"
                        End If
                    End If
                Else
                    lr_ResultDt.IsValid = False
                    lr_ResultDt.Message = "false|0|Error no se pudo establecer comunicación con el Controlador automático del higrotermometro del laboratorio de bajo alcance"
                End If
                End Using

                ' The normal-path revert.
                undoImpersonation()
            Else
                lr_ResultDt.Message = "false|0|Permiso denegado, sus credenciales son insuficientes para ejectucar esta aplicación"
            End If


        Catch ex As Exception
            ' The exception-path revert, taken only when a context exists.
            If Not impersonationContext Is Nothing Then undoImpersonation()
            lr_ResultDt.IsValid = False
            lr_ResultDt.Message = "false|0|Error intentando accesar al Controlador automático del higrotermometro del laboratorio de bajo alcance  " + vbCrLf + _
                                ex.Message.Trim
        End Try

        ' JSON-encoded Message only.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.Message)

    End Function

    <WebMethod()> _
    Public Function ControladorHigroProduccion(ByVal ps_Idioma As String, _
                                         ByVal ps_NoLog As String, _
                                         ByVal ps_Usuario As String, _
                                         ByVal ps_Contrasena As String, _
                                         ByVal pi_RetVal As Integer, _
                                         ByVal pb_IsMovil As Boolean) As String

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = New Calculos.cEstructura.sResultDt
        Dim lo_Controlador As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Try


            ' The caller is validated and the fixed account impersonated before any service
            ' access.
            If f_valida_usuario(ps_Usuario, ps_Contrasena).IsValid AndAlso impersonateValidUser("USUARIO_SERVICIO", "DOMINIO", "PASSWORD_PLACEHOLDER") Then
                ' The controller for the named service is created under the impersonated identity.
                Using lobj_ControladorHigrotermometro As ServiceProcess.ServiceController = New ServiceProcess.ServiceController("Monitoreo Higrotermómetro Producción", "servidor-monitoreo.example")

                lr_ResultDt.IsValid = True

                If Not lobj_ControladorHigrotermometro Is Nothing Then

                    ' Zero reads status. Any other value toggles.
                    If pi_RetVal = 0 Then
                        If lobj_ControladorHigrotermometro.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            lr_ResultDt.Message = "true|1|Controlador automático del higrotermometro del laboratorio de Producción activado"
                        ElseIf lobj_ControladorHigrotermometro.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                            lr_ResultDt.Message = "true|0|Controlador automático del higrotermometro del laboratorio de Producción desactivado"
                        Else
                            lr_ResultDt.Message = "false|0|Error, no se ha podido determinar el estatus del Controlador automático del higrotermometro del laboratorio de Producción "
                        End If
                    Else
                        If lobj_ControladorHigrotermometro.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            ' Running is stopped, with reply state 0.
                            lobj_ControladorHigrotermometro.Stop()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "true|0|Controlador automático del higrotermometro del laboratorio de Producción detenido correctamente"
                        ElseIf lobj_ControladorHigrotermometro.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                            ' Stopped is started, with reply state 1.
                            lobj_ControladorHigrotermometro.Start()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "true|1|Controlador automático del higrotermometro del laboratorio de Producción activado correctamente"
                        Else
                            ' Any other status is sent Stop, with a "false|0|" reply.
                            lobj_ControladorHigrotermometro.Stop()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "false|0|Estatus Controlador automático del higrotermometro del laboratorio de Producción incorrecto, se detendrá automaticamente en 5 segundos, si el problema continúa pongase en contacto con su administrador del sistema"
                        End If
                    End If
                Else
                    lr_ResultDt.IsValid = False
                    lr_ResultDt.Message = "false|0|Error no se pudo establecer comunicación con el Controlador automático del higrotermometro del laboratorio de Producción"
                End If
                End Using

                ' The normal-path revert.
                undoImpersonation()
            Else
                lr_ResultDt.Message = "false|0|Permiso denegado, sus credenciales son insuficientes para ejectucar esta aplicación"
            End If


        Catch ex As Exception
            ' The exception-path revert, taken only when a context exists.
            If Not impersonationContext Is Nothing Then undoImpersonation()
            lr_ResultDt.IsValid = False
            lr_ResultDt.Message = "false|0|Error intentando accesar al Controlador automático del higrotermometro del laboratorio de Producción  " + vbCrLf + _
                                ex.Message.Trim
        End Try

        ' JSON-encoded Message only.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.Message)

    End Function

    <WebMethod()> _
    Public Function ControladorValidacionLecturas(ByVal ps_Idioma As String, _
                                         ByVal ps_NoLog As String, _
                                         ByVal ps_Usuario As String, _
                                         ByVal ps_Contrasena As String, _
                                         ByVal pi_RetVal As Integer, _
                                         ByVal pb_IsMovil As Boolean) As String

        Dim lr_ResultDt As Calculos.cEstructura.sResultDt = New Calculos.cEstructura.sResultDt
        Dim lo_Controlador As New wsm_cn_graficacondicionesambientales.c_cn_graficacondicionesambientales

        Try


            ' Same gate as the other controllers: caller credentials through f_valida_usuario,
            ' then impersonation of the fixed account.
            If f_valida_usuario(ps_Usuario, ps_Contrasena).IsValid AndAlso impersonateValidUser("USUARIO_SERVICIO", "DOMINIO", "PASSWORD_PLACEHOLDER") Then
                ' The service name is a fixed literal on a fixed machine, as in the other
                ' controllers.
                Using lobj_ControladorValidacionLecturas As ServiceProcess.ServiceController = New ServiceProcess.ServiceController("Monitoreo Registro lecturas", "servidor-monitoreo.example")

                lr_ResultDt.IsValid = True

                If Not lobj_ControladorValidacionLecturas Is Nothing Then

                    ' Query mode reports 1 for Running and 0 for Stopped. Any other status gives a
                    ' "false|0|" reply.
                    If pi_RetVal = 0 Then
                        If lobj_ControladorValidacionLecturas.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            lr_ResultDt.Message = "true|1|Controlador automático del validador de lecturas  activado"
                        ElseIf lobj_ControladorValidacionLecturas.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                            lr_ResultDt.Message = "true|0|Controlador automático del validador de lecturas  desactivado"
                        Else
                            lr_ResultDt.Message = "false|0|Error, no se ha podido determinar el estatus del validador de lecturas  "
                        End If
                    Else
                        If lobj_ControladorValidacionLecturas.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            ' Running is stopped, with reply state 0.
                            lobj_ControladorValidacionLecturas.Stop()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "true|0|Controlador automático del validador de lecturas  detenido correctamente"
                        ElseIf lobj_ControladorValidacionLecturas.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                            ' Stopped is started, with reply state 1.
                            lobj_ControladorValidacionLecturas.Start()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "true|1|Controlador automático del validador de lecturas  activado correctamente"
                        Else
                            ' Any other status is sent Stop, with a "false|0|" reply.
                            lobj_ControladorValidacionLecturas.Stop()
                            lr_ResultDt.IsValid = False
                            lr_ResultDt.Message = "false|0|Estatus Controlador automático del validador de lecturas  incorrecto, se detendrá automaticamente en 5 segundos, si el problema continúa pongase en contacto con su administrador del sistema"
                        End If
                    End If
                Else
                    lr_ResultDt.IsValid = False
                    lr_ResultDt.Message = "false|0|Error no se pudo establecer comunicación con el Controlador automático del validador de lecturas "
                End If
                End Using

                ' The normal-path revert.
                undoImpersonation()
            Else
                lr_ResultDt.Message = "false|0|Permiso denegado, sus credenciales son insuficientes para ejectucar esta aplicación"
            End If


        Catch ex As Exception
            ' The exception-path revert, taken only when a context exists.
            If Not impersonationContext Is Nothing Then undoImpersonation()
            lr_ResultDt.IsValid = False
            lr_ResultDt.Message = "false|0|Error intentando accesar al Controlador automático del validador de lecturas  " + vbCrLf + _
                                ex.Message.Trim
        End Try

        ' JSON-encoded Message only.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(lr_ResultDt.Message)

    End Function

    ''' <summary>
    ''' Holds the context returned by WindowsIdentity.Impersonate between impersonateValidUser and
    ''' undoImpersonation. The controller catch blocks test it for Nothing to decide whether to
    ''' revert. It is an instance field, so it only links calls made on the same service object.
    ''' </summary>
    Private impersonationContext As WindowsImpersonationContext

    ''' <summary>
    ''' ANSI entry point of the Win32 logon call. A nonzero result means success, and phToken then
    ''' receives a token handle that must be closed, which impersonateValidUser does.
    ''' </summary>
    Public Declare Function LogonUserA Lib "advapi32.dll" (ByVal lpszUsername As String, _
                            ByVal lpszDomain As String, ByVal lpszPassword As String, _
                            ByVal dwLogonType As Integer, ByVal dwLogonProvider As Integer, _
                            ByRef phToken As IntPtr) As Integer

    ''' <summary>
    ''' Copies a token at the requested impersonation level into DuplicateTokenHandle. A nonzero
    ''' result means success, and the new handle must also be closed.
    ''' </summary>
    Public Declare Auto Function DuplicateToken Lib "advapi32.dll" (ByVal ExistingTokenHandle As IntPtr, _
                            ByVal ImpersonationLevel As Integer, _
                            ByRef DuplicateTokenHandle As IntPtr) As Integer

    ''' <summary>
    ''' Ends any impersonation on the current thread. impersonateValidUser calls it first so the
    ''' logon runs under the process identity.
    ''' </summary>
    <DllImport("advapi32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function RevertToSelf() As Long
    End Function

    ''' <summary>
    ''' Releases a Win32 handle. It is used for both the logon token and its duplicate.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function CloseHandle(ByVal handle As IntPtr) As Long
    End Function

    ''' <summary>
    ''' Passed to LogonUserA as the logon type, the Win32 value the field's name states.
    ''' </summary>
    Private LOGON32_LOGON_INTERACTIVE As Integer = 2
    ''' <summary>
    ''' Passed to LogonUserA as the logon provider, the Win32 value the field's name states.
    ''' </summary>
    Private LOGON32_PROVIDER_DEFAULT As Integer = 0

    ''' <summary>
    ''' Logs on the given account, duplicates its token and impersonates it on the current thread,
    ''' storing the context in impersonationContext. It returns True only when RevertToSelf,
    ''' LogonUserA and DuplicateToken all report success and Impersonate returns a context. Any
    ''' earlier failure returns False without impersonating. Both token handles are closed
    ''' afterwards on every path where they were opened.
    ''' </summary>
    Private Function impersonateValidUser(ByVal userName As String, _
    ByVal domain As String, ByVal password As String) As Boolean

        Dim tokenHandle As IntPtr = IntPtr.Zero
        Dim dupeTokenHandle As IntPtr = IntPtr.Zero
        ' Assigning to the function name sets the return value. False stays unless every step
        ' below succeeds.
        impersonateValidUser = False

        ' If RevertToSelf fails, nothing else is attempted, and the function returns False with no
        ' handles to close.
        If RevertToSelf() <> 0 Then
            ' On a failed logon, tokenHandle stays IntPtr.Zero, so the cleanup below skips it.
            If LogonUserA(userName, domain, password, LOGON32_LOGON_INTERACTIVE, LOGON32_PROVIDER_DEFAULT, tokenHandle) <> 0 Then

                ' DuplicateToken is called with a literal level of 2. A zero result skips
                ' impersonation, but the logon token is still closed below.
                If Not (DuplicateToken(tokenHandle, 2, dupeTokenHandle) = 0) Then
                    Dim newId As New WindowsIdentity(dupeTokenHandle)
                    ' The context returned here must later be undone. undoImpersonation does that
                    ' on the controller methods' normal path, and their catch blocks do it on
                    ' errors.
                    impersonationContext = newId.Impersonate()
                    If Not (impersonationContext Is Nothing) Then
                        impersonateValidUser = True

                    End If
                End If
            End If
        End If
        ' Closing the duplicate after Impersonate does not end the impersonation, because the
        ' WindowsIdentity keeps its own copy of the token.
        If Not dupeTokenHandle.Equals(IntPtr.Zero) Then
            CloseHandle(dupeTokenHandle)
        End If
        ' The original logon token is needed only to make the duplicate, so it is closed here
        ' whatever the outcome.
        If Not tokenHandle.Equals(IntPtr.Zero) Then
            CloseHandle(tokenHandle)
        End If

    End Function

    ''' <summary>
    ''' Assumes impersonationContext is set. Called without a prior successful impersonateValidUser,
    ''' Undo would run on Nothing and throw, which is why the catch blocks test for Nothing first.
    ''' </summary>
    Private Sub undoImpersonation()
        impersonationContext.Undo()
    End Sub

End Class
