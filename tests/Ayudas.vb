Imports System.Text.RegularExpressions
Imports System.Threading

' Helpers that the tests share: the service started under mono-service with settings of its own,
' and the entries that Mono writes as files when MONO_EVENTLOG_TYPE is local:FOLDER.
Public Module Ayudas

    ''' <summary>
    ''' The tests' build output, where the service's executable and config and SqlServer.exe are
    ''' found. Raiz climbs four folders up from it and is used to locate stubs/advapi32.
    ''' </summary>
    Public ReadOnly Salida As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Raiz As String = Path.GetFullPath(Path.Combine(Salida, "..", "..", "..", ".."))

    Public Function CarpetaTemporal() As String
        ' A GUID in "N" format is 32 hex digits without hyphens, so each call creates a new folder
        ' of its own.
        Dim carpeta = Path.Combine(Path.GetTempPath(), "superspooler-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(carpeta)
        Return carpeta
    End Function

    Public Function PuertoLibre() As Integer
        ' Binding port 0 makes the system choose a free loopback port. The listener is stopped at
        ' once so that the caller can bind that port itself.
        Dim escucha As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        escucha.Start()
        PuertoLibre = CType(escucha.LocalEndpoint, Net.IPEndPoint).Port
        escucha.Stop()
    End Function

    ' The messages of the log's entries, oldest first; a file that Mono has created but not yet
    ' written is left out.
    Public Function Entradas(carpetaRegistro As String) As String()
        ' The file names are parsed as integers, so 2.log sorts before 10.log, which a text sort
        ' would reverse. Each file is split at its "ReplacementStrings: n" line, and the part
        ' after that line, trimmed of NULs, spaces and line feeds, is the message.
        Dim carpeta = Path.Combine(carpetaRegistro, "SuperSpooler")
        If Not Directory.Exists(carpeta) Then Return New String() {}
        Return Directory.GetFiles(carpeta, "*.log").
            OrderBy(Function(f) CInt(Path.GetFileNameWithoutExtension(f))).
            Select(Function(f) Regex.Split(File.ReadAllText(f), "ReplacementStrings: \d+\n")).
            Where(Function(partes) partes.Length > 1).
            Select(Function(partes) partes(1).Trim(ChrW(0), " "c, ChrW(10))).
            ToArray()
    End Function

    Public Sub Esperar(condicion As Func(Of Boolean), segundos As Integer)
        ' The condition is checked every 200 ms, and always at least once, even with segundos at
        ' 0. The method throws only after a failed check made past the limit.
        Dim limite = DateTime.Now.AddSeconds(segundos)
        While Not condicion()
            If DateTime.Now > limite Then Throw New TimeoutException("La condición no se cumplió en " & segundos & " s")
            Thread.Sleep(200)
        End While
    End Sub

    ' My.Settings, changed for the passes that the tests run in this process.
    Public Sub Ajustar(nombre As String, valor As Object)
        ' The service assembly's settings object is reached by reflection through its Default
        ' property. A value set through the SettingsBase indexer stays in this process and is not
        ' saved, so it does not reach a service started by ServicioEnMono, which reads its own
        ' config file.
        Dim ajustes = GetType(SuperSpoolerService.Service1).Assembly.GetType("SuperSpoolerService.My.MySettings").GetProperty("Default").GetValue(Nothing)
        CType(ajustes, Configuration.SettingsBase)(nombre) = valor
    End Sub

    ' An item line of the spool file, the numbers written with a point.
    Public Function LineaDeItem(descripcion As String, codigo As String, cantidad As String, precio As String, iva As String) As String
        ' The line has fixed widths: descripcion 40 left-aligned and codigo 14, then cantidad 8,
        ' precio 18 and iva 5 right-aligned, 90 characters in all. Padding happens before D
        ' replaces the point, so a one-character separator keeps the widths; for example, cantidad
        ' "2.5" becomes five spaces followed by "2,5" under a comma culture.
        Return descripcion.PadRight(40) & " " & codigo.PadRight(14) & " " & D(cantidad.PadLeft(8)) & "  " & D(precio.PadLeft(18)) & " " & D(iva.PadLeft(5))
    End Function

    ' The decimal separator of the process culture, which the padding functions use.
    Public Function D(valor As String) As String
        Return valor.Replace(".", Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
    End Function

End Module

' SuperSpoolerService.exe in a folder of its own, its settings changed as given, run by mono-service.
Public Class ServicioEnMono
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own temporary folder, so the copied service, its config, its lock
    ''' file and its event log are not shared between tests.
    ''' </summary>
    Public ReadOnly Carpeta As String = CarpetaTemporal()
    Public ReadOnly Registro As String = Path.Combine(Carpeta, "eventlog")
    Public ReadOnly Proceso As Process
    Private ReadOnly errores As New Text.StringBuilder

    Public Sub New(ajustes As Dictionary(Of String, String))
        File.Copy(Path.Combine(Salida, "SuperSpoolerService.exe"), Path.Combine(Carpeta, "SuperSpoolerService.exe"))
        Dim config = XDocument.Load(Path.Combine(Salida, "SuperSpoolerService.exe.config"))
        ' Only settings already present in the copied config are changed; a key that matches no
        ' setting element is ignored.
        For Each ajuste In config.Descendants("setting").Where(Function(s) ajustes.ContainsKey(s.@name))
            ajuste.<value>.Value = ajustes(ajuste.@name)
        Next
        config.Save(Path.Combine(Carpeta, "SuperSpoolerService.exe.config"))
        ' --no-daemon keeps mono-service in the foreground, so Proceso can be signalled and killed
        ' directly. The lock file is created in Carpeta.
        Dim inicio As New ProcessStartInfo("mono-service", "--no-daemon -l:servicio.lock SuperSpoolerService.exe") With {
            .WorkingDirectory = Carpeta, .UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True}
        ' Event log entries are written as files under Registro, which Entradas reads.
        ' LD_LIBRARY_PATH points native library loading at stubs/advapi32.
        inicio.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Registro
        inicio.EnvironmentVariables("LD_LIBRARY_PATH") = Path.Combine(Raiz, "stubs", "advapi32")
        Proceso = Process.Start(inicio)
        ' Standard error lines arrive on another thread, so the handler and ErrorEstandar share
        ' the lock. The handler is attached before BeginErrorReadLine so that no line is missed.
        AddHandler Proceso.ErrorDataReceived, Sub(o, e)
                                                   SyncLock errores
                                                       errores.AppendLine(e.Data)
                                                   End SyncLock
                                               End Sub
        Proceso.BeginErrorReadLine()
    End Sub

    Public ReadOnly Property ErrorEstandar As String
        Get
            SyncLock errores
                Return errores.ToString()
            End SyncLock
        End Get
    End Property

    Public Function Entradas() As String()
        Return Ayudas.Entradas(Registro)
    End Function

    Public Sub Senal(nombre As String)
        ' For example, Senal("TERM") runs kill -TERM with the service's process id. Only the kill
        ' command is waited for, not the service's reaction to the signal.
        Process.Start("kill", "-" & nombre & " " & Proceso.Id).WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Proceso.HasExited Then Proceso.Kill()
        Proceso.WaitForExit()
    End Sub

End Class

' The SQL Server stand-in (stubs/SqlServer) on a free port, serving a new SQLite file.
Public Class ServidorSql
    Implements IDisposable

    ''' <summary>
    ''' This file is new and sits in its own folder, so the server, finding it absent, creates it
    ''' from schema.sql.
    ''' </summary>
    Public ReadOnly Archivo As String = Path.Combine(CarpetaTemporal(), "contabilidad.db")
    ''' <summary>
    ''' This is SQL Server's host,port form. The port is split off again below for the server's
    ''' command line.
    ''' </summary>
    Public ReadOnly Direccion As String = "127.0.0.1," & PuertoLibre()
    Private ReadOnly proceso As Process

    Public Sub New()
        Dim inicio As New ProcessStartInfo("mono", """" & Path.Combine(Salida, "SqlServer.exe") & """ """ & Archivo & """ " & Direccion.Split(","c)(1)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        proceso = Process.Start(inicio)
        ' ReadLine blocks until the server prints its first line, which it does after setting up
        ' the database and starting to listen, so the constructor returns only once connections
        ' can be made.
        Assert.StartsWith("Escuchando", proceso.StandardOutput.ReadLine())
    End Sub

    ' INSERT INTO tabla: the columns and values given in pairs.
    Public Sub Insertar(tabla As String, ParamArray columnasYValores() As Object)
        ' This writes straight to the SQLite file rather than through TDS, and each column name
        ' also serves as its parameter name. For example, Insertar("t", "a", 1, "b", "x") runs
        ' INSERT INTO t (a, b) VALUES (@a, @b).
        Using db As New SqliteConnection("Data Source=" & Archivo), cmd = db.CreateCommand()
            db.Open()
            Dim columnas = Enumerable.Range(0, columnasYValores.Length \ 2).Select(Function(i) CStr(columnasYValores(2 * i))).ToList()
            cmd.CommandText = "INSERT INTO " & tabla & " (" & String.Join(", ", columnas) & ") VALUES (@" & String.Join(", @", columnas) & ")"
            For i = 0 To columnas.Count - 1
                cmd.Parameters.AddWithValue("@" & columnas(i), columnasYValores(2 * i + 1))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Ejecutar(sentencia As String)
        Using db As New SqliteConnection("Data Source=" & Archivo), cmd = db.CreateCommand()
            db.Open()
            cmd.CommandText = sentencia
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        proceso.Kill()
        proceso.WaitForExit()
    End Sub

End Class
