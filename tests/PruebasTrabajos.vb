' Una prueba por trabajo (J1-J9), sobre el programa arrancado como lo arrancan sus usuarios, y después
' las reglas en que se apoyan: fusiones, facturas ImasDtres, cobros Equinsa y agrupación de reservas.
Public Class PruebasTrabajos
    Implements IClassFixture(Of EjecucionBase)
    ''' <summary>
    ''' Filled once by xUnit through IClassFixture and shared by every test here. The constructor of
    ''' EjecucionBase loads the sample data, runs the program and copies its tables into DataTables.
    ''' Later calls to CargarDatos or Arrancar in a test change the database but not these
    ''' snapshots, so tests that rely on base are unaffected by tests that reload.
    ''' </summary>
    Private ReadOnly base As EjecucionBase

    Public Sub New(ejecucion As EjecucionBase)
        base = ejecucion
    End Sub

    ''' <summary>
    ''' Single throws when the filter matches no row or more than one, so each lookup also asserts
    ''' that the row exists exactly once.
    ''' </summary>
    Private Function Factura(tabla As DataTable, filtro As String) As DataRow
        Return tabla.Select(filtro).Single()
    End Function

    <Fact>
    Public Sub J1_HistoricoGrupoRalrovexSumaLasTablasCentrales()
        ' A run counts as clean only if the closing banner is printed and no line carries the
        ' [ERROR] tag that J9 looks for.
        Assert.Contains("=== PROCESO COMPLETADO CON ÉXITO ===", base.Salida)
        Assert.DoesNotContain("[ERROR]", base.Salida)
        ' Cash plus bank make up the billed amount on both days: 10.5 + 20 = 30.5 three days back,
        ' and 5 + 0 = 5 two days back.
        Assert.Equal({30.5, 10.5, 20, 2}, Valores(base.DiaHistorico(1, 3), "facturado", "fcaja", "fbanco", "total"))
        Assert.Equal({5.0, 5, 0, 1}, Valores(base.DiaHistorico(1, 2), "facturado", "fcaja", "fbanco", "total"))
    End Sub

    <Fact>
    Public Sub J2_HistoricoEquinsaDesdeSuBaseSaga()
        ' The cash and bank figures add up to billed plus subscriber income: 52 + 8 = 60 = 20 +
        ' 40.
        Assert.Equal({20, 40, 52, 8, 40, 3, 2, 1, -100, 6.5}, Valores(base.DiaHistorico(2, 3), "facturado", "fabonado", "fcaja", "fbanco", "cbabonado", "total", "rotacion", "abonado_reserva", "retiradas", "frotacionapps"))
        Assert.Equal(25.0, Valores(base.DiaHistorico(2, 2), "facturado")(0)) ' sin el cobro de Telpark
    End Sub

    <Fact>
    Public Sub J3_HistoricoImasDtresConRotacionApps()
        Assert.Equal({25, 30, 40, 20, 35, 2, 1, 1, 200, 7.5}, Valores(base.DiaHistorico(3, 3), "facturado", "fabonado", "fcaja", "fbanco", "cbabonado", "total", "rotacion", "abonado_reserva", "retiradas", "frotacionapps"))
        ' Two days back, the whole 15 billed for parking 3 came in by bank: 0 + 15 = 15.
        Assert.Equal({15.0, 0, 15}, Valores(base.DiaHistorico(3, 2), "facturado", "fcaja", "fbanco"))
        Assert.Equal(80.0, Valores(base.DiaHistorico(3, 1), "retiradas")(0)) ' retirada de ayer por la tarde
    End Sub

    <Fact>
    Public Sub J4_ReservasMisParkingsYCorreosEnFreservas()
        ' MisParkings: '1.234,50' (es_ES) del día en hora de Madrid + 15,25 de ElParking, del id 7 al parking 3
        Assert.Equal(1249.75, Valores(base.DiaHistorico(3, 3), "freservas")(0))
        Assert.Equal(40.0, Valores(base.DiaHistorico(2, 3), "freservas")(0)) ' TelPark por fecha_correo
        Assert.Equal(22.0, Valores(base.DiaHistorico(2, 2), "freservas")(0)) ' ElParking en Equinsa por salida
        Assert.Equal(15.0, Valores(base.DiaHistorico(1, 3), "freservas")(0)) ' vista_reservas_final por salida
    End Sub

    <Fact>
    Public Sub J5_FacturasDeVistaFacturas()
        Assert.Equal(3, base.Facturas.Select("ge_id_parking = 1").Length) ' sin cliente excluido ni factura antigua
        Assert.Equal({121.0, 0, 121}, Valores(Factura(base.Facturas, "ge_factura = 'F-1'"), "ge_datafono", "ge_caja", "ge_total"))
        Dim sinDatos = Factura(base.Facturas, "ge_factura = 'F-2'")
        ' F-2 has no card data, so its whole 60.5 is expected in ge_caja with payment method CAJA,
        ' and its postcode is carried over.
        Assert.Equal({0.0, 60.5}, Valores(sinDatos, "ge_datafono", "ge_caja"))
        Assert.Equal({"CAJA", "28001"}, {CStr(sinDatos("ge_forma_pago")), CStr(sinDatos("ge_cp"))})
        Assert.Equal({0.0, 30}, Valores(Factura(base.Facturas, "ge_factura = 'F-3'"), "ge_datafono", "ge_caja"))
    End Sub

    <Fact>
    Public Sub J6_FacturasImasDtres()
        Dim f = base.Facturas
        Assert.Equal(7, f.Select("ge_id_parking = 3").Length) ' sin la del pago anulado
        Assert.Equal({0.0, 5, 5}, Valores(Factura(f, "ge_factura = 'T-101'"), "ge_datafono", "ge_caja", "ge_total")) ' recibo al 50 %
        Assert.Equal({20.0, 0, 20}, Valores(Factura(f, "ge_factura = 'T-102'"), "ge_datafono", "ge_caja", "ge_total")) ' tarjeta
        Assert.Equal({0.0, 30, 30}, Valores(Factura(f, "ge_factura = 'T-103'"), "ge_datafono", "ge_caja", "ge_total")) ' impresa
        Assert.Equal({0.0, 15, 15}, Valores(Factura(f, "ge_factura = 'F-104'"), "ge_datafono", "ge_caja", "ge_total")) ' con NIF
        Assert.Equal({0.0, 0, 50}, Valores(Factura(f, "ge_factura = 'F-106'"), "ge_datafono", "ge_caja", "ge_total")) ' cargo en cuenta
        Dim compensa = Factura(f, "ge_factura = 'COMPENSA TQ 101 / F F-105'")
        ' The compensating row uses the negated ticket number as its operation id and negative
        ' amounts. Its invoice text joins the ticket and the invoice it offsets.
        Assert.Equal({-101.0, -10, -10}, Valores(compensa, "ge_id_operacion", "ge_caja", "ge_total"))
    End Sub

    <Fact>
    Public Sub J7_CobrosEquinsa()
        Dim f = base.Facturas
        Assert.Equal({0.0, 9.6, 9.6}, Valores(Factura(f, "ge_id_parking = 2 AND ge_id_pa = '1'"), "ge_datafono", "ge_caja", "ge_total")) ' 80 %
        Assert.Equal({8.0, 0, 8}, Valores(Factura(f, "ge_id_parking = 2 AND ge_id_pa = '2'"), "ge_datafono", "ge_caja", "ge_total"))
        Assert.Equal(40.0, Valores(Factura(f, "ge_id_parking = 2 AND ge_id_pa = '3'"), "ge_caja")(0)) ' cliente con NIF
        Assert.Equal(30.0, Valores(Factura(f, "ge_id_parking = 2 AND ge_id_pa = '4'"), "ge_caja")(0)) ' solcop sin recibo
        Dim cargo = Factura(f, "ge_id_parking = 2 AND ge_id_pa = '5'")
        Assert.Equal({"CARGO EN CUENTA", "Cliente sin NIF"}, {CStr(cargo("ge_forma_pago")), CStr(cargo("ge_cliente"))})
        Assert.Equal(25.0, Valores(cargo, "ge_caja")(0))
    End Sub

    <Fact>
    Public Sub J8_OperacionesGrupoRalrovexSinFactura()
        ' The expected sequence is compared in order, so the ids are sorted first.
        Assert.Equal({1L, 2, 900}, base.Gestoria.AsEnumerable().Select(Function(r) CLng(r("ge_id_operacion"))).OrderBy(Function(n) n))
        Assert.Equal({20.0, 0, 20}, Valores(Factura(base.Gestoria, "ge_id_operacion = 2"), "ge_datafono", "ge_caja", "ge_total"))
        ' Primera ejecución, con gestoria vacía: toma las operaciones desde el año 2000
        CargarDatos("DELETE FROM gestoria;")
        Assert.Contains("=== PROCESO COMPLETADO CON ÉXITO ===", Arrancar())
        Assert.Equal({1L, 2, 5}, Consultar("SELECT ge_id_operacion FROM gestoria ORDER BY 1").AsEnumerable().Select(Function(r) CLng(r(0))))
    End Sub

    <Fact>
    Public Sub J9_ParkingConContrasenaErroneaNoDetieneLaEjecucion()
        CargarDatos("UPDATE parking SET bbdd_pass = 'incorrecta' WHERE idparking = 2;")
        Dim salida = Arrancar()
        ' Re-queries on each call, so it reflects the latest run. Rows with facturado 999 are left
        ' out: that is the preloaded value the Fusiones test expects a run to leave untouched, so
        ' only the parkings the run actually wrote are listed.
        Dim volcados = Function() Consultar("SELECT DISTINCT idparking FROM historico_facturado WHERE facturado <> 999 ORDER BY 1").AsEnumerable().Select(Function(r) CLng(r(0)))
        Assert.Contains("[ERROR] Histórico Parking ID 2:", salida)
        Assert.Contains("[ERROR] Gestoría Equinsa ID 2:", salida)
        Assert.Contains("=== PROCESO COMPLETADO CON ÉXITO ===", salida)
        ' With parking 2 unable to log in, only parkings 1 and 3 get history rows, and the run
        ' still reports success.
        Assert.Equal({1L, 3}, volcados())
        ' La consulta central de un parking de Grupo Ralrovex agota su tiempo (tabla bloqueada): se registra y sigue
        CargarDatos()
        ' LOCK TABLES holds exit_tickets for as long as this connection stays open. The global
        ' lock_wait_timeout of 2 seconds applies to the program's sessions, which connect
        ' afterwards, so its query fails after about 2 seconds instead of waiting out the much
        ' longer default.
        Using bloqueo = Conexion(), cmd As New MySqlCommand("SET GLOBAL lock_wait_timeout = 2; LOCK TABLES Parkingestion.exit_tickets WRITE;", bloqueo)
            cmd.ExecuteNonQuery()
            Try
                salida = Arrancar()
            Finally
                ' Restored in Finally so that a failing run does not leave the short timeout in
                ' place for later tests. Disposing the connection then releases the lock.
                cmd.CommandText = "SET GLOBAL lock_wait_timeout = DEFAULT"
                cmd.ExecuteNonQuery()
            End Try
        End Using
        Assert.Contains("[ERROR] Histórico Parking ID 1:", salida)
        Assert.Contains("=== PROCESO COMPLETADO CON ÉXITO ===", salida)
        ' This time parking 1 is the one missing, and parkings 2 and 3 are written.
        Assert.Equal({2L, 3}, volcados())
    End Sub

    <Fact>
    Public Sub Fusiones_ConservanLoVolcadoYCompletanImportesSinDuplicar()
        ' Two invoices for parking 1 are preloaded with pending payment. F-1 has a total of 121
        ' with datafono and cash both 0. F-2 has a total of 0.
        CargarDatos("INSERT INTO gestoria_facturas VALUES
            (1, '0', 1001, CURDATE() - INTERVAL 10 DAY, 'F-1', 'Cliente Uno', 'B12345678', '28010', 'PENDIENTE', 0, 0, 121),
            (1, '0', 1002, CURDATE() - INTERVAL 9 DAY, 'F-2', 'Cliente Dos', '11111111H', '28001', 'PENDIENTE', 0, 0, 0);")
        Arrancar()
        ' Row counts of the three output tables. Comparing them after a second run checks that a
        ' repeat run adds no rows.
        Dim cuentas = Function() Consultar("SELECT (SELECT COUNT(*) FROM historico_facturado), (SELECT COUNT(*) FROM gestoria_facturas), (SELECT COUNT(*) FROM gestoria)").Rows(0).ItemArray
        Dim primera = cuentas()
        Dim facturas = Consultar("SELECT * FROM gestoria_facturas WHERE ge_id_parking = 1")
        ' The count is 3, as in J5, so the preloaded F-1 and F-2 are merged with what the run
        ' finds rather than added alongside it.
        Assert.Equal(3, facturas.Rows.Count)
        Dim completada = Factura(facturas, "ge_factura = 'F-1'")
        ' The zero amounts of the preloaded F-1 are filled in: its 121 goes to the datafono and
        ' its payment method becomes TARJETA.
        Assert.Equal({121.0, 0}, Valores(completada, "ge_datafono", "ge_caja"))
        Assert.Equal("TARJETA", CStr(completada("ge_forma_pago")))
        Assert.Equal("PENDIENTE", CStr(Factura(facturas, "ge_factura = 'F-2'")("ge_forma_pago"))) ' total 0: no se toca
        ' The preloaded 999 for parking 1 four days back must survive the run, so existing history
        ' rows are not overwritten.
        Assert.Equal(999.0, Valores(Consultar("SELECT * FROM historico_facturado").Select($"idparking = 1 AND dia = {Dia(4)}").Single(), "facturado")(0))
        Arrancar()
        Assert.Equal(primera, cuentas())
    End Sub

    <Fact>
    Public Sub ImasDtres_PorcentajeYReciboSegunElParking()
        ' Parking 3 sin fila en gstr_prctj (100 %); parking 5, sobre la misma base, al 50 % y con recibo
        CargarDatos("DELETE FROM gstr_prctj WHERE idparking = 3; INSERT INTO gstr_prctj VALUES (5, 50, 1);
            INSERT INTO parking SELECT 5, 'Parking Plaza Dos', activo, connectionstring2, equipos, ip, bbdd_user, bbdd_pass, 9, NULL FROM parking WHERE idparking = 3;")
        Arrancar()
        Dim f = Consultar("SELECT * FROM gestoria_facturas")
        Assert.Equal(10.0, Valores(Factura(f, "ge_id_parking = 3 AND ge_factura = 'T-101'"), "ge_total")(0))
        ' At 50 %, the receipt T-101 drops from 10 (parking 3, now at 100 %) to 5, and the printed
        ' T-103 drops from 30 to 15. The card payment T-102 stays at 20 in full, as in J6.
        Assert.Equal({5.0, 15, 20}, {"T-101", "T-103", "T-102"}.Select(Function(n) Valores(Factura(f, $"ge_id_parking = 5 AND ge_factura = '{n}'"), "ge_total")(0)))
    End Sub

    <Fact>
    Public Sub Equinsa_SoloCobrosPosterioresYReciboDelParking()
        ' Parking 2 gets receipts enabled and an existing invoice dated three days back at 11:30
        ' (690 minutes). The assertion expects only that row and cobros 3, 4 and 5 afterwards, so
        ' cobros 1 and 2 must not be taken.
        CargarDatos("UPDATE gstr_prctj SET recibo = 1 WHERE idparking = 2;
            INSERT INTO gestoria_facturas (ge_id_parking, ge_id_pa, ge_id_operacion, ge_fecha, ge_factura) VALUES (2, '0', 0, CURDATE() - INTERVAL 3 DAY + INTERVAL 690 MINUTE, 'previa');")
        Arrancar()
        Dim f = Consultar("SELECT * FROM gestoria_facturas WHERE ge_id_parking = 2 ORDER BY ge_id_pa")
        Assert.Equal({"0", "3", "4", "5"}, f.AsEnumerable().Select(Function(r) CStr(r("ge_id_pa"))))
        ' With receipts on, the solcop cobro that J7 books at 30 is cut to 80 %: 30 × 0.8 = 24.
        Assert.Equal(24.0, Valores(Factura(f, "ge_id_pa = '4'"), "ge_caja")(0)) ' solcop con recibo: 80 %
    End Sub

    <Fact>
    Public Sub AgruparYSumar_SumaPorParkingYDia()
        ' Exercises the program's grouping functions directly, without a run or the database.
        Dim datos = FormatDataTable(), dia = #12/1/2026#
        ' Parking 3 has two rows on the same day, at 09:00 and 20:00, which should add up to 10.5
        ' + 4.5 = 15. Its row at midnight of the next day stays a separate group, with 1.
        datos.Rows.Add(3, "MisParkings", dia.AddHours(9), 10.5D, "Reservas")
        datos.Rows.Add(3, "ElParking", dia.AddHours(20), 4.5D, "Reservas")
        datos.Rows.Add(3, "TelPark", dia.AddDays(1), 1D, "Reservas")
        datos.Rows.Add(2, "TelPark", dia, 7D, "Reservas")
        Dim agrupada = AgruparYSumar(datos).AsEnumerable().Select(Function(r) (r("parking"), r("dia"), r("importe_total")))
        ' Assert.Equal compares the sequences in order, so groups must come out in
        ' first-appearance order. CObj makes the first tuple's elements Object, so the expected
        ' tuples match the Object values read from the rows.
        Assert.Equal({(CObj(3), CObj(dia), CObj(15D)), (3, dia.AddDays(1), 1D), (2, dia, 7D)}, agrupada)
    End Sub
End Class
