' Sustituto de SQL Server: una conexión de cliente, con su conexión a MariaDB (misma base, usuario y
' contraseña que pide el LOGIN7). Atiende lotes SQL, sp_executesql y las cargas de SqlBulkCopy.
Public Class Sesion
    Public Maria As MySqlConnection
    Private flujo As Stream
    Private tablaCarga As String

    Public Sub Atender(red As Stream)
        Dim tipo As Byte
        Dim prelogin = LeerMensaje(red, tipo)
        Dim cifrado = OpcionCifrado(prelogin)
        ' Respuesta PRELOGIN: VERSION (15.0.2000) y ENCRYPTION
        EnviarMensaje(red, 4, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, If(cifrado = 2, 2, 1)})
        flujo = red
        If cifrado <> 2 Then
            Dim envoltura As New FlujoPrelogin With {.Base = red}
            Dim tls As New SslStream(envoltura)
            ' Only TLS 1.2 is offered to the client, while SQL Server also negotiates other TLS
            ' versions.
            tls.AuthenticateAsServer(certificado, False, Security.Authentication.SslProtocols.Tls12, False)
            envoltura.Negociando = False
            flujo = tls
        End If
        If Not IniciarSesion(LeerMensaje(flujo, tipo)) Then Return
        Do
            Dim datos = LeerMensaje(flujo, tipo)
            Dim salida As New MemoryStream()
            Dim w As New BinaryWriter(salida)
            Try
                Select Case tipo
                    Case 1 ' lote SQL, tras ALL_HEADERS
                        Dim inicio = BitConverter.ToInt32(datos, 0)
                        Ejecutar(w, Encoding.Unicode.GetString(datos, inicio, datos.Length - inicio), New List(Of (String, Object)), False)
                    Case 3 : EjecutarRpc(w, datos)
                    Case 7 : CargaMasiva(w, datos)
                    ' An attention is only answered after the request before it has finished,
                    ' since each request runs to completion before the next message is read. SQL
                    ' Server cancels the running batch instead.
                    Case 6 : EscribirDone(w, &HFD, &H20, 0) ' atención
                End Select
            Catch ex As Exception
                ' Every failure, whether from MariaDB or from this stub, reaches the client as
                ' error 50000 with severity 16 and the raw message, not the error number SQL
                ' Server would give.
                EscribirError(w, 50000, 16, ex.Message)
                EscribirDone(w, &HFD, 2, 0)
            End Try
            EnviarMensaje(flujo, 4, salida.ToArray())
        Loop
    End Sub

    Private Shared Function OpcionCifrado(d As Byte()) As Byte
        Dim p = 0
        While d(p) <> &HFF
            If d(p) = 1 Then Return d(CInt(d(p + 1)) << 8 Or d(p + 2))
            p += 5
        End While
        Return 2
    End Function

    ' LOGIN7: usuario, contraseña (desordenada por el protocolo) y base; abre MariaDB con ellos
    Private Function IniciarSesion(d As Byte()) As Boolean
        Dim Cadena = Function(pos As Integer) Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, pos), BitConverter.ToUInt16(d, pos + 2) * 2)
        Dim usuario = Cadena(40), baseDatos = Cadena(68)
        Dim clave(BitConverter.ToUInt16(d, 46) * 2 - 1) As Byte
        For i = 0 To clave.Length - 1
            Dim b = d(BitConverter.ToUInt16(d, 44) + i) Xor &HA5
            clave(i) = ((b << 4) Or (b >> 4)) And &HFF
        Next
        Dim salida As New MemoryStream()
        Dim w As New BinaryWriter(salida)
        Try
            Dim cadenaMaria As New MySqlConnectionStringBuilder With {.Server = servidorMariaDb, .UserID = usuario,
                .Password = Encoding.Unicode.GetString(clave), .Database = baseDatos, .DefaultCommandTimeout = 0}
            Maria = New MySqlConnection(cadenaMaria.ConnectionString)
            Maria.Open()
        Catch ex As Exception
            EscribirError(w, 18456, 14, $"Login failed for user '{usuario}'. {ex.Message}")
            EscribirDone(w, &HFD, 2, 0)
            EnviarMensaje(flujo, 4, salida.ToArray())
            Return False
        End Try
        ' ENVCHANGE de base de datos y de intercalación, LOGINACK y DONE
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + 1 + baseDatos.Length * 2 + 1 + 12))
        w.Write(CByte(1))
        EscribirCadenaB(w, baseDatos)
        EscribirCadenaB(w, "master")
        w.Write(New Byte() {&HE3, 8, 0, 7, 5})
        w.Write(intercalacion)
        w.Write(CByte(0))
        Dim producto = "Microsoft SQL Server"
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + producto.Length * 2 + 4))
        w.Write(New Byte() {1, &H74, 0, 0, 4})
        EscribirCadenaB(w, producto)
        w.Write(New Byte() {15, 0, 7, &HD0})
        EscribirDone(w, &HFD, 0, 0)
        EnviarMensaje(flujo, 4, salida.ToArray())
        Return True
    End Function

    ' RPC: sp_executesql con la sentencia, las declaraciones y los valores de los parámetros
    Private Sub EjecutarRpc(w As BinaryWriter, d As Byte())
        Dim p = BitConverter.ToInt32(d, 0)
        Dim largo As Integer = BitConverter.ToUInt16(d, p)
        ' The procedure name or ID is skipped unread, so any RPC runs as sp_executesql. The first
        ' parameter is taken as the statement and the second, the declarations, is dropped.
        p += If(largo = &HFFFF, 4, 2 + largo * 2) + 2
        Dim valores As New List(Of (String, Object))
        While p < d.Length
            Dim nombre = Encoding.Unicode.GetString(d, p + 1, d(p) * 2)
            p += 2 + d(p) * 2
            Dim tipo = LeerTipo(d, p)
            valores.Add((nombre, LeerValor(d, p, tipo)))
        End While
        Ejecutar(w, CStr(valores(0).Item2), valores.Skip(2).ToList(), True)
    End Sub

    Private Sub Ejecutar(w As BinaryWriter, sql As String, parametros As List(Of (Nombre As String, Valor As Object)), esRpc As Boolean)
        Dim fin As Byte = If(esRpc, &HFE, &HFD)
        Dim filas As Long = 0
        If sql.Contains("FMTONLY ON", StringComparison.OrdinalIgnoreCase) Then
            MetadatosCargaMasiva(w, Regex.Match(sql, "sp_tablecollations_\d+\s+N'[^']*?\[?([^.\[\]']+)\]?'").Groups(1).Value, sql.Contains("#Column_Aliases"))
        ElseIf Regex.IsMatch(sql, "^\s*insert\s+bulk\s", RegexOptions.IgnoreCase) Then
            tablaCarga = Regex.Match(sql, "insert\s+bulk\s+\[?([^\s\[\]]+)", RegexOptions.IgnoreCase).Groups(1).Value
        Else
            Using cmd As New MySqlCommand(TraducirTsql(sql), Maria)
                For Each parametro In parametros
                    cmd.Parameters.AddWithValue(parametro.Nombre, parametro.Valor)
                Next
                Using lector = cmd.ExecuteReader()
                    Do
                        If lector.FieldCount > 0 Then
                            Dim resultado As New List(Of Object())
                            While lector.Read()
                                Dim fila(lector.FieldCount - 1) As Object
                                lector.GetValues(fila)
                                resultado.Add(fila)
                            End While
                            EscribirResultado(w, Columnas(lector), resultado)
                            EscribirDone(w, If(esRpc, &HFF, &HFD), &H11, resultado.Count)
                        End If
                    Loop While lector.NextResult()
                    filas = Math.Max(0, lector.RecordsAffected)
                End Using
            End Using
        End If
        EscribirDone(w, fin, &H10, filas)
    End Sub

    ' Lo que pregunta SqlBulkCopy antes de copiar: @@TRANCOUNT, columnas del destino e intercalaciones
    Private Sub MetadatosCargaMasiva(w As BinaryWriter, tabla As String, conAlias As Boolean)
        Dim texto = GetType(String)
        ' @@TRANCOUNT is always reported as 0, and every column collation as NULL, regardless of
        ' the session or the table.
        EscribirResultado(w, New List(Of (String, Type, Integer)) From {("", GetType(Integer), 0)}, New List(Of Object()) From {New Object() {0}})
        EscribirDone(w, &HFD, &H11, 1)
        Dim destino As List(Of (Nombre As String, Tipo As Type, Escala As Integer))
        Using cmd As New MySqlCommand($"SELECT * FROM `{tabla}` LIMIT 0", Maria), lector = cmd.ExecuteReader()
            destino = Columnas(lector)
        End Using
        EscribirResultado(w, destino, New List(Of Object()))
        EscribirDone(w, &HFD, &H11, 0)
        EscribirResultado(w, New List(Of (String, Type, Integer)) From {("colid", GetType(Integer), 0), ("name", texto, 0), ("tds_collation", texto, 0), ("collation_name", texto, 0)},
                          destino.Select(Function(c, i) New Object() {i + 1, c.Nombre, DBNull.Value, DBNull.Value}).ToList())
        EscribirDone(w, &HFD, &H11, destino.Count)
        If conAlias Then
            EscribirResultado(w, New List(Of (String, Type, Integer)) From {("Canonical_Column_Name", texto, 0), ("Aliased_Column_Name", texto, 0)}, New List(Of Object()))
            EscribirDone(w, &HFD, &H11, 0)
        End If
    End Sub

    ' BulkLoad: COLMETADATA del cliente y sus filas, que se insertan en la tabla de "insert bulk"
    Private Sub CargaMasiva(w As BinaryWriter, d As Byte())
        Dim p = 1
        Dim n As Integer = BitConverter.ToUInt16(d, p)
        p += 2
        Dim tipos(n - 1) As TipoTds, nombres(n - 1) As String
        For i = 0 To n - 1
            p += 6
            tipos(i) = LeerTipo(d, p)
            nombres(i) = Encoding.Unicode.GetString(d, p + 1, d(p) * 2)
            p += 1 + d(p) * 2
        Next
        Dim filas = 0
        Dim sql = $"INSERT INTO `{tablaCarga}` ({String.Join(", ", nombres.Select(Function(c) $"`{c}`"))}) VALUES ({String.Join(", ", nombres.Select(Function(c, i) $"@p{i}"))})"
        Using cmd As New MySqlCommand(sql, Maria)
            While d(p) = &HD1
                p += 1
                cmd.Parameters.Clear()
                For i = 0 To n - 1
                    cmd.Parameters.AddWithValue($"@p{i}", LeerValor(d, p, tipos(i)))
                Next
                filas += cmd.ExecuteNonQuery()
            End While
        End Using
        EscribirDone(w, &HFD, &H10, filas)
    End Sub
End Class
