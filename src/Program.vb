Imports System.Configuration
Imports System.Threading
Imports MySqlConnector
Imports Microsoft.Data.SqlClient


Module Program


    ' GLOBALES
    Public myConnection As SqlConnection
    ''' <summary>
    ''' Maps each parking id to its percentage and receipt flag. CargarPorcentajes fills it once
    ''' before any task is launched, and after that it is only read, so the parallel gestoría tasks
    ''' read it without a lock. Callers treat a parking with no entry as 100 percent with
    ''' AplicaRecibo False.
    ''' </summary>
    Public porcentajesPorParking As Dictionary(Of Integer, (Porcentaje As Double, AplicaRecibo As Boolean))
    Public cadenaconexion As String

    ' Sincronizadores para la memoria compartida en paralelo
    Private semaforo As New SemaphoreSlim(10) ' Límite de tareas concurrentes
    ''' <summary>
    ''' Guards dtHistoricoMemoria. A DataTable does not support concurrent writes, and every
    ''' per-parking historic task appends rows to it through anadir_datos_historico.
    ''' </summary>
    Private lockHistorico As New Object()
    ''' <summary>
    ''' Guards dtGestoriaFacturasMemoria. It is separate from lockGestoria so that tasks filling the
    ''' two gestoría tables never wait on each other.
    ''' </summary>
    Private lockGestoriaFacturas As New Object()
    ''' <summary>
    ''' Guards dtGestoriaMemoria. buscar_datos_grupobolton sends its rows there through the branch
    ''' of anadir_datos_gestoria_facturas_memoria that handles any value other than
    ''' "gestoria_facturas".
    ''' </summary>
    Private lockGestoria As New Object()

    ' Tablas en memoria (DataTables)
    Public dtHistoricoMemoria As DataTable
    ''' <summary>
    ''' Holds rows bound for gestoria_facturas. Rows are appended under lockGestoriaFacturas during
    ''' phase 3, and the table is emptied by VolcarDatosGestoriaMasivo only after its MERGE
    ''' succeeds.
    ''' </summary>
    Public dtGestoriaFacturasMemoria As DataTable
    ''' <summary>
    ''' Has the same layout as dtGestoriaFacturasMemoria but is merged into the gestoria table.
    ''' </summary>
    Public dtGestoriaMemoria As DataTable

    ''' <summary>
    ''' Writes a line stamped with the time of day only. Many tasks call it at once, which Console
    ''' tolerates because its output writer is synchronized.
    ''' </summary>
    Public Sub EscribirLog(mensaje As String)
        Console.WriteLine($"[{DateTime.Now:HH:mm:ss}] {mensaje}")
    End Sub

    ''' <summary>
    ''' Runs three phases strictly in sequence. The percentage dictionary and the memory tables must
    ''' exist before any task starts. Phase 1 must finish before phase 2, because the reservation
    ''' steps only UPDATE rows in historico_facturado and cannot create days that phase 1 has not
    ''' inserted. There is no Try here, so any exception that escapes a phase, such as a failed bulk
    ''' dump, ends the run before the later phases.
    ''' </summary>
    Sub Main(args As String())
        EscribirLog("=== INICIANDO SINCRONIZACIÓN GENERAL ===")

        ' Cargar porcentajes y configurar conexiones principales
        CargarPorcentajes()

        ' Inicializar estructuras de memoria para el volcado masivo
        dtHistoricoMemoria = CrearTablaMemoriaHistorico()
        ' Both gestoría tables share one layout because VolcarDatosGestoriaMasivo builds the same
        ' temp-table shape for either destination.
        dtGestoriaFacturasMemoria = CrearTablaMemoriaGestoria()
        dtGestoriaMemoria = CrearTablaMemoriaGestoria()

        ' dt_datos collects per-day reservation amounts from both reservation readers;
        ' AgruparYSumar later collapses them into one total per parking and day.
        Dim dt_datos As DataTable = FormatDataTable()
        ' dt_parkings translates the external idimasdetres into the internal idparking.
        ' reservas_misparkings uses it for that lookup.
        Dim dt_parkings As DataTable = FormatDataTable_parkings()

        ' CARGAR LISTA DE PARKINGS
        cargar_nombre_parkings(dt_parkings)

        'Configurar Fechas
        Dim fecha_inicio As Date = DateTime.Today.AddDays(-60)
        ' The window is the 60 days ending yesterday, so today is excluded: a run on day D covers
        ' D-60 through D-1. Not every step uses the whole window. The external historic extractors
        ' start at the last stored day, and gestoría follows its own watermarks.
        Dim fecha_fin As Date = DateTime.Today.AddDays(-1)

        EscribirLog($"Periodo a procesar: {fecha_inicio.ToShortDateString()} hasta {fecha_fin.ToShortDateString()}")

        EscribirLog("--- INICIANDO FASE 1: HISTÓRICO ---")
        buscar_parkings_historico(fecha_inicio, fecha_fin)

        EscribirLog("--- INICIANDO FASE 2: RESERVAS ---")
        EscribirLog("[Reservas] Descargando datos de MisParkings...")
        reservas_misparkings(dt_datos, dt_parkings, fecha_inicio, fecha_fin)
        EscribirLog("[Reservas] Descargando datos de Correos (TelPark/ElParking)...")
        reservas_correos(dt_datos, dt_parkings, fecha_inicio, fecha_fin)
        EscribirLog("[Reservas] Agrupando datos de reservas...")
        ' Writes the combined per-day totals into freservas. buscar_reservas runs next and can
        ' overwrite some of them.
        agrupar_datos_reservas(dt_datos)
        EscribirLog("[Reservas] Procesando vista_reservas_final...")
        ' For every parking and day it finds, this overwrites freservas. Where both steps produce
        ' a value for the same pair, this step's value is the one that remains.
        buscar_reservas(fecha_inicio, fecha_fin)
        EscribirLog("Fase de Reservas completada.")

        EscribirLog("--- INICIANDO FASE 3: GESTORÍA ---")
        ' Independent of the earlier phases: it reads its own watermarks from gestoria_facturas
        ' and gestoria, not the date window.
        gestoria()
        EscribirLog("=== PROCESO COMPLETADO CON ÉXITO ===")
    End Sub

    ' =========================================================
    ' MODULO DE ESTRUCTURAS DE MEMORIA Y VOLCADO A SQL SERVER
    ' =========================================================

    Public Function CrearTablaMemoriaHistorico() As DataTable
        ' The column order must match #TempHistorico, because SqlBulkCopy without column mappings
        ' pairs columns by position. anadir_datos_historico also adds values by position in this
        ' order.
        Dim dt As New DataTable()
        dt.Columns.Add("idparking", GetType(Integer))
        dt.Columns.Add("dia", GetType(DateTime))
        dt.Columns.Add("total", GetType(Integer))
        dt.Columns.Add("rotacion", GetType(Integer))
        dt.Columns.Add("abonado_reserva", GetType(Integer))
        dt.Columns.Add("facturado", GetType(Double))
        dt.Columns.Add("fabonado", GetType(Double))
        dt.Columns.Add("freservas", GetType(Double))
        dt.Columns.Add("fcaja", GetType(Double))
        dt.Columns.Add("fbanco", GetType(Double))
        dt.Columns.Add("cbabonado", GetType(Double))
        dt.Columns.Add("retiradas", GetType(Double))
        dt.Columns.Add("frotacionapps", GetType(Double))
        Return dt
    End Function

    ''' <summary>
    ''' The column order must match the temp table created in VolcarDatosGestoriaMasivo and the
    ''' positional Rows.Add in anadir_datos_gestoria_facturas_memoria.
    ''' </summary>
    Public Function CrearTablaMemoriaGestoria() As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("ge_id_parking", GetType(Integer))
        dt.Columns.Add("ge_id_pa", GetType(String))
        dt.Columns.Add("ge_id_operacion", GetType(Long))
        dt.Columns.Add("ge_fecha", GetType(DateTime))
        dt.Columns.Add("ge_factura", GetType(String))
        dt.Columns.Add("ge_cliente", GetType(String))
        dt.Columns.Add("ge_nif", GetType(String))
        dt.Columns.Add("ge_cp", GetType(String))
        dt.Columns.Add("ge_forma_pago", GetType(String))
        dt.Columns.Add("ge_datafono", GetType(Decimal))
        dt.Columns.Add("ge_caja", GetType(Decimal))
        dt.Columns.Add("ge_total", GetType(Decimal))
        Return dt
    End Function

    ''' <summary>
    ''' Creates a session temp table, bulk-copies the memory rows into it, runs an insert-only MERGE
    ''' and finally clears the memory table. All three statements must share this one open
    ''' connection, because a #table exists only for the session that created it. It is dropped when
    ''' the connection closes at End Using.
    ''' </summary>
    Public Sub VolcarDatosHistoricoMasivo()
        ' With no rows it returns without opening a connection.
        If dtHistoricoMemoria.Rows.Count = 0 Then
            EscribirLog("[DB] No hay datos nuevos de histórico para volcar.")
            Return
        End If

        EscribirLog($"[DB] Iniciando volcado masivo de {dtHistoricoMemoria.Rows.Count} registros de histórico a SQL Server...")

        Using sqlConn As New SqlConnection(ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            sqlConn.Open()

            ' Crear tabla temporal
            Dim sqlTempCreate As String = "CREATE TABLE #TempHistorico (idparking INT, dia DATE, total INT, rotacion INT, abonado_reserva INT, facturado FLOAT, fabonado FLOAT, freservas FLOAT, fcaja FLOAT, fbanco FLOAT, cbabonado FLOAT, retiradas FLOAT, frotacionapps FLOAT)"
            ' dia is DATE in the temp table, so any time part of the DataTable's DateTime is
            ' dropped during the copy. That matches the date-only key the MERGE compares.
            Using cmdCreate As New SqlCommand(sqlTempCreate, sqlConn)
                cmdCreate.ExecuteNonQuery()
            End Using

            ' Bulk Copy de MEMORIA a TEMP
            EscribirLog("[DB] Copiando a tabla temporal (BulkCopy)...")
            Using bulkCopy As New SqlBulkCopy(sqlConn)
                bulkCopy.DestinationTableName = "#TempHistorico"
                ' The 600-second limit applies to both the copy and the merge, since one run can
                ' carry up to 60 days for every active parking.
                bulkCopy.BulkCopyTimeout = 600
                bulkCopy.WriteToServer(dtHistoricoMemoria)
            End Using

            ' MERGE de tablas
            EscribirLog("[DB] Ejecutando MERGE contra historico_facturado...")
            ' Insert-only: a parking/day pair already in historico_facturado is left untouched,
            ' even if the new extraction has different figures. The external extractors start at
            ' the last stored day, so that day is fetched again and dropped here instead of
            ' duplicated.
            Dim sqlMerge As String = "
                MERGE INTO historico_facturado WITH (ROWLOCK) AS Target
                USING #TempHistorico AS Source
                ON (Target.idparking = Source.idparking AND Target.dia = Source.dia)
                WHEN NOT MATCHED THEN
                    INSERT (idparking, dia, total, rotacion, abonado_reserva, facturado, fabonado, freservas, fcaja, fbanco, cbabonado, retiradas, frotacionapps)
                    VALUES (Source.idparking, Source.dia, Source.total, Source.rotacion, Source.abonado_reserva, Source.facturado, Source.fabonado, Source.freservas, Source.fcaja, Source.fbanco, Source.cbabonado, Source.retiradas, Source.frotacionapps);"
            Using cmdMerge As New SqlCommand(sqlMerge, sqlConn)
                cmdMerge.CommandTimeout = 600
                cmdMerge.ExecuteNonQuery()
            End Using

            EscribirLog("[DB] Volcado de histórico completado con éxito.")
        End Using

        ' Runs only after the merge succeeds. An exception skips it, leaves the rows in memory and
        ' propagates to the caller.
        dtHistoricoMemoria.Clear()
    End Sub

    ''' <summary>
    ''' Follows the same temp-table pattern as VolcarDatosHistoricoMasivo, but the destination name
    ''' is spliced into the SQL text. gestoria() is the caller and passes only the literals
    ''' gestoria_facturas and gestoria.
    ''' </summary>
    Public Sub VolcarDatosGestoriaMasivo(dt As DataTable, tablaDestino As String)
        If dt.Rows.Count = 0 Then
            EscribirLog($"[DB] No hay datos para volcar en {tablaDestino}.")
            Return
        End If

        EscribirLog($"[DB] Iniciando volcado masivo de {dt.Rows.Count} registros en {tablaDestino}...")

        Using sqlConn As New SqlConnection(ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            sqlConn.Open()
            ' Example: tablaDestino "gestoria" gives the session table #Tempgestoria.
            Dim tablaTemp As String = "#Temp" & tablaDestino

            ' Crear tabla temporal usando COLLATE DATABASE_DEFAULT para evitar colisión Latin1_General_CI_AS vs SQL_Latin1_General_CP1_CI_AS
            Dim sqlTempCreate As String = $"CREATE TABLE {tablaTemp} (" &
                                          "ge_id_parking INT, ge_id_pa VARCHAR(50) COLLATE DATABASE_DEFAULT, ge_id_operacion BIGINT, ge_fecha DATETIME, " &
                                          "ge_factura VARCHAR(100) COLLATE DATABASE_DEFAULT, ge_cliente VARCHAR(255) COLLATE DATABASE_DEFAULT, " &
                                          "ge_nif VARCHAR(50) COLLATE DATABASE_DEFAULT, ge_cp VARCHAR(50) COLLATE DATABASE_DEFAULT, " &
                                          "ge_forma_pago VARCHAR(50) COLLATE DATABASE_DEFAULT, ge_datafono DECIMAL(18,2), " &
                                          "ge_caja DECIMAL(18,2), ge_total DECIMAL(18,2))"
            Using cmdCreate As New SqlCommand(sqlTempCreate, sqlConn)
                cmdCreate.ExecuteNonQuery()
            End Using

            ' Bulk Copy
            EscribirLog($"[DB] Copiando a tabla temporal de {tablaDestino} (BulkCopy)...")
            Using bulkCopy As New SqlBulkCopy(sqlConn)
                bulkCopy.DestinationTableName = tablaTemp
                bulkCopy.BulkCopyTimeout = 600
                bulkCopy.WriteToServer(dt)
            End Using

            ' MERGE
            EscribirLog($"[DB] Ejecutando MERGE contra {tablaDestino}...")
            ' Rows match on five columns, ge_factura and ge_id_pa included, so a row with a
            ' different invoice text counts as new. A matched row is rewritten only when it is
            ' stored with zero datafono, zero caja and a positive total; then its payment split
            ' and forma_pago are filled in. ge_total, customer and NIF keep their first values.
            ' Every other match is left unchanged.
            Dim sqlMerge As String = $"
                MERGE INTO {tablaDestino} WITH (ROWLOCK) AS Target
                USING {tablaTemp} AS Source
                ON (Target.ge_id_parking = Source.ge_id_parking 
                    AND Target.ge_id_pa = Source.ge_id_pa 
                    AND Target.ge_id_operacion = Source.ge_id_operacion 
                    AND Target.ge_fecha = Source.ge_fecha 
                    AND Target.ge_factura = Source.ge_factura)
                WHEN MATCHED AND (Target.ge_datafono = 0 AND Target.ge_caja = 0 AND Target.ge_total > 0) THEN
                    UPDATE SET 
                        Target.ge_datafono = Source.ge_datafono,
                        Target.ge_caja = Source.ge_caja,
                        Target.ge_forma_pago = Source.ge_forma_pago
                WHEN NOT MATCHED THEN
                    INSERT (ge_id_parking, ge_id_pa, ge_id_operacion, ge_fecha, ge_factura, ge_cliente, ge_nif, ge_cp, ge_forma_pago, ge_datafono, ge_caja, ge_total)
                    VALUES (Source.ge_id_parking, Source.ge_id_pa, Source.ge_id_operacion, Source.ge_fecha, Source.ge_factura, Source.ge_cliente, Source.ge_nif, Source.ge_cp, Source.ge_forma_pago, Source.ge_datafono, Source.ge_caja, Source.ge_total);"

            Using cmdMerge As New SqlCommand(sqlMerge, sqlConn)
                cmdMerge.CommandTimeout = 600
                cmdMerge.ExecuteNonQuery()
            End Using

            EscribirLog($"[DB] Volcado en {tablaDestino} completado con éxito.")
        End Using

        ' Clears the caller's table only after the merge has succeeded.
        dt.Clear()
    End Sub

    '----------------------------------------FUNCIONALIDADES GENERALES
    Public Sub CargarPorcentajes()
        ' Rebuilds the dictionary from gstr_prctj. When an idparking appears twice, the later row
        ' overwrites the earlier one. A NULL in any of the three columns makes the conversion
        ' throw, and that stops Main before phase 1.
        EscribirLog("Cargando porcentajes por parking...")
        porcentajesPorParking = New Dictionary(Of Integer, (Double, Boolean))()

        Using conn As New SqlConnection(ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            conn.Open()

            Using cmd As New SqlCommand("SELECT idparking, porcentaje, recibo FROM gstr_prctj", conn)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim idparking As Integer = CInt(reader("idparking"))
                        Dim porcentaje As Double = CDbl(reader("porcentaje"))
                        Dim recibo As Boolean = CBool(reader("recibo")) ' Bit -> True o False

                        porcentajesPorParking(idparking) = (porcentaje, recibo)
                    End While
                End Using
            End Using
        End Using

        EscribirLog($"Porcentajes cargados ({porcentajesPorParking.Count} registros).")
    End Sub

    ''' <summary>
    ''' Fills dt_parkings with active parkings, storing the external ids exactly as read, DBNull
    ''' included. A parking with no imasdtres_id therefore never matches the idimasdetres filter in
    ''' reservas_misparkings.
    ''' </summary>
    Public Sub cargar_nombre_parkings(dt As DataTable)
        EscribirLog("Cargando nombres y equivalencias de parkings...")
        Using myconn As New SqlConnection(ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            myconn.Open()
            Dim querytext As String = "SELECT idparking,imasdtres_id,equinsa_codins FROM parking where activo=1 "
            Dim sqlcommand As New SqlCommand(querytext, myconn)
            Dim myreader As SqlDataReader = sqlcommand.ExecuteReader

            While myreader.Read
                Dim nuevafila As DataRow = dt.NewRow
                nuevafila("idparking") = myreader("idparking")
                nuevafila("idequinsa") = myreader("equinsa_codins")
                nuevafila("idimasdetres") = myreader("imasdtres_id")
                dt.Rows.Add(nuevafila)
            End While
        End Using
    End Sub

    ''' <summary>
    ''' The columns are lower-case, while the reservation readers write "Parking", "Empresa" and
    ''' "Importe". These still resolve because DataTable name lookup falls back to a
    ''' case-insensitive match. AgruparYSumar reads importe as Decimal.
    ''' </summary>
    Public Function FormatDataTable() As DataTable
        Dim newDt As New DataTable()

        newDt.Columns.Add("parking", Type.GetType("System.Int32"))
        newDt.Columns.Add("empresa", Type.GetType("System.String"))
        newDt.Columns.Add("dia", GetType(DateTime))
        newDt.Columns.Add("importe", Type.GetType("System.Decimal"))
        newDt.Columns.Add("tipo", Type.GetType("System.String"))

        Return newDt
    End Function

    ''' <summary>
    ''' idimasdetres is Int32, so a filter such as "idimasdetres = 57" compares numbers, not text.
    ''' </summary>
    Public Function FormatDataTable_parkings() As DataTable
        Dim newDt As New DataTable()

        newDt.Columns.Add("idparking", Type.GetType("System.Int32"))
        newDt.Columns.Add("idequinsa", Type.GetType("System.String"))
        newDt.Columns.Add("idimasdetres", Type.GetType("System.Int32"))
        Return newDt
    End Function

    '-------------------------------------------FUNCIONALIDADES HISTORICO
    Public Function buscar_ultimo_movimiento(ByVal idparking As Integer, ByVal myConn As SqlConnection) As Date
        ' Returns the latest day already stored for the parking in historico_facturado. If there
        ' is none, this fallback is returned: MAX over no rows yields a single NULL row, and the
        ' IsDBNull check keeps the fallback. The passed connection is opened if it is closed, and
        ' it is left open for the caller.
        Dim fecha As Date = "01/01/1978"
        If myConn.State = ConnectionState.Closed Then myConn.Open()
        Using command As New SqlCommand("SELECT max([dia]) as dia FROM [Parkingestion].[dbo].[historico_facturado] where idparking=@idparking", myConn)
            command.Parameters.AddWithValue("@idparking", idparking)
            command.CommandTimeout = 120
            Using myReader As SqlDataReader = command.ExecuteReader()
                While myReader.Read
                    If Not IsDBNull(myReader("dia")) Then fecha = myReader("dia")
                End While
            End Using
        End Using
        Return fecha
    End Function
    ''' <summary>
    ''' Fetches rotation totals once, then reads the active parking list into memory. It then
    ''' launches one task per parking, each holding one of semaforo's 10 slots while it runs. Every
    ''' task appends to dtHistoricoMemoria, and a single bulk dump writes everything once all the
    ''' tasks have ended.
    ''' </summary>
    Public Sub buscar_parkings_historico(inicio As Date, ByVal fin As Date)
        ' Obtenemos todos los datos agrupados LIVIANOS de Rotacion y Reservas
        EscribirLog("[Histórico] Obteniendo rotaciones y reservas consolidadas...")
        ' Built once and then only read. Every task passes it to Buscar_datos_imasdtres_historico,
        ' which searches it by external parking id and day.
        Dim dtResultados As DataTable = ObtenerDatosReservasYRotaciones(inicio, fin)

        ' Tuple items: Item1 idparking, Item2 connectionstring2 or Nothing, Item3 equipos, Item4
        ' ip, Item5 bbdd_user, Item6 bbdd_pass, Item7 imasdtres_id as text. The list is fully read
        ' and the reader closed before any task starts, so no task shares this connection.
        Dim listaParkings As New List(Of (Integer, String, String, String, String, String, String))()
        EscribirLog("[Histórico] Leyendo lista de parkings activos...")
        Using myConn As New SqlConnection(ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            myConn.Open()
            ' Besides inactive parkings, this also drops every parking whose nombre contains
            ' "S.L".
            Using cmd As New SqlCommand("Select * from parking where activo=1 and nombre not like '%S.L%' order by nombre", myConn)
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        listaParkings.Add((
                            CInt(reader("idparking")),
                            If(IsDBNull(reader("connectionstring2")), Nothing, reader("connectionstring2").ToString()),
                            reader("equipos").ToString(),
                            reader("ip").ToString(),
                            reader("bbdd_user").ToString(),
                            reader("bbdd_pass").ToString(),
                            reader("imasdtres_id").ToString()
                        ))
                    End While
                End Using
            End Using
        End Using
        EscribirLog($"[Histórico] Se van a procesar {listaParkings.Count} parkings. Lanzando tareas...")
        Dim tasks As New List(Of Task)()

        For Each p In listaParkings
            ' Task.Run with an async lambda returns a task that completes when the lambda
            ' finishes. WaitAll below therefore waits for the whole extraction, not just for the
            ' first Await.
            tasks.Add(Task.Run(Async Function()
                               ' Each task first takes a semaphore slot. The Finally releases it
                               ' on every path, so a failing parking never permanently removes one
                               ' of the 10 slots.
                               Await semaforo.WaitAsync()
                               Try
                                   EscribirLog($"[Histórico] Iniciando parking ID {p.Item1} ({p.Item3})...")
                                   ' Each task opens its own central connection; a SqlConnection
                                   ' cannot serve several threads at once.
                                   Using myConn As New SqlConnection(ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
                                       myConn.Open()
                                       ' Both external branches use this as their start date, so
                                       ' they re-read from the last stored day onward instead of
                                       ' from the window start. The insert-only MERGE drops the
                                       ' repeated day. A parking with no history starts from the
                                       ' fallback date in buscar_ultimo_movimiento.
                                       Dim ultimoDiaProcesado As Date = buscar_ultimo_movimiento(p.Item1, myConn)

                                       ' With no connectionstring2, the figures come from tables
                                       ' in the central database and cover the full window rather
                                       ' than starting at ultimoDiaProcesado.
                                       If p.Item2 Is Nothing Then
                                           Buscar_datos_gb_historico(p.Item1, inicio.Date, fin.Date, myConn)
                                       Else
                                           Try
                                               ' equipos is compared as an exact, case-sensitive
                                               ' string. A parking whose value matches neither
                                               ' branch extracts nothing, yet the success line
                                               ' below is still logged.
                                               If p.Item3 = "Equinsa" Then
                                                   ' Built from the parking row's ip, user and
                                                   ' password, targeting the SAGA named instance and
                                                   ' the saga catalog.
                                                   Dim connectionstring As String = "Server=" & p.Item4 & "\SAGA;User Id=" & p.Item5 & ";Password=" & p.Item6 & ";Encrypt=True;TrustServerCertificate=True;Initial Catalog=saga;Persist Security Info=True;Connection Timeout=120;"
                                                   Using myConnEquinsa As New SqlConnection(connectionstring)
                                                       myConnEquinsa.Open()
                                                       Buscar_datos_equinsa_historico(p.Item1, p.Item2, ultimoDiaProcesado, fin.Date, myConnEquinsa, myConn)
                                                   End Using
                                               ElseIf p.Item3 = "ImasDtres" Then
                                                   Dim connectionstring As String = "Server=" & p.Item4 & ";User ID=" & p.Item5 & ";Password=" & p.Item6 & ";Persist Security Info=True;Database=3access;Connect Timeout=120"
                                                   Using myConnMysql As New MySqlConnection(connectionstring)
                                                       myConnMysql.Open()
                                                       ' Item7 is text converted to the Integer parameter.
                                                       ' An empty or non-numeric imasdtres_id throws here,
                                                       ' and the inner Catch logs it.
                                                       Buscar_datos_imasdtres_historico(p.Item1, p.Item2, ultimoDiaProcesado, fin.Date, myConnMysql, myConn, dtResultados, p.Item7)
                                                   End Using
                                               End If
                                               EscribirLog($"[Histórico] Parking ID {p.Item1} extraído a memoria con éxito.")
                                           Catch ex As Exception
                                               EscribirLog($"[ERROR] Histórico Parking ID {p.Item1}: {ex.Message}")
                                           End Try
                                       End If
                                   End Using
                               Catch ex As Exception
                                   EscribirLog($"[ERROR] Histórico Parking ID {p.Item1}: {ex.Message}")
                               Finally
                                   semaforo.Release()
                               End Try
                           End Function))
        Next

        ' Esperamos a que todas finalicen y las extraigamos a memoria
        Task.WaitAll(tasks.ToArray())
        EscribirLog("[Histórico] Todas las tareas finalizadas. Preparando volcado...")
        ' Volcamos a SQL todo lo de histórico a la vez
        VolcarDatosHistoricoMasivo()
    End Sub
    ''' <summary>
    ''' The parameter order differs from the column order, and Rows.Add reorders the values to match
    ''' CrearTablaMemoriaHistorico. freservas is always inserted as 0; phase 2 fills it later with
    ''' UPDATEs on the stored rows.
    ''' </summary>
    Public Sub anadir_datos_historico(ByVal idparking As Integer, ByVal total As Integer, ByVal rotacion As Integer, ByVal abonado_reserva As Integer, ByVal facturado As Double, ByVal dia As Date, ByVal fabonado As Double, ByVal fcaja As Double, ByVal fbanco As Double, ByVal cbabonado As Double, ByVal retirada As Double, myConn As SqlConnection, ByVal rotacion_apps As Double)
        ' Bloqueo seguro para que varios hilos de parkings puedan escribir a la vez en el mismo DataTable
        SyncLock lockHistorico
            ' Values that arrive as reader Objects are converted to the column types by Rows.Add.
            ' If one cannot be converted, the call throws inside the lock, and SyncLock releases
            ' the lock as the exception leaves.
            dtHistoricoMemoria.Rows.Add(idparking, dia, total, rotacion, abonado_reserva, facturado, fabonado, 0, fcaja, fbanco, cbabonado, retirada, rotacion_apps)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Runs one query per day against central tables. The loop excludes fin: with the window D-60
    ''' to D-1 it processes D-60 through D-2, which is 59 days. Days whose facturado is 0 produce no
    ''' row. rotacion and abonados stay 0, and fabonado, cbabonado and rotacion_apps are passed as
    ''' 0.
    ''' </summary>
    Public Sub Buscar_datos_gb_historico(ByVal parking As Integer, ByVal inicio As Date, ByVal fin As Date, ByVal myConn_inicial As SqlConnection)
        While inicio < fin
            Dim total As Integer = 0
            Dim rotacion As Integer = 0
            Dim abonados As Integer = 0
            Dim facturado As Double = 0
            Dim fcaja As Double = 0
            Dim fbanco As Double = 0
            Dim retirada As Double = 0

            ' Revenue comes from non-pending exit_transaccion rows with banco<>1 and a non-expense
            ' concept of Ticket or APARCAMIENTO. tarjeta 0 counts as CAJA and tarjeta 1 as BANCO.
            ' The car count is a separate subquery over that day's tickets and does not apply the
            ' outer filters. Days are bounded by >= @dia and < @dia plus one day.
            Dim commandstring As String = "SELECT SUM(efectivo.importe) AS [Total facturado], SUM(CASE WHEN efectivo.tarjeta=0 then efectivo.importe ELSE 0 END) as CAJA, SUM(CASE WHEN efectivo.tarjeta=1 then efectivo.importe ELSE 0 END) as BANCO, (SELECT COUNT(dbo.exit_tickets.idticket) FROM dbo.exit_operacion INNER JOIN dbo.exit_transaccion ON dbo.exit_operacion.idoperacion = dbo.exit_transaccion.idoperaciones INNER JOIN dbo.exit_tickets ON dbo.exit_transaccion.idtransaccion = dbo.exit_tickets.idtransaccion WHERE (dbo.exit_operacion.idparking = @idparking) AND (dbo.exit_transaccion.fecha >= @dia AND dbo.exit_transaccion.fecha < DATEADD(day, 1, @dia))) as [Número total de coches], SUM(CASE WHEN concepto='Retirada' THEN importe*-1 ELSE 0 END) as retirada FROM dbo.parking INNER JOIN dbo.exit_operacion ON dbo.parking.idparking = dbo.exit_operacion.idparking AND dbo.parking.activo = 1 INNER JOIN dbo.exit_transaccion AS efectivo ON dbo.exit_operacion.idoperacion = efectivo.idoperaciones AND efectivo.pendiente = '0' AND efectivo.banco <> 1 INNER JOIN dbo.conceptos ON efectivo.concepto = dbo.conceptos.nombre WHERE (dbo.conceptos.gasto = 0) AND (dbo.parking.connectionstring2 IS NULL) AND (dbo.exit_operacion.fecha >= @dia AND dbo.exit_operacion.fecha < DATEADD(day, 1, @dia)) and exit_operacion.idparking=@idparking AND (efectivo.concepto IN ('Ticket', 'APARCAMIENTO'))"
            Dim sqlcommand As New SqlCommand(commandstring, myConn_inicial)
            sqlcommand.Parameters.AddWithValue("@idparking", parking)
            sqlcommand.Parameters.AddWithValue("@dia", inicio)
            sqlcommand.CommandTimeout = 300
            Using myreader As SqlDataReader = sqlcommand.ExecuteReader
                While myreader.Read
                    ' An aggregate without GROUP BY returns exactly one row, with NULL sums when
                    ' nothing matches. The IsDBNull checks keep the zero defaults in that case.
                    If Not IsDBNull(myreader("Número total de coches")) Then total = myreader("Número total de coches")
                    If Not IsDBNull(myreader("Total facturado")) Then facturado = myreader("Total facturado")
                    If Not IsDBNull(myreader("CAJA")) Then fcaja = myreader("CAJA")
                    If Not IsDBNull(myreader("BANCO")) Then fbanco = myreader("BANCO")
                    If Not IsDBNull(myreader("retirada")) Then retirada = myreader("retirada")
                End While
            End Using
            If facturado <> 0 Then
                anadir_datos_historico(parking, total, rotacion, abonados, facturado, inicio, 0, fcaja, fbanco, 0, retirada, myConn_inicial, 0)
            End If
            inicio = inicio.AddDays(1)
        End While
        EscribirLog($"[Histórico] Parking ID {parking} (Grupo Ralrovex) extraído a memoria con éxito.")
    End Sub
    Public Sub Buscar_datos_equinsa_historico(ByVal parking As String, ByVal connectionstring As String, ByVal inicio As Date, ByVal fin As Date, ByVal myConn As SqlConnection, myConn_inicial As SqlConnection)
        ' myConn here is the external SQL Server connection; myConn_inicial is the central one.
        ' parking is declared String, so the caller's Integer is converted to text and back when
        ' the row is added. The query yields one row per day that has payments in the range; entry
        ' counts are left-joined, so a day with payments but no entries still appears with zero
        ' counts.
        If myConn.State = ConnectionState.Closed Then myConn.Open()
        'este cambio lo hago por que cuando hay una semana seguida que no hay tickets el programa no lo hace y fallan las bases de datos
        Dim sqlclause As String = "SELECT primera.dia AS DIA, IMPORTE, CAJA, BANCO, FABONADOS, CBABONADOS, COALESCE(segunda.TOTAL, 0) AS TOTAL, COALESCE(segunda.ROTACION, 0) AS ROTACION, COALESCE(segunda.ABONADOS, 0) AS ABONADOS, COALESCE(ROTACION_IMPORTE, 0) AS rotacion_apps, CASE WHEN RETIRADA IS NULL THEN 0 ELSE RETIRADA END AS RETIRADA FROM (SELECT CONVERT(DATE, dbo.cob.fechor) AS dia, SUM(CASE WHEN grupro.des NOT LIKE '%ABONO%' AND grupro.des NOT LIKE '%LAVADO%' THEN (dbo.detcob.imptot) ELSE 0 END) AS IMPORTE, SUM(CASE WHEN codforpag = 0 THEN (dbo.detcob.imptot) ELSE 0 END) AS CAJA, SUM(CASE WHEN codforpag IN (1, 2, 6) THEN (dbo.detcob.imptot) ELSE 0 END) AS BANCO, SUM(CASE WHEN grupro.des LIKE '%ABONO%' THEN (dbo.detcob.imptot) ELSE 0 END) AS FABONADOS, SUM(CASE WHEN grupro.des LIKE '%ABONO%' AND codforpag IN (0, 1, 2, 6) THEN (dbo.detcob.imptot) ELSE 0 END) AS CBABONADOS, SUM(CASE WHEN grupro.des NOT LIKE '%LAVADO%' THEN (dbo.detcob.imptot) ELSE 0 END) AS FTOTAL, (SELECT -1 * SUM([imptot]) AS importe FROM [saga].[dbo].[opecaj] WHERE codtipopecaj IN (420, 421) AND (con LIKE '%retirada%' OR con LIKE '%banco%' OR con LIKE '%ret%') AND con NOT LIKE '%dev%' AND CONVERT(DATE, [opecaj].fechor) = CONVERT(DATE, cob.fechor)) AS RETIRADA, (SELECT SUM([imp]) FROM [saga].[dbo].[entsal] AS es INNER JOIN grupro AS g ON es.codgrupro = g.cod AND g.codtipsop = 16 WHERE es.[imp] < 500 AND CONVERT(DATE, es.fechor) = CONVERT(DATE, dbo.cob.fechor) AND g.des NOT LIKE '%bonos%' AND g.des NOT LIKE '%reserva%') AS ROTACION_IMPORTE FROM dbo.cob INNER JOIN dbo.detcob ON dbo.cob.codins = dbo.detcob.codins AND dbo.cob.cod = dbo.detcob.codcob INNER JOIN grupro ON grupro.cod = detcob.codgrupro WHERE (CONVERT(DATE, dbo.cob.fechor) BETWEEN @desde AND @hasta AND mos NOT LIKE '%Telpark%') GROUP BY CONVERT(DATE, dbo.cob.fechor)) AS primera LEFT JOIN (SELECT CONVERT(DATE, [fechor]) AS dia, COUNT(dbo.[entsal].codgrupro) AS TOTAL, SUM(CASE WHEN des LIKE '%ROTACION%' THEN 1 ELSE 0 END) AS ROTACION, SUM(CASE WHEN des LIKE '%ROTACION%' THEN 0 ELSE 1 END) AS ABONADOS FROM dbo.[entsal] INNER JOIN dbo.grupro ON dbo.[entsal].codgrupro = dbo.grupro.cod GROUP BY CONVERT(DATE, [fechor])) AS segunda ON primera.dia = segunda.dia ORDER BY primera.dia"

        ' Per day: IMPORTE excludes product groups whose des contains ABONO or LAVADO. CAJA is
        ' codforpag 0 and BANCO is codforpag 1, 2 or 6. FABONADOS covers ABONO groups, and
        ' CBABONADOS covers ABONO groups paid with 0, 1, 2 or 6. RETIRADA negates opecaj sums of
        ' types 420/421 whose con matches the listed patterns. The counts subquery has no date
        ' filter; only the join limits it. TOTAL counts entries, ROTACION those whose group des
        ' contains ROTACION, and ABONADOS the rest.
        Using command As New SqlCommand(sqlclause, myConn)
            command.CommandTimeout = 300
            command.Parameters.AddWithValue("@desde", inicio)
            command.Parameters.AddWithValue("@hasta", fin)
            Using myreader As SqlDataReader = command.ExecuteReader
                While myreader.Read
                    ' A day is skipped only when IMPORTE is NULL. Every other column falls back to
                    ' 0 when NULL.
                    If Not IsDBNull(myreader("IMPORTE")) Then
                        ' The arguments map TOTAL to total, FABONADOS to fabonado, CBABONADOS to
                        ' cbabonado and rotacion_apps to the last parameter, following
                        ' anadir_datos_historico's own order.
                        anadir_datos_historico(parking, If(Not IsDBNull(myreader("TOTAL")), myreader("TOTAL"), 0), If(Not IsDBNull(myreader("ROTACION")), myreader("ROTACION"), 0), If(Not IsDBNull(myreader("ABONADOS")), myreader("ABONADOS"), 0), myreader("IMPORTE"), myreader("DIA"), If(Not IsDBNull(myreader("FABONADOS")), myreader("FABONADOS"), 0), If(Not IsDBNull(myreader("CAJA")), myreader("CAJA"), 0), If(Not IsDBNull(myreader("BANCO")), myreader("BANCO"), 0), If(Not IsDBNull(myreader("CBABONADOS")), myreader("CBABONADOS"), 0), If(Not IsDBNull(myreader("RETIRADA")), myreader("RETIRADA"), 0), myConn_inicial, If(Not IsDBNull(myreader("rotacion_apps")), myreader("rotacion_apps"), 0))
                    End If
                End While
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Sums imp from the day's entsal rows in groups of codtipsop 16, counting only imp below 500
    ''' and skipping descriptions that contain bonos or reserva. This is the same figure the
    ''' ROTACION_IMPORTE subquery computes. The aggregate returns one row, and NULL becomes 0.
    ''' </summary>
    Public Function buscar_rotacion_apps_equinsa(ByVal myConn As SqlConnection, ByVal dia As Date) As Double
        Dim sqlstring As String = "Select SUM([imp]) As rotacion From [saga].[dbo].[entsal] inner join grupro on entsal.codgrupro=grupro.cod and grupro.codtipsop=16 Where [imp] < 500 And convert(date,fechor) = @dia And des Not Like '%bonos%' and des not like '%reserva%'"
        Dim rotacion As Double = 0
        Using command As New SqlCommand(sqlstring, myConn)
            command.Parameters.AddWithValue("@dia", dia)
            command.CommandTimeout = 120
            Using myreader As SqlDataReader = command.ExecuteReader
                While myreader.Read
                    rotacion = If(Not IsDBNull(myreader("rotacion")), myreader("rotacion"), 0)
                End While
            End Using
        End Using
        Return rotacion
    End Function
    ''' <summary>
    ''' Reads per-day payments and entries from the external MySQL 3access database. Rotation
    ''' revenue is not queried there; it is looked up in dtResultados by the external parking id and
    ''' the day. The caller's Integer parking id travels as String, as in the SQL Server extractor.
    ''' </summary>
    Public Sub Buscar_datos_imasdtres_historico(ByVal parking As String, ByVal connectionstring As String, ByVal inicio As Date, ByVal fin As Date, ByVal myConn As MySqlConnection, ByVal myconn_inicial As SqlConnection, ByVal dtResultados As DataTable, ByVal id_imasdetres As Integer)
        If myConn.State = ConnectionState.Closed Then
            myConn.Open()
        End If

        ' Importe is pa_amount minus the washing and subscription products of non-refunded
        ' payments. CAJA is pa_method 1, BANCO is pa_method 2 or 3, and FABONADOS sums the
        ' subscription products. CBABONADO is CAJA + BANCO - IMPORTE: for example 100 + 50 - 120 =
        ' 30. Payments with method 8 or cancelled ones are excluded. The inner join to entry
        ' counts (ass_direction 1) drops days with no entries. ROTACION counts entries without a
        ' credential, ABONADOS those with one.
        Dim sqlclause As String = "SELECT primera.dia, Importe, CAJA,BANCO, FABONADOS, (CAJA + BANCO - IMPORTE) as CBABONADO, TOTAL, ROTACION, ABONADOS, RETIRADA FROM (SELECT SUM(pa_amount - IFNULL((SELECT SUM(ppr_pr_cost) from payment_product where pa_id=ppr_pa_id and pa_refunded=0 and (ppr_pr_desc like '%lavado%' or ppr_pr_desc in ('Actualización de suscripción','Actualització de la subscripció'))),0)) as Importe, SUM(CASE WHEN pa_method=1 THEN (pa_amount) ELSE 0 END) as CAJA,SUM(CASE WHEN pa_method in (2,3) THEN (pa_amount) ELSE 0 END) as BANCO,SUM((SELECT SUM(ppr_pr_cost) from payment_product where pa_id=ppr_pa_id and pa_refunded=0 and ( ppr_pr_desc in ('Actualización de suscripción','Actualització de la subscripció')))) as FABONADOS,date(pa_dateTime) as dia, (SELECT SUM(ct_amount) as importe FROM 3access.cashTransaction inner join terminal on ct_te_id=terminal.te_id and terminal.te_type=3 where ct_type=2 and ct_dateTime between @desde and @hasta and (ct_comment like '%ret%' or ct_comment like '%ingreso%') and date(ct_datetime) = date(pa_dateTime)) as RETIRADA from payment WHERE date(pa_dateTime) between @desde and @hasta and pa_method<>8 and pa_cancelled=0 GROUP by date(pa_dateTime)) as primera inner Join (SELECT COUNT(ass_id) as TOTAL, SUM(CASE WHEN ass_cr_id is null then 1 else 0 END) as ROTACION, SUM(CASE WHEN ass_cr_id is null then 0 else 1 END) as ABONADOS, date(ass_datetime) as dia FROM 3access.access where ass_direction=1 and date(ass_datetime) between @desde and @hasta group by date(ass_datetime)) as segunda on date(primera.dia)=date(segunda.dia) ;"
        Using sqlcommand As New MySqlCommand(sqlclause, myConn)
            sqlcommand.CommandTimeout = 300
            sqlcommand.Parameters.AddWithValue("@desde", inicio)
            ' Hasta el final del último día: ct_dateTime lleva hora y las retiradas de ese día no se pierden
            sqlcommand.Parameters.AddWithValue("@hasta", fin.AddDays(1).AddTicks(-1))
            Using myreader As MySqlDataReader = sqlcommand.ExecuteReader()
                While myreader.Read()
                    If Not IsDBNull(myreader("IMPORTE")) Then

                        ' date() returns the day without a time, and CDate turns it into the Date
                        ' used both for the lookup and for the stored row.
                        Dim fecha2 As Date = CDate(myreader("dia"))

                        ' Buscamos los valores en el DataTable con LINQ

                        Dim rotacionapps As Double = 0

                        ' Scans dtResultados linearly for each day, so the cost grows with rows
                        ' times days. The Try returns False for rows whose id_parking or fecha
                        ' cannot convert, such as DBNull, so those rows are skipped instead of
                        ' throwing.
                        Dim fila = dtResultados.AsEnumerable().
                            FirstOrDefault(Function(r)
                                               Try
                                                   Return Convert.ToInt32(r("id_parking")) = id_imasdetres AndAlso
                                                          Convert.ToDateTime(r("fecha")).Date = fecha2.Date
                                               Catch
                                                   Return False
                                               End Try
                                           End Function)

                        If fila IsNot Nothing Then
                            rotacionapps = Convert.ToDouble(fila("rotacion"))

                        End If

                        anadir_datos_historico(parking, If(Not IsDBNull(myreader("TOTAL")), myreader("TOTAL"), 0), If(Not IsDBNull(myreader("ROTACION")), myreader("ROTACION"), 0), If(Not IsDBNull(myreader("ABONADOS")), myreader("ABONADOS"), 0), myreader("IMPORTE"), fecha2, If(Not IsDBNull(myreader("FABONADOS")), myreader("FABONADOS"), 0), If(Not IsDBNull(myreader("CAJA")), myreader("CAJA"), 0), If(Not IsDBNull(myreader("BANCO")), myreader("BANCO"), 0), If(Not IsDBNull(myreader("CBABONADO")), myreader("CBABONADO"), 0), If(Not IsDBNull(myreader("retirada")), myreader("retirada"), 0), myconn_inicial, rotacionapps)
                    End If
                End While
            End Using
        End Using
    End Sub
    '-------------------------------------------FUNCIONALIDADES RESERVAS
    Public Function ObtenerDatosReservasYRotaciones(fecha_inicio As Date, fecha_fin As Date) As DataTable
        ' Returns id_parking, rotacion and fecha, one row per external parking and end date. Fill
        ' opens and closes the connection by itself. The inner query groups plate-credential exits
        ' (direction 2) that have no booking, have a price and were validated externally, one row
        ' per operation. The outer query keeps end dates in range with price below 500 and sums
        ' them per parking and day.
        Dim dt As New DataTable()

        Dim sqlQuery As String = "SELECT p.id AS id_parking, COALESCE(rotacion, 0) AS rotacion, fecha FROM parkings AS p INNER JOIN (SELECT FORMAT(SUM(price), 2, 'es_ES') AS rotacion, id_parking, CAST(end_datetime AS DATE) AS fecha FROM (SELECT GROUP_CONCAT(ac.number) AS credentials, a.id_parking, ao.start_datetime, ao.end_datetime, CASE WHEN aef.value = 'local_app' THEN 'MisParkings' WHEN aef.value = 'easypark' THEN 'EasyPark' WHEN aef.value = 'elparking' THEN 'ElParking' ELSE aef.value END AS external_integration, p.id AS parking_id, p.name AS parking_name, price FROM access_operations ao JOIN access a ON a.id_access_operation = ao.id JOIN access_credentials ac ON ac.id_access = a.id JOIN access_extra_fields aef ON aef.id_access = a.id AND aef.field_name = 'externally_validated_by' JOIN parkings p ON a.id_parking = p.id WHERE type = 'plate' AND id_access_direction = 2 AND id_booking IS NULL AND price IS NOT NULL GROUP BY ao.id ORDER BY ao.start_datetime DESC) AS datos WHERE CAST(end_datetime AS DATE) BETWEEN @fecha_inicio AND @fecha_fin AND price IS NOT NULL AND price < 500 GROUP BY id_parking, CAST(end_datetime AS DATE) ORDER BY id_parking) AS rot ON p.id = rot.id_parking ORDER BY id_parking;"

        Using myConnMy As New MySqlConnection(ConfigurationManager.ConnectionStrings("misparkings").ConnectionString)
            Using command As New MySqlCommand(sqlQuery, myConnMy)
                command.CommandTimeout = 300
                command.Parameters.AddWithValue("@fecha_inicio", fecha_inicio)
                command.Parameters.AddWithValue("@fecha_fin", fecha_fin)

                Dim adapter As New MySqlDataAdapter(command)
                adapter.Fill(dt)
            End Using
        End Using

        Return dt
    End Function

    ''' <summary>
    ''' Reads non-cancelled rows of vista_reservas_final for two empresa cases. One empresa is dated
    ''' by fecha_correo and the other by salida, and amounts are summed per empresa, parking and
    ''' day. hasta is yesterday at midnight, and BETWEEN compares the full value, so rows later than
    ''' midnight on that day fall outside.
    ''' </summary>
    Public Sub reservas_correos(datos As DataTable, dt_parkings As DataTable, desde As Date, hasta As Date)
        Using myconn As New SqlConnection(ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            myconn.Open()
            Dim querytext As String = "SELECT empresa, parking, CAST(fecha AS DATE) as dia, SUM(importe) as importe FROM (SELECT [empresa],[vista_reservas_final].[idparking] as parking, CASE WHEN [empresa]='TelPark' then fecha_correo else salida END as fecha ,[Importe] FROM [Parkingestion].[dbo].[vista_reservas_final] inner join parking on [vista_reservas_final].idparking=parking.idparking where anulada is null and (empresa = 'TelPark' or (empresa='ElParking' and equipos='Equinsa'))) datos where fecha between @desde and @hasta Group by empresa, parking, CAST(fecha AS DATE)"
            Using sqlcommand As New SqlCommand(querytext, myconn)
                sqlcommand.CommandTimeout = 300
                sqlcommand.Parameters.AddWithValue("@desde", desde)
                sqlcommand.Parameters.AddWithValue("@hasta", hasta)
                Using myreader As SqlDataReader = sqlcommand.ExecuteReader
                    While myreader.Read
                        Dim nuevafila As DataRow = datos.NewRow

                        ' The column names here differ from FormatDataTable only in case, and
                        ' DataRow resolves them case-insensitively.
                        nuevafila("Parking") = myreader("parking")
                        nuevafila("dia") = myreader("dia")
                        nuevafila("Empresa") = myreader("empresa")
                        nuevafila("Importe") = myreader("importe")
                        nuevafila("tipo") = "Reservas"
                        datos.Rows.Add(nuevafila)
                    End While
                End Using
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Reads bookings with id_booking_state 2 from the MySQL source, with times shifted from UTC to
    ''' Europe/Madrid. Bookings from one operator are dated by start_datetime and all others by
    ''' end_datetime. A fixed label is used when id_operator is NULL. importe is FORMAT text with
    ''' es_ES, and the DataTable converts it when it is stored in the Decimal column.
    ''' </summary>
    Public Sub reservas_misparkings(datos As DataTable, dt_parkings As DataTable, desde As Date, hasta As Date)
        Using myConn As New MySqlConnection(ConfigurationManager.ConnectionStrings("misparkings").ConnectionString)
            myConn.Open()
            Dim querytext As String = "SELECT id_parking, empresa, date(fecha) as dia, format(SUM(importe), 2, 'es_ES') as importe FROM (SELECT parkings.name, id_parking, Case WHEN id_operator is null then 'MisParkings' else CASE WHEN operator='Elparking' then 'ElParking' ELSE operator END END as empresa, CASE WHEN operator='Parclick' then (CONVERT_TZ(start_datetime, 'UTC', 'Europe/Madrid')) ELSE (CONVERT_TZ(end_datetime, 'UTC', 'Europe/Madrid')) END as fecha, final_price as importe FROM parkapp.complete_bookings inner join parkings on id_parking=parkings.id where id_booking_state=2 AND CASE WHEN operator = 'Parclick' THEN (CONVERT_TZ(start_datetime, 'UTC', 'Europe/Madrid')) ELSE (CONVERT_TZ(end_datetime, 'UTC', 'Europe/Madrid')) END BETWEEN @desde AND @hasta) datos GROUP by name,id_parking, empresa, date(fecha)"
            Using sqlcommand As New MySqlCommand(querytext, myConn)
                sqlcommand.CommandTimeout = 300
                sqlcommand.Parameters.AddWithValue("@desde", desde)
                sqlcommand.Parameters.AddWithValue("@hasta", hasta)
                Using myreader As MySqlDataReader = sqlcommand.ExecuteReader
                    While myreader.Read
                        Dim nuevafila As DataRow = datos.NewRow
                        ' Example: a source id_parking of 57 with a dt_parkings row whose
                        ' idimasdetres is 57 and idparking is 12 gives Parking = 12. If there is
                        ' no match, the raw 57 is kept.
                        Dim consulta As String = "idimasdetres = " & myreader("id_parking").ToString()
                        Dim busqueda_parking() = dt_parkings.Select(consulta)
                        If busqueda_parking.Length > 0 Then
                            nuevafila("Parking") = Convert.ToInt32(busqueda_parking(0)("idparking"))
                        Else
                            nuevafila("Parking") = Convert.ToInt32(myreader("id_parking"))
                        End If
                        nuevafila("dia") = myreader("dia")
                        nuevafila("Empresa") = myreader("empresa")
                        nuevafila("Importe") = myreader("importe")
                        nuevafila("tipo") = "Reservas"
                        datos.Rows.Add(nuevafila)
                    End While
                End Using
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Sums importe per parking and calendar day. Example: two rows for parking 12 on the same day,
    ''' 30.50 and 19.50, become one row with 50.00. Field(Of Integer) and Field(Of Decimal) throw
    ''' when a cell is DBNull.
    ''' </summary>
    Public Function AgruparYSumar(tablaOriginal As DataTable) As DataTable
        Dim tablaAgrupada As New DataTable()
        tablaAgrupada.Columns.Add("parking", GetType(Integer))
        tablaAgrupada.Columns.Add("dia", GetType(Date))
        tablaAgrupada.Columns.Add("importe_total", GetType(Decimal))

        ' Utilizamos LINQ para agrupar y sumar
        Dim resultado = From fila In tablaOriginal.AsEnumerable()
                        Group fila By
                    park = fila.Field(Of Integer)("parking"),
                    fecha = fila.Field(Of Date)("dia").Date
                        Into grupo = Group
                        Select
                    parking = park,
                    dia = fecha,
                    importe_total = grupo.Sum(Function(f) f.Field(Of Decimal)("importe"))

        ' Agregamos los resultados a la tabla
        For Each fila In resultado
            tablaAgrupada.Rows.Add(fila.parking, fila.dia, fila.importe_total)
        Next

        ' Devolvemos la tabla agrupada
        Return tablaAgrupada
    End Function
    ''' <summary>
    ''' Sends one UPDATE per parking and day over a single connection. Pairs without a
    ''' historico_facturado row change nothing, and ExecuteScalar's result, the affected-row count,
    ''' is never checked.
    ''' </summary>
    Public Sub agrupar_datos_reservas(miTablaOriginal As DataTable)
        Dim miTablaAgrupada As DataTable = AgruparYSumar(miTablaOriginal)
        Using myConn As New SqlConnection(ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            myConn.Open()
            For Each fila As DataRow In miTablaAgrupada.Rows
                Using cmd As New SqlCommand("UPDATE historico_facturado SET freservas=@freservas where dia=@dia and idparking=@idparking", myConn)
                    cmd.CommandTimeout = 120
                    cmd.Parameters.AddWithValue("@idparking", fila.Field(Of Integer)("parking"))
                    cmd.Parameters.AddWithValue("@dia", fila.Field(Of Date)("dia"))
                    cmd.Parameters.AddWithValue("@freservas", fila.Field(Of Decimal)("importe_total"))
                    cmd.ExecuteScalar()
                End Using
            Next
        End Using
    End Sub
    ''' <summary>
    ''' Totals every row of vista_reservas_final by parking and salida date, without the anulada and
    ''' empresa filters used in reservas_correos. Each pair is written through
    ''' actualizar_facturado_reservas.
    ''' </summary>
    Public Sub buscar_reservas(inicio As Date, fin As Date)
        Dim idparking As Integer
        Dim salida As Date
        Dim freservas As Double = 0
        Using myconn As New SqlConnection(ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            myconn.Open()
            Using command As New SqlCommand("SELECT [idparking],convert(date,salida) as salida,SUM(Importe) as Importe FROM [Parkingestion].[dbo].[vista_reservas_final] where convert(date,salida) between @desde and @hasta group by idparking,convert(date,salida)", myconn)
                command.CommandTimeout = 300
                command.Parameters.AddWithValue("@desde", inicio)
                command.Parameters.AddWithValue("@hasta", fin)
                Using myreader As SqlDataReader = command.ExecuteReader
                    While myreader.Read
                        idparking = myreader("idparking")
                        salida = myreader("salida")
                        ' A NULL Importe becomes 0, and 0 is still written, replacing any earlier
                        ' freservas for that day.
                        freservas = If(Not IsDBNull(myreader("Importe")), myreader("Importe"), 0)
                        ' Opens a separate connection for each row because this reader still holds
                        ' myconn. A SqlConnection serves only one active reader at a time unless
                        ' MARS is enabled.
                        actualizar_facturado_reservas(idparking, salida, freservas)
                    End While
                End Using
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Sets freservas for one parking and day on a fresh connection. If no such row exists, nothing
    ''' changes and no error is raised.
    ''' </summary>
    Public Sub actualizar_facturado_reservas(ByVal idparking As Integer, ByVal dia As Date, ByVal freservas As Double)
        Using myConn As New SqlConnection(ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            myConn.Open()
            Using cmd As New SqlCommand("UPDATE historico_facturado SET freservas=@freservas where dia=@dia and idparking=@idparking", myConn)
                cmd.CommandTimeout = 120
                cmd.Parameters.AddWithValue("@idparking", idparking)
                cmd.Parameters.AddWithValue("@dia", dia)
                cmd.Parameters.AddWithValue("@freservas", freservas)
                cmd.ExecuteScalar()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Uses the same pattern as actualizar_facturado_reservas, but sets fabonado for an existing
    ''' parking/day row.
    ''' </summary>
    Public Sub actualizar_datos_historico(ByVal idparking As Integer, ByVal dia As Date, ByVal fabonado As Double)
        Using myConn As New SqlConnection(ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            myConn.Open()
            Using cmd As New SqlCommand("UPDATE historico_facturado SET fabonado=@fabonado where idparking=@idparking and dia=@dia", myConn)
                cmd.CommandTimeout = 120
                cmd.Parameters.AddWithValue("@idparking", idparking)
                cmd.Parameters.AddWithValue("@dia", dia)
                cmd.Parameters.AddWithValue("@fabonado", fabonado)
                cmd.ExecuteScalar()
            End Using
        End Using
    End Sub
    '-------------------------------------------FUNCIONALIDADES GESTORIA
    Public Sub gestoria()
        ' Reads the invoice watermark, then runs four source readers in parallel. Afterwards it
        ' dumps gestoria_facturas first and gestoria second.
        Dim ultimo_id_operacion_factura As Integer = buscar_ultimo_id_operacion_factura()

        EscribirLog("[Gestoría] Lanzando procesos de descarga de facturas en paralelo...")

        ' Only the per-parking tasks inside buscar_parkings_imasdtres and buscar_parkings_equinsa
        ' take semaforo slots; these two readers share the 10 slots. buscar_facturas_parkings and
        ' buscar_datos_grupobolton have no Try. An exception there faults its task, and WaitAll
        ' throws an AggregateException once all four have ended, which skips both dumps.
        Dim tasks As New List(Of Task) From {
            Task.Run(Sub() buscar_facturas_parkings(ultimo_id_operacion_factura)),
            Task.Run(Sub() buscar_parkings_imasdtres()),
            Task.Run(Sub() buscar_parkings_equinsa()),
            Task.Run(Sub() buscar_datos_grupobolton())
        }

        Task.WaitAll(tasks.ToArray())
        EscribirLog("[Gestoría] Todas las descargas finalizadas. Preparando volcado...")

        ' Volcamos los resultados
        VolcarDatosGestoriaMasivo(dtGestoriaFacturasMemoria, "gestoria_facturas")
        VolcarDatosGestoriaMasivo(dtGestoriaMemoria, "gestoria")
    End Sub
    ''' <summary>
    ''' Returns the highest ge_id_operacion in gestoria_facturas, or 0 when the table is empty. With
    ''' TOP 1 the loop reads at most one row.
    ''' </summary>
    Public Function buscar_ultimo_id_operacion_factura() As Integer
        Dim ultimo_id_operacion As Integer = 0

        Using myconn As New SqlConnection(ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            myconn.Open()

            Using command As New SqlCommand("SELECT TOP 1 ge_id_operacion FROM gestoria_facturas order by ge_id_operacion DESC", myconn)
                command.CommandTimeout = 120

                Using myreader As SqlDataReader = command.ExecuteReader()
                    While myreader.Read()
                        ultimo_id_operacion = myreader("ge_id_operacion")
                    End While
                End Using
            End Using

        End Using

        Return ultimo_id_operacion
    End Function

    ''' <summary>
    ''' Routes each row to one of the two memory tables. Any base_de_datos other than exactly
    ''' "gestoria_facturas" goes to dtGestoriaMemoria. The values go in by position, following
    ''' CrearTablaMemoriaGestoria's order.
    ''' </summary>
    Private Sub anadir_datos_gestoria_facturas_memoria(ByVal ge_id_parking As Integer, ge_id_pa As String, ByVal ge_id_operacion As Long, ByVal ge_fecha As DateTime, ByVal ge_factura As String, ByVal ge_cliente As String,
    ByVal ge_nif As String,
    ByVal ge_cp As String,
    ByVal ge_forma_pago As String, ByVal ge_datafono As Decimal, ByVal ge_caja As Decimal, ByVal ge_total As Decimal, ByVal base_de_datos As String)
        ' Bloqueos seguros y añadir a la DataTable en memoria local, sin transacciones sueltas que saturen el motor
        If base_de_datos = "gestoria_facturas" Then
            SyncLock lockGestoriaFacturas
                dtGestoriaFacturasMemoria.Rows.Add(ge_id_parking, ge_id_pa, ge_id_operacion, ge_fecha, ge_factura, ge_cliente, ge_nif, ge_cp, ge_forma_pago, ge_datafono, ge_caja, ge_total)
            End SyncLock
        Else
            SyncLock lockGestoria
                dtGestoriaMemoria.Rows.Add(ge_id_parking, ge_id_pa, ge_id_operacion, ge_fecha, ge_factura, ge_cliente, ge_nif, ge_cp, ge_forma_pago, ge_datafono, ge_caja, ge_total)
            End SyncLock
        End If

    End Sub
    ''' <summary>
    ''' Re-reads every invoice from the last three months, measured by the server clock, that has a
    ''' client and an amount, excluding four client ids. Nothing here filters out rows already
    ''' stored; the MERGE skips or completes them. Each row's amount is assigned entirely to either
    ''' caja or datafono.
    ''' </summary>
    Public Sub buscar_facturas_parkings(ultimo_id_operacion As Integer)
        EscribirLog("[Gestoría] Buscando facturas en vista_facturas...")
        Dim ge_datafono As Decimal = 0
        Dim ge_caja As Decimal = 0
        Dim forma_pago As String = ""
        Dim codigo_postal As String = ""
        Using myConn As New SqlConnection(ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            myConn.Open()
            Using command As New SqlCommand("SELECT * from vista_facturas where idcliente is not null and idcliente not in (4055,3797,2098,2100) and importe is not null and [fecha_factura]> dateadd(month, -3,GETDATE()) order by fecha_factura", myConn)
                command.CommandTimeout = 300
                command.Parameters.AddWithValue("@idoperacion", ultimo_id_operacion)
                Using myReader As SqlDataReader = command.ExecuteReader()
                    While myReader.Read
                        ' Example: importe 25 with tarjeta 1 gives datafono 25 and caja 0. With
                        ' tarjeta NULL or any other value, it gives caja 25 and datafono 0.
                        If IsDBNull(myReader("tarjeta")) Then
                            ge_caja = myReader("importe")
                            ge_datafono = 0
                        ElseIf myReader("tarjeta") = 1 Then
                            ge_caja = 0
                            ge_datafono = myReader("importe")
                        Else
                            ge_caja = myReader("importe")
                            ge_datafono = 0
                        End If
                        ' A missing tipo_pago becomes "CAJA", and a missing postal code becomes a
                        ' fixed default.
                        forma_pago = If(IsDBNull(myReader("tipo_pago")), "CAJA", myReader("tipo_pago"))
                        codigo_postal = If(IsDBNull(myReader("Código postal cliente")), "28001", myReader("Código postal cliente"))
                        ' ge_id_pa is always "0", so the merge key effectively relies on parking,
                        ' idoperacion, fecha_factura and Factura.
                        anadir_datos_gestoria_facturas_memoria(myReader("parking"), "0", myReader("idoperacion"), myReader("fecha_factura"), myReader("Factura"), myReader("Nombre cliente"), myReader("NIF/CIF"), codigo_postal, forma_pago, ge_datafono, ge_caja, myReader("importe"), "gestoria_facturas")
                    End While
                End Using
            End Using
        End Using
        EscribirLog("[Gestoría] Búsqueda en vista_facturas finalizada.")
    End Sub
    ''' <summary>
    ''' Uses as its watermark the latest ge_fecha in the whole gestoria table, across all parkings.
    ''' It reads only rows strictly newer than that, with an invoice amount of 0 and no invoice, and
    ''' stores them with factura and ge_id_pa both "0". No column is checked for DBNull, so a NULL
    ''' in a String or Decimal argument throws and faults this task.
    ''' </summary>
    Public Sub buscar_datos_grupobolton()
        EscribirLog("[Gestoría] Buscando datos de Grupo Ralrovex...")
        ' A parking whose rows are older than the newest stored ge_fecha of any parking is not
        ' read again.
        Dim ultimo_id_gb As DateTime = buscar_ultimo_id_gb()
        Using myConn As New SqlConnection(ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            myConn.Open()

            Using command As New SqlCommand("SELECT * FROM vista_recolectar_datos_total where [Importe de facturas] =0 and factura is null and [fecha_hora] > @ultimo_id", myConn)
                command.CommandTimeout = 300
                command.Parameters.AddWithValue("@ultimo_id", ultimo_id_gb)
                Using myReader As SqlDataReader = command.ExecuteReader()
                    While myReader.Read
                        anadir_datos_gestoria_facturas_memoria(myReader("idparking"), "0", myReader("idoperacion"), myReader("fecha_hora"), "0", myReader("Nombre cliente"), myReader("NIF/CIF"), myReader("Código postal cliente"), myReader("tipo_pago"), myReader("Importe datafono sin facturas"), myReader("Importe sin datafono ni facturas"), myReader("importe_tratado"), "gestoria")
                    End While
                End Using
            End Using
        End Using
        EscribirLog("[Gestoría] Búsqueda de Grupo Ralrovex finalizada.")
    End Sub

    Public Sub buscar_parkings_equinsa()
        EscribirLog("[Gestoría] Preparando descarga de facturas Equinsa...")
        ' Items 1 to 6 follow the historic list's order, without imasdtres_id.
        Dim listaParkings As New List(Of (Integer, String, String, String, String, String))()
        Using myConn As New SqlConnection(ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            myConn.Open()
            Using cmd As New SqlCommand("SELECT * from parking where equipos=@equipos and activo=1", myConn)
                cmd.Parameters.AddWithValue("@equipos", "Equinsa")
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        listaParkings.Add((
                            CInt(reader("idparking")),
                            If(IsDBNull(reader("connectionstring2")), Nothing, reader("connectionstring2").ToString()),
                            reader("equipos").ToString(),
                            reader("ip").ToString(),
                            reader("bbdd_user").ToString(),
                            reader("bbdd_pass").ToString()
                        ))
                    End While
                End Using
            End Using
        End Using

        Dim tasks As New List(Of Task)()
        For Each p In listaParkings
            tasks.Add(Task.Run(Async Function()
                                   Await semaforo.WaitAsync()
                                   Try
                                       EscribirLog($"[Gestoría] Iniciando parking Equinsa ID {p.Item1}...")
                                       Using myConn As New SqlConnection(ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
                                           myConn.Open()
                                           ' A per-parking watermark: the latest ge_fecha stored
                                           ' in gestoria_facturas for this parking, whatever its
                                           ' source.
                                           Dim ultimo_id_equinsa As DateTime = buscar_ultimo_id_externos(p.Item1, myConn)

                                           ' Defaults when the parking has no percentage entry:
                                           ' 100 percent, receipt flag False.
                                           Dim porcentaje As Double = 100
                                           Dim aplica_recibo As Boolean = False
                                           Dim datos As (Porcentaje As Double, AplicaRecibo As Boolean)
                                           If porcentajesPorParking.TryGetValue(p.Item1, datos) Then
                                               porcentaje = datos.Porcentaje
                                               aplica_recibo = datos.AplicaRecibo
                                           End If

                                           ' The connection is created closed;
                                           ' buscar_datos_equinsa opens it.
                                           Dim connectionstring As String = "Server= " & p.Item4 & "\SAGA;User Id=" & p.Item5 & ";Password=" & p.Item6 & ";TrustServerCertificate=True;Initial Catalog=saga;Persist Security Info=True;Connection Timeout=120"
                                           Using myConnEquinsa As New SqlConnection(connectionstring)
                                               buscar_datos_equinsa(p.Item1, p.Item2, ultimo_id_equinsa, porcentaje, aplica_recibo, myConnEquinsa, myConn)
                                           End Using
                                       End Using
                                       EscribirLog($"[Gestoría] Parking Equinsa ID {p.Item1} descargado con éxito.")
                                   Catch ex As Exception
                                       EscribirLog($"[ERROR] Gestoría Equinsa ID {p.Item1}: {ex.Message}")
                                   Finally
                                       semaforo.Release()
                                   End Try
                               End Function))
        Next
        Task.WaitAll(tasks.ToArray())
    End Sub

    ''' <summary>
    ''' porcentaje is declared Decimal here, so the caller's Double is converted. myConn is the
    ''' external SQL Server connection. Only cob rows strictly after the watermark are read, so a
    ''' row with exactly the stored timestamp is not read again.
    ''' </summary>
    Public Sub buscar_datos_equinsa(ByVal idparking As Integer, ByVal conexion As String, ByVal ultimo_id_equinsa As DateTime, ByVal porcentaje As Decimal, ByVal recibo As Boolean, ByVal myConn As SqlConnection, myConn_inicial As SqlConnection)

        If myConn.State = ConnectionState.Closed Then myConn.Open()
        'los que proceden de grupo ralrovex es necesario que sean grabados anteriormente para que los datos llegen en orden 
        Dim commandString As String = "SELECT NULL as [ge_id_asiento], @idparking as [ge_id_parking], [fechor] as [ge_fecha],isnull(cob.cod,0) as [ge_id_pa], 0 as [ge_id_operacion], isnull([codfac],0) as [ge_factura], isnull(cli.nom,0) as [ge_cliente], isnull(cli.nif,0) as [ge_nif], isnull(cli.codpos,0) as [ge_cp],(CASE WHEN [cob].[codforpag] in (0,1,2,6) then 'CAJA' ELSE (CASE WHEN [cob].[codforpag] =3 then 'CARGO EN CUENTA' ELSE (CASE WHEN [cob].[codforpag] =4 then 'TRANSFERENCIA' ELSE 'OTROS' END) END) END) as [ge_forma_pago],CASE WHEN [cob].codforpag in (1,2,6) then [imptot] ELSE 0 END as [ge_datafono],CASE WHEN [cob].codforpag in (1,2,6) then 0 else CASE WHEN ([cob].codforpag = 0 and solcop=1 and @recibo=0) or [cob].codforpag =3 or cli.nif is not null then imptot ELSE imptot * @porcentaje / 100 END end as [ge_caja], CASE WHEN [cob].codforpag in (1,2,6) then [imptot] ELSE (CASE WHEN ([cob].codforpag = 0 and solcop=1 and @recibo=0) or [cob].codforpag =3 or cli.nif is not null then imptot ELSE imptot * @porcentaje / 100 END) END as [ge_total] FROM [SAGA].[dbo].[cob] left join cli on cli.cod=codcliaso WHERE fechor>@ultimo_id_equinsa order by fechor"
        ' Split: codforpag 1, 2 or 6 puts the full imptot in datafono. Otherwise caja receives the
        ' full imptot when (codforpag 0 and solcop 1 and @recibo 0), or codforpag 3, or the client
        ' has a NIF. In every other case caja is imptot * porcentaje / 100; for example 50 at 60
        ' percent gives 30. ge_total mirrors this. forma_pago maps 0/1/2/6 to CAJA, 3 to CARGO EN
        ' CUENTA, 4 to TRANSFERENCIA and anything else to OTROS.
        Using command As New SqlCommand(commandString, myConn)
            command.CommandTimeout = 300
            command.Parameters.AddWithValue("@idparking", idparking)
            command.Parameters.AddWithValue("@ultimo_id_equinsa", ultimo_id_equinsa)
            command.Parameters.AddWithValue("@porcentaje", porcentaje)
            command.Parameters.AddWithValue("@recibo", recibo)
            Using myreader As SqlDataReader = command.ExecuteReader()
                While myreader.Read()
                    ' The query returns 0 as ge_id_operacion for every row, so the merge key
                    ' relies on parking, ge_id_pa (cob.cod), fecha and codfac.
                    anadir_datos_gestoria_facturas_memoria(myreader("ge_id_parking"), myreader("ge_id_pa").ToString(), myreader("ge_id_operacion"), myreader("ge_fecha"), myreader("ge_factura"), myreader("ge_cliente"), myreader("ge_nif"), myreader("ge_cp"), myreader("ge_forma_pago"), myreader("ge_datafono"), myreader("ge_caja"), myreader("ge_total"), "gestoria_facturas")

                End While
            End Using
        End Using

    End Sub
    ''' <summary>
    ''' Has the same structure as buscar_parkings_equinsa, but for parkings on the MySQL 3access
    ''' source, each reading invoices newer than its own watermark.
    ''' </summary>
    Public Sub buscar_parkings_imasdtres()

        EscribirLog("[Gestoría] Preparando descarga de facturas ImasDtres...")
        ' LEER LOS DATOS PRINCIPALES
        Dim listaParkings As New List(Of (Integer, String, String, String, String, String))()
        Using myConn As New SqlConnection(ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            myConn.Open()
            Using cmd As New SqlCommand("SELECT * from parking where equipos=@equipos and activo=1", myConn)
                cmd.Parameters.AddWithValue("@equipos", "ImasDtres")
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        listaParkings.Add((
                            CInt(reader("idparking")),
                            If(IsDBNull(reader("connectionstring2")), Nothing, reader("connectionstring2").ToString()),
                            reader("equipos").ToString(),
                            reader("ip").ToString(),
                            reader("bbdd_user").ToString(),
                            reader("bbdd_pass").ToString()
                        ))
                    End While
                End Using
            End Using
        End Using

        ' PROCESAR EN PARALELO
        Dim tasks As New List(Of Task)()
        For Each p In listaParkings
            tasks.Add(Task.Run(Async Function()
                                   Await semaforo.WaitAsync()
                                   Try
                                       EscribirLog($"[Gestoría] Iniciando parking ImasDtres ID {p.Item1}...")
                                       Using myConn As New SqlConnection(ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
                                           myConn.Open()
                                           Dim ultimo_id_ImasDtres As DateTime = buscar_ultimo_id_externos(p.Item1, myConn)

                                           ' Buscar porcentaje en el diccionario local
                                           Dim porcentaje As Double = 100
                                           Dim aplica_recibo As Boolean = False
                                           Dim datos As (Porcentaje As Double, AplicaRecibo As Boolean)
                                           If porcentajesPorParking.TryGetValue(p.Item1, datos) Then
                                               porcentaje = datos.Porcentaje
                                               aplica_recibo = datos.AplicaRecibo
                                           End If

                                           ' The MySQL connection is created closed and opened
                                           ' inside buscar_datos_ImasDtres.
                                           Dim connectionstring As String = "Server=" & p.Item4 & ";User ID=" & p.Item5 & ";Password=" & p.Item6 & ";Persist Security Info=True;Database=3access;Connect Timeout=120"
                                           Using myConnMysql As New MySqlConnection(connectionstring)
                                               buscar_datos_ImasDtres(p.Item1, p.Item2, ultimo_id_ImasDtres, porcentaje, aplica_recibo, myConnMysql, myConn)
                                           End Using
                                       End Using
                                       EscribirLog($"[Gestoría] Parking ImasDtres ID {p.Item1} descargado con éxito.")
                                   Catch ex As Exception
                                       EscribirLog($"[ERROR] Gestoría ImasDtres ID {p.Item1}: {ex.Message}")
                                   Finally
                                       semaforo.Release()
                                   End Try
                               End Function))
        Next
        Task.WaitAll(tasks.ToArray())
    End Sub
    ''' <summary>
    ''' Reads paid invoices strictly after the watermark whose payment is missing or not cancelled.
    ''' Each invoice is classified as an invoice or a receipt; receipts have the percentage applied.
    ''' A compensating negative row is added for invoices that reference an earlier ticket.
    ''' </summary>
    Public Sub buscar_datos_ImasDtres(ByVal idparking As Integer, ByVal conexion As String, ByVal ultimo_id_ImasDtres As DateTime, ByVal porcentaje As Decimal, ByVal recibo As Boolean, ByVal myConn As MySqlConnection, myConn_inicial As SqlConnection)
        If myConn.State = ConnectionState.Closed Then myConn.Open()

        ' in_type 2 negates the amount. ge_factura falls back to in_id when there is no printed
        ' number, and a missing client gets a fixed name with "0" as NIF and postal code.
        Dim sqlstring As String = "SELECT NULL as ge_id_asiento, @idparking as ge_id_parking, i.in_type, i.in_dateTime as ge_fecha, IFNULL(i.in_number, 0) as ge_id_pa, i.in_id as ge_id_operacion, IFNULL(i.in_id_reference, 0) as ge_id_referencia, IFNULL(i.in_number_print, i.in_id) as ge_factura," &
                   " IFNULL(CONCAT_WS(' ', c.cl_name, c.cl_surname), 'CLIENTE CONTADO') as ge_cliente, IFNULL(c.cl_fiscalId, '0') as ge_nif, IFNULL(c.cl_addr_pcode, '0') as ge_cp, i.in_pa_method, i.in_isPrinted," &
                   " (CASE WHEN i.in_pa_method IN (1, 2, 3) THEN 'CAJA' WHEN i.in_pa_method IN (8, 4) THEN 'CARGO EN CUENTA' ELSE 'OTROS' END) as ge_forma_pago," &
                   " i.in_pa_amount * (CASE WHEN i.in_type = 2 THEN -1 ELSE 1 END) as importe_bruto" &
                   " FROM 3access.invoice i" &
                   " LEFT JOIN client c ON i.in_cl_id = c.cl_id" &
                   " LEFT JOIN payment p ON i.in_pa_Id = p.pa_id" &
                   " WHERE i.in_dateTime > @ultimo_id_ImasDtres" &
                   " AND i.in_isPaid = 1" &
                   " AND (p.pa_cancelled IS NULL OR p.pa_cancelled = 0)" &
                   " ORDER BY i.in_dateTime"

        Using command As New MySqlCommand(sqlstring, myConn)
            command.Parameters.AddWithValue("@idparking", idparking)
            command.Parameters.AddWithValue("@ultimo_id_ImasDtres", ultimo_id_ImasDtres)
            Using myreader As MySqlDataReader = command.ExecuteReader()

                While myreader.Read()
                    Dim id_ref As Long = Convert.ToInt64(myreader("ge_id_referencia"))
                    Dim in_type As Integer = Convert.ToInt32(myreader("in_type"))
                    Dim id_operacion As Long = Convert.ToInt64(myreader("ge_id_operacion"))
                    Dim factura_string As String = myreader("ge_factura").ToString()
                    Dim in_pa_method As Integer = Convert.ToInt32(myreader("in_pa_method"))
                    Dim nif_cif As String = myreader("ge_nif").ToString()
                    Dim in_isPrinted As Integer = Convert.ToInt32(myreader("in_isPrinted"))
                    Dim importe_bruto As Decimal = Convert.ToDecimal(myreader("importe_bruto"))

                    ' Calculamos importe neto (solo porcentaje)
                    Dim importe_neto As Decimal = importe_bruto

                    ' Determinamos si es factura o recibo
                    Dim es_factura As Boolean
                    ' Methods 2, 3, 8 and 4 are invoices whatever the NIF. With no NIF, method 1
                    ' printed follows the receipt flag, and anything else is a receipt. Any NIF
                    ' makes it an invoice.
                    If in_pa_method = 2 Or in_pa_method = 3 Then
                        es_factura = True
                    ElseIf in_pa_method = 8 Or in_pa_method = 4 Then
                        es_factura = True
                    ElseIf nif_cif = "0" OrElse nif_cif = "" Then
                        If in_pa_method = 1 AndAlso in_isPrinted = 1 Then
                            es_factura = Not recibo ' Si recibo=False, es factura. Si recibo=True, es recibo
                        Else
                            es_factura = False
                        End If
                    Else
                        es_factura = True
                    End If

                    ' Aplicamos porcentaje solo si es recibo
                    If Not es_factura Then
                        ' Example: bruto 20 at 60 percent as a receipt gives a net of 12.
                        importe_neto = (importe_bruto * porcentaje) / 100
                    End If

                    ' Calculamos campos gestoria según método de pago
                    Dim ge_caja As Decimal = 0
                    Dim ge_datafono As Decimal = 0

                    ' Methods 8 and 4 leave both caja and datafono at 0, while ge_total still
                    ' carries the net amount.
                    If in_pa_method = 2 Or in_pa_method = 3 Then
                        ge_datafono = importe_neto
                    ElseIf in_pa_method = 1 Then
                        ge_caja = importe_neto
                    End If

                    ' Compensación si hay factura previa anulada
                    If id_ref > 0 AndAlso in_type = 1 Then
                        anadir_datos_gestoria_facturas_memoria(
                            idparking,
                            myreader("ge_id_pa").ToString(),
                            id_ref * -1,
                            myreader("ge_fecha"),
                            "COMPENSA TQ " & id_ref & " / F " & factura_string,
                            "",
                            "",
                            "",
                            myreader("ge_forma_pago").ToString(),
                            -ge_datafono,
                            -ge_caja,
                            -importe_neto,
                            "gestoria_facturas"
                        )
                    End If

                    ' INSERTAR REGISTRO ACTUAL
                    anadir_datos_gestoria_facturas_memoria(
                        idparking,
                        myreader("ge_id_pa").ToString(),
                        id_operacion,
                        myreader("ge_fecha"),
                        factura_string,
                        myreader("ge_cliente").ToString(),
                        myreader("ge_nif").ToString(),
                        myreader("ge_cp").ToString(),
                        myreader("ge_forma_pago").ToString(),
                        ge_datafono,
                        ge_caja,
                        importe_neto,
                        "gestoria_facturas"
                    )
                End While
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Runs on the caller's already open connection and returns the parking's newest ge_fecha. When
    ''' nothing is stored, it returns this fallback date.
    ''' </summary>
    Public Function buscar_ultimo_id_externos(ByVal id_parking As Integer, ByVal myConn As SqlConnection) As Date
        Dim ultimo_id_externo As Date = "01/01/2000"
        Using command As New SqlCommand("SELECT TOP 1 ge_fecha FROM gestoria_facturas where ge_id_parking=@id_parking order by ge_fecha DESC", myConn)
            command.CommandTimeout = 120
            command.Parameters.AddWithValue("@id_parking", id_parking)
            Using myreader As SqlDataReader = command.ExecuteReader()
                While myreader.Read()
                    ultimo_id_externo = myreader("ge_fecha")
                End While
            End Using
        End Using
        Return ultimo_id_externo
    End Function
    ''' <summary>
    ''' Opens its own connection and returns the newest ge_fecha in the gestoria table as a whole,
    ''' or the fallback when the table is empty.
    ''' </summary>
    Public Function buscar_ultimo_id_gb() As Date
        Dim ultimo_id_gb As Date = "01/01/2000"
        Using myconn As New SqlConnection(ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            myconn.Open()
            Using command As New SqlCommand("SELECT TOP (1) [ge_fecha] FROM [Parkingestion].[dbo].[gestoria] order by ge_fecha DESC", myconn)
                command.CommandTimeout = 120
                Using myreader As SqlDataReader = command.ExecuteReader()
                    While myreader.Read()
                        ultimo_id_gb = myreader("ge_fecha")
                    End While
                End Using
            End Using
        End Using
        Return ultimo_id_gb
    End Function

    ''' <summary>
    ''' Converts the Integer ge_id_pa to text and widens ge_id_operacion to Long, then forwards the
    ''' row to the memory router.
    ''' </summary>
    Public Sub anadir_datos_gestoria(ByVal ge_id_parking As Integer, ByVal ge_id_pa As Integer, ByVal ge_id_operacion As Integer, ByVal ge_fecha As Date, ByVal ge_factura As String, ByVal ge_cliente As String, ByVal ge_nif As String, ByVal ge_cp As String, ByVal ge_forma_pago As String, ByVal ge_datafono As Decimal, ByVal ge_caja As Decimal, ByVal ge_total As Decimal, ByVal base_de_datos As String)
        anadir_datos_gestoria_facturas_memoria(ge_id_parking, ge_id_pa.ToString(), ge_id_operacion, ge_fecha, ge_factura, ge_cliente, ge_nif, ge_cp, ge_forma_pago, ge_datafono, ge_caja, ge_total, base_de_datos)
    End Sub
    ''' <summary>
    ''' Does the same conversion as anadir_datos_gestoria and forwards the row to the memory router.
    ''' </summary>
    Public Sub anadir_datos_gestoria_facturas_gb(ByVal ge_id_parking As Integer, ByVal ge_id_pa As Integer, ByVal ge_id_operacion As Integer, ByVal ge_fecha As Date, ByVal ge_factura As String, ByVal ge_cliente As String,
    ByVal ge_nif As String,
    ByVal ge_cp As String,
    ByVal ge_forma_pago As String, ByVal ge_datafono As Decimal, ByVal ge_caja As Decimal, ByVal ge_total As Decimal, ByVal base_de_datos As String)
        anadir_datos_gestoria_facturas_memoria(ge_id_parking, ge_id_pa.ToString(), ge_id_operacion, ge_fecha, ge_factura, ge_cliente, ge_nif, ge_cp, ge_forma_pago, ge_datafono, ge_caja, ge_total, base_de_datos)
    End Sub

    ''' <summary>
    ''' ge_id_pa is already text, so it goes through unchanged; only the row values are forwarded,
    ''' not the connection.
    ''' </summary>
    Public Sub anadir_datos_gestoria_facturas_equinsa(ByVal ge_id_parking As Integer, ByVal ge_id_pa As String, ByVal ge_id_operacion As Integer, ByVal ge_fecha As Date, ByVal ge_factura As String, ByVal ge_cliente As String,
    ByVal ge_nif As String,
    ByVal ge_cp As String,
    ByVal ge_forma_pago As String, ByVal ge_datafono As Decimal, ByVal ge_caja As Decimal, ByVal ge_total As Decimal, ByVal base_de_datos As String, myConn_inicial As SqlConnection)
        anadir_datos_gestoria_facturas_memoria(ge_id_parking, ge_id_pa, ge_id_operacion, ge_fecha, ge_factura, ge_cliente, ge_nif, ge_cp, ge_forma_pago, ge_datafono, ge_caja, ge_total, base_de_datos)
    End Sub
End Module
