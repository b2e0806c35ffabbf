' Runs as a Windows service that, at start and then again a configured number of minutes after
' each pass ends, reads pending sales invoices (type "A") and returns (type "B") from a SQL Server
' database and writes each one as a fixed-width text file into a configured folder. OnStart
' reports its state through SetServiceStatus, runs one pass of GenerarFacturas, and arms a
' one-shot timer whose handler runs another pass and then rearms it. Each pass reopens the shared
' Conexion field through conectar and lists pending document numbers. It then loads each header
' with DatosCabeceraVenta and its lines with ObtenerItems, and hands both to EscribirTXTFiscal.
' The padding helpers give the file its column widths, and progress goes to a custom event log
' configured in the constructor.
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports System.Data.SqlClient
Imports System.Configuration.Install
Imports System.IO
Imports System.ComponentModel


Partial Public Class Service1
    Inherits System.ServiceProcess.ServiceBase



    Private eventId As Integer = 1
    ''' <summary>
    ''' Opened by conectar at the start of each pass and used by every query method; GenerarFacturas
    ''' also passes it explicitly to DatosCabeceraVenta. conectar replaces the object on every pass,
    ''' so any code still holding the previous object sees a closed connection.
    ''' </summary>
    Public Conexion As SqlClient.SqlConnection
    ''' <summary>
    ''' The values match the Windows service state codes that SetServiceStatus expects in
    ''' dwCurrentState, from 1 for stopped to 7 for paused.
    ''' </summary>
    Public Enum ServiceState
        SERVICE_STOPPED = &H1
        SERVICE_START_PENDING = &H2
        SERVICE_STOP_PENDING = &H3
        SERVICE_RUNNING = &H4
        SERVICE_CONTINUE_PENDING = &H5
        SERVICE_PAUSE_PENDING = &H6
        SERVICE_PAUSED = &H7
    End Enum

    ''' <summary>
    ''' Sequential layout keeps the seven Integer-sized fields in declaration order, so the
    ''' structure can be passed by reference to the native SetServiceStatus call; reordering or
    ''' adding fields changes what Windows reads.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure ServiceStatus
        ' The type of service   
        Public dwServiceType As Integer
        ' The current state of the service.  
        Public dwCurrentState As ServiceState
        ' The control codes the service accepts and processes in its handler function (Handler).  
        Public dwControlsAccepted As Integer
        ' The error code the service uses to report an error that occurs when it is starting or stopping.  
        Public dwWin32ExitCode As Integer
        ' The service-specific error code that the service returns when an error occurs while the service is starting or stopping.   
        Public dwServiceSpecificExitCode As Integer
        ' The check-point value the service increments periodically to report its progress during a lengthy operation.  
        Public dwCheckPoint As Integer
        ' The estimated time required for a pending operation, in milliseconds.   
        Public dwWaitHint As Integer
    End Structure

    ''' <summary>
    ''' Declares the advapi32 SetServiceStatus function; ByRef sends Windows the address of the
    ''' structure. OnStart and OnStop call it with Me.ServiceHandle to report pending and final
    ''' states.
    ''' </summary>
    Public Declare Auto Function SetServiceStatus Lib "advapi32.dll" (ByVal handle As IntPtr, ByRef serviceStatus As ServiceStatus) As Boolean

    ''' <summary>
    ''' Reports start-pending with a 30-second wait hint and writes a log entry. It then runs the
    ''' first pass synchronously, so the time the service takes to start includes one full pass over
    ''' the pending documents. The state is reported as running only after the timer is armed.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim estadoServicio As New ServiceStatus
        estadoServicio.dwCurrentState = ServiceState.SERVICE_START_PENDING
        estadoServicio.dwWaitHint = 30000
        SetServiceStatus(Me.ServiceHandle, estadoServicio)

        EventLog1.WriteEntry("El servicio SuperSpooler se ha iniciado")
        GenerarFacturas()
        Dim eventTimer As New System.Timers.Timer
        ' Intervalo is read in minutes and converted to milliseconds; for example 5 gives 300000.
        ' Timer.Interval rejects values of zero or below, so the setting has to be positive.
        eventTimer.Interval = My.Settings.Intervalo * 60000
        ' Elapsed is raised on a thread-pool thread. AutoReset is off and OnTimer starts the timer
        ' again when its pass ends, so a pass longer than the interval never overlaps the next one
        ' on the Conexion field.
        eventTimer.AutoReset = False
        AddHandler eventTimer.Elapsed, AddressOf OnTimer
        ' Because the first pass already ran above, the second pass begins one interval after the
        ' first one ends.
        eventTimer.Start()

        ' The same structure is reused with only dwCurrentState changed, so the 30000 wait hint is
        ' sent again together with the running state.
        estadoServicio.dwCurrentState = ServiceState.SERVICE_RUNNING
        SetServiceStatus(Me.ServiceHandle, estadoServicio)

    End Sub

    ''' <summary>
    ''' Reports stop-pending with a 100-second wait hint and then stopped right after it, and writes
    ''' its log entry once the stopped state has been sent.
    ''' </summary>
    Protected Overrides Sub OnStop()
        Dim estadoServicio As New ServiceStatus
        estadoServicio.dwCurrentState = ServiceState.SERVICE_STOP_PENDING
        estadoServicio.dwWaitHint = 100000
        SetServiceStatus(Me.ServiceHandle, estadoServicio)

        ' Actualiza el estado del servicio 
        estadoServicio.dwCurrentState = ServiceState.SERVICE_STOPPED
        SetServiceStatus(Me.ServiceHandle, estadoServicio)
        EventLog1.WriteEntry("El servicio SuperSpooler se ha detenido.")

    End Sub

    ''' <summary>
    ''' InitializeComponent runs first. EventLog1 is then replaced with a fresh EventLog whose
    ''' source is registered on first run if the machine lacks it. Source and Log are set here,
    ''' before OnStart makes its first WriteEntry call.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Configurar los valores para el registro de eventos.
        EventLog1 = New EventLog
        ' SourceExists and CreateEventSource read and write the event log registration in the
        ' registry, which usually needs administrative rights the first time the source is
        ' created.
        If Not System.Diagnostics.EventLog.SourceExists("Daldatia") Then
            System.Diagnostics.EventLog.CreateEventSource("Daldatia", "SuperSpooler")
        End If
        ' This replaces the EventLog created in InitializeComponent, so entries go to the
        ' SuperSpooler log under source Daldatia.
        EventLog1.Source = "Daldatia"
        EventLog1.Log = "SuperSpooler"

        ' Agregue cualquier código de inicialización después de la llamada a InitializeComponent().

    End Sub

    ''' <summary>
    ''' Runs one pass on a thread-pool thread. The Finally block rearms the same timer even when
    ''' GenerarFacturas throws, so one failing pass does not end the schedule; sender is the timer
    ''' built in OnStart.
    ''' </summary>
    Private Sub OnTimer(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Try
            GenerarFacturas()
        Finally
            ' Start on a one-shot timer counts a full Interval from now, so the gap between passes
            ' is measured from the end of the previous pass.
            CType(sender, System.Timers.Timer).Start()
        End Try
    End Sub

    ''' <summary>
    ''' Only writes a log entry; it sends no status report through SetServiceStatus and does not
    ''' touch the timer.
    ''' </summary>
    Protected Overrides Sub OnContinue()
        EventLog1.WriteEntry("El servicio ha continuado ejecutandose.")
    End Sub

    ''' <summary>
    ''' Holds one SAFACT header as filled by DatosCabeceraVenta, with one property per output
    ''' parameter of its batch. The Category attributes only group the properties when they are
    ''' shown in a property grid; they play no part in loading. GenerarFacturas reads a subset of
    ''' them (customer data, totals, notes, NroUnicoTrans, NumeroR) to build the spool file.
    ''' </summary>
    Public Class DocumentoVenta

        <Category("Documento")> _
        Public Property TipoFac As String

        <Category("Documento")> _
        Public Property Numerod As String

        <Category("Sistema")> _
        Public Property NroUnico As Integer

        <Category("Documento")> _
        Public Property NroCtrol As String

        <Category("Usuario")> _
        Public Property CodEsta As String

        <Category("Usuario")> _
        Public Property CodUsua As String

        <Category("Sistema")> _
        Public Property Signo As Integer

        <Category("Fechas")> _
        Public Property FechaT As DateTime

        ''' <summary>
        ''' For returns this is printed on the FACTDEVOL line of the spool file; it is an empty
        ''' string when the column is NULL.
        ''' </summary>
        <Category("Documento")> _
        Public Property NumeroR As String

        <Category("Documento")> _
        Public Property NumeroF As String

        <Category("Documento")> _
        Public Property NumeroZ As String

        <Category("Divisas")> _
        Public Property Factor As Decimal

        <Category("Divisas")> _
        Public Property MontoMex As Decimal

        <Category("Cliente")> _
        Public Property CodClie As String

        <Category("Documento")> _
        Public Property CodVend As String

        <Category("Documento")> _
        Public Property CodUbic As String

        <Category("Cliente")> _
        Public Property Descrip As String

        <Category("Cliente")> _
        Public Property Direc1 As String

        <Category("Cliente")> _
        Public Property Direc2 As String

        <Category("Cliente")> _
        Public Property Telef As String

        <Category("Cliente")> _
        Public Property ID3 As String

        <Category("Totales")> _
        Public Property Monto As Decimal

        <Category("Totales")> _
        Public Property MtoTax As Decimal

        <Category("Totales")> _
        Public Property Fletes As Decimal

        <Category("Totales")> _
        Public Property TGravable As Decimal

        <Category("Totales")> _
        Public Property TExento As Decimal

        <Category("Totales")> _
        Public Property CostoPrd As Decimal

        <Category("Totales")> _
        Public Property CostoSrv As Decimal

        <Category("Totales")> _
        Public Property DesctoP As Decimal

        <Category("Fechas")> _
        Public Property FechaI As DateTime

        <Category("Fechas")> _
        Public Property FechaE As DateTime

        <Category("Fechas")> _
        Public Property FechaV As DateTime

        <Category("Totales")> _
        Public Property MtoTotal As Decimal

        <Category("Cobranza")> _
        Public Property Contado As Decimal

        <Category("Cobranza")> _
        Public Property Credito As Decimal

        <Category("Cobranza")> _
        Public Property CancelI As Decimal

        <Category("Cobranza")> _
        Public Property CancelA As Decimal

        <Category("Cobranza")> _
        Public Property CancelE As Decimal

        <Category("Cobranza")> _
        Public Property CancelC As Decimal

        <Category("Cobranza")> _
        Public Property CancelT As Decimal

        <Category("Cobranza")> _
        Public Property CancelG As Decimal

        <Category("Cobranza")> _
        Public Property CancelP As Decimal

        <Category("Cobranza")> _
        Public Property Cambio As Decimal

        <Category("Totales")> _
        Public Property Descto1 As Decimal

        <Category("Totales")> _
        Public Property Descto2 As Decimal

        <Category("Totales")> _
        Public Property TotalPrd As Decimal

        <Category("Totales")> _
        Public Property TotalSrv As Decimal

        <Category("Documento")> _
        Public Property OrdenC As String

        <Category("Documento")> _
        Public Property CodOper As String

        <Category("Observaciones")> _
        Public Property Notas1 As String

        <Category("Observaciones")> _
        Public Property Notas2 As String

        <Category("Observaciones")> _
        Public Property Notas3 As String

        <Category("Observaciones")> _
        Public Property Notas4 As String

        <Category("Observaciones")> _
        Public Property Notas5 As String

        <Category("Observaciones")> _
        Public Property Notas6 As String

        <Category("Observaciones")> _
        Public Property Notas7 As String

        <Category("Observaciones")> _
        Public Property Notas8 As String

        <Category("Observaciones")> _
        Public Property Notas9 As String

        <Category("Observaciones")> _
        Public Property Notas10 As String

        <Category("Divisas")> _
        Public Property FactorDivisas As Decimal

        <Category("Divisas")> _
        Public Property MtoIGTF As Decimal

        <Category("Divisas")> _
        Public Property BaseIGTFDivisa As Decimal

        <Category("Divisas")> _
        Public Property MtoDivisa As Decimal

        <Category("Divisas")> _
        Public Property FechaIGTF As DateTime

        <Category("Divisas")> _
        Public Property ImpuestoD As Decimal

        ''' <summary>
        ''' Its first two characters choose the spool file name in GenerarFacturas;
        ''' DatosCabeceraVenta sets it to an empty string when the column is NULL.
        ''' </summary>
        <Category("Sistema")> _
        Public Property NroUnicoTrans As String

        <Category("Sistema")> _
        Public Property Picking As Integer

        ''' <summary>
        ''' Set to the document's FechaE when the origin date cannot be read.
        ''' </summary>
        <Category("Documento Origen")> _
        Public Property OFechaE As DateTime

        <Category("Documento Origen")> _
        Public Property OCodEsta As String

        <Category("Documento Origen")> _
        Public Property OCodUsua As String

        <Category("Documento Origen")> _
        Public Property OTipo As String


        <Category("Documento Origen")> _
        Public Property ONumero As String

        ''' <summary>
        ''' Not a SAFACT column. The batch sets it to 0 and, for type "A", replaces it with the
        ''' NroUnico of the matching saacxc row; a type "B" document keeps 0.
        ''' </summary>
        <Category("Sistema")> _
        Public Property NroUnicoCxC As Integer

        <Category("Carga y entrega")> _
        Public Property LOG_NRO_PLAN_CARGA As String
        ''' <summary>
        ''' Computed by the batch as DATEDIFF in days from FechaE to FechaV; for example, FechaE on
        ''' the 1st and FechaV on the 31st of the same month give 30.
        ''' </summary>
        <Category("Fechas")> _
        Public Property DiasCredito As Integer

    End Class
    'Genera las Facturas no Enviadas
    Public Sub GenerarFacturas()
        ' One pass runs in this order: connect, then invoices, then returns. archivosEscritos is
        ' shared by both loops, so within a pass each spool file name is claimed at most once
        ' across invoices and returns together. When the connection fails, the pass only writes a
        ' log entry; that entry repeats the connection details but leaves out the password.
        Dim numerod As String
        Dim strConexion As String
        Dim archivosEscritos As New List(Of String)

        ' Built from four settings on every pass and handed to conectar, which closes the previous
        ' pass's connection before opening this one.
        strConexion = "Data Source=" + My.Settings.SQLServer + ";Initial Catalog=" + My.Settings.SQLDB + ";user=" + My.Settings.SQLUser + ";password=" + My.Settings.SQLPwd
        Dim retorno As Integer
        retorno = conectar(strConexion)
        ' conectar returns only 1 or 0, so this branch is the single failure case.
        If retorno = 0 Then
            EventLog1.WriteEntry("Error al intentar conectar con la Base de Datos. Data Source=" + My.Settings.SQLServer + ";Initial Catalog=" + My.Settings.SQLDB + ";user=" + My.Settings.SQLUser)
        Else
            Dim facturas As DataTable
            ' If the listing query fails, it returns an empty table, so the loop simply runs zero
            ' times.
            facturas = ObtenerFacturasSinImprimir()
            For Each row As DataRow In facturas.Rows
                ' numerod is the only column the listing query returns, and it keys both the
                ' header lookup and the item lookup below.
                numerod = row("numerod")

                Dim DOCHDR As DocumentoVenta
                ' Header and items are both read with type "A" on the same connection, one after
                ' the other.
                DOCHDR = DatosCabeceraVenta(numerod, "A", Me.Conexion)

                Dim ITEMDOC As DataTable
                ITEMDOC = Me.ObtenerItems(numerod, "A")
                ' A document whose header or items could not be read stays pending for a later
                ' pass.
                If DOCHDR Is Nothing OrElse ITEMDOC Is Nothing Then Continue For
                Dim descpor As Decimal
                ' Descto1 as a percentage of Monto. For example, Descto1 15.00 and Monto 300.00
                ' give 5, which is passed on as desc1Per. A Monto of 0 gives 0.
                descpor = If(DOCHDR.Monto = 0, 0, DOCHDR.Descto1 * 100 / DOCHDR.Monto)
                Dim extension As String
                ' The spool file extension is "0" followed by the first two characters of
                ' NroUnicoTrans. For example, "12345" gives "012", so the file is enterp.012. An
                ' empty NroUnicoTrans gives just "0". Only the first document of a pass is written
                ' under each file name; the others that share it stay pending for a later pass.
                extension = "0" & Left(DOCHDR.NroUnicoTrans, 2)
                If archivosEscritos.Contains(extension) Then Continue For
                ' The name is claimed before the write is attempted, so a failed write still keeps
                ' other documents of this pass from using that file.
                archivosEscritos.Add(extension)

                ' Returns 1 only when the whole file was written and closed. On 0, nothing is
                ' logged and the document stays listed for a later pass.
                If EscribirTXTFiscal(My.Settings.RutaFiscal, extension, numerod, DOCHDR.Descrip, DOCHDR.Direc1, DOCHDR.Direc2, DOCHDR.Telef, DOCHDR.ID3, ITEMDOC, DOCHDR.MtoTotal, DOCHDR.Monto, DOCHDR.CancelT, DOCHDR.Credito, DOCHDR.CodUbic, DOCHDR.CodUsua, DOCHDR.CodVend, DOCHDR.OrdenC, DOCHDR.Notas1, DOCHDR.Notas2, DOCHDR.Notas3, descpor, DOCHDR.Descto1, DOCHDR.MtoTax, "A", DOCHDR.NumeroR) = 1 Then
                    EventLog1.WriteEntry("Factura: " & numerod & " enviada")
                End If
            Next
            Dim devoluciones As DataTable
            ' Follows the same flow as the invoice loop, with type "B"; the returns list is read
            ' only after every invoice has been handled.
            devoluciones = ObtenerDevolucionesSinImprimir()
            For Each row As DataRow In devoluciones.Rows
                numerod = row("numerod")

                Dim DOCHDR As DocumentoVenta
                DOCHDR = DatosCabeceraVenta(numerod, "B", Me.Conexion)

                Dim ITEMDOC As DataTable
                ITEMDOC = Me.ObtenerItems(numerod, "B")
                If DOCHDR Is Nothing OrElse ITEMDOC Is Nothing Then Continue For
                Dim descpor As Decimal
                ' Same percentage and zero-Monto rule as for invoices above.
                descpor = If(DOCHDR.Monto = 0, 0, DOCHDR.Descto1 * 100 / DOCHDR.Monto)
                Dim extension As String
                ' Same extension rule as for invoices, so an invoice and a return with the same
                ' NroUnicoTrans prefix target the same file, and only the first is written.
                extension = "0" & Left(DOCHDR.NroUnicoTrans, 2)
                ' The list still holds every name claimed by invoices, so a return whose prefix
                ' matches an invoice handled earlier in this pass is skipped.
                If archivosEscritos.Contains(extension) Then Continue For
                archivosEscritos.Add(extension)
                ' Type "B" makes EscribirTXTFiscal print the DEVOLUCION heading and put NumeroR on
                ' the FACTDEVOL line.
                If EscribirTXTFiscal(My.Settings.RutaFiscal, extension, numerod, DOCHDR.Descrip, DOCHDR.Direc1, DOCHDR.Direc2, DOCHDR.Telef, DOCHDR.ID3, ITEMDOC, DOCHDR.MtoTotal, DOCHDR.Monto, DOCHDR.CancelT, DOCHDR.Credito, DOCHDR.CodUbic, DOCHDR.CodUsua, DOCHDR.CodVend, DOCHDR.OrdenC, DOCHDR.Notas1, DOCHDR.Notas2, DOCHDR.Notas3, descpor, DOCHDR.Descto1, DOCHDR.MtoTax, "B", DOCHDR.NumeroR) = 1 Then
                    EventLog1.WriteEntry("Devolución: " & numerod & " enviada")
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes one document to enterp.&lt;extension&gt; inside rutafiscal as fixed-width text lines.
    ''' It returns 1 on success, or 0 on any exception while writing, such as a missing folder or a
    ''' row value that cannot be converted. StreamWriter(ruta) creates the file or overwrites an
    ''' existing one, so a later call with the same extension replaces earlier content. tipoFac is
    ''' expected to be "A" or "B", the only values GenerarFacturas passes.
    ''' </summary>
    Public Function EscribirTXTFiscal(ByVal rutafiscal As String, ByVal extension As String, ByVal numerod As String, _
                                      ByVal descrip As String, ByVal direc1 As String, ByVal direc2 As String, ByVal telef As String, _
                                      ByVal id3 As String, ByVal items As DataTable, ByVal MtoTotal As Decimal, ByVal Monto As Decimal, _
                                      ByVal cancelT As Decimal, ByVal credito As Decimal, ByVal codUbic As String, ByVal codUsua As String, _
                                      ByVal codVend As String, ByVal ordenC As String, ByVal notas1 As String, ByVal notas2 As String, _
                                      ByVal notas3 As String, ByVal desc1Per As Decimal, ByVal descto1 As Decimal, ByVal MtoTax As Decimal, _
                                      ByVal tipoFac As String, ByVal numeroR As String) As Integer

        Dim status As Integer
        status = 0
        Dim nombreArchivo As String = "enterp." & extension
        Dim ruta As String
        ' For extension "012", the name is enterp.012; Path.Combine adds a separator between the
        ' folder and the name when rutafiscal lacks one.
        ruta = Path.Combine(rutafiscal, nombreArchivo)

        Dim Text As String = ""
        Try
            Using sw As StreamWriter = New StreamWriter(ruta)
                ' The first line is a fixed literal, written before any document data.
                sw.WriteLine("                                                                                                                                                                                                  DEMOST")
                sw.WriteLine("PUNTO DE VENTA")
                If tipoFac = "A" Then
                    ' The number is padded on the right to 11 characters; for example, numerod
                    ' "F123" gives "FACTURA    F123" followed by seven spaces.
                    Text = "FACTURA    " + RellenarStringDer(11, numerod, " ")
                End If
                If tipoFac = "B" Then
                    Text = "DEVOLUCION  " + RellenarStringDer(11, numerod, " ")
                End If
                sw.WriteLine(Text)
                ' Padding only extends short values; a descrip longer than 47 characters is
                ' written whole, so the line grows instead of being cut.
                Text = "Cliente:   " + RellenarStringDer(47, descrip, " ")
                sw.WriteLine(Text)
                Text = "Dirección  " + RellenarStringDer(68, direc1, " ")
                sw.WriteLine(Text)
                ' The second address line uses the same 68-character field as the first.
                Text = "Direccion  " + RellenarStringDer(68, direc2, " ")
                sw.WriteLine(Text)
                Text = "Telefonos  " + RellenarStringDer(30, telef, " ")
                sw.WriteLine(Text)
                Text = "RIF/CED:   " + RellenarStringDer(25, id3, " ")
                sw.WriteLine(Text)
                Text = "Descripcion                              Codigo             Cant              Precio   IVA"
                sw.WriteLine(Text)
                For Each row As DataRow In items.Rows
                    ' Each item becomes one line. It holds the description padded to 40 and a
                    ' space, then the code padded to 14 and a space. Next come the quantity, with
                    ' a 4-character integer field and three decimals, and two spaces. Last are the
                    ' price, with a 15-character integer field and two decimals, a space, and the
                    ' tax rate, with a 2-character integer field. For example, Cantidad 2.5 gives
                    ' "   2.500". A NULL IVA, which occurs when the item has no tax row, cannot
                    ' convert to Decimal, so the write stops and returns 0.
                    Text = RellenarStringDer(40, row("Descrip1"), " ") + " " + RellenarStringDer(14, row("Coditem"), " ") + " " + Rellenar3Decimales(4, row("Cantidad"), " ") + "  " + RellenarDecimales(15, row("Precio"), " ") + " " + RellenarDecimales(2, row("IVA"), " ")
                    sw.WriteLine(Text)
                Next
                ' MtoTotal and Monto are each given a 16-character integer field with two
                ' decimals, and three spaces separate them.
                Text = "TOTAL NETO:             " + RellenarDecimales(16, MtoTotal, " ") + "   " + RellenarDecimales(16, Monto, " ")
                sw.WriteLine(Text)
                ' The paid total appears both here and on the INTRUMENTOS line below.
                Text = "TOTAL CANCELADO:        " + RellenarDecimales(16, cancelT, " ")
                sw.WriteLine(Text)
                ' The cash and cheque lines are fixed literals with zero amounts.
                Text = "Efectiv                                0,00"
                sw.WriteLine(Text)
                Text = "Cheques                                0,00"
                sw.WriteLine(Text)
                Text = "INTRUMENTOS             " + RellenarDecimales(16, cancelT, " ")
                sw.WriteLine(Text)
                ' credito uses the same 16-character integer field as the totals above.
                Text = "CREDITO                 " + RellenarDecimales(16, credito, " ")
                sw.WriteLine(Text)
                ' Right keeps the last characters: a codUbic of "ALM01" gives "M01" and a codVend
                ' of "V000123" gives "00123", while shorter codes are kept whole. ordenC is
                ' appended without padding.
                Text = "USUARIOS          DEP: " + Right(codUbic, 3) + " USU: " + Right(codUsua, 3) + " VND: " + Right(codVend, 5) + " ODC: " + ordenC
                sw.WriteLine(Text)
                ' Left cuts each note to 23 characters; shorter notes are written as they are.
                Text = "NOTA1             " + Left(notas1, 23)
                sw.WriteLine(Text)
                ' For invoices the FACTDEVOL line carries no reference number; for returns it
                ' carries numeroR.
                If tipoFac = "A" Then
                    Text = "FACTDEVOL          "
                End If
                If tipoFac = "B" Then
                    Text = "FACTDEVOL         " + numeroR
                End If
                sw.WriteLine(Text)
                Text = "NOTA2             " + Left(notas2, 23)
                sw.WriteLine(Text)
                Text = "NOTA3             " + Left(notas3, 23)
                sw.WriteLine(Text)
                ' A fixed filler line that keeps the following discount line in its place in the
                ' layout.
                Text = "SIN USO"
                sw.WriteLine(Text)
                ' For example, desc1Per 5, descto1 15 and MtoTax 48 give " 5.00", then " (%) ",
                ' then "    15.00", a space, and "     48.00", followed by the fixed "
                ' 0,00".
                Text = "Descuento1              " + RellenarDecimales(2, desc1Per, " ") + " (%) " + RellenarDecimales(6, descto1, " ") + " " + RellenarDecimales(7, MtoTax, " ") + "        0,00"
                sw.WriteLine(Text)
            End Using
            ' status becomes 1 only after the Using block has closed the writer, so a failure
            ' while flushing also yields 0.
            status = 1
        Catch ex As Exception
            status = 0
        End Try
        Return status
    End Function

    ' Obtener Facturas de SAFACT que no han sido enviadas a impresora fiscal
    Private Function ObtenerFacturasSinImprimir() As DataTable
        ' Lists invoice numbers (TIPOFAC 'A') whose NUMEROF and NUMEROP both equal the empty
        ' string; rows where either column is NULL do not match '' and are not listed. A
        ' CommandTimeout of 0 lets the query wait without limit. On any error an empty table comes
        ' back, so callers see the same result as when no documents are pending.
        Try
            Dim consulta As String
            consulta = "select numerod from SAFACT where NUMEROF = '' AND NUMEROP = '' AND TIPOFAC='A'"
            Dim adapter As New SqlClient.SqlDataAdapter(consulta, Me.Conexion)
            adapter.SelectCommand.CommandTimeout = 0
            Dim instancia As New DataTable
            adapter.Fill(instancia)
            Return instancia
        Catch ex As Exception
            Return New DataTable
        End Try
    End Function

    ' Obtener Devoluciones de SAFACT que no han sido enviadas a impresora fiscal
    Private Function ObtenerDevolucionesSinImprimir() As DataTable
        ' The same query with TIPOFAC 'B'. Here too, a failure returns an empty table rather than
        ' Nothing.
        Try
            Dim consulta As String
            consulta = "select numerod from SAFACT where NUMEROF = '' AND NUMEROP = '' AND TIPOFAC='B'"
            Dim adapter As New SqlClient.SqlDataAdapter(consulta, Me.Conexion)
            adapter.SelectCommand.CommandTimeout = 0
            Dim instancia As New DataTable
            adapter.Fill(instancia)
            Return instancia
        Catch ex As Exception
            Return New DataTable
        End Try
    End Function

    ' Obtener Items de las Facturas/Devoluciones que no han sido enviadas a impresora fiscal
    Private Function ObtenerItems(ByVal numerod As String, ByVal tipoFac As String) As DataTable
        ' Only lines with NroLineaC = 0 are read. Unlike the two listing queries, a failure
        ' returns Nothing, which GenerarFacturas treats as a reason to skip the document for this
        ' pass.
        Try
            Dim consulta As String
            ' IVA is chosen per line. A taxable product takes the monto of the first sataxprd row
            ' for its code, a taxable service takes the same from sataxsrv, and an exempt line
            ' gets 0. With no matching tax row, the subquery yields NULL.
            consulta = "select coditem, descrip1,  cantidad, precio, case when esExento = 0 and esServ = 0 then (select top(1) monto from sataxprd where codprod = saitemfac.coditem ) " & _
                       " when esExento = 0 and esServ = 1 then (select top(1) monto from sataxsrv where codserv = saitemfac.coditem ) " & _
                       " when esExento =  1 then 0 " & _
                       " end as IVA from saitemfac where numerod = @numerod and tipofac = @tipofac and NroLineaC = 0"
            Dim adapter As New SqlClient.SqlDataAdapter(consulta, Me.Conexion)
            ' If(x, "") turns Nothing into an empty string so each parameter has a value; both
            ' values are sent as parameters, not spliced into the SQL text.
            adapter.SelectCommand.Parameters.Add("@numerod", SqlDbType.NVarChar).Value = If(numerod, "")
            adapter.SelectCommand.Parameters.Add("@tipofac", SqlDbType.NVarChar).Value = If(tipoFac, "")
            adapter.SelectCommand.CommandTimeout = 0
            Dim instancia As New DataTable
            ' The resulting table has the columns coditem, descrip1, cantidad, precio and IVA,
            ' which EscribirTXTFiscal reads by name.
            adapter.Fill(instancia)
            Return instancia
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Formats valor rounded to two decimals and pads it on the left with relleno until its integer
    ''' part is enteros characters wide. The integer part is everything before the separator,
    ''' including a minus sign. Example: enteros 16 and 1234.5 give "1234.50", whose integer part is
    ''' 4 long, so the loop adds 12 pads. A longer integer part gets no padding and is not cut, and
    ''' the decimal separator comes from the current culture.
    ''' </summary>
    Public Function RellenarDecimales(ByVal enteros As Integer, ByVal valor As Decimal, ByVal relleno As String) As String
        Dim valorStr As String = valor.ToString("0.00")
        Dim cadenaRelleno = ""
        Dim longitudEnteros As Integer = Len(valorStr) - 3
        ' Subtracting 3 removes the separator and the two decimals from the length; when
        ' longitudEnteros already reaches enteros, the loop body never runs.
        For i = longitudEnteros To (enteros - 1)
            cadenaRelleno = cadenaRelleno & relleno
        Next
        Return cadenaRelleno & valorStr
    End Function
    ''' <summary>
    ''' Works like RellenarDecimales but with three decimals, so 4 characters (the separator and
    ''' three digits) are subtracted from the length. Example: enteros 4 and 12.25 give "12.250",
    ''' whose integer part is 2 long, so two pads give "  12.250".
    ''' </summary>
    Public Function Rellenar3Decimales(ByVal enteros As Integer, ByVal valor As Decimal, ByVal relleno As String) As String
        Dim valorStr As String = valor.ToString("0.000")
        Dim cadenaRelleno = ""
        Dim longitudEnteros As Integer = Len(valorStr) - 4
        For i = longitudEnteros To (enteros - 1)
            cadenaRelleno = cadenaRelleno & relleno
        Next
        Return cadenaRelleno & valorStr
    End Function
    ''' <summary>
    ''' Pads valor on the right with relleno until it is largoRequerido characters long; longer
    ''' values are returned unchanged. Len of Nothing is 0 and Nothing concatenated with a string
    ''' gives that string, so a Nothing value yields only padding. With a multi-character relleno,
    ''' each loop step adds the whole string.
    ''' </summary>
    Public Function RellenarStringDer(ByVal largoRequerido As Integer, ByVal valor As String, ByVal relleno As String) As String
        Dim longitudValor As Integer = Len(valor)
        Dim cadenaRelleno = ""
        ' Example: largoRequerido 11 and valor "A123" run the loop for i from 4 to 10, adding
        ' seven pads.
        For i = longitudValor To (largoRequerido - 1)
            cadenaRelleno = cadenaRelleno & relleno
        Next
        Return valor & cadenaRelleno
    End Function

    ''' <summary>
    ''' Returns 1 when the connection opened and 0 otherwise. Each call closes the previous pass's
    ''' connection and replaces the Conexion field with a new connection object.
    ''' </summary>
    Public Function conectar(ByVal CadenaConex As String) As Integer
        ' The loop makes a single Open attempt. On success, seguir is cleared and status becomes
        ' 1. On any exception, including the one raised here when Open returns without an open
        ' state, Exit While leaves with status 0. After a failure, Conexion still holds the
        ' unopened object.
        Dim status As Integer
        status = 0
        ' Closing an already closed SqlConnection raises no error, so this also works after a pass
        ' whose connection failed.
        If Conexion IsNot Nothing Then Conexion.Close()
        Conexion = New SqlClient.SqlConnection(CadenaConex)
        Dim seguir As Boolean = True
        While seguir
            Try
                Conexion.Open()
                If Not (Conexion.State = ConnectionState.Open) Then
                    Throw New Exception("Conexion Fallida.")
                End If
                seguir = False
                status = 1
            Catch ex As Exception
                Exit While
            End Try
        End While
        Return status

    End Function

#Region "Rutinas de Obtencion de Datos"

    ''' <summary>
    ''' Reads one SAFACT header in a single batch that copies each column into an output parameter,
    ''' then copies those outputs into a new DocumentoVenta. The connection passed in must already
    ''' be open; GenerarFacturas passes Conexion. A SqlException returns Nothing. Text fields that
    ''' are wrapped in their own Try fall back to an empty string when their output is DBNull.
    ''' </summary>
    Public Function DatosCabeceraVenta(ByVal numero As String, ByVal tipo As String, ByVal conexion As SqlClient.SqlConnection) As DocumentoVenta
        Dim DOCUMENTO As New DocumentoVenta

        Dim consulta As String
        ' Each SELECT @x = column assigns from the row matching NUMEROD and TIPOFAC; with no
        ' matching row, the variables keep NULL and come back as DBNull. The batch then sets
        ' @NroUnicoCxC: 0 by default, the NroUnico of the saacxc row with tipocxc '10' for type
        ' 'A', or the one with '11' for type 'C'.
        consulta = " " & vbCrLf & vbCrLf & _
           "SELECT @NroUnico= [NroUnico]" & vbCrLf & _
           ",@NroCtrol= [NroCtrol]" & vbCrLf & _
           ",@CodEsta= [CodEsta]" & vbCrLf & _
           ",@CodUsua= [CodUsua]" & vbCrLf & _
           ",@Signo= [Signo]" & vbCrLf & _
           ",@FechaT= [FechaT]" & vbCrLf & _
           ",@NumeroR= [NumeroR]" & vbCrLf & _
           ",@NumeroF= [NumeroF]" & vbCrLf & _
           ",@NumeroZ= [NumeroZ]" & vbCrLf & _
           ",@Factor= [Factor]" & vbCrLf & _
           ",@MontoMEx= [MontoMEx]" & vbCrLf & _
           ",@CodClie= [CodClie]" & vbCrLf & _
           ",@CodVend= [CodVend]" & vbCrLf & _
           ",@CodUbic= [CodUbic]" & vbCrLf & _
           ",@Descrip= [Descrip]" & vbCrLf & _
           ",@Direc1= [Direc1]" & vbCrLf & _
           ",@Direc2= [Direc2]" & vbCrLf & _
           ",@Telef= [Telef]" & vbCrLf & _
           ",@ID3= [ID3]" & vbCrLf & _
           ",@Monto= [Monto]" & vbCrLf & _
           ",@MtoTax= [MtoTax]" & vbCrLf & _
           ",@Fletes= [Fletes]" & vbCrLf & _
           ",@TGravable= [TGravable]" & vbCrLf & _
           ",@TExento= [TExento]" & vbCrLf & _
           ",@CostoPrd= [CostoPrd]" & vbCrLf & _
           ",@CostoSrv= [CostoSrv]" & vbCrLf & _
           ",@DesctoP= [DesctoP]" & vbCrLf & _
           ",@FechaI= [FechaI]" & vbCrLf & _
           ",@FechaE= [FechaE]" & vbCrLf & _
           ",@FechaV= [FechaV]" & vbCrLf & _
           ",@MtoTotal= [MtoTotal]" & vbCrLf & _
           ",@Contado= [Contado]" & vbCrLf & _
           ",@Credito= [Credito]" & vbCrLf & _
           ",@CancelI= [CancelI]" & vbCrLf & _
           ",@CancelA= [CancelA]" & vbCrLf & _
           ",@CancelE= [CancelE]" & vbCrLf & _
           ",@CancelC= [CancelC]" & vbCrLf & _
           ",@CancelT= [CancelT]" & vbCrLf & _
           ",@CancelG= [CancelG]" & vbCrLf & _
           ",@CancelP= [CancelP]" & vbCrLf & _
           ",@Cambio= [Cambio]" & vbCrLf & _
           ",@Descto1= [Descto1]" & vbCrLf & _
           ",@Descto2= [Descto2]" & vbCrLf & _
           ",@TotalPrd= [TotalPrd]" & vbCrLf & _
           ",@TotalSrv= [TotalSrv]" & vbCrLf & _
           ",@OrdenC= [OrdenC]" & vbCrLf & _
           ",@CodOper= [CodOper]" & vbCrLf & _
           ",@Notas1= [Notas1]" & vbCrLf & _
           ",@Notas2= [Notas2]" & vbCrLf & _
           ",@Notas3= [Notas3]" & vbCrLf & _
           ",@Notas4= [Notas4]" & vbCrLf & _
           ",@Notas5= [Notas5]" & vbCrLf & _
           ",@Notas6= [Notas6]" & vbCrLf & _
           ",@Notas7= [Notas7]" & vbCrLf & _
           ",@Notas8= [Notas8]" & vbCrLf & _
           ",@Notas9= [Notas9]" & vbCrLf & _
           ",@Notas10= [Notas10]" & vbCrLf & _
           ",@FactorDivisas= [FactorDivisas]" & vbCrLf & _
           ",@MtoIGTF= [MtoIGTF]" & vbCrLf & _
           ",@BaseIGTFDivisa= [BaseIGTFDivisa]" & vbCrLf & _
           ",@MtoDivisa= [MtoDivisa]" & vbCrLf & _
           ",@FechaIGTF= [FechaIGTF]" & vbCrLf & _
           ",@ImpuestoD= [ImpuestoD]" & vbCrLf & _
           ",@NroUnicoTrans= [NroUnicoTrans]" & vbCrLf & _
           ",@Picking= [Picking]" & vbCrLf & _
           ",@OFechaE = [OFechaE]" & vbCrLf & _
           ",@OCodEsta = [OCodEsta]" & vbCrLf & _
           ",@OCodUsua = [OCodUsua]" & vbCrLf & _
           ",@OTipo = [OTipo]" & vbCrLf & _
           ",@ONumero = [ONumero]" & vbCrLf & _
           ",@LOG_NRO_PLAN_CARGA = [LOG_NRO_PLAN_CARGA]" & vbCrLf & _
           ",@DiasCredito = DATEDIFF(day, FechaE, FechaV)" & vbCrLf & vbCrLf & vbCrLf & _
           "       FROM [dbo].[SAFACT]" & vbCrLf & _
           "       WHERE NUMEROD = @NUMEROD AND TIPOFAC = @TIPOFAC" & vbCrLf & vbCrLf & _
           "SET @NroUnicoCxC = 0" & vbCrLf & vbCrLf & _
           "if @TIPOFAC = 'A'" & vbCrLf & _
           "BEGIN " & vbCrLf & _
           "SELECT @NroUnicoCxC = NroUnico from saacxc where tipocxc = '10' and numerod = @Numerod" & vbCrLf & _
           "END" & vbCrLf & _
           "if @TIPOFAC = 'C'" & vbCrLf & _
           "BEGIN " & vbCrLf & _
           "SELECT @NroUnicoCxC = NroUnico from saacxc where tipocxc = '11' and numerod = @Numerod" & vbCrLf & _
           "END" & vbCrLf & vbCrLf
        Dim cmd As SqlCommand
        ' The command runs on the connection argument, not on the Conexion field, so the caller
        ' decides which open connection is used.
        cmd = New SqlCommand(consulta, conexion)

        With cmd.Parameters
            ' The two inputs carry the document number and type; every other parameter is declared
            ' Output and sized to receive one column.
            .Add(New SqlParameter("@Numerod", SqlDbType.NVarChar)).Value = numero
            .Add(New SqlParameter("@TipoFac", SqlDbType.NVarChar)).Value = tipo
            .Add(New SqlParameter("@NroUnico", SqlDbType.Int, 2)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@NroCtrol", SqlDbType.NVarChar, 20)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@CodEsta", SqlDbType.NVarChar, 10)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@CodUsua", SqlDbType.NVarChar, 10)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Signo", SqlDbType.Int, 2)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@FechaT", SqlDbType.DateTime, 8)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@NumeroR", SqlDbType.NVarChar, 20)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@NumeroF", SqlDbType.NVarChar, 40)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@NumeroZ", SqlDbType.NVarChar, 10)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Factor", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@MontoMEx", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@CodClie", SqlDbType.NVarChar, 15)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@CodVend", SqlDbType.NVarChar, 10)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@CodUbic", SqlDbType.NVarChar, 10)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Descrip", SqlDbType.NVarChar, 60)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Direc1", SqlDbType.NVarChar, 60)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Direc2", SqlDbType.NVarChar, 60)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Telef", SqlDbType.NVarChar, 30)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@ID3", SqlDbType.NVarChar, 25)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Monto", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@MtoTax", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Fletes", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@TGravable", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@TExento", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@CostoPrd", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@CostoSrv", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@DesctoP", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@FechaI", SqlDbType.DateTime, 8)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@FechaE", SqlDbType.DateTime, 8)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@FechaV", SqlDbType.DateTime, 8)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@MtoTotal", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Contado", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Credito", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@CancelI", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@CancelA", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@CancelE", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@CancelC", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@CancelT", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@CancelG", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@CancelP", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Cambio", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Descto1", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Descto2", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@TotalPrd", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@TotalSrv", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@OrdenC", SqlDbType.NVarChar, 30)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@CodOper", SqlDbType.NVarChar, 10)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Notas1", SqlDbType.NVarChar, 60)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Notas2", SqlDbType.NVarChar, 60)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Notas3", SqlDbType.NVarChar, 60)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Notas4", SqlDbType.NVarChar, 60)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Notas5", SqlDbType.NVarChar, 60)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Notas6", SqlDbType.NVarChar, 60)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Notas7", SqlDbType.NVarChar, 60)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Notas8", SqlDbType.NVarChar, 60)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Notas9", SqlDbType.NVarChar, 60)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Notas10", SqlDbType.NVarChar, 60)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@FactorDivisas", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@MtoIGTF", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@BaseIGTFDivisa", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@MtoDivisa", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@FechaIGTF", SqlDbType.DateTime, 8)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@ImpuestoD", SqlDbType.Decimal, 13)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@NroUnicoTrans", SqlDbType.NVarChar, 25)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@Picking", SqlDbType.Int, 2)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@OFechaE", SqlDbType.DateTime, 8)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@OCodEsta", SqlDbType.NVarChar, 20)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@OCodUsua", SqlDbType.NVarChar, 30)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@OTipo", SqlDbType.NVarChar, 1)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@ONumero", SqlDbType.NVarChar, 20)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@LOG_NRO_PLAN_CARGA", SqlDbType.NVarChar, 25)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@NroUnicoCxC", SqlDbType.Int, 2)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@DiasCredito", SqlDbType.Int, 2)).Direction = ParameterDirection.Output
        End With

        ' Output decimals need Precision and Scale set, because the values come back rounded to
        ' the scale given here: four decimals for amounts and six for Factor. A new amount
        ' parameter needs both a Precision line and a Scale line.
        cmd.Parameters("@Factor").Precision = 28
        cmd.Parameters("@MontoMEx").Precision = 28
        cmd.Parameters("@Monto").Precision = 28
        cmd.Parameters("@MtoTax").Precision = 28
        cmd.Parameters("@Fletes").Precision = 28
        cmd.Parameters("@TGravable").Precision = 28
        cmd.Parameters("@TExento").Precision = 28
        cmd.Parameters("@CostoPrd").Precision = 28
        cmd.Parameters("@CostoSrv").Precision = 28
        cmd.Parameters("@DesctoP").Precision = 28
        cmd.Parameters("@MtoTotal").Precision = 28
        cmd.Parameters("@Contado").Precision = 28
        cmd.Parameters("@Credito").Precision = 28
        cmd.Parameters("@CancelI").Precision = 28
        cmd.Parameters("@CancelA").Precision = 28
        cmd.Parameters("@CancelE").Precision = 28
        cmd.Parameters("@CancelC").Precision = 28
        cmd.Parameters("@CancelT").Precision = 28
        cmd.Parameters("@CancelG").Precision = 28
        cmd.Parameters("@CancelP").Precision = 28
        cmd.Parameters("@Cambio").Precision = 28
        cmd.Parameters("@Descto1").Precision = 28
        cmd.Parameters("@Descto2").Precision = 28
        cmd.Parameters("@TotalPrd").Precision = 28
        cmd.Parameters("@TotalSrv").Precision = 28
        cmd.Parameters("@FactorDivisas").Precision = 28
        cmd.Parameters("@MtoIGTF").Precision = 28
        cmd.Parameters("@BaseIGTFDivisa").Precision = 28
        cmd.Parameters("@MtoDivisa").Precision = 28
        cmd.Parameters("@ImpuestoD").Precision = 28
        cmd.Parameters("@Factor").Scale = 6
        cmd.Parameters("@MontoMEx").Scale = 4
        cmd.Parameters("@Monto").Scale = 4
        cmd.Parameters("@MtoTax").Scale = 4
        cmd.Parameters("@Fletes").Scale = 4
        cmd.Parameters("@TGravable").Scale = 4
        cmd.Parameters("@TExento").Scale = 4
        cmd.Parameters("@CostoPrd").Scale = 4
        cmd.Parameters("@CostoSrv").Scale = 4
        cmd.Parameters("@DesctoP").Scale = 4
        cmd.Parameters("@MtoTotal").Scale = 4
        cmd.Parameters("@Contado").Scale = 4
        cmd.Parameters("@Credito").Scale = 4
        cmd.Parameters("@CancelI").Scale = 4
        cmd.Parameters("@CancelA").Scale = 4
        cmd.Parameters("@CancelE").Scale = 4
        cmd.Parameters("@CancelC").Scale = 4
        cmd.Parameters("@CancelT").Scale = 4
        cmd.Parameters("@CancelG").Scale = 4
        cmd.Parameters("@CancelP").Scale = 4
        cmd.Parameters("@Cambio").Scale = 4
        cmd.Parameters("@Descto1").Scale = 4
        cmd.Parameters("@Descto2").Scale = 4
        cmd.Parameters("@TotalPrd").Scale = 4
        cmd.Parameters("@TotalSrv").Scale = 4
        cmd.Parameters("@FactorDivisas").Scale = 4
        cmd.Parameters("@MtoIGTF").Scale = 4
        cmd.Parameters("@BaseIGTFDivisa").Scale = 4
        cmd.Parameters("@MtoDivisa").Scale = 4
        cmd.Parameters("@ImpuestoD").Scale = 4
        ' 0 removes the command timeout, so a blocked SAFACT read waits until it completes.
        cmd.CommandTimeout = 0
        Try
            ' ExecuteNonQuery runs the batch; the output values can be read from cmd.Parameters
            ' only after it returns.
            cmd.ExecuteNonQuery()
            DOCUMENTO.Numerod = numero
            DOCUMENTO.TipoFac = tipo
            ' Direct assignments like this convert the Object value at run time and succeed when
            ' the column held a value.
            DOCUMENTO.NroUnico = cmd.Parameters("@NroUnico").Value
            DOCUMENTO.NroUnicoCxC = cmd.Parameters("@NroUnicoCxC").Value

            Try
                ' The wrapped form turns a DBNull output, which cannot convert to String, into an
                ' empty string.
                DOCUMENTO.NroCtrol = cmd.Parameters("@NroCtrol").Value
            Catch ex As Exception
                DOCUMENTO.NroCtrol = ""
            End Try

            DOCUMENTO.CodEsta = cmd.Parameters("@CodEsta").Value
            DOCUMENTO.CodUsua = cmd.Parameters("@CodUsua").Value
            DOCUMENTO.Signo = cmd.Parameters("@Signo").Value
            DOCUMENTO.FechaT = cmd.Parameters("@FechaT").Value

            Try
                DOCUMENTO.NumeroR = cmd.Parameters("@NumeroR").Value
            Catch ex As Exception
                DOCUMENTO.NumeroR = ""
            End Try

            Try
                DOCUMENTO.NumeroF = cmd.Parameters("@NumeroF").Value
            Catch ex As Exception
                DOCUMENTO.NumeroF = ""
            End Try

            Try
                DOCUMENTO.NumeroZ = cmd.Parameters("@NumeroZ").Value
            Catch ex As Exception
                DOCUMENTO.NumeroZ = ""
            End Try


            ' Amounts arrive with the scale set above, so Factor keeps six decimals and the others
            ' keep four.
            DOCUMENTO.Factor = cmd.Parameters("@Factor").Value
            DOCUMENTO.MontoMex = cmd.Parameters("@MontoMEx").Value
            DOCUMENTO.CodClie = cmd.Parameters("@CodClie").Value
            DOCUMENTO.CodVend = cmd.Parameters("@CodVend").Value
            DOCUMENTO.CodUbic = cmd.Parameters("@CodUbic").Value
            DOCUMENTO.Descrip = cmd.Parameters("@Descrip").Value
            Try
                DOCUMENTO.Direc1 = cmd.Parameters("@Direc1").Value
            Catch ex As Exception
                DOCUMENTO.Direc1 = ""
            End Try

            Try
                DOCUMENTO.Direc2 = cmd.Parameters("@Direc2").Value
            Catch ex As Exception
                DOCUMENTO.Direc2 = ""
            End Try

            Try
                DOCUMENTO.Telef = cmd.Parameters("@Telef").Value
            Catch ex As Exception
                DOCUMENTO.Telef = ""
            End Try

            DOCUMENTO.ID3 = cmd.Parameters("@ID3").Value
            DOCUMENTO.Monto = cmd.Parameters("@Monto").Value
            DOCUMENTO.MtoTax = cmd.Parameters("@MtoTax").Value
            DOCUMENTO.Fletes = cmd.Parameters("@Fletes").Value
            DOCUMENTO.TGravable = cmd.Parameters("@TGravable").Value
            DOCUMENTO.TExento = cmd.Parameters("@TExento").Value
            DOCUMENTO.CostoPrd = cmd.Parameters("@CostoPrd").Value
            DOCUMENTO.CostoSrv = cmd.Parameters("@CostoSrv").Value
            DOCUMENTO.DesctoP = cmd.Parameters("@DesctoP").Value
            DOCUMENTO.FechaI = cmd.Parameters("@FechaI").Value
            DOCUMENTO.FechaE = cmd.Parameters("@FechaE").Value
            DOCUMENTO.FechaV = cmd.Parameters("@FechaV").Value
            DOCUMENTO.MtoTotal = cmd.Parameters("@MtoTotal").Value
            DOCUMENTO.Contado = cmd.Parameters("@Contado").Value
            DOCUMENTO.Credito = cmd.Parameters("@Credito").Value
            DOCUMENTO.CancelI = cmd.Parameters("@CancelI").Value
            DOCUMENTO.CancelA = cmd.Parameters("@CancelA").Value
            DOCUMENTO.CancelE = cmd.Parameters("@CancelE").Value
            DOCUMENTO.CancelC = cmd.Parameters("@CancelC").Value
            DOCUMENTO.CancelT = cmd.Parameters("@CancelT").Value
            DOCUMENTO.CancelG = cmd.Parameters("@CancelG").Value
            DOCUMENTO.CancelP = cmd.Parameters("@CancelP").Value
            DOCUMENTO.Cambio = cmd.Parameters("@Cambio").Value
            DOCUMENTO.Descto1 = cmd.Parameters("@Descto1").Value
            DOCUMENTO.Descto2 = cmd.Parameters("@Descto2").Value
            DOCUMENTO.TotalPrd = cmd.Parameters("@TotalPrd").Value
            DOCUMENTO.TotalSrv = cmd.Parameters("@TotalSrv").Value
            Try
                DOCUMENTO.OrdenC = cmd.Parameters("@OrdenC").Value
            Catch ex As Exception
                DOCUMENTO.OrdenC = ""
            End Try

            Try
                DOCUMENTO.CodOper = cmd.Parameters("@CodOper").Value
            Catch ex As Exception
                DOCUMENTO.CodOper = ""
            End Try

            Try
                DOCUMENTO.Notas1 = cmd.Parameters("@Notas1").Value
            Catch ex As Exception
                DOCUMENTO.Notas1 = ""
            End Try

            Try
                DOCUMENTO.Notas2 = cmd.Parameters("@Notas2").Value
            Catch ex As Exception
                DOCUMENTO.Notas2 = ""
            End Try

            Try
                DOCUMENTO.Notas3 = cmd.Parameters("@Notas3").Value
            Catch ex As Exception
                DOCUMENTO.Notas3 = ""
            End Try

            Try
                DOCUMENTO.Notas4 = cmd.Parameters("@Notas4").Value
            Catch ex As Exception
                DOCUMENTO.Notas4 = ""
            End Try

            Try
                DOCUMENTO.Notas5 = cmd.Parameters("@Notas5").Value
            Catch ex As Exception
                DOCUMENTO.Notas5 = ""
            End Try

            Try
                DOCUMENTO.Notas6 = cmd.Parameters("@Notas6").Value
            Catch ex As Exception
                DOCUMENTO.Notas6 = ""
            End Try

            Try
                DOCUMENTO.Notas7 = cmd.Parameters("@Notas7").Value
            Catch ex As Exception
                DOCUMENTO.Notas7 = ""
            End Try

            Try
                DOCUMENTO.Notas8 = cmd.Parameters("@Notas8").Value
            Catch ex As Exception
                DOCUMENTO.Notas8 = ""
            End Try

            Try
                DOCUMENTO.Notas9 = cmd.Parameters("@Notas9").Value
            Catch ex As Exception
                DOCUMENTO.Notas9 = ""
            End Try

            Try
                DOCUMENTO.Notas10 = cmd.Parameters("@Notas10").Value
            Catch ex As Exception
                DOCUMENTO.Notas10 = ""
            End Try

            Try
                DOCUMENTO.OFechaE = cmd.Parameters("@OFechaE").Value
            Catch ex As Exception
                ' When the origin date cannot be converted, the document's own emission date is
                ' used in its place.
                DOCUMENTO.OFechaE = cmd.Parameters("@FechaE").Value
            End Try

            Try
                DOCUMENTO.OCodUsua = cmd.Parameters("@OCodUsua").Value
            Catch ex As Exception
                DOCUMENTO.OCodUsua = ""
            End Try

            Try
                DOCUMENTO.OCodEsta = cmd.Parameters("@OCodEsta").Value
            Catch ex As Exception
                DOCUMENTO.OCodEsta = ""
            End Try

            Try
                DOCUMENTO.OTipo = cmd.Parameters("@OTipo").Value
            Catch ex As Exception
                DOCUMENTO.OTipo = ""
            End Try

            Try
                DOCUMENTO.ONumero = cmd.Parameters("@ONumero").Value
            Catch ex As Exception
                DOCUMENTO.ONumero = ""
            End Try

            Try
                DOCUMENTO.LOG_NRO_PLAN_CARGA = cmd.Parameters("@LOG_NRO_PLAN_CARGA").Value
            Catch ex As Exception
                DOCUMENTO.LOG_NRO_PLAN_CARGA = ""
            End Try

            ' Like the other amounts, these IGTF and currency fields are assigned without a
            ' fallback.
            DOCUMENTO.FactorDivisas = cmd.Parameters("@FactorDivisas").Value
            DOCUMENTO.MtoIGTF = cmd.Parameters("@MtoIGTF").Value
            DOCUMENTO.BaseIGTFDivisa = cmd.Parameters("@BaseIGTFDivisa").Value
            DOCUMENTO.MtoDivisa = cmd.Parameters("@MtoDivisa").Value
            Try
                DOCUMENTO.FechaIGTF = cmd.Parameters("@FechaIGTF").Value
            Catch ex As Exception
                ' FechaIGTF falls back to the emission date in the same way OfechaE does above.
                DOCUMENTO.FechaIGTF = cmd.Parameters("@FechaE").Value
            End Try

            DOCUMENTO.ImpuestoD = cmd.Parameters("@ImpuestoD").Value

            Try
                DOCUMENTO.NroUnicoTrans = cmd.Parameters("@NroUnicoTrans").Value
            Catch ex As Exception
                ' An empty NroUnicoTrans still yields a usable file name in GenerarFacturas.
                DOCUMENTO.NroUnicoTrans = ""
            End Try

            DOCUMENTO.Picking = cmd.Parameters("@Picking").Value
            ' The day count computed in the batch arrives as an Int output.
            DOCUMENTO.DiasCredito = cmd.Parameters("@DiasCredito").Value


        Catch ex As SqlClient.SqlException
            ' When the batch fails, no header is returned, and GenerarFacturas leaves the document
            ' pending.
            Return Nothing
        End Try

        ' Reached only after every assignment above has succeeded without a SqlException.
        Return DOCUMENTO

    End Function

#End Region

End Class
