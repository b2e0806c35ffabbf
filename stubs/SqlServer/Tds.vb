' Part of the SQL Server stand-in: the TDS 7.4 side of one client connection, only what
' Mono's SqlClient sends for the service's calls (PRELOGIN, LOGIN7, SQL batches and RPC to
' sp_executesql), and the tokens that answer them.

' A TYPE_INFO: the type code and what follows it.
Public Class TipoTds
    Public Codigo As Byte
    Public Largo As Integer
    Public Precision As Byte
    Public Escala As Byte
    Public Intercalacion As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Const NVARCHAR As Byte = &HE7, INTN As Byte = &H26, DECIMALN As Byte = &H6A, NUMERICN As Byte = &H6C,
                 DATETIMN As Byte = &H6F, FLTN As Byte = &H6D

    Public Shared Function Leer(r As BinaryReader) As TipoTds
        Dim tipo As New TipoTds With {.Codigo = r.ReadByte()}
        Select Case tipo.Codigo
            Case NVARCHAR
                tipo.Largo = r.ReadUInt16()
                tipo.Intercalacion = r.ReadBytes(5)
            Case INTN, DATETIMN
                tipo.Largo = r.ReadByte()
            Case DECIMALN, NUMERICN
                tipo.Largo = r.ReadByte()
                tipo.Precision = r.ReadByte()
                tipo.Escala = r.ReadByte()
            Case Else
                ' Only the type codes above are read. A parameter of any other type, such as bit
                ' or varbinary, throws outside the error handling of Ejecutar, so Atender ends the
                ' connection. SQL Server accepts those types.
                Throw New NotSupportedException("Tipo TDS no soportado: 0x" & Hex(tipo.Codigo))
        End Select
        Return tipo
    End Function

    Public Sub Escribir(w As BinaryWriter)
        w.Write(Codigo)
        Select Case Codigo
            Case NVARCHAR
                w.Write(CUShort(Largo))
                w.Write(Intercalacion)
            Case DECIMALN, NUMERICN
                w.Write(CByte(Largo))
                w.Write(Precision)
                w.Write(Escala)
            Case Else
                w.Write(CByte(Largo))
        End Select
    End Sub

    Public Function LeerValor(r As BinaryReader) As Object
        If Codigo = NVARCHAR Then
            Dim largoValor = r.ReadUInt16()
            If largoValor = &HFFFF Then Return DBNull.Value
            Return Encoding.Unicode.GetString(r.ReadBytes(largoValor))
        End If
        Dim n = r.ReadByte()
        If n = 0 Then Return DBNull.Value
        Select Case Codigo
            Case INTN
                Return If(n = 4, r.ReadInt32(), r.ReadInt64())
            Case DATETIMN
                Return New DateTime(1900, 1, 1).AddDays(r.ReadInt32()).AddMilliseconds(Math.Round(r.ReadUInt32() / 0.3))
            Case Else
                Dim positivo = r.ReadByte() = 1
                Dim magnitud(15) As Byte
                r.Read(magnitud, 0, n - 1)
                Return New Decimal(BitConverter.ToInt32(magnitud, 0), BitConverter.ToInt32(magnitud, 4),
                                   BitConverter.ToInt32(magnitud, 8), Not positivo, Escala)
        End Select
    End Function

    Public Sub EscribirValor(w As BinaryWriter, valor As Object)
        Dim nulo = valor Is Nothing OrElse IsDBNull(valor)
        Dim cultura = Globalization.CultureInfo.InvariantCulture
        Select Case Codigo
            Case NVARCHAR
                If nulo Then
                    w.Write(UShort.MaxValue)
                Else
                    Dim bytes = Encoding.Unicode.GetBytes(Convert.ToString(valor, cultura))
                    w.Write(CUShort(bytes.Length))
                    w.Write(bytes)
                End If
            Case Else
                If nulo Then
                    w.Write(CByte(0))
                    Return
                End If
                w.Write(CByte(Largo))
                Select Case Codigo
                    Case INTN
                        Dim entero = Convert.ToInt64(valor, cultura)
                        If Largo = 4 Then w.Write(CInt(entero)) Else w.Write(entero)
                    Case FLTN
                        w.Write(Convert.ToDouble(valor, cultura))
                    Case DATETIMN
                        Dim fecha = Convert.ToDateTime(valor, cultura)
                        w.Write((fecha.Date - New DateTime(1900, 1, 1)).Days)
                        w.Write(CUInt(Math.Round(fecha.TimeOfDay.TotalMilliseconds * 0.3)))
                    Case Else
                        Dim numero = Math.Round(Convert.ToDecimal(valor, cultura), Escala, MidpointRounding.AwayFromZero)
                        Dim partes = Decimal.GetBits(Decimal.Truncate(Math.Abs(numero) * CDec(10 ^ Escala)))
                        Dim magnitud(15) As Byte
                        For i = 0 To 2
                            BitConverter.GetBytes(partes(i)).CopyTo(magnitud, i * 4)
                        Next
                        w.Write(CByte(If(numero < 0, 0, 1)))
                        w.Write(magnitud, 0, Largo - 1)
                End Select
        End Select
    End Sub

End Class

Public Class ConexionTds

    Private Const PRELOGIN As Byte = &H12, LOGIN7 As Byte = &H10, LOTE As Byte = &H1, RPC As Byte = &H3
    Private Const DONE As Byte = &HFD, DONEPROC As Byte = &HFE, DONEINPROC As Byte = &HFF
    Private Const DONE_MORE As UShort = &H1, DONE_ERROR As UShort = &H2, DONE_COUNT As UShort = &H10

    Private ReadOnly cliente As TcpClient
    Private ReadOnly red As NetworkStream
    Private ReadOnly archivo As String
    Private sesion As Sesion
    Private tamanoPaquete As Integer = 4096

    Public Sub New(cliente As TcpClient, archivo As String)
        Me.cliente = cliente
        Me.red = cliente.GetStream()
        Me.archivo = archivo
    End Sub

    Public Sub Atender()
        Try
            Dim tipo As Byte
            Dim mensaje = LeerMensaje(tipo)
            While mensaje IsNot Nothing
                Dim r As New BinaryReader(New MemoryStream(mensaje), Encoding.Unicode)
                Select Case tipo
                    Case PRELOGIN : Enviar(RespuestaPrelogin())
                    Case LOGIN7 : Enviar(RespuestaLogin(r))
                    Case LOTE : Enviar(Ejecutar(TextoDelLote(r), Nothing))
                    Case RPC : Enviar(LlamadaRpc(r))
                    Case Else : Throw New NotSupportedException("Paquete TDS no soportado: 0x" & Hex(tipo))
                End Select
                mensaje = LeerMensaje(tipo)
            End While
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
        Finally
            If sesion IsNot Nothing Then sesion.Dispose()
            cliente.Close()
        End Try
    End Sub

    ' A message's packets joined, or Nothing when the client has closed the connection.
    Private Function LeerMensaje(ByRef tipo As Byte) As Byte()
        Dim mensaje As New MemoryStream
        Dim cabecera(7) As Byte
        Do
            If Not LeerTodo(cabecera) Then Return Nothing
            tipo = cabecera(0)
            Dim cuerpo(cabecera(2) * 256 + cabecera(3) - 9) As Byte
            If Not LeerTodo(cuerpo) Then Return Nothing
            mensaje.Write(cuerpo, 0, cuerpo.Length)
        Loop Until (cabecera(1) And 1) = 1
        Return mensaje.ToArray()
    End Function

    Private Function LeerTodo(buffer As Byte()) As Boolean
        Dim leidos = 0
        While leidos < buffer.Length
            Dim n = red.Read(buffer, leidos, buffer.Length - leidos)
            If n = 0 Then Return False
            leidos += n
        End While
        Return True
    End Function

    ' Sends a tabular response, cut into packets of the size the client asked for.
    Private Sub Enviar(datos As Byte())
        Dim posicion = 0
        Dim numero As Byte = 1
        Do
            Dim trozo = Math.Min(tamanoPaquete - 8, datos.Length - posicion)
            Dim ultimo = posicion + trozo = datos.Length
            Dim largo = trozo + 8
            red.Write({&H4, CByte(If(ultimo, 1, 0)), CByte(largo \ 256), CByte(largo Mod 256), 0, 0, numero, 0}, 0, 8)
            red.Write(datos, posicion, trozo)
            posicion += trozo
            numero = CByte((numero + 1) Mod 256)
        Loop Until posicion = datos.Length
    End Sub

    Private Function RespuestaPrelogin() As Byte()
        ' VERSION (6 bytes), ENCRYPTION = NOT_SUP, INSTOPT, THREADID (empty), MARS off.
        Dim opciones = {(&H0, 6), (&H1, 1), (&H2, 1), (&H3, 0), (&H4, 1)}
        Dim w = Escritor()
        Dim desplazamiento = opciones.Length * 5 + 1
        For Each o In opciones
            w.Write({CByte(o.Item1), CByte(desplazamiento \ 256), CByte(desplazamiento Mod 256), 0, CByte(o.Item2)})
            desplazamiento += o.Item2
        Next
        w.Write(CByte(&HFF))
        w.Write(New Byte() {11, 0, 0, 0, 0, 0, 2, 0, 0})
        Return Bytes(w)
    End Function

    Private Function RespuestaLogin(r As BinaryReader) As Byte()
        ' Any login is accepted. Only the packet size and the database are taken from LOGIN7.
        Dim login = CType(r.BaseStream, MemoryStream).ToArray()
        tamanoPaquete = BitConverter.ToInt32(login, 8)
        Dim baseDatos = Encoding.Unicode.GetString(login, BitConverter.ToUInt16(login, 68), 2 * BitConverter.ToUInt16(login, 70))
        sesion = New Sesion(archivo)

        Dim w = Escritor()
        Dim ack = Escritor()
        ack.Write(CByte(1))
        ack.Write(New Byte() {&H74, 0, 0, &H4})
        BVarChar(ack, "SqlServer")
        ack.Write(New Byte() {11, 0, 0, 0})
        Ficha(w, &HAD, ack)
        CambioDeEntorno(w, 1, baseDatos)
        Dim intercalacion = Escritor()
        intercalacion.Write(CByte(7))
        intercalacion.Write(CByte(5))
        intercalacion.Write(New TipoTds().Intercalacion)
        intercalacion.Write(CByte(0))
        Ficha(w, &HE3, intercalacion)
        CambioDeEntorno(w, 4, tamanoPaquete.ToString())
        Terminado(w, DONE, 0, 0)
        Return Bytes(w)
    End Function

    Private Shared Sub CambioDeEntorno(w As BinaryWriter, tipo As Byte, valor As String)
        Dim cambio = Escritor()
        cambio.Write(tipo)
        BVarChar(cambio, valor)
        BVarChar(cambio, "")
        Ficha(w, &HE3, cambio)
    End Sub

    Private Shared Function TextoDelLote(r As BinaryReader) As String
        SaltarCabeceras(r)
        Return Encoding.Unicode.GetString(r.ReadBytes(CInt(r.BaseStream.Length - r.BaseStream.Position)))
    End Function

    Private Shared Sub SaltarCabeceras(r As BinaryReader)
        r.BaseStream.Position = r.ReadInt32()
    End Sub

    ' sp_executesql: the statement, the declarations, then the parameters. Output parameters come
    ' back as RETURNVALUE under the name and type that the client sent.
    Private Function LlamadaRpc(r As BinaryReader) As Byte()
        SaltarCabeceras(r)
        Dim largoNombre = r.ReadUInt16()
        Dim procedimiento = If(largoNombre = &HFFFF, CStr(r.ReadUInt16()), New String(r.ReadChars(largoNombre)))
        If procedimiento <> "10" AndAlso Not procedimiento.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            ' Only sp_executesql, given by name or by number, is served; any other procedure ends
            ' the connection here, while SQL Server would run it.
            Throw New NotSupportedException("Procedimiento no soportado: " & procedimiento)
        End If
        r.ReadUInt16()
        Dim parametros As New List(Of Parametro)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim p As New Parametro With {.Nombre = New String(r.ReadChars(r.ReadByte())), .Salida = (r.ReadByte() And 1) = 1, .Tipo = TipoTds.Leer(r)}
            p.Valor = p.Tipo.LeerValor(r)
            parametros.Add(p)
        End While
        ' The declaration list in the second parameter is never parsed. Each variable takes the
        ' TYPE_INFO its own parameter carried, whereas SQL Server declares the variables from that
        ' list.
        Return Ejecutar(CStr(parametros(0).Valor), parametros.Skip(2).ToList())
    End Function

    ' Runs a batch (parametros Nothing) or an sp_executesql call, and answers with its tokens.
    Private Function Ejecutar(texto As String, parametros As List(Of Parametro)) As Byte()
        Dim w = Escritor()
        Dim fin = If(parametros Is Nothing, DONE, DONEINPROC)
        Dim estado As UShort = 0
        Try
            For Each resultado In sesion.Ejecutar(texto, If(parametros, New List(Of Parametro)))
                EscribirResultado(w, resultado)
                Terminado(w, fin, DONE_COUNT Or DONE_MORE, resultado.Filas.Count)
            Next
        Catch ex As Exception
            ' Every exception is answered with the same fixed number, state, class and line
            ' fields, with only the message text changing. SQL Server sends the values that belong
            ' to the actual error.
            Dim fallo = Escritor()
            fallo.Write(50000)
            fallo.Write(CByte(1))
            fallo.Write(CByte(16))
            fallo.Write(CUShort(ex.Message.Length))
            fallo.Write(ex.Message.ToCharArray())
            BVarChar(fallo, "SqlServer")
            BVarChar(fallo, "")
            fallo.Write(1)
            Ficha(w, &HAA, fallo)
            estado = DONE_ERROR
        End Try
        If parametros IsNot Nothing Then
            w.Write(CByte(&H79))
            w.Write(If(estado = 0, 0, 1))
            Dim salidas = parametros.Where(Function(p) p.Salida).ToList()
            If estado = 0 Then
                For i = 0 To salidas.Count - 1
                    Dim p = salidas(i)
                    w.Write(CByte(&HAC))
                    w.Write(CUShort(i))
                    BVarChar(w, p.Nombre)
                    w.Write(CByte(1))
                    w.Write(0)
                    w.Write(CUShort(1))
                    p.Tipo.Escribir(w)
                    p.Tipo.EscribirValor(w, sesion.Valor(p.Nombre))
                Next
            End If
            fin = DONEPROC
        End If
        Terminado(w, fin, estado, 0)
        Return Bytes(w)
    End Function

    Private Shared Sub EscribirResultado(w As BinaryWriter, resultado As Resultado)
        w.Write(CByte(&H81))
        w.Write(CUShort(resultado.Columnas.Count))
        For Each columna In resultado.Columnas
            w.Write(0)
            w.Write(CUShort(1))
            columna.Tipo.Escribir(w)
            BVarChar(w, columna.Nombre)
        Next
        For Each fila In resultado.Filas
            w.Write(CByte(&HD1))
            For i = 0 To fila.Length - 1
                resultado.Columnas(i).Tipo.EscribirValor(w, fila(i))
            Next
        Next
    End Sub

    Private Shared Sub Terminado(w As BinaryWriter, ficha As Byte, estado As UShort, filas As Long)
        w.Write(ficha)
        w.Write(estado)
        w.Write(CUShort(0))
        w.Write(filas)
    End Sub

    Private Shared Function Escritor() As BinaryWriter
        Return New BinaryWriter(New MemoryStream(), Encoding.Unicode)
    End Function

    Private Shared Function Bytes(w As BinaryWriter) As Byte()
        Return CType(w.BaseStream, MemoryStream).ToArray()
    End Function

    ' A token whose body is preceded by its length.
    Private Shared Sub Ficha(w As BinaryWriter, ficha As Byte, cuerpo As BinaryWriter)
        Dim datos = Bytes(cuerpo)
        w.Write(ficha)
        w.Write(CUShort(datos.Length))
        w.Write(datos)
    End Sub

    Private Shared Sub BVarChar(w As BinaryWriter, texto As String)
        w.Write(CByte(texto.Length))
        w.Write(Encoding.Unicode.GetBytes(texto))
    End Sub

End Class
