' Sustituto de SQL Server para el arranque local y las pruebas (no es SQL Server): un servidor TDS
' mínimo que acepta las conexiones de Microsoft.Data.SqlClient (PRELOGIN con TLS, LOGIN7, lotes SQL,
' sp_executesql, SqlBulkCopy y la consulta de instancia del SQL Server Browser por UDP 1434) y hace
' ejecutar el T-SQL del programa, traducido por TraductorTsql, a MariaDB con MySqlConnector.
' Uso: sqlserver <dirección de escucha> <puerto TCP> <servidor MariaDB>
Public Module ServidorTds
    Public certificado As X509Certificate2
    Public servidorMariaDb As String
    ' Intercalación Latin1_General_CI_AS que se anuncia al cliente
    Public ReadOnly intercalacion As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub Main(args As String())
        Dim direccion = IPAddress.Parse(args(0))
        Dim puerto = CInt(args(1))
        servidorMariaDb = args(2)
        Dim peticion As New CertificateRequest("CN=sqlserver-sustituto", RSA.Create(2048), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
        Using temporal = peticion.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(1))
            certificado = X509CertificateLoader.LoadPkcs12(temporal.Export(X509ContentType.Pfx), Nothing)
        End Using
        Dim navegador As New Thread(Sub() AtenderNavegador(direccion, puerto)) With {.IsBackground = True}
        navegador.Start()
        Dim escucha As New TcpListener(direccion, puerto)
        escucha.Start()
        Console.WriteLine($"Sustituto de SQL Server escuchando en {direccion}:{puerto} (MariaDB en {servidorMariaDb})")
        Do
            Dim cliente = escucha.AcceptTcpClient()
            Dim hilo As New Thread(Sub() AtenderConexion(cliente)) With {.IsBackground = True}
            hilo.Start()
        Loop
    End Sub

    ' SQL Server Browser: responde a la consulta de una instancia con su puerto TCP
    Private Sub AtenderNavegador(direccion As IPAddress, puerto As Integer)
        Using udp As New UdpClient(New IPEndPoint(direccion, 1434))
            Do
                Dim origen As New IPEndPoint(IPAddress.Any, 0)
                Dim pedido = udp.Receive(origen)
                ' Only requests whose first byte is 4 get a reply. Any instance name asked for is
                ' answered with this server's TCP port, whereas the real SQL Server Browser
                ' answers only for instances that exist.
                If pedido.Length < 2 OrElse pedido(0) <> 4 Then Continue Do
                Dim instancia = Encoding.ASCII.GetString(pedido, 1, pedido.Length - 1).TrimEnd(ChrW(0))
                Dim texto = Encoding.ASCII.GetBytes($"ServerName;{Dns.GetHostName()};InstanceName;{instancia};IsClustered;No;Version;15.0.2000.5;tcp;{puerto};;")
                Dim respuesta = New Byte() {5, CByte(texto.Length And &HFF), CByte(texto.Length >> 8)}.Concat(texto).ToArray()
                udp.Send(respuesta, respuesta.Length, origen)
            Loop
        End Using
    End Sub

    Private Sub AtenderConexion(cliente As TcpClient)
        Dim sesion As New Sesion()
        Try
            Using cliente
                sesion.Atender(cliente.GetStream())
            End Using
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is EndOfStreamException
            ' El cliente ha cerrado la conexión
        Catch ex As Exception
            Console.WriteLine($"Conexión terminada: {ex}")
        Finally
            sesion.Maria?.Dispose()
        End Try
    End Sub

    ' ---------------------------------------- PAQUETES TDS
    Public Function LeerPaquete(s As Stream, ByRef tipo As Byte, ByRef ultimo As Boolean) As Byte()
        Dim cabecera(7) As Byte
        s.ReadExactly(cabecera, 0, 8)
        tipo = cabecera(0)
        ultimo = (cabecera(1) And 1) <> 0
        Dim datos((CInt(cabecera(2)) << 8 Or cabecera(3)) - 9) As Byte
        s.ReadExactly(datos, 0, datos.Length)
        Return datos
    End Function

    Public Function LeerMensaje(s As Stream, ByRef tipo As Byte) As Byte()
        Dim datos As New MemoryStream()
        Dim ultimo As Boolean
        Do
            Dim paquete = LeerPaquete(s, tipo, ultimo)
            datos.Write(paquete, 0, paquete.Length)
        Loop Until ultimo
        Return datos.ToArray()
    End Function

    Public Sub EnviarMensaje(s As Stream, tipo As Byte, datos As Byte())
        Dim posicion = 0, numero = 1
        Do
            Dim n = Math.Min(4088, datos.Length - posicion)
            Dim ultimo = posicion + n >= datos.Length
            Dim cabecera As Byte() = {tipo, If(ultimo, 1, 0), (n + 8) >> 8, (n + 8) And &HFF, 0, 0, numero And &HFF, 0}
            s.Write(cabecera, 0, 8)
            s.Write(datos, posicion, n)
            posicion += n
            numero += 1
        Loop Until posicion >= datos.Length
        s.Flush()
    End Sub

    ' Flujo que lleva el TLS del inicio de sesión dentro de paquetes PRELOGIN; después pasa directo
    Public Class FlujoPrelogin
        Inherits Stream
        Public Base As Stream
        Public Negociando As Boolean = True
        Private pendiente As Byte() = {}
        Private posicion As Integer

        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            If Not Negociando Then Return Base.Read(buffer, offset, count)
            If posicion >= pendiente.Length Then
                Dim tipo As Byte, ultimo As Boolean
                pendiente = LeerPaquete(Base, tipo, ultimo)
                posicion = 0
            End If
            Dim n = Math.Min(count, pendiente.Length - posicion)
            Array.Copy(pendiente, posicion, buffer, offset, n)
            posicion += n
            Return n
        End Function

        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            If Not Negociando Then
                Base.Write(buffer, offset, count)
                Return
            End If
            Dim trozo(count - 1) As Byte
            Array.Copy(buffer, offset, trozo, 0, count)
            EnviarMensaje(Base, &H12, trozo)
        End Sub

        Public Overrides Sub Flush()
            Base.Flush()
        End Sub
        Public Overrides ReadOnly Property CanRead As Boolean = True
        Public Overrides ReadOnly Property CanSeek As Boolean = False
        Public Overrides ReadOnly Property CanWrite As Boolean = True
        Public Overrides ReadOnly Property Length As Long
            Get
                Throw New NotSupportedException()
            End Get
        End Property
        Public Overrides Property Position As Long
            Get
                Throw New NotSupportedException()
            End Get
            Set(value As Long)
                Throw New NotSupportedException()
            End Set
        End Property
        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function
        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException()
        End Sub
    End Class

    ' ---------------------------------------- TIPOS Y VALORES
    Public Structure TipoTds
        Public Codigo As Byte
        Public Largo As Integer
        Public Escala As Byte
    End Structure

    Public Function LeerTipo(d As Byte(), ByRef p As Integer) As TipoTds
        Dim t As New TipoTds With {.Codigo = d(p)}
        p += 1
        Select Case t.Codigo
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                t.Largo = d(p)
                p += 1
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                t.Largo = d(p)
                t.Escala = d(p + 2)
                p += 3
            Case &HE7, &HEF, &HA7, &HAF ' NVARCHAR, NCHAR, VARCHAR, CHAR (con intercalación)
                t.Largo = BitConverter.ToUInt16(d, p)
                p += 7
            Case Else
                ' Parameter and bulk-load column types outside these cases are rejected in this
                ' stub, whereas SQL Server accepts many more TDS types.
                Throw New NotSupportedException($"Tipo TDS 0x{t.Codigo:X2} no admitido")
        End Select
        Return t
    End Function

    Public Function LeerValor(d As Byte(), ByRef p As Integer, t As TipoTds) As Object
        If t.Codigo >= &HA7 Then
            Dim texto As New MemoryStream()
            If t.Largo = &HFFFF Then ' PLP: longitud total y trozos hasta uno vacío
                Dim total = BitConverter.ToUInt64(d, p)
                p += 8
                If total = UInt64.MaxValue Then Return DBNull.Value
                Do
                    Dim trozo = BitConverter.ToInt32(d, p)
                    p += 4
                    If trozo = 0 Then Exit Do
                    texto.Write(d, p, trozo)
                    p += trozo
                Loop
            Else
                Dim n As Integer = BitConverter.ToUInt16(d, p)
                p += 2
                If n = &HFFFF Then Return DBNull.Value
                texto.Write(d, p, n)
                p += n
            End If
            Return If(t.Codigo = &HE7 OrElse t.Codigo = &HEF, Encoding.Unicode, Encoding.Latin1).GetString(texto.ToArray())
        End If
        Dim largo As Integer = d(p)
        Dim v(Math.Max(largo, 1) - 1) As Byte
        Array.Copy(d, p + 1, v, 0, largo)
        p += 1 + largo
        If largo = 0 Then Return DBNull.Value
        Select Case t.Codigo
            Case &H26
                Select Case largo
                    Case 1 : Return v(0)
                    Case 2 : Return BitConverter.ToInt16(v, 0)
                    Case 4 : Return BitConverter.ToInt32(v, 0)
                    Case Else : Return BitConverter.ToInt64(v, 0)
                End Select
            Case &H68 : Return v(0) <> 0
            Case &H6D : Return If(largo = 4, BitConverter.ToSingle(v, 0), BitConverter.ToDouble(v, 0))
            Case &H6F : Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(v, 0)).AddTicks(BitConverter.ToUInt32(v, 4) * 100000L \ 3)
            Case Else
                Dim partes(3) As Integer
                Buffer.BlockCopy(v, 1, partes, 0, largo - 1)
                Return New SqlDecimal(38, t.Escala, v(0) = 1, partes).Value
        End Select
    End Function

    Private Function CodigoTds(t As Type) As Byte
        Select Case Type.GetTypeCode(t)
            Case TypeCode.Boolean : Return &H68
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64 : Return &H26
            Case TypeCode.Single, TypeCode.Double : Return &H6D
            Case TypeCode.Decimal : Return &H6A
            Case TypeCode.DateTime : Return &H6F
            Case Else : Return &HE7
        End Select
    End Function

    Private Function LargoEntero(t As Type) As Byte
        Return If(t Is GetType(Long) OrElse t Is GetType(ULong) OrElse t Is GetType(UInteger), 8, 4)
    End Function

    ' ---------------------------------------- TOKENS DE RESPUESTA
    Public Sub EscribirCadenaB(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub EscribirDone(w As BinaryWriter, token As Byte, estado As Integer, filas As Long)
        w.Write(token)
        w.Write(CUShort(estado))
        w.Write(CUShort(0))
        w.Write(filas)
    End Sub

    Public Sub EscribirError(w As BinaryWriter, numero As Integer, clase As Byte, mensaje As String)
        mensaje = Left(mensaje, 2000)
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + mensaje.Length * 2 + 1 + 18 + 1 + 4))
        w.Write(numero)
        w.Write(CByte(1))
        w.Write(clase)
        w.Write(CUShort(mensaje.Length))
        w.Write(Encoding.Unicode.GetBytes(mensaje))
        EscribirCadenaB(w, "sqlserver")
        EscribirCadenaB(w, "")
        w.Write(1)
    End Sub

    Public Sub EscribirResultado(w As BinaryWriter, columnas As List(Of (Nombre As String, Tipo As Type, Escala As Integer)), filas As List(Of Object()))
        w.Write(CByte(&H81))
        w.Write(CUShort(columnas.Count))
        For Each c In columnas
            w.Write(0) ' tipo de usuario
            ' Every column is announced as nullable whatever the MariaDB schema says, unlike SQL
            ' Server, which reports each column's own nullability.
            w.Write(CUShort(1)) ' admite NULL
            Dim codigo = CodigoTds(c.Tipo)
            w.Write(codigo)
            Select Case codigo
                Case &H68 : w.Write(CByte(1))
                Case &H26 : w.Write(LargoEntero(c.Tipo))
                Case &H6D, &H6F : w.Write(CByte(8))
                ' Decimal columns are always announced with precision 38, not the source column's
                ' precision that SQL Server would report.
                Case &H6A : w.Write(New Byte() {17, 38, CByte(c.Escala)})
                Case Else
                    ' String and unmapped columns are all announced as nvarchar limited to 8000
                    ' bytes, and longer values are cut at that length. SQL Server would send such
                    ' text whole as nvarchar(max).
                    w.Write(CUShort(8000))
                    w.Write(intercalacion)
            End Select
            EscribirCadenaB(w, c.Nombre)
        Next
        For Each fila In filas
            w.Write(CByte(&HD1))
            For i = 0 To columnas.Count - 1
                EscribirValor(w, columnas(i).Tipo, columnas(i).Escala, fila(i))
            Next
        Next
    End Sub

    Private Sub EscribirValor(w As BinaryWriter, tipo As Type, escala As Integer, v As Object)
        Dim codigo = CodigoTds(tipo)
        If v Is Nothing OrElse v Is DBNull.Value Then
            If codigo = &HE7 Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
            Return
        End If
        Select Case codigo
            Case &H68
                w.Write(CByte(1))
                w.Write(CBool(v))
            Case &H26
                w.Write(LargoEntero(tipo))
                If LargoEntero(tipo) = 4 Then w.Write(Convert.ToInt32(v)) Else w.Write(Convert.ToInt64(v))
            Case &H6D
                w.Write(CByte(8))
                w.Write(Convert.ToDouble(v))
            Case &H6F
                Dim f = CDate(v)
                w.Write(CByte(8))
                w.Write((f.Date - New DateTime(1900, 1, 1)).Days)
                w.Write(CInt(f.TimeOfDay.Ticks * 3 \ 100000))
            Case &H6A
                Dim d = SqlDecimal.ConvertToPrecScale(New SqlDecimal(CDec(v)), 38, escala)
                w.Write(CByte(17))
                w.Write(d.IsPositive)
                For Each parte In d.Data
                    w.Write(parte)
                Next
            Case Else
                Dim b = Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                Dim n = Math.Min(b.Length, 8000)
                w.Write(CUShort(n))
                w.Write(b, 0, n)
        End Select
    End Sub

    Public Function Columnas(lector As MySqlDataReader) As List(Of (Nombre As String, Tipo As Type, Escala As Integer))
        Return lector.GetColumnSchema().Select(Function(c) (c.ColumnName, If(c.DataType, GetType(String)), Math.Min(If(c.NumericScale, 0), 38))).ToList()
    End Function
End Module
