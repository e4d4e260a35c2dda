' Maps rows of the ayuda_renovacion_linea table to objects and writes them back through MySQL
' commands. Each row ties an ayuda_economica_id and a libro_diario_id to an importe. The shared
' FillList functions run a SELECT over CAMPOS into a DataTable, and CargarLista and CargarFila
' turn each row into an object. Insert, Update, InsertUpdate and Delete share one pattern: open
' the connection if it is closed, then either use the caller's transaction or start, commit and
' roll back their own. The two navigation properties load their related objects on first read,
' using the session connection rather than a passed one.
Imports MySql.Data.MySqlClient

''' <summary>
''' Update and Delete find a line by the pair ayuda_economica_id and libro_diario_id, so that pair
''' acts as the row's identity here.
''' </summary>
Public Class ayuda_renovacion_linea
    Public Property ayuda_economica_id As Integer = 0
    Public Property libro_diario_id As Integer = 0
    Public Property importe As Decimal = 0
    ''' <summary>
    ''' No method reads or writes this to the database; only Clone copies it.
    ''' </summary>
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Cache for Libro_diario. Nothing means it has not been read yet.
    ''' </summary>
    Private _Libro_diario As libro_diario
    Public Property Libro_diario As libro_diario
        Get
            ' Once the cache is set it is never reloaded. If the getter first runs with
            ' libro_diario_id = 0, it caches an empty libro_diario. Setting libro_diario_id to 5
            ' afterwards still returns that empty object.
            If _Libro_diario Is Nothing Then
                _Libro_diario = New libro_diario
                ' With an id of 0 or less, the caller gets an empty object, never Nothing.
                If Me._libro_diario_id > 0 Then
                    _Libro_diario.FillBylibro_diario(Me._libro_diario_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Libro_diario
        End Get
        Set(value As libro_diario)
            ' Replaces only the cached object. libro_diario_id is left as it was, so Insert and
            ' Update still write the old id.
            _Libro_diario = value
        End Set
    End Property

    Private _Ayuda_renovacion As ayuda_renovacion
    Public Property Ayuda_renovacion As ayuda_renovacion
        Get
            ' Same lazy pattern as Libro_diario, keyed by ayuda_economica_id. A later change to
            ' the id does not refresh an object that is already cached.
            If _Ayuda_renovacion Is Nothing Then
                _Ayuda_renovacion = New ayuda_renovacion
                If Me._ayuda_economica_id > 0 Then
                    _Ayuda_renovacion.FillByayuda_renovacion(Me._ayuda_economica_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Ayuda_renovacion
        End Get
        Set(value As ayuda_renovacion)
            _Ayuda_renovacion = value
        End Set
    End Property

    ''' <summary>
    ''' Every SELECT in the class uses this list with the alias "a". CargarFila reads these exact
    ''' column names, so a new column must be added in both places.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "a.ayuda_economica_id,a.libro_diario_id,a.importe"
        End Get
    End Property

    Sub New()

    End Sub

    ''' <summary>
    ''' Reads the whole table with no filter. An empty table gives an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of ayuda_renovacion_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of ayuda_renovacion_linea)
            cmd.CommandText = "SELECT " + CAMPOS + " FROM ayuda_renovacion_linea a"
            cmd.Connection = _Conexion
            ' The adapter opens a closed connection for the Fill and closes it again. An already
            ' open connection stays open.
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns every line that points at the given libro_diario_id.
    ''' </summary>
    Public Shared Function FillListByLibro_diario(ByVal libro_diario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of ayuda_renovacion_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of ayuda_renovacion_linea)
            cmd.CommandText = "SELECT " + CAMPOS + " FROM ayuda_renovacion_linea a" + vbCrLf
            cmd.CommandText += "WHERE libro_diario_id = ?libro_diario_id"
            cmd.Parameters.AddWithValue("?libro_diario_id", libro_diario_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns every line of one ayuda_economica_id.
    ''' </summary>
    Public Shared Function FillListByAyuda_renovacion(ByVal ayuda_economica_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of ayuda_renovacion_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of ayuda_renovacion_linea)
            cmd.CommandText = "SELECT " + CAMPOS + " FROM ayuda_renovacion_linea a" + vbCrLf
            cmd.CommandText += "WHERE ayuda_economica_id = ?ayuda_economica_id"
            cmd.Parameters.AddWithValue("?ayuda_economica_id", ayuda_economica_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list the caller passes in and does not clear it first. The Count check only
    ''' skips the loop.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of ayuda_renovacion_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New ayuda_renovacion_linea
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As ayuda_renovacion_linea)
        ' DBNull becomes 0 for all three columns, so a 0 in the object can mean either zero or
        ' NULL in the row. Assigning the Object value straight to a typed property relies on
        ' implicit conversion.
        If Fila("ayuda_economica_id") IsNot DBNull.Value Then
            O.ayuda_economica_id = Fila("ayuda_economica_id")
        Else
            O.ayuda_economica_id = 0

        End If
        If Fila("libro_diario_id") IsNot DBNull.Value Then
            O.libro_diario_id = Fila("libro_diario_id")
        Else
            O.libro_diario_id = 0

        End If
        If Fila("importe") IsNot DBNull.Value Then
            O.importe = Fila("importe")
        Else
            O.importe = 0

        End If
    End Sub
    ''' <summary>
    ''' Filters only on ayuda_economica_id and loads the first returned row into Me. The query has
    ''' no ORDER BY. If no row matches, the fields keep their previous values.
    ''' </summary>
    Public Sub FillByayuda_renovacion_linea(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            cmd.CommandText = "SELECT " + CAMPOS + " FROM ayuda_renovacion_linea a WHERE ayuda_economica_id=?id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Copies the three columns and EstadoFila only. The cached related objects are not copied, so
    ''' the clone loads its own on first read.
    ''' </summary>
    Public Function Clone() As ayuda_renovacion_linea
        Dim O As New ayuda_renovacion_linea
        O.ayuda_economica_id = Me.ayuda_economica_id
        O.libro_diario_id = Me.libro_diario_id
        O.importe = Me.importe
        O.EstadoFila = Me.EstadoFila
        Return O
    End Function
    ''' <summary>
    ''' Returns ayuda_economica_id exactly as it was set before the call; no generated key is read
    ''' back.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim comando As New MySqlCommand
        Dim updater As New MySqlParameter
        Dim _tranLocal As MySqlTransaction
        Using (comando)
            ' The connection is opened here if needed but never closed by this method. The caller
            ' owns it.
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            ' The method commits or rolls back only a transaction it started itself. When the
            ' caller passes a transaction, committing it stays the caller's job.
            If _tran Is Nothing Then
                _tranLocal = _Conexion.BeginTransaction()
            Else
                _tranLocal = _tran
            End If
            With comando
                .Transaction = _tranLocal
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO ayuda_renovacion_linea (ayuda_economica_id,libro_diario_id,importe) VALUES " +
                    "(?ayuda_economica_id,?libro_diario_id,?importe)"
                    .Parameters.Add("?ayuda_economica_id", MySqlDbType.UInt32, 10).Value = Me.ayuda_economica_id
                    .Parameters.Add("?libro_diario_id", MySqlDbType.UInt32, 10).Value = Me.libro_diario_id
                    .Parameters.Add("?importe", MySqlDbType.Decimal, 10).Value = Me.importe
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then _tranLocal.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then _tranLocal.Rollback()
                    ' Rethrows as a plain Exception holding only the message. The original
                    ' exception type and inner details do not reach the caller.
                    Throw New Exception(ex.Message)
                End Try
                Return Me.ayuda_economica_id
            End With
        End Using
    End Function
    ''' <summary>
    ''' Writes importe only. It returns True whenever no exception occurs, even if no row matched
    ''' the key pair.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim comando As New MySqlCommand
        Dim updater As New MySqlParameter
        Dim _tranLocal As MySqlTransaction
        Using (comando)
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _tranLocal = _Conexion.BeginTransaction()
            Else
                _tranLocal = _tran
            End If
            With comando
                .Transaction = _tranLocal
                .Connection = _Conexion
                Try
                    ' Only importe is written. The line is matched by ayuda_economica_id and libro_diario_id.
                    .CommandText = "UPDATE ayuda_renovacion_linea SET " +
                    "importe=?importe" +
                    " WHERE ayuda_economica_id=?ayuda_economica_id AND libro_diario_id=?libro_diario_id"
                    .Parameters.Add("?ayuda_economica_id", MySqlDbType.UInt32, 10).Value = Me.ayuda_economica_id
                    .Parameters.Add("?libro_diario_id", MySqlDbType.UInt32, 10).Value = Me.libro_diario_id
                    .Parameters.Add("?importe", MySqlDbType.Decimal, 10).Value = Me.importe
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then _tranLocal.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then _tranLocal.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True

            End With
        End Using
    End Function
    ''' <summary>
    ''' Inserts the line, or, when the insert collides with an existing key, overwrites only
    ''' importe. Transaction handling is the same as in Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim comando As New MySqlCommand
        Dim updater As New MySqlParameter
        Dim _tranLocal As MySqlTransaction
        Using (comando)
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _tranLocal = _Conexion.BeginTransaction()
            Else
                _tranLocal = _tran
            End If
            With comando
                .Transaction = _tranLocal
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO ayuda_renovacion_linea (ayuda_economica_id,libro_diario_id,importe) VALUES " +
                   "(?ayuda_economica_id,?libro_diario_id,?importe)" + vbCrLf +
                   " ON DUPLICATE KEY UPDATE importe=?importe"
                    .Parameters.Add("?ayuda_economica_id", MySqlDbType.UInt32, 10).Value = Me.ayuda_economica_id
                    .Parameters.Add("?libro_diario_id", MySqlDbType.UInt32, 10).Value = Me.libro_diario_id
                    .Parameters.Add("?importe", MySqlDbType.Decimal, 10).Value = Me.importe
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then _tranLocal.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then _tranLocal.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' The return value is the command's LastInsertedId. When that is positive, it is
                ' also copied into ayuda_economica_id.
                If comando.LastInsertedId > 0 Then
                    Me.ayuda_economica_id = comando.LastInsertedId
                End If
                Return comando.LastInsertedId
            End With
        End Using
    End Function
    ''' <summary>
    ''' Removes the row matching both ids. It returns True whenever no exception occurs, even if
    ''' nothing was deleted.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim comando As New MySqlCommand
        Dim updater As New MySqlParameter
        Dim _tranLocal As MySqlTransaction
        Using (comando)
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _tranLocal = _Conexion.BeginTransaction()
            Else
                _tranLocal = _tran
            End If
            With comando
                .Transaction = _tranLocal
                .Connection = _Conexion
                Try
                    .CommandText = "DELETE FROM ayuda_renovacion_linea WHERE ayuda_economica_id=?ayuda_economica_id AND libro_diario_id=?libro_diario_id"
                    .Parameters.Add("?ayuda_economica_id", MySqlDbType.UInt32, 10).Value = Me.ayuda_economica_id
                    .Parameters.Add("?libro_diario_id", MySqlDbType.UInt32, 10).Value = Me.libro_diario_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then _tranLocal.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then _tranLocal.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        End Using
    End Function

    ''' <summary>
    ''' Goes through the Libro_diario property, so the first read may query the database on the
    ''' session connection.
    ''' </summary>
    Public ReadOnly Property vComprobante As String
        Get
            Return Libro_diario.comprobante
        End Get
    End Property

    ''' <summary>
    ''' Selects the lines of several ayudas in one query by writing the ids into an IN list. An
    ''' empty list runs no query and returns an empty result.
    ''' </summary>
    Public Shared Function FillListByAyudaIds(ByVal AyudasIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of ayuda_renovacion_linea)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of ayuda_renovacion_linea)
            If AyudasIds.Count > 0 Then
                Dim ListaDeIds As String = ""
                ' For ids 3 and 7 the loop builds "3,7,".
                For Each Id As Integer In AyudasIds
                    ListaDeIds = ListaDeIds & Id & ","
                Next
                ' Drops the trailing comma, so "3,7," becomes "3,7". The Count > 0 check
                ' guarantees there is always a comma to remove.
                ListaDeIds = ListaDeIds.Remove(ListaDeIds.Length - 1)
                With cmd
                    .CommandText = "SELECT " + CAMPOS + " FROM ayuda_renovacion_linea a " + vbCrLf +
                    " where a.ayuda_economica_id IN (" + ListaDeIds + ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

End Class
