Imports Xunit

' Readings, statistics, limits, out-of-limit readings and notifications. Each test owns its laboratory (101 to 111).
' 2026-03-02 is a Monday; working hours in Web.config run from 08:00 to 18:00.
Public Class LecturasTests

    <Fact>
    Public Sub Serie_DaLasLecturasDelTipoEntreLasFechasLaMasAntiguaPrimero()
        ' The expected values show the entry order of each row: type, time, real and corrected
        ' temperature, real and corrected humidity, pressure. The type-2 row and the row one
        ' second before the start day are outside the query.
        Laboratorio(101, {1, "2026-03-03 10:00:00", 21, 21.5, 45, 46, 781}, {1, "2026-03-02 10:00:00", 20, 20.5, 40, 41, 780}, _
                         {2, "2026-03-02 11:00:00", 30, 30.5, 50, 51, 790}, {1, "2026-03-01 23:59:59", 10, 10.5, 10, 11, 700})

        ' With the default flag the series reads the corrected column (20.5, then 21.5), oldest
        ' first.
        IgualJson("[{Fecha:'2026-03-02 10:00:00',Temperatura:20.5},{Fecha:'2026-03-03 10:00:00',Temperatura:21.5}]", LlamaLecturas("temperatura", "101", "2026-03-02", "2026-03-03"))
        IgualJson("[{Fecha:'2026-03-02 10:00:00',Humedad:41.0},{Fecha:'2026-03-03 10:00:00',Humedad:46.0}]", LlamaLecturas("humedad", "101", "2026-03-02", "2026-03-03"))
        IgualJson("[{Fecha:'2026-03-02 10:00:00',Presion:780.0},{Fecha:'2026-03-03 10:00:00',Presion:781.0}]", LlamaLecturas("presion", "101", "2026-03-02", "2026-03-03"))
        ' A range with no readings gives an empty array, not a failure.
        IgualJson("[]", LlamaLecturas("temperatura", "101", "2026-04-01", "2026-04-02"))
    End Sub

    <Fact>
    Public Sub Ultima_DaLaLecturaMasNuevaDelLaboratorio()
        ' The newest row is type 2, which shows that the latest reading ignores the monitoring
        ' type.
        Laboratorio(102, {2, "2026-03-05 08:00:00", 23, 23.5, 47, 48, 782}, {1, "2026-03-04 08:00:00", 20, 20.5, 40, 41, 780})

        For Each ls_Propiedad As String In {"Temperatura:23.5", "Humedad:48.0", "Presion:782.0"}
            IgualJson("[{Fecha:'2026-03-05 08:00:00'," + ls_Propiedad + "}]", _
                      Llama("RecuperaUltima" + ls_Propiedad.Split(":"c)(0), "ps_IdLaboratorio", "102", "ps_Idioma", "es", "pb_IsMovil", "false"))
        Next
    End Sub

    <Fact>
    Public Sub EstadisticasDeTemperatura_PromedioDesviacionYVariacion()
        ' Temperatures 20, 22 and 24 give a mean of 22, a deviation of sqrt(8 / 2) = 2 and a range
        ' of 4.
        Laboratorio(103, {1, "2026-03-02 09:00:00", 0, 20, 0, 0, 0}, {1, "2026-03-02 10:00:00", 0, 22, 0, 0, 0}, {1, "2026-03-02 11:00:00", 0, 24, 0, 0, 0})

        Assert.Equal(22.0, Numero(LlamaLecturas("RecuperaPromedioTemperatura", "103", "2026-03-02", "2026-03-02"), "Promedio"), 6)
        Assert.Equal(2.0, Numero(LlamaLecturas("RecuperaDesviacionEstandarTemperatura", "103", "2026-03-02", "2026-03-02"), "DesviacionEstandar"), 6)
        Assert.Equal(4.0, Numero(LlamaLecturas("RecuperaVariacionTemperatura", "103", "2026-03-02", "2026-03-02"), "Variacion"), 6)
    End Sub

    <Fact>
    Public Sub EstadisticasDeHumedad_PromedioDesviacionYVariacion()
        ' Humidity 40, 43 and 49 give a mean of 44, squared deviations 16 + 1 + 25 = 42, 42 / 2 =
        ' 21, so the deviation is sqrt(21), and the range is 9.
        Laboratorio(104, {1, "2026-03-02 09:00:00", 0, 0, 0, 40, 0}, {1, "2026-03-02 10:00:00", 0, 0, 0, 43, 0}, {1, "2026-03-02 11:00:00", 0, 0, 0, 49, 0})

        Assert.Equal(44.0, Numero(LlamaLecturas("RecuperaPromedioHumedad", "104", "2026-03-02", "2026-03-02"), "Promedio"), 6)
        Assert.Equal(Math.Sqrt(21), Numero(LlamaLecturas("RecuperaDesviacionEstandarHumedad", "104", "2026-03-02", "2026-03-02"), "DesviacionEstandar"), 6)
        Assert.Equal(9.0, Numero(LlamaLecturas("RecuperaVariacionHumedad", "104", "2026-03-02", "2026-03-02"), "Variacion"), 6)
    End Sub

    <Fact>
    Public Sub HorarioLaboral_SeparaLunesAViernesDeOchoADieciochoDelResto()
        ' Working hours: Monday 08:00 and 17:59:59. Outside: Monday 07:59:59 and 18:00, Saturday 10:00.
        Laboratorio(105, {1, "2026-03-02 08:00:00", 0, 20, 0, 40, 0}, {1, "2026-03-02 17:59:59", 0, 24, 0, 42, 0}, _
                         {1, "2026-03-02 07:59:59", 0, 30, 0, 50, 0}, {1, "2026-03-02 18:00:00", 0, 33, 0, 53, 0}, {1, "2026-03-07 10:00:00", 0, 36, 0, 56, 0})

        ' Working temperatures 20 and 24 give mean 22 and (4 + 4) / 1 = 8, so sqrt(8). Non-working
        ' 30, 33 and 36 give (9 + 0 + 9) / 2 = 9, so 3.
        Assert.Equal(Math.Sqrt(8), Numero(LlamaLecturas("RecuperaDesviacionTemperaturaHorarioLaboral", "105", "2026-03-02", "2026-03-07"), "DesviacionEstandar"), 6)
        Assert.Equal(3.0, Numero(LlamaLecturas("RecuperaDesviacionTemperaturaHorarioNOLaboral", "105", "2026-03-02", "2026-03-07"), "DesviacionEstandar"), 6)
        ' Working humidity 40 and 42 gives (1 + 1) / 1, so sqrt(2). Non-working 50, 53 and 56 give
        ' 3.
        Assert.Equal(Math.Sqrt(2), Numero(LlamaLecturas("RecuperaDesviacionHumedadHorarioLaboral", "105", "2026-03-02", "2026-03-07"), "DesviacionEstandar"), 6)
        Assert.Equal(3.0, Numero(LlamaLecturas("RecuperaDesviacionHumedadHorarioNOLaboral", "105", "2026-03-02", "2026-03-07"), "DesviacionEstandar"), 6)
    End Sub

    <Fact>
    Public Sub PropiedadesArea_DaLosLimitesDeLaPropiedadDelLaboratorio()
        Laboratorio(106)
        ' Two limits are stored so the property filter can be seen returning only property 2.
        Ejecuta("INSERT INTO limites_area VALUES (106, 1, 18, 22), (106, 2, 35, 55)")

        IgualJson("[{IdPropiedad:2,Descripcion:'Humedad',LimiteInferior:35.0,LimiteSuperior:55.0}]", _
                  Llama("recuperaPropiedadesArea", "ps_ParmIdioma", "es", "ps_IdLaboratorio", "106", "ps_IdPropiedad", "2", "pb_IsMovil", "false"))
    End Sub

    <Fact>
    Public Sub FueraDeLimites_DaLasLecturasFueraDeCualquierLimiteLaMasNuevaPrimero()
        ' Out of range: temperature 23 above 22, humidity 34 below 35 and pressure 801 above 800.
        ' The 13:00 row sits exactly on the upper limits 22, 55 and 800 and must be left out.
        Laboratorio(107, {1, "2026-03-02 09:00:00", 0, 20, 0, 45, 780}, {1, "2026-03-02 10:00:00", 0, 23, 0, 45, 780}, _
                         {2, "2026-03-02 11:00:00", 0, 20, 0, 34, 780}, {1, "2026-03-02 12:00:00", 0, 20, 0, 45, 801}, {1, "2026-03-02 13:00:00", 0, 22, 0, 55, 800})
        Ejecuta("INSERT INTO limites_area VALUES (107, 1, 18, 22), (107, 2, 35, 55), (107, 3, 770, 800)")

        ' The type-2 row is included because this query does not filter by monitoring type.
        IgualJson("[{Fecha:'2026-03-02 12:00:00',TipoMonitoreo:1,Temperatura:20.0,Humedad:45.0,Presion:801.0}," + _
                  "{Fecha:'2026-03-02 11:00:00',TipoMonitoreo:2,Temperatura:20.0,Humedad:34.0,Presion:780.0}," + _
                  "{Fecha:'2026-03-02 10:00:00',TipoMonitoreo:1,Temperatura:23.0,Humedad:45.0,Presion:780.0}]", _
                  Llama("RecuperaRegistrosFueraDeLimites", "ps_IdLaboratorio", "107", "ps_Idioma", "es", "ps_NoLog", "", "ps_usuario", "", "pb_EsMovil", "false"))
    End Sub

    <Fact>
    Public Sub Notificaciones_DaLasDelUsuarioLaMasNuevaPrimero()
        ' Earlier rows of these users are deleted first, so repeated runs on the same database
        ' give the same list.
        Ejecuta("DELETE FROM notificaciones WHERE Usuario IN ('lector.a', 'lector.b')")
        Ejecuta("INSERT INTO notificaciones (Usuario, Fecha, Mensaje) VALUES ('lector.a', '2026-03-02 09:00:00', 'primera'), " + _
                "('lector.b', '2026-03-02 10:00:00', 'ajena'), ('lector.a', '2026-03-03 09:00:00', 'segunda')")

        Dim la_Mensajes = Newtonsoft.Json.Linq.JArray.Parse(Llama("RecuperaNotificaciones", "ps_Usuario", "lector.a", "ps_Idioma", "es")).Select(Function(lo_Fila) lo_Fila("Mensaje").ToString)

        ' The other user's row falls between these two in time and must not appear.
        Assert.Equal({"segunda", "primera"}, la_Mensajes)
    End Sub

    <Fact>
    Public Sub RealCorregida_FalseTomaElValorReal()
        ' With false the series reads the real temperatures 19 and 21, and the humidity mean is
        ' (39 + 43) / 2 = 41 instead of 42.
        Laboratorio(108, {1, "2026-03-02 09:00:00", 19, 20, 39, 40, 0}, {1, "2026-03-02 10:00:00", 21, 22, 43, 44, 0})

        IgualJson("[{Fecha:'2026-03-02 09:00:00',Temperatura:19.0},{Fecha:'2026-03-02 10:00:00',Temperatura:21.0}]", LlamaLecturas("temperatura", "108", "2026-03-02", "2026-03-02", "false"))
        Assert.Equal(41.0, Numero(LlamaLecturas("RecuperaPromedioHumedad", "108", "2026-03-02", "2026-03-02", "false"), "Promedio"), 6)
    End Sub

    <Fact>
    Public Sub FechaFinal_SinHoraIncluyeTodoElDiaYConHoraCortaAhi()
        Laboratorio(109, {1, "2026-03-02 09:00:00", 0, 20, 0, 0, 0}, {1, "2026-03-03 23:59:59", 0, 22, 0, 0, 0})

        ' A date-only end is widened to 23:59:59 and takes in the last-second row. An explicit
        ' 23:59:58 leaves that row out.
        Assert.Equal(2, Newtonsoft.Json.Linq.JArray.Parse(LlamaLecturas("temperatura", "109", "2026-03-02", "2026-03-03")).Count)
        Assert.Equal(1, Newtonsoft.Json.Linq.JArray.Parse(LlamaLecturas("temperatura", "109", "2026-03-02", "2026-03-03 23:59:58")).Count)
    End Sub

    <Fact>
    Public Sub PocasLecturas_ContestaFalseConLaCausa()
        Laboratorio(110, {1, "2026-03-02 09:00:00", 0, 20, 0, 40, 0})

        ' There is one reading, and the deviation needs two.
        Assert.StartsWith("false|Lecturas insuficientes", LlamaLecturas("RecuperaDesviacionEstandarTemperatura", "110", "2026-03-02", "2026-03-02"))
        ' A day with no readings fails even the mean, which needs one.
        Assert.StartsWith("false|Lecturas insuficientes", LlamaLecturas("RecuperaPromedioHumedad", "110", "2026-03-03", "2026-03-03"))
        ' The range needs only one reading, and a single value gives max - min = 0.
        Assert.Equal(0.0, Numero(LlamaLecturas("RecuperaVariacionHumedad", "110", "2026-03-02", "2026-03-02"), "Variacion"), 6)
    End Sub

    <Fact>
    Public Sub FechaInvalida_ContestaFalse()
        ' A day that does not exist fails both exact formats in f_Fecha.
        Assert.StartsWith("false|Fecha inválida '2026-02-30'", LlamaLecturas("temperatura", "111", "2026-02-30", "2026-03-02"))
        ' A day/month/year end date is rejected too, and the error passes through f_Estadistica
        ' unchanged.
        Assert.StartsWith("false|Fecha inválida '02/03/2026'", LlamaLecturas("RecuperaPromedioTemperatura", "111", "2026-03-01", "02/03/2026"))
    End Sub

End Class
