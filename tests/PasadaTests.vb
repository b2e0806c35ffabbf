' Passes of GenerarFacturas, run in this process against the SQL Server stand-in.
Public Class PasadaTests

    ' One pass with the settings pointed at the stand-in; returns the spool folder and the log.
    Private Shared Function Pasada(servidor As ServidorSql, Optional spool As String = Nothing) As (Spool As String, Registro As String)
        Dim registro = CarpetaTemporal()
        ' A folder given by the caller is kept as it is, which lets a test pass one that does not
        ' exist; otherwise CarpetaTemporal supplies one.
        spool = If(spool, CarpetaTemporal())
        Ajustar("SQLServer", servidor.Direccion)
        Ajustar("RutaFiscal", spool)
        ' With the local: prefix, Mono's EventLog writes entries as files under the given folder,
        ' and the tests read the pass's entries back from there.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & registro)
        ' Call is needed to invoke a method directly on a New expression used as a statement.
        Call New SuperSpoolerService.Service1().GenerarFacturas()
        Return (spool, registro)
    End Function

    <Fact>
    Public Sub UnaFacturaPendienteSeEscribeYSeRegistra()
        Using servidor As New ServidorSql()
            ' MtoTotal 210.5 and Monto 200 fill TOTAL NETO, and CancelT fills both TOTAL CANCELADO
            ' and INTRUMENTOS. Descto1 10 over Monto 200 gives the discount rate 5.00.
            ' NroUnicoTrans 4567 gives the file name enterp.045.
            servidor.Insertar("SAFACT", "NumeroD", "F0001", "TipoFac", "A", "Descrip", "CLIENTE PRUEBA", "Direc1", "CALLE 1", "Telef", "555-1234",
                              "ID3", "V-1", "Monto", 200D, "MtoTax", 20.5D, "MtoTotal", 210.5D, "CancelT", 210.5D, "Credito", 0D, "Descto1", 10D,
                              "CodUbic", "DEP001", "CodUsua", "USR002", "CodVend", "VEN00003", "OrdenC", "OC-1",
                              "Notas1", "UNA NOTA QUE PASA DE VEINTITRES", "Notas2", "SEGUNDA", "NroUnicoTrans", "4567")
            servidor.Insertar("SAITEMFAC", "NumeroD", "F0001", "TipoFac", "A", "CodItem", "P1", "Descrip1", "TORNILLO", "Cantidad", 2D, "Precio", 50D, "EsExento", 0, "EsServ", 0, "NroLineaC", 0)
            servidor.Insertar("SAITEMFAC", "NumeroD", "F0001", "TipoFac", "A", "CodItem", "S1", "Descrip1", "INSTALACION", "Cantidad", 1D, "Precio", 100D, "EsExento", 0, "EsServ", 1, "NroLineaC", 0)
            servidor.Insertar("SAITEMFAC", "NumeroD", "F0001", "TipoFac", "A", "CodItem", "E1", "Descrip1", "HARINA", "Cantidad", 1.5D, "Precio", 10D, "EsExento", 1, "EsServ", 0, "NroLineaC", 0)
            ' NroLineaC 1 marks a row that the expected file leaves out; only the three rows with
            ' NroLineaC 0 are printed.
            servidor.Insertar("SAITEMFAC", "NumeroD", "F0001", "TipoFac", "A", "CodItem", "P2", "Descrip1", "COMPONENTE", "Cantidad", 1D, "Precio", 1D, "EsExento", 0, "EsServ", 0, "NroLineaC", 1)
            servidor.Insertar("SATAXPRD", "CodProd", "P1", "Monto", 16D)
            ' S1 is a service (EsServ 1), so its tax of 8.00 comes from SATAXSRV and its SATAXPRD
            ' rate of 99 is not used. P1 takes 16 from SATAXPRD, and the exempt HARINA prints
            ' 0.00.
            servidor.Insertar("SATAXPRD", "CodProd", "S1", "Monto", 99D)
            servidor.Insertar("SATAXSRV", "CodServ", "S1", "Monto", 8D)
            servidor.Insertar("SAFACT", "NumeroD", "F0002", "TipoFac", "A", "Monto", 1D, "NumeroF", "Z-99", "NroUnicoTrans", "9999")

            Dim resultado = Pasada(servidor)

            ' Only Direc1 is set, so the second address line is 68 spaces. No third note is
            ' inserted, so the NOTA3 line holds only its label.
            Dim esperado = {
                New String(" "c, 194) & "DEMOST",
                "PUNTO DE VENTA",
                "FACTURA    F0001      ",
                "Cliente:   " & "CLIENTE PRUEBA".PadRight(47),
                "Dirección  " & "CALLE 1".PadRight(68),
                "Direccion  " & New String(" "c, 68),
                "Telefonos  " & "555-1234".PadRight(30),
                "RIF/CED:   " & "V-1".PadRight(25),
                "Descripcion                              Codigo             Cant              Precio   IVA",
                LineaDeItem("TORNILLO", "P1", "2.000", "50.00", "16.00"),
                LineaDeItem("INSTALACION", "S1", "1.000", "100.00", "8.00"),
                LineaDeItem("HARINA", "E1", "1.500", "10.00", "0.00"),
                "TOTAL NETO:             " & D("210.50".PadLeft(19)) & "   " & D("200.00".PadLeft(19)),
                "TOTAL CANCELADO:        " & D("210.50".PadLeft(19)),
                "Efectiv                                0,00",
                "Cheques                                0,00",
                "INTRUMENTOS             " & D("210.50".PadLeft(19)),
                "CREDITO                 " & D("0.00".PadLeft(19)),
                "USUARIOS          DEP: 001 USU: 002 VND: 00003 ODC: OC-1",
                "NOTA1             UNA NOTA QUE PASA DE VE",
                "FACTDEVOL          ",
                "NOTA2             SEGUNDA",
                "NOTA3             ",
                "SIN USO",
                "Descuento1              " & D(" 5.00") & " (%) " & D("10.00".PadLeft(9)) & " " & D("20.50".PadLeft(10)) & "        0,00"}
            Assert.Equal(esperado, File.ReadAllLines(Path.Combine(resultado.Spool, "enterp.045")))
            ' F0002 has NUMEROF set: it was sent already, so it is neither spooled nor logged.
            Assert.Equal({"enterp.045"}, Directory.GetFiles(resultado.Spool).Select(Function(f) Path.GetFileName(f)))
            Assert.Equal({"Factura: F0001 enviada"}, Entradas(resultado.Registro))
        End Using
    End Sub

    <Fact>
    Public Sub UnaDevolucionPendienteLlevaSuFacturaDeOrigen()
        Using servidor As New ServidorSql()
            ' TipoFac B makes this a return: the header reads DEVOLUCION, NumeroR F0001 goes on
            ' the FACTDEVOL line, and NroUnicoTrans 7712 gives enterp.077.
            servidor.Insertar("SAFACT", "NumeroD", "D0007", "TipoFac", "B", "Monto", 50D, "NumeroR", "F0001", "NroUnicoTrans", "7712")
            servidor.Insertar("SAITEMFAC", "NumeroD", "D0007", "TipoFac", "B", "CodItem", "E1", "Descrip1", "HARINA", "Cantidad", 1D, "Precio", 50D, "EsExento", 1, "EsServ", 0, "NroLineaC", 0)

            Dim resultado = Pasada(servidor)

            ' With a single item, the layout puts the header at index 2, that item at 9 and
            ' FACTDEVOL at 18.
            Dim lineas = File.ReadAllLines(Path.Combine(resultado.Spool, "enterp.077"))
            Assert.Equal("DEVOLUCION  D0007      ", lineas(2))
            Assert.Equal(LineaDeItem("HARINA", "E1", "1.000", "50.00", "0.00"), lineas(9))
            Assert.Equal("FACTDEVOL         F0001", lineas(18))
            Assert.Equal({"Devolución: D0007 enviada"}, Entradas(resultado.Registro))
        End Using
    End Sub

    ' Two pending invoices whose spool files share a name: the first is written, the second waits
    ' for a later pass. A Monto of 0 gives a discount rate of 0.
    <Fact>
    Public Sub UnArchivoDeSpoolLlevaUnSoloDocumentoPorPasada()
        Using servidor As New ServidorSql()
            servidor.Insertar("SAFACT", "NumeroD", "F0001", "TipoFac", "A", "Monto", 0D, "Descto1", 5D, "NroUnicoTrans", "1201")
            ' NroUnicoTrans 1201 and 1202 both map to enterp.012.
            servidor.Insertar("SAFACT", "NumeroD", "F0002", "TipoFac", "A", "Monto", 10D, "NroUnicoTrans", "1202")

            Dim resultado = Pasada(servidor)

            Dim lineas = File.ReadAllLines(Path.Combine(resultado.Spool, "enterp.012"))
            Assert.Equal("FACTURA    F0001      ", lineas(2))
            Assert.StartsWith("Descuento1              " & D(" 0.00") & " (%) ", lineas.Last())
            Assert.Equal({"Factura: F0001 enviada"}, Entradas(resultado.Registro))
        End Using
    End Sub

    ' A document that the pass can't read or write is neither spooled nor logged as sent: the
    ' folder is missing, or the list (SAFACT), the header (SAACXC) or the items (SATAXPRD) query fails.
    <Theory>
    <InlineData("")>
    <InlineData("SAFACT")>
    <InlineData("SAACXC")>
    <InlineData("SATAXPRD")>
    Public Sub UnDocumentoQueNoSePuedeLeerNiEscribirNoSeDaPorEnviado(tablaQueFalta As String)
        Using servidor As New ServidorSql()
            servidor.Insertar("SAFACT", "NumeroD", "F0001", "TipoFac", "A", "Monto", 10D, "NroUnicoTrans", "1201")
            servidor.Insertar("SAITEMFAC", "NumeroD", "F0001", "TipoFac", "A", "CodItem", "P1", "Descrip1", "TORNILLO", "Cantidad", 1D, "Precio", 10D, "EsExento", 0, "EsServ", 0, "NroLineaC", 0)
            Dim spool = CarpetaTemporal()
            If tablaQueFalta = "" Then spool = Path.Combine(spool, "no-existe") Else servidor.Ejecutar("DROP TABLE " & tablaQueFalta)

            ' Pasada must return normally even when a table is gone or the folder is missing, so
            ' the pass has to contain those failures itself.
            Dim resultado = Pasada(servidor, spool)

            Assert.False(File.Exists(Path.Combine(spool, "enterp.012")))
            Assert.Empty(Entradas(resultado.Registro))
        End Using
    End Sub

    ' A new connection closes the one the previous pass opened.
    <Fact>
    Public Sub ConectarCierraLaConexionAnterior()
        Using servidor As New ServidorSql()
            Dim servicio As New SuperSpoolerService.Service1
            Dim cadena = "Data Source=" & servidor.Direccion & ";Initial Catalog=SUPERSPOOLER;user=sa;password=x"
            ' conectar returns 1 on success and keeps the open connection in Conexion, which each
            ' call replaces.
            Assert.Equal(1, servicio.conectar(cadena))
            Dim anterior = servicio.Conexion
            Assert.Equal(1, servicio.conectar(cadena))
            ' Checking the state of the saved object shows that the earlier connection was closed,
            ' not only replaced.
            Assert.Equal(ConnectionState.Closed, anterior.State)
        End Using
    End Sub

    <Fact>
    Public Sub DatosCabeceraVentaLeeLaCabeceraConSusValoresPorDefecto()
        Using servidor As New ServidorSql()
            ' Two SAFACT rows share NumeroD H1 and differ only in TipoFac, so the header lookup
            ' has to use both keys to pick the right row.
            servidor.Insertar("SAFACT", "NumeroD", "H1", "TipoFac", "A", "Descrip", "CLIENTE", "Monto", 123.45D,
                              "FechaE", #12/1/2026 11:00:00 PM#, "FechaV", #12/2/2026 1:00:00 AM#)
            servidor.Insertar("SAFACT", "NumeroD", "H1", "TipoFac", "B", "Direc1", "CALLE", "OFechaE", #11/30/2026#, "NroUnicoTrans", "55",
                              "FechaE", #12/5/2026 10:00:00 AM#, "FechaV", #12/4/2026 11:00:00 PM#)
            ' For the invoice the test expects NroUnico 42 from the TipoCxc 10 row. The return
            ' gets 0 even though a TipoCxc 11 row exists for H1.
            servidor.Insertar("SAACXC", "NroUnico", 42, "TipoCxc", "10", "NumeroD", "H1")
            servidor.Insertar("SAACXC", "NroUnico", 43, "TipoCxc", "11", "NumeroD", "H1")
            Dim servicio As New SuperSpoolerService.Service1
            Assert.Equal(1, servicio.conectar("Data Source=" & servidor.Direccion & ";Initial Catalog=SUPERSPOOLER;user=sa;password=x"))

            Dim factura = servicio.DatosCabeceraVenta("H1", "A", servicio.Conexion)
            ' Fields that are not set in the row come back as empty strings, not Nothing.
            Assert.Equal({"H1", "A", "CLIENTE", "", "", "", ""}, {factura.Numerod, factura.TipoFac, factura.Descrip, factura.Direc1, factura.Notas1, factura.NumeroR, factura.NroUnicoTrans})
            Assert.Equal(123.45D, factura.Monto)
            Assert.Equal(#12/1/2026 11:00:00 PM#, factura.FechaE)
            ' With no OFechaE, the original date falls back to FechaE, and FechaIGTF is expected
            ' to equal FechaE as well.
            Assert.Equal(factura.FechaE, factura.OFechaE)
            Assert.Equal(factura.FechaE, factura.FechaIGTF)
            Assert.Equal(42, factura.NroUnicoCxC)
            ' DiasCredito counts calendar days, not elapsed time. FechaE 11 PM on the 1st to
            ' FechaV 1 AM on the 2nd is two hours apart, yet it gives 1.
            Assert.Equal(1, factura.DiasCredito)

            Dim devolucion = servicio.DatosCabeceraVenta("H1", "B", servicio.Conexion)
            Assert.Equal({"CALLE", "55"}, {devolucion.Direc1, devolucion.NroUnicoTrans})
            Assert.Equal(#11/30/2026#, devolucion.OFechaE)
            Assert.Equal(0, devolucion.NroUnicoCxC)
            ' The same rule works backwards: FechaE 10 AM on the 5th and FechaV 11 PM on the 4th
            ' give -1, so a due date before the issue date is negative.
            Assert.Equal(-1, devolucion.DiasCredito)
        End Using
    End Sub

End Class
