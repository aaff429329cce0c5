' Stand-in for SQL Server, for this project's runs and tests only. It listens on 127.0.0.1 (port
' 1433 or the one given on the command line) and answers the TDS that SqlClient sends: PRELOGIN
' (no encryption), LOGIN7 (any login is accepted) and SQL batches. Each batch runs on one in-memory
' SQLite database, seeded from scaii.sql at start; the reply carries its columns and rows as text,
' or SQLite's error message.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

Public Module Servidor

    Private Const Nombre As String = "SQL Server stand-in"
    Private baseDatos As SqliteConnection

    Sub Main(ByVal args As String())
        Console.WriteLine(Nombre & " on 127.0.0.1," & Iniciar(If(args.Length > 0, CInt(args(0)), 1433)))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Seeds the database, then accepts connections in the background. Returns the port
    ''' (port 0 takes a free one).</summary>
    Public Function Iniciar(ByVal puerto As Integer) As Integer
        baseDatos = New SqliteConnection("Data Source=:memory:")
        baseDatos.Open()
        Using semilla As New SqliteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "scaii.sql")), baseDatos)
            semilla.ExecuteNonQuery()
        End Using
        Dim oyente As New TcpListener(IPAddress.Loopback, puerto)
        oyente.Start()
        EnFondo(Sub() Aceptar(oyente))
        Return CType(oyente.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub EnFondo(ByVal hilo As ThreadStart)
        Dim fondo As New Thread(hilo) With {.IsBackground = True}
        fondo.Start()
    End Sub

    Private Sub Aceptar(ByVal oyente As TcpListener)
        Do
            Dim cliente As TcpClient = oyente.AcceptTcpClient()
            EnFondo(Sub() Atender(cliente))
        Loop
    End Sub

    Private Sub Atender(ByVal cliente As TcpClient)
        Using cliente
            Dim red As NetworkStream = cliente.GetStream()
            Dim tipo As Integer
            Dim mensaje As Byte() = LeerMensaje(red, tipo)
            While mensaje IsNot Nothing
                ' Packet types other than these three, such as an attention, get no reply in this
                ' stub, whereas SQL Server answers an attention with a DONE that carries the
                ' attention flag.
                Select Case tipo
                    Case &H12 ' PRELOGIN: VERSION and ENCRYPTION options, ENCRYPT_NOT_SUP
                        Enviar(red, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                    Case &H10 ' LOGIN7
                        ' This stub's login reply holds only LOGINACK and DONE, while SQL Server
                        ' also sends ENVCHANGE tokens such as the database, language and packet
                        ' size.
                        Enviar(red, Respuesta(AddressOf LoginAck))
                    Case &H1 ' SQL batch: ALL_HEADERS, then the SQL in UTF-16LE
                        Dim cabeceras As Integer = BitConverter.ToInt32(mensaje, 0)
                        Dim sql As String = Encoding.Unicode.GetString(mensaje, cabeceras, mensaje.Length - cabeceras)
                        Enviar(red, Respuesta(Sub(w) Ejecutar(w, sql)))
                End Select
                mensaje = LeerMensaje(red, tipo)
            End While
        End Using
    End Sub

    ''' <summary>Joins the payloads of a message's packets; Nothing when the client has gone.</summary>
    Private Function LeerMensaje(ByVal red As Stream, ByRef tipo As Integer) As Byte()
        Dim mensaje As New MemoryStream()
        Dim cabecera(7) As Byte
        Do
            If Not Leer(red, cabecera) Then Return Nothing
            tipo = cabecera(0)
            Dim datos(cabecera(2) * 256 + cabecera(3) - 9) As Byte
            If Not Leer(red, datos) Then Return Nothing
            mensaje.Write(datos, 0, datos.Length)
        Loop Until (cabecera(1) And 1) = 1
        Return mensaje.ToArray()
    End Function

    Private Function Leer(ByVal red As Stream, ByVal datos As Byte()) As Boolean
        Dim leidos As Integer = 0
        While leidos < datos.Length
            Dim n As Integer = red.Read(datos, leidos, datos.Length - leidos)
            If n = 0 Then Return False
            leidos += n
        End While
        Return True
    End Function

    ''' <summary>Sends a reply message in packets of at most 4096 bytes.</summary>
    Private Sub Enviar(ByVal red As Stream, ByVal datos As Byte())
        Dim inicio As Integer = 0
        Dim paquete As Integer = 1
        Do
            Dim largo As Integer = Math.Min(4088, datos.Length - inicio)
            Dim ultimo As Integer = If(inicio + largo = datos.Length, 1, 0)
            red.Write(New Byte() {4, ultimo, (largo + 8) \ 256, (largo + 8) Mod 256, 0, 0, paquete Mod 256, 0}, 0, 8)
            red.Write(datos, inicio, largo)
            inicio += largo
            paquete += 1
        Loop While inicio < datos.Length
    End Sub

    Private Function Respuesta(ByVal escribir As Action(Of BinaryWriter)) As Byte()
        Dim salida As New MemoryStream()
        Using w As New BinaryWriter(salida)
            escribir(w)
        End Using
        Return salida.ToArray()
    End Function

    Private Sub LoginAck(ByVal w As BinaryWriter)
        w.Write(CByte(&HAD))
        w.Write(CShort(1 + 4 + 1 + 2 * Nombre.Length + 4))
        w.Write(New Byte() {1, &H74, 0, 0, 4})
        BVarchar(w, Nombre)
        w.Write(New Byte() {15, 0, 7, &HD0})
        Done(w, 0, 0, 0)
    End Sub

    ''' <summary>Runs the SQL and writes COLMETADATA and a ROW per row (every column NVARCHAR),
    ''' or ERROR with SQLite's message.</summary>
    Private Sub Ejecutar(ByVal w As BinaryWriter, ByVal sql As String)
        Try
            SyncLock baseDatos
                ' Only the reader's first result set is written, so a batch with several SELECT
                ' statements gives the client one result, unlike SQL Server, which returns one
                ' result per statement.
                Using comando As New SqliteCommand(sql, baseDatos), lector As SqliteDataReader = comando.ExecuteReader()
                    If lector.FieldCount = 0 Then
                        Done(w, &H10, &HC1, Math.Max(lector.RecordsAffected, 0))
                        Return
                    End If
                    w.Write(CByte(&H81))
                    w.Write(CShort(lector.FieldCount))
                    For i As Integer = 0 To lector.FieldCount - 1
                        w.Write(0)
                        w.Write(CShort(1))
                        w.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
                        BVarchar(w, lector.GetName(i))
                    Next
                    Dim filas As Integer = 0
                    While lector.Read()
                        w.Write(CByte(&HD1))
                        For i As Integer = 0 To lector.FieldCount - 1
                            If lector.IsDBNull(i) Then
                                w.Write(CShort(-1))
                            Else
                                Dim texto As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(lector.GetValue(i), CultureInfo.InvariantCulture))
                                w.Write(CShort(texto.Length))
                                w.Write(texto)
                            End If
                        Next
                        filas += 1
                    End While
                    Done(w, &H10, &HC1, filas)
                End Using
            End SyncLock
        Catch ex As SqliteException
            w.BaseStream.SetLength(0)
            w.Write(CByte(&HAA))
            w.Write(CShort(4 + 1 + 1 + 2 + 2 * ex.Message.Length + 1 + 2 * Nombre.Length + 1 + 4))
            ' The error number comes from the SqliteException's ErrorCode, and the state and class
            ' are fixed at 1 and 16, so they need not match what SQL Server reports for the same
            ' failure.
            w.Write(CInt(ex.ErrorCode))
            w.Write(New Byte() {1, 16})
            w.Write(CShort(ex.Message.Length))
            w.Write(Encoding.Unicode.GetBytes(ex.Message))
            BVarchar(w, Nombre)
            BVarchar(w, "")
            w.Write(1)
            Done(w, 2, 0, 0)
        End Try
    End Sub

    Private Sub BVarchar(ByVal w As BinaryWriter, ByVal texto As String)
        w.Write(CByte(texto.Length))
        w.Write(Encoding.Unicode.GetBytes(texto))
    End Sub

    Private Sub Done(ByVal w As BinaryWriter, ByVal estado As Short, ByVal comando As Short, ByVal filas As Long)
        w.Write(CByte(&HFD))
        w.Write(estado)
        w.Write(comando)
        w.Write(filas)
    End Sub
End Module
