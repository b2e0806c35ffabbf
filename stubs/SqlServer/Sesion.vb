' Part of the SQL Server stand-in: runs the T-SQL that a connection sends on SQLite, by rules on
' statement forms: bracketed names and the dbo schema, TOP(n) in a select or a sub-select,
' DATEDIFF(day, a, b), variables (case-insensitive), SELECT @v = expr, ... FROM ...,
' SET @v = expr, IF cond BEGIN ... END, several statements in one batch. Anything else goes to
' SQLite as it is.

Public Class Columna
    Public Nombre As String
    Public Tipo As TipoTds
End Class

Public Class Resultado
    Public ReadOnly Columnas As New List(Of Columna)
    Public ReadOnly Filas As New List(Of Object())
End Class

Public Class Parametro
    Public Nombre As String
    Public Salida As Boolean
    Public Tipo As TipoTds
    Public Valor As Object
End Class

Public Class Sesion
    Implements IDisposable

    Private Shared ReadOnly Fichas As New Regex("--[^\n]*|'(?:[^']|'')*'|\[[^\]]*\]|@@?\w+|\d+(?:\.\d+)?|\w+|<>|<=|>=|!=|\S")
    Private Shared ReadOnly Comienzos As New HashSet(Of String) From {"SELECT", "SET", "IF", "BEGIN", "END", "INSERT", "UPDATE", "DELETE", ";"}

    Private ReadOnly db As SqliteConnection
    Private ReadOnly variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly tipos As New Dictionary(Of String, TipoTds)(StringComparer.OrdinalIgnoreCase)

    Public Shared Function Abrir(archivo As String) As SqliteConnection
        Dim conexion As New SqliteConnection("Data Source=" & archivo & ";Default Timeout=30")
        conexion.Open()
        Return conexion
    End Function

    Public Sub New(archivo As String)
        db = Abrir(archivo)
    End Sub

    Public Function Valor(nombre As String) As Object
        Return variables(nombre)
    End Function

    ' Runs a batch whose variables are the parameters given; returns its result sets.
    Public Function Ejecutar(texto As String, parametros As IEnumerable(Of Parametro)) As List(Of Resultado)
        variables.Clear()
        tipos.Clear()
        For Each p In parametros
            tipos(p.Nombre) = p.Tipo
            variables(p.Nombre) = p.Valor
        Next
        Dim resultados As New List(Of Resultado)
        Dim sentencias = Dividir(Fichas.Matches(texto).Cast(Of Match).Select(Function(m) m.Value).Where(Function(f) Not f.StartsWith("--")).ToList())
        Dim i = 0
        While i < sentencias.Count
            Dim s = sentencias(i)
            Dim despuesDeTop = If(s.Count > 2 AndAlso s(1).ToUpperInvariant() = "TOP", If(s(2) = "(", 5, 3), 1)
            Dim asigna = s.Count > despuesDeTop + 1 AndAlso s(despuesDeTop).StartsWith("@") AndAlso s(despuesDeTop + 1) = "="
            Select Case If(asigna AndAlso s(0).ToUpperInvariant() = "SELECT", "SELECT @", s(0).ToUpperInvariant())
                Case "BEGIN", "END", ";"
                Case "IF"
                    Dim condicion = {"CASE", "WHEN"}.Concat(s.Skip(1)).Concat({"THEN", "1", "ELSE", "0", "END"})
                    ' ELSE does not start a statement here, so it stays in the END statement
                    ' before it, and a BEGIN ... END block after ELSE runs whatever the condition
                    ' was. SQL Server runs an ELSE block only when the condition is not true.
                    If Convert.ToInt64(Evaluar(condicion)) = 0 Then i = FinDeBloque(sentencias, i + 1)
                Case "SET"
                    Asignar(s(1), Evaluar(s.Skip(3)))
                Case "SELECT @"
                    SeleccionarEnVariables(s, despuesDeTop)
                Case Else
                    Dim resultado = Consultar(s)
                    If resultado IsNot Nothing Then resultados.Add(resultado)
            End Select
            i += 1
        End While
        Return resultados
    End Function

    ' Cuts the tokens into statements: each starts with a keyword at depth 0, outside any CASE.
    Private Shared Function Dividir(fichas As List(Of String)) As List(Of List(Of String))
        Dim sentencias As New List(Of List(Of String))
        Dim actual As List(Of String) = Nothing
        Dim profundidad = 0, casos = 0
        For Each ficha In fichas
            Dim palabra = ficha.ToUpperInvariant()
            Dim propia = actual IsNot Nothing AndAlso
                ((palabra = "SET" AndAlso actual(0).ToUpperInvariant() = "UPDATE") OrElse (palabra = "SELECT" AndAlso actual(0).ToUpperInvariant() = "INSERT"))
            If actual Is Nothing OrElse (profundidad = 0 AndAlso casos = 0 AndAlso Comienzos.Contains(palabra) AndAlso Not propia) Then
                actual = New List(Of String)
                sentencias.Add(actual)
            End If
            actual.Add(ficha)
            Select Case palabra
                Case "(" : profundidad += 1
                Case ")" : profundidad -= 1
                Case "CASE" : casos += 1
                Case "END" : If casos > 0 Then casos -= 1
            End Select
        Next
        Return sentencias
    End Function

    ' The last statement of the block that starts at j: its END, or j itself without BEGIN.
    Private Shared Function FinDeBloque(sentencias As List(Of List(Of String)), j As Integer) As Integer
        Dim nivel = 0
        For k = j To sentencias.Count - 1
            Select Case sentencias(k)(0).ToUpperInvariant()
                Case "BEGIN" : nivel += 1
                Case "END" : nivel -= 1
            End Select
            If nivel = 0 Then Return k
        Next
        Return sentencias.Count
    End Function

    Private Function Evaluar(expresion As IEnumerable(Of String)) As Object
        Using cmd = Comando({"SELECT"}.Concat(expresion).ToList())
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Sub Asignar(nombre As String, valor As Object)
        Declarada(nombre)
        Dim tipo = tipos(nombre)
        If tipo.Codigo = TipoTds.NVARCHAR AndAlso tipo.Largo <> &HFFFF AndAlso Not IsDBNull(valor) Then
            Dim texto = Convert.ToString(valor, Globalization.CultureInfo.InvariantCulture)
            valor = texto.Substring(0, Math.Min(texto.Length, tipo.Largo \ 2))
        End If
        variables(nombre) = valor
    End Sub

    Private Sub Declarada(nombre As String)
        If Not variables.ContainsKey(nombre) Then Throw New InvalidOperationException("Must declare the scalar variable """ & nombre & """.")
    End Sub

    ' SELECT @a = x, @b = y FROM ...: the values of the last row; no row leaves the variables as
    ' they were.
    Private Sub SeleccionarEnVariables(s As List(Of String), k As Integer)
        Dim nombres As New List(Of String)
        Dim consulta = s.Take(k).ToList()
        Dim profundidad = 0
        Dim nuevoElemento = True
        While k < s.Count AndAlso Not (profundidad = 0 AndAlso s(k).ToUpperInvariant() = "FROM")
            If nuevoElemento Then
                nombres.Add(s(k))
                k += 2
                nuevoElemento = False
                Continue While
            End If
            If s(k) = "(" Then profundidad += 1
            If s(k) = ")" Then profundidad -= 1
            nuevoElemento = profundidad = 0 AndAlso s(k) = ","
            consulta.Add(s(k))
            k += 1
        End While
        consulta.AddRange(s.Skip(k))
        Dim ultima As Object() = Nothing
        Using cmd = Comando(consulta), lector = cmd.ExecuteReader()
            While lector.Read()
                ultima = New Object(lector.FieldCount - 1) {}
                lector.GetValues(ultima)
            End While
        End Using
        If ultima Is Nothing Then Return
        For n = 0 To nombres.Count - 1
            Asignar(nombres(n), ultima(n))
        Next
    End Sub

    Private Function Consultar(s As List(Of String)) As Resultado
        Using cmd = Comando(s), lector = cmd.ExecuteReader()
            If lector.FieldCount = 0 Then Return Nothing
            Dim resultado As New Resultado
            Dim declarados = Enumerable.Range(0, lector.FieldCount).Select(Function(c) lector.GetDataTypeName(c)).ToList()
            While lector.Read()
                Dim fila(lector.FieldCount - 1) As Object
                lector.GetValues(fila)
                resultado.Filas.Add(fila)
            End While
            For c = 0 To lector.FieldCount - 1
                Dim columna = c
                resultado.Columnas.Add(New Columna With {.Nombre = lector.GetName(c),
                                       .Tipo = TipoDeColumna(declarados(c), resultado.Filas.Select(Function(f) f(columna)))})
            Next
            Return resultado
        End Using
    End Function

    ' The column's declared type in the schema or, where it has none, the type of its values.
    Private Shared Function TipoDeColumna(declarado As String, valores As IEnumerable(Of Object)) As TipoTds
        Dim d = If(declarado, "").ToUpperInvariant()
        If d = "" Then
            Dim presentes = valores.Where(Function(v) Not IsDBNull(v)).ToList()
            d = If(presentes.Count = 0 OrElse presentes.Any(Function(v) TypeOf v Is String), "NVARCHAR",
                   If(presentes.All(Function(v) TypeOf v Is Long), "BIGINT", "FLOAT"))
        End If
        ' Every character column is described as NVARCHAR of 8000 bytes and every decimal column
        ' with precision 38, whatever the schema declares. SQL Server reports each column's
        ' declared length and precision.
        If d.Contains("CHAR") OrElse d.Contains("TEXT") Then Return New TipoTds With {.Codigo = TipoTds.NVARCHAR, .Largo = 8000}
        If d.Contains("DATE") OrElse d.Contains("TIME") Then Return New TipoTds With {.Codigo = TipoTds.DATETIMN, .Largo = 8}
        If d.Contains("DEC") OrElse d.Contains("NUM") OrElse d.Contains("MONEY") Then
            Dim escala = Regex.Match(d, ",\s*(\d+)")
            Return New TipoTds With {.Codigo = TipoTds.DECIMALN, .Largo = 17, .Precision = 38, .Escala = If(escala.Success, CByte(escala.Groups(1).Value), 0)}
        End If
        If d.Contains("BIGINT") Then Return New TipoTds With {.Codigo = TipoTds.INTN, .Largo = 8}
        If d.Contains("INT") Then Return New TipoTds With {.Codigo = TipoTds.INTN, .Largo = 4}
        Return New TipoTds With {.Codigo = TipoTds.FLTN, .Largo = 8}
    End Function

    ' The statement in SQLite's dialect, its variables bound as parameters.
    Private Function Comando(s As List(Of String)) As SqliteCommand
        Dim usadas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim cmd = db.CreateCommand()
        cmd.CommandText = Traducir(s, usadas)
        For Each nombre In usadas
            Declarada(nombre)
            cmd.Parameters.AddWithValue("@" & nombre.Substring(1).ToLowerInvariant(), variables(nombre))
        Next
        Return cmd
    End Function

    Private Shared Function Traducir(f As List(Of String), usadas As HashSet(Of String)) As String
        Dim salida As New StringBuilder
        Dim limites As New Dictionary(Of Integer, String)
        Dim profundidad = 0
        Dim i = 0
        While i < f.Count
            Dim palabra = f(i).ToUpperInvariant()
            If (palabra = "DBO" OrElse palabra = "[DBO]") AndAlso i + 1 < f.Count AndAlso f(i + 1) = "." Then
                i += 2
                Continue While
            End If
            If palabra = "SELECT" AndAlso i + 2 < f.Count AndAlso f(i + 1).ToUpperInvariant() = "TOP" Then
                ' TOP(n) becomes LIMIT n at the end of the same select.
                Dim parentesis = f(i + 2) = "("
                limites(profundidad) = f(i + If(parentesis, 3, 2))
                salida.Append("SELECT ")
                i += If(parentesis, 5, 3)
                Continue While
            End If
            If palabra = "DATEDIFF" Then
                ' DATEDIFF(day, a, b) counts the midnights crossed from a to b.
                Dim argumentos As New List(Of List(Of String)) From {New List(Of String)}
                Dim nivel = 0
                i += 2
                While nivel > 0 OrElse f(i) <> ")"
                    If f(i) = "(" Then nivel += 1
                    If f(i) = ")" Then nivel -= 1
                    If nivel = 0 AndAlso f(i) = "," Then argumentos.Add(New List(Of String)) Else argumentos.Last().Add(f(i))
                    i += 1
                End While
                ' Only the day datepart is taken here; DATEDIFF by month, year or any other part
                ' throws. SQL Server accepts those dateparts.
                If Not {"DAY", "DD", "D"}.Contains(argumentos(0)(0).ToUpperInvariant()) Then Throw New NotSupportedException("DATEDIFF solo por día")
                salida.Append("CAST(julianday(date(" & Traducir(argumentos(2), usadas) & ")) - julianday(date(" & Traducir(argumentos(1), usadas) & ")) AS INTEGER) ")
                i += 1
                Continue While
            End If
            If palabra = ")" Then
                If limites.ContainsKey(profundidad) Then salida.Append("LIMIT " & limites(profundidad) & " ")
                limites.Remove(profundidad)
                profundidad -= 1
            End If
            If palabra = "(" Then profundidad += 1
            If palabra.StartsWith("[") Then
                salida.Append("""" & f(i).Trim("["c, "]"c) & """ ")
            ElseIf palabra.StartsWith("@") Then
                usadas.Add(f(i))
                salida.Append("@" & f(i).Substring(1).ToLowerInvariant() & " ")
            ElseIf palabra = "." Then
                salida.Length -= 1
                salida.Append(".")
            Else
                salida.Append(f(i) & " ")
            End If
            i += 1
        End While
        If limites.ContainsKey(0) Then salida.Append("LIMIT " & limites(0))
        Return salida.ToString()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        db.Dispose()
    End Sub

End Class
