''' <summary>
''' Calls EscribirTXTFiscal of the spooler service directly with fixed header values, two item rows
''' and fixed totals, then compares the spool file line by line with the expected layout. The second
''' argument, "012", names the file enterp.012 in the given folder. The call returns 1 when it
''' writes the file and 0 when the folder does not exist.
''' </summary>
Public Class EscribirTXTFiscalTests

    Private ReadOnly servicio As New SuperSpoolerService.Service1

    ''' <summary>
    ''' The expected file prints quantity with three decimals and price and tax with two, so 2.5
    ''' becomes 2.500 and 16 becomes 16.00.
    ''' </summary>
    Private Shared Function Items() As DataTable
        Dim tabla As New DataTable
        tabla.Columns.Add("Descrip1", GetType(String))
        tabla.Columns.Add("Coditem", GetType(String))
        tabla.Columns.Add("Cantidad", GetType(Decimal))
        tabla.Columns.Add("Precio", GetType(Decimal))
        tabla.Columns.Add("IVA", GetType(Decimal))
        tabla.Rows.Add("TORNILLO", "P001", 2.5D, 10.25D, 16D)
        tabla.Rows.Add("INSTALACION", "S01", 1D, 100D, 0D)
        Return tabla
    End Function

    Private Function Escribir(carpeta As String, tipo As String) As Integer
        ' The note is longer than 23 characters, and the expected NOTA1 line keeps only the first
        ' 23. The last three numbers reappear on the Descuento1 line as 0.05, 5.50 and 16.40.
        Return servicio.EscribirTXTFiscal(carpeta, "012", "A0001", "CLIENTE UNO", "CALLE 1", "PISO 2", "0212-5551234", "J-123",
                                          Items(), 120.5D, 110.25D, 130D, 0D, "DEP001", "USR001", "VEND00001", "OC-9",
                                          "UNA NOTA QUE PASA DE VEINTITRES LETRAS", "N2", "N3", 0.05D, 5.5D, 16.4D, tipo, "")
    End Function

    <Fact>
    Public Sub EscribeElArchivoDeSpoolEnSuFormato()
        Dim carpeta = CarpetaTemporal()
        Assert.Equal(1, Escribir(carpeta, "A"))
        ' On the USUARIOS line, DEP001 and USR001 keep their last three characters and VEND00001
        ' keeps its last five.
        Dim esperado = {
            New String(" "c, 194) & "DEMOST",
            "PUNTO DE VENTA",
            "FACTURA    A0001      ",
            "Cliente:   " & "CLIENTE UNO".PadRight(47),
            "Dirección  " & "CALLE 1".PadRight(68),
            "Direccion  " & "PISO 2".PadRight(68),
            "Telefonos  " & "0212-5551234".PadRight(30),
            "RIF/CED:   " & "J-123".PadRight(25),
            "Descripcion                              Codigo             Cant              Precio   IVA",
            LineaDeItem("TORNILLO", "P001", "2.500", "10.25", "16.00"),
            LineaDeItem("INSTALACION", "S01", "1.000", "100.00", "0.00"),
            "TOTAL NETO:             " & D("120.50".PadLeft(19)) & "   " & D("110.25".PadLeft(19)),
            "TOTAL CANCELADO:        " & D("130.00".PadLeft(19)),
            "Efectiv                                0,00",
            "Cheques                                0,00",
            "INTRUMENTOS             " & D("130.00".PadLeft(19)),
            "CREDITO                 " & D("0.00".PadLeft(19)),
            "USUARIOS          DEP: 001 USU: 001 VND: 00001 ODC: OC-9",
            "NOTA1             UNA NOTA QUE PASA DE VE",
            "FACTDEVOL          ",
            "NOTA2             N2",
            "NOTA3             N3",
            "SIN USO",
            "Descuento1              " & D(" 0.05") & " (%) " & D("5.50".PadLeft(9)) & " " & D("16.40".PadLeft(10)) & "        0,00"}
        Assert.Equal(esperado, File.ReadAllLines(Path.Combine(carpeta, "enterp.012")))
    End Sub

    <Fact>
    Public Sub DevuelveCeroSiLaCarpetaNoExiste()
        Assert.Equal(0, Escribir(Path.Combine(CarpetaTemporal(), "no-existe"), "A"))
    End Sub

End Class
