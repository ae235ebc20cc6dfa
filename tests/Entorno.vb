' Ayudas de las pruebas: cargan los esquemas y los datos de ejemplo en MariaDB, arrancan el programa
' como sus usuarios (su dll con src/App.config, LANG=es_ES.UTF-8) y leen las tablas que escribe.
' MariaDB y el sustituto de SQL Server los arranca antes stubs/preparar.sh.
Public Module Entorno
    Public ReadOnly Raiz As String = BuscarRaiz(AppContext.BaseDirectory)
    ' Día en que se cargaron los datos de ejemplo (sus fechas son relativas a él)
    Public DiaCarga As Date

    Private Function BuscarRaiz(carpeta As String) As String
        Return If(Directory.Exists(Path.Combine(carpeta, "stubs")), carpeta, BuscarRaiz(Path.GetDirectoryName(carpeta.TrimEnd("/"c))))
    End Function

    ' Servidor y usuario de MariaDB: los de la cadena misparkings de src/App.config, leída una vez
    Private ReadOnly cadenaMaria As String = New MySqlConnectionStringBuilder(
        XDocument.Load(Path.Combine(Raiz, "src", "App.config"))...<add>.Single(Function(a) a.@name = "misparkings").@connectionString) With {
        .Database = "", .AllowUserVariables = True}.ConnectionString

    Public Function Conexion() As MySqlConnection
        Dim conn As New MySqlConnection(cadenaMaria)
        conn.Open()
        Return conn
    End Function

    ' Esquemas y datos de ejemplo desde cero, más los ajustes de cada prueba
    Public Sub CargarDatos(Optional ajustes As String = "")
        Dim sql = String.Join(vbLf, {"src/Parkingestion.sql", "stubs/saga.sql", "stubs/3access.sql", "stubs/parkapp.sql", "stubs/datos_ejemplo.sql"}.
                              Select(Function(f) File.ReadAllText(Path.Combine(Raiz, f))))
        Using conn = Conexion(), cmd As New MySqlCommand(sql & vbLf & "USE Parkingestion;" & ajustes, conn)
            cmd.ExecuteNonQuery()
        End Using
        DiaCarga = CDate(Consultar("SELECT CURDATE()").Rows(0)(0))
    End Sub

    Public Function Consultar(sql As String) As DataTable
        Dim tabla As New DataTable()
        Using conn = Conexion(), adaptador As New MySqlDataAdapter("USE Parkingestion; " & sql, conn)
            adaptador.Fill(tabla)
        End Using
        Return tabla
    End Function

    ' Arranca el programa compilado (src/bin/<configuración>) y devuelve lo que escribe
    Public Function Arrancar() As String
        Dim salidaPruebas = Path.GetRelativePath(Path.Combine(Raiz, "tests"), AppContext.BaseDirectory)
        Dim inicio As New ProcessStartInfo("dotnet", Path.Combine(Raiz, "src", salidaPruebas, "historicofacturacion.dll")) With {
            .RedirectStandardOutput = True, .WorkingDirectory = Raiz}
        inicio.Environment("LANG") = "es_ES.UTF-8"
        Using proceso = Process.Start(inicio)
            Dim salida = proceso.StandardOutput.ReadToEnd()
            proceso.WaitForExit()
            Return salida
        End Using
    End Function

    Public Function Valores(fila As DataRow, ParamArray columnas As String()) As Double()
        Return columnas.Select(Function(c) Convert.ToDouble(fila(c))).ToArray()
    End Function

    ' Filtro de DataTable.Select para el día de hace n días
    Public Function Dia(n As Integer) As String
        Return "#" & DiaCarga.AddDays(-n).ToString("MM\/dd\/yyyy") & "#"
    End Function
End Module

' Una ejecución del programa sobre los datos de ejemplo, con las tablas tal como quedan
Public Class EjecucionBase
    Public ReadOnly Salida As String
    Public ReadOnly Historico, Facturas, Gestoria As DataTable

    Public Sub New()
        CargarDatos()
        Salida = Arrancar()
        Historico = Consultar("SELECT * FROM historico_facturado")
        Facturas = Consultar("SELECT * FROM gestoria_facturas")
        Gestoria = Consultar("SELECT * FROM gestoria")
    End Sub

    Public Function DiaHistorico(idparking As Integer, diasAtras As Integer) As DataRow
        Return Historico.Select($"idparking = {idparking} AND dia = {Dia(diasAtras)}").Single()
    End Function
End Class
