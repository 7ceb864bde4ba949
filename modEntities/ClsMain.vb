''' <summary>
''' Base de las clases del programa que leen la base de datos: la conexión abierta del
''' programa y la lectura de filas en entidades (cada columna va a la propiedad del mismo
''' nombre). Los valores van siempre como parámetros @p0, @p1...
''' </summary>
Public Class ClsMain
    Private Shared _conn As MySqlConnection

    ''' <summary>Transacción en curso: los comandos de la conexión del programa la toman.</summary>
    Public Shared Property Transaccion As MySqlTransaction

    ''' <summary>Abre la conexión del programa con la cadena de la configuración.</summary>
    Public Shared Sub Conectar(cadena As String)
        _conn = New MySqlConnection(cadena)
        _conn.Open()
    End Sub

    Public Shared ReadOnly Property getConn As MySqlConnection
        Get
            Return _conn
        End Get
    End Property

    Private Shared Function Comando(conn As MySqlConnection, sql As String, valores() As Object) As MySqlCommand
        Dim cmd As New MySqlCommand(sql, conn, If(conn Is _conn, Transaccion, Nothing))
        For i As Integer = 0 To valores.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, valores(i))
        Next
        Return cmd
    End Function

    Public Shared Function Leer(Of T As New)(conn As MySqlConnection, sql As String, ParamArray valores() As Object) As List(Of T)
        Dim lista As New List(Of T)
        Using cmd As MySqlCommand = Comando(conn, sql, valores), rd As MySqlDataReader = cmd.ExecuteReader()
            Dim props As PropertyInfo() = Enumerable.Range(0, rd.FieldCount).Select(Function(i) GetType(T).GetProperty(rd.GetName(i), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)).ToArray()
            While rd.Read()
                Dim o As New T
                For i As Integer = 0 To rd.FieldCount - 1
                    If props(i) IsNot Nothing AndAlso props(i).CanWrite AndAlso Not rd.IsDBNull(i) Then props(i).SetValue(o, Convert.ChangeType(rd.GetValue(i), props(i).PropertyType))
                Next
                lista.Add(o)
            End While
        End Using
        Return lista
    End Function

    ''' <summary>Lee las filas cuyo id está en la lista: el {0} del SQL es la lista de parámetros.</summary>
    Public Shared Function LeerPorIds(Of T As New)(conn As MySqlConnection, sql As String, ids As IEnumerable(Of Integer)) As List(Of T)
        Dim lista As List(Of Integer) = ids.Distinct().ToList()
        If lista.Count = 0 Then Return New List(Of T)
        Return Leer(Of T)(conn, String.Format(sql, String.Join(",", lista.Select(Function(x, i) "@p" & i))), lista.Cast(Of Object).ToArray())
    End Function

    Public Shared Function LeerId(Of T As New)(tabla As String, id As Integer) As T
        Return Leer(Of T)(getConn, "SELECT * FROM " & tabla & " WHERE id = @p0", id).FirstOrDefault()
    End Function

    ''' <summary>Lo que no se cargó todavía se lee la primera vez que se pide.</summary>
    Public Shared Function SiFalta(Of T As Class)(ByRef campo As T, leer As Func(Of T)) As T
        If campo Is Nothing Then campo = leer()
        Return campo
    End Function

    ''' <summary>Ejecuta una instrucción y devuelve el id que generó, si insertó.</summary>
    Public Shared Function Ejecutar(sql As String, ParamArray valores() As Object) As Integer
        Using cmd As MySqlCommand = Comando(getConn, sql, valores)
            cmd.ExecuteNonQuery()
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function
End Class
