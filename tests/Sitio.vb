Imports Newtonsoft.Json.Linq
Imports Xunit

' Calls the started site's web methods over HTTP POST, as a client does, and puts each test's rows into its SQLite database.
Public Module Sitio
    Private ReadOnly Url As String = If(Environment.GetEnvironmentVariable("WSM_URL"), "http://127.0.0.1:8080/wsmmonitoreo.asmx")
    Private ReadOnly BaseDatos As String = If(Environment.GetEnvironmentVariable("WSM_DB"), "../src/App_Data/monitoreo.db")

    ' pa_Pares: name, value, name, value…; answers the text of the <string> element.
    Public Function Llama(ByVal ps_Metodo As String, ByVal ParamArray pa_Pares() As String) As String
        Dim lo_Valores As New Specialized.NameValueCollection

        For li_Indice As Integer = 0 To pa_Pares.Length - 1 Step 2
            lo_Valores.Add(pa_Pares(li_Indice), pa_Pares(li_Indice + 1))
        Next
        Using lo_Cliente As New Net.WebClient
            Return Xml.Linq.XDocument.Parse(Text.Encoding.UTF8.GetString(lo_Cliente.UploadValues(Url + "/" + ps_Metodo, lo_Valores))).Root.Value
        End Using
    End Function

    ' The readings and statistics methods, for monitoring type 1.
    Public Function LlamaLecturas(ByVal ps_Metodo As String, ByVal ps_IdLaboratorio As String, ByVal ps_FechaInicial As String, _
                                  ByVal ps_FechaFinal As String, Optional ByVal pb_RealCorregida As String = "true") As String
        Return Llama(ps_Metodo, "ps_IdLaboratorio", ps_IdLaboratorio, "ps_FechaInicial", ps_FechaInicial, "ps_FechaFinal", ps_FechaFinal, _
                     "ps_Idioma", "es", "ps_TipoMonitoreo", "1", "pb_RealCorregida", pb_RealCorregida, "ps_NoLog", "", "ps_Usuario", "", "pb_IsMovil", "false")
    End Function

    ' The first row's column, for the statistics.
    Public Function Numero(ByVal ps_Respuesta As String, ByVal ps_Columna As String) As Double
        Return JArray.Parse(ps_Respuesta)(0)(ps_Columna).Value(Of Double)()
    End Function

    Public Sub IgualJson(ByVal ps_Esperado As String, ByVal ps_Respuesta As String)
        Assert.True(JToken.DeepEquals(JToken.Parse(ps_Esperado), JToken.Parse(ps_Respuesta)), ps_Respuesta)
    End Sub

    Public Function Ejecuta(ByVal ps_Sql As String, ByVal ParamArray pa_Valores() As Object) As Object
        Using lo_Conexion As New Mono.Data.Sqlite.SqliteConnection("Data Source=" + BaseDatos)
            Using lo_Comando As New Mono.Data.Sqlite.SqliteCommand(ps_Sql, lo_Conexion)
                For li_Indice As Integer = 0 To pa_Valores.Length - 1
                    lo_Comando.Parameters.AddWithValue("@p" + li_Indice.ToString, pa_Valores(li_Indice))
                Next
                lo_Conexion.Open()
                Return lo_Comando.ExecuteScalar()
            End Using
        End Using
    End Function

    ' Empties the laboratory, then stores its readings: each one is tipo, fecha, temperatura real y corregida, humedad real y corregida, presion.
    Public Sub Laboratorio(ByVal pi_IdLaboratorio As Integer, ByVal ParamArray pa_Lecturas()() As Object)
        Ejecuta("DELETE FROM lecturas WHERE IdLaboratorio = @p0; DELETE FROM limites_area WHERE IdLaboratorio = @p0", pi_IdLaboratorio)
        For Each la_Lectura As Object() In pa_Lecturas
            Ejecuta("INSERT INTO lecturas (IdLaboratorio, TipoMonitoreo, Fecha, TemperaturaReal, TemperaturaCorregida, HumedadReal, HumedadCorregida, Presion) " + _
                    "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)", New Object() {pi_IdLaboratorio}.Concat(la_Lectura).ToArray)
        Next
    End Sub
End Module
