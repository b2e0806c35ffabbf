''' <summary>
''' Runs the service as a separate Mono process. It watches the process through its event log
''' entries and the service states it prints to standard error, and sends Unix signals to pause,
''' continue and stop it.
''' </summary>
Public Class ServicioTests

    ' Jobs 1, 4, 7 and 6: OnStart with no database reachable, OnContinue after a pause, OnStop.
    <Fact>
    Public Sub ArrancaContinuaYSeDetieneBajoMonoService()
        ' Nothing listens on a free port, so connecting fails and the second entry is the error.
        ' Its connection string stops at user=sa.
        Dim servidor = "127.0.0.1," & PuertoLibre()
        Using servicio As New ServicioEnMono(New Dictionary(Of String, String) From {{"SQLServer", servidor}})
            Esperar(Function() servicio.Entradas().Length >= 2, 60)
            Assert.Equal("El servicio SuperSpooler se ha iniciado", servicio.Entradas()(0))
            Assert.Equal("Error al intentar conectar con la Base de Datos. Data Source=" & servidor &
                         ";Initial Catalog=SUPERSPOOLER;user=sa", servicio.Entradas()(1))
            Esperar(Function() servicio.ErrorEstandar.Contains("dwCurrentState=4"), 30)

            ' The half-second sleep lets the pause be handled before USR2 asks the service to
            ' continue.
            servicio.Senal("USR1")
            Threading.Thread.Sleep(500)
            servicio.Senal("USR2")
            Esperar(Function() servicio.Entradas().Length >= 3, 30)
            Assert.Equal("El servicio ha continuado ejecutandose.", servicio.Entradas()(2))

            servicio.Senal("TERM")
            Assert.True(servicio.Proceso.WaitForExit(30000))
            ' WaitForExit without a timeout also waits until the redirected output has been read
            ' to the end.
            servicio.Proceso.WaitForExit()
            Assert.Equal("El servicio SuperSpooler se ha detenido.", servicio.Entradas().Last())
            ' In the Windows service state codes, 2431 is start pending, running, stop pending,
            ' stopped; pause and continue report no state here.
            Assert.Equal("2431", String.Concat(Text.RegularExpressions.Regex.Matches(servicio.ErrorEstandar, "dwCurrentState=(\d+)").
                                               Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value)))
        End Using
    End Sub

End Class

Public Class TemporizadorTests

    ' Job 5: with Intervalo 1, a document added after the start is spooled by the next pass.
    <Fact>
    Public Sub UnDocumentoAgregadoTrasElInicioSaleEnLaSiguientePasada()
        Dim spool = CarpetaTemporal()
        Using servidor As New ServidorSql(),
              servicio As New ServicioEnMono(New Dictionary(Of String, String) From {
                  {"SQLServer", servidor.Direccion}, {"Intervalo", "1"}, {"RutaFiscal", spool}})
            ' Inserting only after the running state is reported means a later timed pass has to
            ' find the document. NroUnicoTrans 31 gives enterp.031.
            Esperar(Function() servicio.ErrorEstandar.Contains("dwCurrentState=4"), 60)
            servidor.Insertar("SAFACT", "NumeroD", "T0001", "TipoFac", "A", "Monto", 10D, "NroUnicoTrans", "31")
            Esperar(Function() File.Exists(Path.Combine(spool, "enterp.031")), 90)
            Esperar(Function() servicio.Entradas().Contains("Factura: T0001 enviada"), 10)
            Assert.Equal("El servicio SuperSpooler se ha iniciado", servicio.Entradas()(0))
        End Using
    End Sub

End Class
