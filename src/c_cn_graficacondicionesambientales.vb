Namespace wsm_cn_graficacondicionesambientales
    ''' <summary>
    ''' Turns rows of the SQLite database named by the "monitoreo" connection string into result
    ''' structures. The public methods fix the property, the calculation and the hour filter, then
    ''' delegate to f_Lecturas, f_Ultima, f_Estadistica or f_Tabla, and each of these ends in
    ''' f_Consulta. No state is kept between calls. Errors are reported through IsValid False and a
    ''' "false|" message rather than as exceptions.
    ''' </summary>
    Public Class c_cn_graficacondicionesambientales

        ''' <summary>
        ''' Temperature series for one laboratory and monitoring type between the two dates, taken
        ''' from f_Lecturas. pb_RealCorregida True reads TemperaturaCorregida and False reads
        ''' TemperaturaReal.
        ''' </summary>
        Public Function RecuperaTemperatura(ByVal ps_IdLaboratorio As String, _
                                            ByVal ps_FechaInicial As String, _
                                            ByVal ps_FechaFinal As String, _
                                            ByVal ps_Idioma As String, _
                                            ByVal ps_TipoMonitoreo As String, _
                                            ByVal pb_RealCorregida As Boolean, _
                                            ByVal ps_NoLog As String, _
                                            ByVal ps_Usuario As String, _
                                            ByVal pb_IsMovil As Boolean) As Calculos.cEstructura.sResultDt
            Return f_Lecturas(ps_IdLaboratorio, ps_FechaInicial, ps_FechaFinal, ps_TipoMonitoreo, "Temperatura", pb_RealCorregida)
        End Function

        ''' <summary>
        ''' Same as RecuperaTemperatura, but reading HumedadCorregida or HumedadReal.
        ''' </summary>
        Public Function RecuperaHumedad(ByVal ps_IdLaboratorio As String, _
                                        ByVal ps_FechaInicial As String, _
                                        ByVal ps_FechaFinal As String, _
                                        ByVal ps_Idioma As String, _
                                        ByVal ps_TipoMonitoreo As String, _
                                        ByVal pb_RealCorregida As Boolean, _
                                        ByVal ps_NoLog As String, _
                                        ByVal ps_Usuario As String, _
                                        ByVal pb_IsMovil As Boolean) As Calculos.cEstructura.sResultDt
            Return f_Lecturas(ps_IdLaboratorio, ps_FechaInicial, ps_FechaFinal, ps_TipoMonitoreo, "Humedad", pb_RealCorregida)
        End Function

        ''' <summary>
        ''' Pressure has a single column, so the flag passed is False, and f_Lecturas skips it for
        ''' Presion anyway.
        ''' </summary>
        Public Function RecuperaPresion(ByVal ps_IdLaboratorio As String, _
                                        ByVal ps_FechaInicial As String, _
                                        ByVal ps_FechaFinal As String, _
                                        ByVal ps_Idioma As String, _
                                        ByVal ps_TipoMonitoreo As String, _
                                        ByVal pb_IsMovil As Boolean) As Calculos.cEstructura.sResultDt
            Return f_Lecturas(ps_IdLaboratorio, ps_FechaInicial, ps_FechaFinal, ps_TipoMonitoreo, "Presion", False)
        End Function

        ''' <summary>
        ''' Newest reading of the laboratory across all monitoring types and dates, always from the
        ''' corrected column.
        ''' </summary>
        Public Function RecuperaUltimaTemperatura(ByVal ps_IdLaboratorio As String, _
                                                  ByVal ps_Idioma As String, _
                                                  ByVal pb_IsMovil As Boolean) As Calculos.cEstructura.sResultDt
            Return f_Ultima(ps_IdLaboratorio, "Temperatura")
        End Function

        Public Function RecuperaUltimaHumedad(ByVal ps_IdLaboratorio As String, _
                                              ByVal ps_Idioma As String, _
                                              ByVal pb_IsMovil As Boolean) As Calculos.cEstructura.sResultDt
            Return f_Ultima(ps_IdLaboratorio, "Humedad")
        End Function

        Public Function RecuperaUltimaPresion(ByVal ps_IdLaboratorio As String, _
                                              ByVal ps_Idioma As String, _
                                              ByVal pb_IsMovil As Boolean) As Calculos.cEstructura.sResultDt
            Return f_Ultima(ps_IdLaboratorio, "Presion")
        End Function

        ''' <summary>
        ''' Mean of the readings in the range at any hour (pi_Horario 0). It needs at least one
        ''' reading.
        ''' </summary>
        Public Function RecuperaPromedioTemperatura(ByVal ps_IdLaboratorio As String, ByVal ps_FechaInicial As String, ByVal ps_FechaFinal As String, _
                                                    ByVal ps_Idioma As String, ByVal ps_TipoMonitoreo As String, ByVal pb_RealCorregida As Boolean, _
                                                    ByVal ps_NoLog As String, ByVal ps_Usuario As String, ByVal pb_IsMovil As Boolean) As Calculos.cEstructura.sResultDt
            Return f_Estadistica(ps_IdLaboratorio, ps_FechaInicial, ps_FechaFinal, ps_TipoMonitoreo, "Temperatura", pb_RealCorregida, "Promedio", 0)
        End Function

        ''' <summary>
        ''' Sample standard deviation at any hour. It needs at least two readings because
        ''' f_Estadistica divides by n - 1.
        ''' </summary>
        Public Function RecuperaDesviacionEstandarTemperatura(ByVal ps_IdLaboratorio As String, ByVal ps_FechaInicial As String, ByVal ps_FechaFinal As String, _
                                                              ByVal ps_Idioma As String, ByVal ps_TipoMonitoreo As String, ByVal pb_RealCorregida As Boolean, _
                                                              ByVal ps_NoLog As String, ByVal ps_Usuario As String, ByVal pb_IsMovil As Boolean) As Calculos.cEstructura.sResultDt
            Return f_Estadistica(ps_IdLaboratorio, ps_FechaInicial, ps_FechaFinal, ps_TipoMonitoreo, "Temperatura", pb_RealCorregida, "DesviacionEstandar", 0)
        End Function

        ''' <summary>
        ''' Range, maximum minus minimum, of the readings at any hour. One reading gives 0.
        ''' </summary>
        Public Function RecuperaVariacionTemperatura(ByVal ps_IdLaboratorio As String, ByVal ps_FechaInicial As String, ByVal ps_FechaFinal As String, _
                                                     ByVal ps_Idioma As String, ByVal ps_TipoMonitoreo As String, ByVal pb_RealCorregida As Boolean, _
                                                     ByVal ps_NoLog As String, ByVal ps_Usuario As String, ByVal pb_IsMovil As Boolean) As Calculos.cEstructura.sResultDt
            Return f_Estadistica(ps_IdLaboratorio, ps_FechaInicial, ps_FechaFinal, ps_TipoMonitoreo, "Temperatura", pb_RealCorregida, "Variacion", 0)
        End Function

        ''' <summary>
        ''' Standard deviation of working-hour readings only (pi_Horario 1): weekdays from
        ''' HoraInicioLaboral inclusive to HoraFinLaboral exclusive.
        ''' </summary>
        Public Function RecuperaDesviacionTemperaturaHorarioLaboral(ByVal ps_IdLaboratorio As String, ByVal ps_FechaInicial As String, ByVal ps_FechaFinal As String, _
                                                                    ByVal ps_Idioma As String, ByVal ps_TipoMonitoreo As String, ByVal pb_RealCorregida As Boolean, _
                                                                    ByVal ps_NoLog As String, ByVal ps_Usuario As String, ByVal pb_IsMovil As Boolean) As Calculos.cEstructura.sResultDt
            Return f_Estadistica(ps_IdLaboratorio, ps_FechaInicial, ps_FechaFinal, ps_TipoMonitoreo, "Temperatura", pb_RealCorregida, "DesviacionEstandar", 1)
        End Function

        ''' <summary>
        ''' pi_Horario 2 keeps the complement, that is weekend readings and weekday readings outside
        ''' the working window.
        ''' </summary>
        Public Function RecuperaDesviacionTemperaturaHorarioNOLaboral(ByVal ps_IdLaboratorio As String, ByVal ps_FechaInicial As String, ByVal ps_FechaFinal As String, _
                                                                      ByVal ps_Idioma As String, ByVal ps_TipoMonitoreo As String, ByVal pb_RealCorregida As Boolean, _
                                                                      ByVal ps_NoLog As String, ByVal ps_Usuario As String, ByVal pb_IsMovil As Boolean) As Calculos.cEstructura.sResultDt
            Return f_Estadistica(ps_IdLaboratorio, ps_FechaInicial, ps_FechaFinal, ps_TipoMonitoreo, "Temperatura", pb_RealCorregida, "DesviacionEstandar", 2)
        End Function

        ''' <summary>
        ''' Humidity counterparts of the five temperature statistics above, with the same filters
        ''' and the same minimum counts.
        ''' </summary>
        Public Function RecuperaPromedioHumedad(ByVal ps_IdLaboratorio As String, ByVal ps_FechaInicial As String, ByVal ps_FechaFinal As String, _
                                                ByVal ps_Idioma As String, ByVal ps_TipoMonitoreo As String, ByVal pb_RealCorregida As Boolean, _
                                                ByVal ps_NoLog As String, ByVal ps_Usuario As String, ByVal pb_IsMovil As Boolean) As Calculos.cEstructura.sResultDt
            Return f_Estadistica(ps_IdLaboratorio, ps_FechaInicial, ps_FechaFinal, ps_TipoMonitoreo, "Humedad", pb_RealCorregida, "Promedio", 0)
        End Function

        Public Function RecuperaDesviacionEstandarHumedad(ByVal ps_IdLaboratorio As String, ByVal ps_FechaInicial As String, ByVal ps_FechaFinal As String, _
                                                          ByVal ps_Idioma As String, ByVal ps_TipoMonitoreo As String, ByVal pb_RealCorregida As Boolean, _
                                                          ByVal ps_NoLog As String, ByVal ps_Usuario As String, ByVal pb_IsMovil As Boolean) As Calculos.cEstructura.sResultDt
            Return f_Estadistica(ps_IdLaboratorio, ps_FechaInicial, ps_FechaFinal, ps_TipoMonitoreo, "Humedad", pb_RealCorregida, "DesviacionEstandar", 0)
        End Function

        Public Function RecuperaVariacionHumedad(ByVal ps_IdLaboratorio As String, ByVal ps_FechaInicial As String, ByVal ps_FechaFinal As String, _
                                                 ByVal ps_Idioma As String, ByVal ps_TipoMonitoreo As String, ByVal pb_RealCorregida As Boolean, _
                                                 ByVal ps_NoLog As String, ByVal ps_Usuario As String, ByVal pb_IsMovil As Boolean) As Calculos.cEstructura.sResultDt
            Return f_Estadistica(ps_IdLaboratorio, ps_FechaInicial, ps_FechaFinal, ps_TipoMonitoreo, "Humedad", pb_RealCorregida, "Variacion", 0)
        End Function

        Public Function RecuperaDesviacionHumedadHorarioLaboral(ByVal ps_IdLaboratorio As String, ByVal ps_FechaInicial As String, ByVal ps_FechaFinal As String, _
                                                                ByVal ps_Idioma As String, ByVal ps_TipoMonitoreo As String, ByVal pb_RealCorregida As Boolean, _
                                                                ByVal ps_NoLog As String, ByVal ps_Usuario As String, ByVal pb_IsMovil As Boolean) As Calculos.cEstructura.sResultDt
            Return f_Estadistica(ps_IdLaboratorio, ps_FechaInicial, ps_FechaFinal, ps_TipoMonitoreo, "Humedad", pb_RealCorregida, "DesviacionEstandar", 1)
        End Function

        Public Function RecuperaDesviacionHumedadHorarioNOLaboral(ByVal ps_IdLaboratorio As String, ByVal ps_FechaInicial As String, ByVal ps_FechaFinal As String, _
                                                                  ByVal ps_Idioma As String, ByVal ps_TipoMonitoreo As String, ByVal pb_RealCorregida As Boolean, _
                                                                  ByVal ps_NoLog As String, ByVal ps_Usuario As String, ByVal pb_IsMovil As Boolean) As Calculos.cEstructura.sResultDt
            Return f_Estadistica(ps_IdLaboratorio, ps_FechaInicial, ps_FechaFinal, ps_TipoMonitoreo, "Humedad", pb_RealCorregida, "DesviacionEstandar", 2)
        End Function

        Public Function recuperaPropiedadesArea(ByVal ps_ParmIdioma As String, _
                                                ByVal ps_IdLaboratorio As String, _
                                                ByVal ps_IdPropiedad As String, _
                                                ByVal pb_IsMovil As String) As Calculos.cEstructura.sResultDt
            Return f_Tabla("false|Error recuperando propiedades del area ", _
                           "SELECT p.IdPropiedad, p.Descripcion, a.LimiteInferior, a.LimiteSuperior FROM limites_area a " + _
                           "JOIN propiedades p ON p.IdPropiedad = a.IdPropiedad WHERE a.IdLaboratorio = @p0 AND a.IdPropiedad = @p1", _
                           ps_IdLaboratorio, ps_IdPropiedad)
        End Function

        ''' <summary>
        ''' Readings of the laboratory, newest first, where corrected temperature (IdPropiedad 1),
        ''' corrected humidity (2) or pressure (3) falls outside any limit row of that laboratory.
        ''' Monitoring type is not filtered. NOT BETWEEN is inclusive at both ends, so a value equal
        ''' to a limit is in range: with limits 770 to 800, pressure 800 is not returned but 801 is.
        ''' For an IdPropiedad outside 1 to 3, the CASE yields NULL and the test is not true, so
        ''' that limit never flags a row.
        ''' </summary>
        Public Function RecuperaRegistrosFueraDeLimites(ByVal ps_IdLaboratorio As String, _
                                                        ByVal ps_Idioma As String, _
                                                        ByVal ps_NoLog As String, _
                                                        ByVal ps_usuario As String, _
                                                        ByVal pb_EsMovil As Boolean) As Calculos.cEstructura.sResultDt
            Return f_Tabla("false|Error recuperando lecturas fuera de limites ", _
                           "SELECT l.Fecha, l.TipoMonitoreo, l.TemperaturaCorregida AS Temperatura, l.HumedadCorregida AS Humedad, l.Presion FROM lecturas l " + _
                           "WHERE l.IdLaboratorio = @p0 AND EXISTS (SELECT 1 FROM limites_area a WHERE a.IdLaboratorio = l.IdLaboratorio AND " + _
                           "CASE a.IdPropiedad WHEN 1 THEN l.TemperaturaCorregida WHEN 2 THEN l.HumedadCorregida WHEN 3 THEN l.Presion END " + _
                           "NOT BETWEEN a.LimiteInferior AND a.LimiteSuperior) ORDER BY l.Fecha DESC", _
                           ps_IdLaboratorio)
        End Function

        ''' <summary>
        ''' Notifications of one user, newest first. The sort is on Fecha as stored, which orders
        ''' chronologically for text in yyyy-MM-dd HH:mm:ss form.
        ''' </summary>
        Public Function RecuperaNotificaciones(ByVal ps_Usuario As String, _
                                               ByVal ps_Idioma As String) As Calculos.cEstructura.sResultDt
            Return f_Tabla("false|Error recuperando notificaciones ", _
                           "SELECT IdNotificacion, Fecha, Mensaje FROM notificaciones WHERE Usuario = @p0 ORDER BY Fecha DESC", _
                           ps_Usuario)
        End Function

        ''' <summary>
        ''' Saves a session row keyed by ps_consecutivo. If a row with that number exists for the
        ''' same user, it is overwritten and Valor gets the number. Otherwise a new row is inserted
        ''' and Valor gets its new rowid. Any failure gives IsValid False and Valor "-1".
        ''' </summary>
        Public Function CreaActualizaSesionUsuario(ByVal Ps_DireccionIp As String, _
                                                   ByVal Ps_NombreHost As String, _
                                                   ByVal ps_usuario As String, _
                                                   ByVal ps_idioma As String, _
                                                   ByVal ps_estructura As String, _
                                                   ByVal ps_accion As String, _
                                                   ByVal ps_consecutivo As String, _
                                                   ByVal ps_mensaje As String) As Calculos.cEstructura.sResult
            Dim lr_Result As Calculos.cEstructura.sResult = New Calculos.cEstructura.sResult
            ' The timestamp uses the same text form the readings use, so stored dates compare and
            ' sort as strings.
            Dim ls_Fecha As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")

            Try
                ' The check matches both number and user. A number held by another user therefore
                ' goes to the insert branch, which creates a new session and leaves the other
                ' user's row untouched.
                If f_Consulta("SELECT Consecutivo FROM sesiones WHERE Consecutivo = @p0 AND Usuario = @p1", ps_consecutivo, ps_usuario).Rows.Count > 0 Then
                    ' Parameters bind by position, so the order of the values must follow @p0 to
                    ' @p7 as written, with the consecutive number last.
                    f_Consulta("UPDATE sesiones SET DireccionIp = @p0, NombreHost = @p1, Idioma = @p2, Estructura = @p3, Accion = @p4, Mensaje = @p5, Fecha = @p6 " + _
                               "WHERE Consecutivo = @p7", Ps_DireccionIp, Ps_NombreHost, ps_idioma, ps_estructura, ps_accion, ps_mensaje, ls_Fecha, ps_consecutivo)
                    lr_Result.Valor = ps_consecutivo.Trim
                Else
                    ' INSERT and last_insert_rowid share one ps_Sql because f_Consulta opens a new
                    ' connection on each call, and a rowid is only known to the connection that
                    ' inserted it. The SELECT's single row supplies Rows(0)(0).
                    lr_Result.Valor = f_Consulta("INSERT INTO sesiones (Usuario, DireccionIp, NombreHost, Idioma, Estructura, Accion, Mensaje, Fecha) " + _
                                                 "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7); SELECT last_insert_rowid()", _
                                                 ps_usuario, Ps_DireccionIp, Ps_NombreHost, ps_idioma, ps_estructura, ps_accion, ps_mensaje, ls_Fecha).Rows(0)(0).ToString
                End If
                lr_Result.IsValid = True
                lr_Result.Message = "true|"
            Catch ex As Exception
                lr_Result.IsValid = False
                lr_Result.Message = "false|Error guardando la sesion del usuario " + ex.Message.Trim
                ' On failure Valor is set to "-1" so it never carries a number from the branch
                ' that failed.
                lr_Result.Valor = "-1"
            End Try

            Return lr_Result
        End Function

        ' Lecturas de la propiedad (Temperatura, Humedad o Presion) entre las dos fechas, la más antigua primero.
        Private Function f_Lecturas(ByVal ps_IdLaboratorio As String, _
                                    ByVal ps_FechaInicial As String, _
                                    ByVal ps_FechaFinal As String, _
                                    ByVal ps_TipoMonitoreo As String, _
                                    ByVal ps_Propiedad As String, _
                                    ByVal pb_RealCorregida As Boolean) As Calculos.cEstructura.sResultDt
            ' The column is the property name plus Corregida or Real. For example, Humedad with
            ' pb_RealCorregida False reads HumedadReal. Presion has one column, so the suffix is
            ' skipped. The AS alias keeps the output column named after the property, and
            ' f_Estadistica reads values by that name.
            Dim ls_Columna As String = ps_Propiedad

            If ps_Propiedad <> "Presion" Then ls_Columna += If(pb_RealCorregida, "Corregida", "Real")

            ' This Try also covers f_Fecha. Its FormatException for a bad date becomes a result
            ' whose Message is "false|" followed by the "Fecha inválida ..." text.
            Try
                ' A date-only start is padded to 00:00:00 and a date-only end to 23:59:59, so the
                ' end day is included whole, and BETWEEN includes both bounds. The comparison is
                ' textual, which matches the yyyy-MM-dd HH:mm:ss form that f_Estadistica's
                ' ParseExact expects of Fecha.
                Return f_Tabla("false|Error recuperando lecturas de " + ps_Propiedad.ToLower + " ", _
                               "SELECT Fecha, " + ls_Columna + " AS " + ps_Propiedad + " FROM lecturas WHERE IdLaboratorio = @p0 AND TipoMonitoreo = @p1 " + _
                               "AND Fecha BETWEEN @p2 AND @p3 ORDER BY Fecha", _
                               ps_IdLaboratorio, ps_TipoMonitoreo, f_Fecha(ps_FechaInicial, "00:00:00"), f_Fecha(ps_FechaFinal, "23:59:59"))
            Catch ex As Exception
                ' Nothing gives a structure with default fields, so dtValor stays Nothing here and
                ' callers must check IsValid before touching the table.
                Dim lr_ResultDt As Calculos.cEstructura.sResultDt = Nothing
                lr_ResultDt.IsValid = False
                lr_ResultDt.Message = "false|" + ex.Message.Trim
                Return lr_ResultDt
            End Try
        End Function

        ''' <summary>
        ''' ORDER BY Fecha DESC with LIMIT 1 gives at most the single newest row of any monitoring
        ''' type. Temperature and humidity always read the Corregida column. A laboratory with no
        ''' readings gives an empty table with IsValid True.
        ''' </summary>
        Private Function f_Ultima(ByVal ps_IdLaboratorio As String, ByVal ps_Propiedad As String) As Calculos.cEstructura.sResultDt
            Return f_Tabla("false|Error recuperando última lectura de " + ps_Propiedad.ToLower + " ", _
                           "SELECT Fecha, " + If(ps_Propiedad = "Presion", "Presion", ps_Propiedad + "Corregida") + " AS " + ps_Propiedad + _
                           " FROM lecturas WHERE IdLaboratorio = @p0 ORDER BY Fecha DESC LIMIT 1", _
                           ps_IdLaboratorio)
        End Function

        ' pi_Horario: 0 todas las lecturas, 1 solo en horario laboral, 2 solo fuera de él.
        Private Function f_Estadistica(ByVal ps_IdLaboratorio As String, _
                                       ByVal ps_FechaInicial As String, _
                                       ByVal ps_FechaFinal As String, _
                                       ByVal ps_TipoMonitoreo As String, _
                                       ByVal ps_Propiedad As String, _
                                       ByVal pb_RealCorregida As Boolean, _
                                       ByVal ps_Calculo As String, _
                                       ByVal pi_Horario As Integer) As Calculos.cEstructura.sResultDt
            ' f_Estadistica reuses the table from f_Lecturas, filters it by hour and reduces it to
            ' a one-row table whose single Double column is named after ps_Calculo.
            Dim lr_ResultDt As Calculos.cEstructura.sResultDt = f_Lecturas(ps_IdLaboratorio, ps_FechaInicial, ps_FechaFinal, ps_TipoMonitoreo, ps_Propiedad, pb_RealCorregida)
            Dim ll_Valores As New List(Of Double)
            ' Standard deviation divides by n - 1, so it needs two values. The mean and the range
            ' need one.
            Dim li_Minimo As Integer = If(ps_Calculo = "DesviacionEstandar", 2, 1)

            ' A query or date error from f_Lecturas is returned unchanged with its own message.
            If Not lr_ResultDt.IsValid Then Return lr_ResultDt

            Try
                ' The working-hour bounds are read from appSettings as TimeSpan text such as
                ' 08:00. They are parsed even when pi_Horario is 0, so a missing or malformed
                ' value fails every statistic through the Catch below.
                Dim lt_Inicio As TimeSpan = TimeSpan.Parse(System.Configuration.ConfigurationManager.AppSettings("HoraInicioLaboral"))
                Dim lt_Fin As TimeSpan = TimeSpan.Parse(System.Configuration.ConfigurationManager.AppSettings("HoraFinLaboral"))

                For Each lo_Fila As DataRow In lr_ResultDt.dtValor.Rows
                    ' Fecha must be text in exactly yyyy-MM-dd HH:mm:ss form. Any other form
                    ' throws and fails the whole calculation.
                    Dim ld_Fecha As DateTime = DateTime.ParseExact(lo_Fila("Fecha"), "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
                    ' Working time is Monday to Friday, start inclusive and end exclusive. With
                    ' 08:00 to 18:00, Monday 08:00 and 17:59:59 count; Monday 07:59:59, Monday
                    ' 18:00 and a Saturday at 10:00 do not.
                    Dim lb_Laboral As Boolean = ld_Fecha.DayOfWeek <> DayOfWeek.Saturday AndAlso ld_Fecha.DayOfWeek <> DayOfWeek.Sunday AndAlso _
                                                ld_Fecha.TimeOfDay >= lt_Inicio AndAlso ld_Fecha.TimeOfDay < lt_Fin
                    ' pi_Horario 0 keeps every row. Otherwise a row is kept when lb_Laboral equals
                    ' (pi_Horario = 1), which selects working rows for 1 and non-working rows for
                    ' 2.
                    If pi_Horario = 0 OrElse lb_Laboral = (pi_Horario = 1) Then ll_Valores.Add(lo_Fila(ps_Propiedad))
                Next

                ' This check also guards Average, Max and Min, which throw on an empty list. An
                ' empty range gives "hay 0" for any calculation, and a single reading for
                ' DesviacionEstandar gives "se necesitan 2 y hay 1".
                If ll_Valores.Count < li_Minimo Then
                    lr_ResultDt.IsValid = False
                    lr_ResultDt.Message = "false|Lecturas insuficientes para calcular " + ps_Calculo + " de " + ps_Propiedad.ToLower + _
                                          ": se necesitan " + li_Minimo.ToString + " y hay " + ll_Valores.Count.ToString
                    Return lr_ResultDt
                End If

                Dim ld_Promedio As Double = ll_Valores.Average
                ' The readings table is replaced, so the caller gets only the statistic and not
                ' the series.
                lr_ResultDt.dtValor = New DataTable
                lr_ResultDt.dtValor.Columns.Add(ps_Calculo, GetType(Double))
                Select Case ps_Calculo
                    Case "Promedio"
                        lr_ResultDt.dtValor.Rows.Add(ld_Promedio)
                    ' Humidity values 40, 43 and 49 give 49 - 40 = 9.
                    Case "Variacion"
                        lr_ResultDt.dtValor.Rows.Add(ll_Valores.Max - ll_Valores.Min)
                    ' Any other name, in practice DesviacionEstandar, gives the sample standard
                    ' deviation. For temperatures 20, 22 and 24 the mean is 22, the squared
                    ' deviations sum to 4 + 0 + 4 = 8, 8 / 2 = 4, and the square root is 2.
                    Case Else
                        lr_ResultDt.dtValor.Rows.Add(Math.Sqrt(ll_Valores.Sum(Function(ld_Valor) (ld_Valor - ld_Promedio) ^ 2) / (ll_Valores.Count - 1)))
                End Select
            Catch ex As Exception
                ' After a failure, dtValor may still hold the readings table, so only IsValid and
                ' Message are meaningful.
                lr_ResultDt.IsValid = False
                lr_ResultDt.Message = "false|Error calculando " + ps_Calculo + " de " + ps_Propiedad.ToLower + " " + ex.Message.Trim
            End Try

            Return lr_ResultDt
        End Function

        ' Fecha yyyy-MM-dd con hora HH:mm:ss opcional; sin hora se toma ps_HoraPorOmision.
        Private Function f_Fecha(ByVal ps_Fecha As String, ByVal ps_HoraPorOmision As String) As String
            ' f_Fecha normalises a date for the textual BETWEEN in f_Lecturas. A date-only value
            ' gets the given time appended, and a full value is written back in the same form. A
            ' date that does not exist on the calendar fails both exact parses, and so does any
            ' other layout. ps_Fecha must not be Nothing, because Trim would throw.
            Dim ld_Fecha As DateTime

            ' Trim tolerates surrounding spaces. InvariantCulture keeps digits and separators
            ' fixed whatever the server culture.
            If DateTime.TryParseExact(ps_Fecha.Trim, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, ld_Fecha) Then
                Return ld_Fecha.ToString("yyyy-MM-dd ") + ps_HoraPorOmision
            End If
            If DateTime.TryParseExact(ps_Fecha.Trim, "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, ld_Fecha) Then
                Return ld_Fecha.ToString("yyyy-MM-dd HH:mm:ss")
            End If
            ' This message becomes the caller's error text after "false|".
            Throw New FormatException("Fecha inválida '" + ps_Fecha + "', se espera yyyy-MM-dd o yyyy-MM-dd HH:mm:ss")
        End Function

        ''' <summary>
        ''' Runs one query through f_Consulta. On success it returns IsValid True with "true|". On
        ''' any exception it returns IsValid False with ps_MensajeError followed by the exception
        ''' text, which is why callers end that prefix with a space.
        ''' </summary>
        Private Function f_Tabla(ByVal ps_MensajeError As String, ByVal ps_Sql As String, ByVal ParamArray pa_Valores() As Object) As Calculos.cEstructura.sResultDt
            Dim lr_ResultDt As Calculos.cEstructura.sResultDt = Nothing

            Try
                ' pa_Valores is an Object array, so f_Consulta's ParamArray receives it as the
                ' values themselves and not as one nested element.
                lr_ResultDt.dtValor = f_Consulta(ps_Sql, pa_Valores)
                lr_ResultDt.IsValid = True
                lr_ResultDt.Message = "true|"
            Catch ex As Exception
                lr_ResultDt.IsValid = False
                lr_ResultDt.Message = ps_MensajeError + ex.Message.Trim
            End Try

            Return lr_ResultDt
        End Function

        ''' <summary>
        ''' Each call opens and disposes its own connection, so nothing such as a transaction or
        ''' last_insert_rowid carries over between calls. Statements that must share a connection
        ''' have to be sent in one ps_Sql.
        ''' </summary>
        Private Function f_Consulta(ByVal ps_Sql As String, ByVal ParamArray pa_Valores() As Object) As DataTable
            Dim ldt_Resultado As New DataTable

            Using lo_Conexion As New Mono.Data.Sqlite.SqliteConnection(System.Configuration.ConfigurationManager.ConnectionStrings("monitoreo").ConnectionString)
                Using lo_Comando As New Mono.Data.Sqlite.SqliteCommand(ps_Sql, lo_Conexion)
                    ' Values bind by position: value i becomes @pi, so the SQL must name @p0, @p1
                    ' and so on in the order the values are passed. With no values the loop does
                    ' nothing.
                    For li_Indice As Integer = 0 To pa_Valores.Length - 1
                        lo_Comando.Parameters.AddWithValue("@p" + li_Indice.ToString, pa_Valores(li_Indice))
                    Next
                    Using lo_Adaptador As New Mono.Data.Sqlite.SqliteDataAdapter(lo_Comando)
                        ' Fill executes the whole ps_Sql, so it also serves UPDATE and INSERT. The
                        ' table only gets rows that a SELECT returns.
                        lo_Adaptador.Fill(ldt_Resultado)
                    End Using
                End Using
            End Using

            ' A query with no rows gives an empty table, not Nothing.
            Return ldt_Resultado
        End Function

    End Class
End Namespace
