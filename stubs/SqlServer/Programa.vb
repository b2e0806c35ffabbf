' Stands in for SQL Server, which can't be had here: a TDS 7.4 listener on loopback that runs the
' service's T-SQL on one SQLite file through Mono.Data.Sqlite. Not SQL Server: only what the
' service's calls need.
'
'   mono SqlServer.exe ARCHIVO.db [PUERTO] [SCRIPT.sql ...]
'
' A new ARCHIVO.db is created from schema.sql (beside this program); the scripts run once at the
' start. One thread a connection.
Module Programa

    Sub Main(args() As String)
        Dim archivo = args(0)
        Dim puerto = If(args.Length > 1, CInt(args(1)), 1433)
        Dim nuevo = Not File.Exists(archivo)
        Using db = Sesion.Abrir(archivo)
            If nuevo Then Ejecutar(db, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")))
            For Each script In args.Skip(2)
                Ejecutar(db, File.ReadAllText(script))
            Next
        End Using

        Dim escucha As New TcpListener(IPAddress.Loopback, puerto)
        escucha.Start()
        Console.WriteLine("Escuchando en 127.0.0.1," & puerto & ", base de datos " & archivo)
        Do
            Dim cliente = escucha.AcceptTcpClient()
            Dim hilo As New Thread(Sub() Call New ConexionTds(cliente, archivo).Atender())
            hilo.IsBackground = True
            hilo.Start()
        Loop
    End Sub

    Private Sub Ejecutar(db As SqliteConnection, sql As String)
        Using cmd = db.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Module
