' Maps rows of the MySQL table proyecto to objects of this class and writes those objects back.
' FillList and FillByproyecto run a SELECT built from CAMPOS and fill a DataTable. Each row then
' goes through CargarFila, which turns NULL columns into 0 or an empty string. Insert, Update,
' InsertUpdate and Delete open the connection if needed and either join the caller's transaction
' or start their own. They commit or roll back only a transaction they started themselves.
' EstadoFila is copied by Clone but never read or written by the database methods.
Imports MySql.Data.MySqlClient

Public Class proyecto

    Public Property id As Integer
    Public Property nombre As String
    Public Property ensamblado As String
#Region "Auxiliares"
    ''' <summary>
    ''' Backing field for EstadoFila, which holds the Char default until a caller sets it.
    ''' </summary>
    Dim _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property
#End Region

#Region "Funciones"

    ''' <summary>
    ''' The columns carry the alias p, so any query using CAMPOS must alias the table as p, as both
    ''' SELECTs do.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "p.id,p.nombre,p.ensamblado"
        End Get
    End Property

    ''' <summary>
    ''' These defaults match what CargarFila stores for NULL columns, and id 0 is what InsertUpdate
    ''' treats as having no id yet.
    ''' </summary>
    Sub New()
        id = 0
        nombre = ""
        ensamblado = ""
    End Sub

    ''' <summary>
    ''' Returns one object per row in server order, since there is no ORDER BY; an empty table gives
    ''' an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of proyecto)
        Using Comm As New MySqlCommand
            Dim _List As New List(Of proyecto)
            Comm.CommandText = "SELECT " + CAMPOS + " FROM proyecto p"
            Comm.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, _List)
            Return _List
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list it is given rather than replacing its contents.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of proyecto))
        If Dt.Rows.Count > 0 Then
            For Each Dr As DataRow In Dt.Rows
                Dim P As New proyecto
                CargarFila(Dr, P)
                Lista.Add(P)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Reads columns by name, so the table must contain id, nombre and ensamblado; values are
    ''' converted implicitly, so a numeric id column becomes Integer.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As proyecto)
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Fila("nombre") IsNot DBNull.Value Then
            O.nombre = Fila("nombre")
        Else
            O.nombre = ""
        End If
        If Fila("ensamblado") IsNot DBNull.Value Then
            O.ensamblado = Fila("ensamblado")
        Else
            O.ensamblado = ""
        End If
    End Sub
    ''' <summary>
    ''' Fills this object in place from the first matching row. If nothing matches, the fields keep
    ''' their previous values, so a fresh object keeps id 0.
    ''' </summary>
    Public Sub FillByproyecto(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            Comm.CommandText = "SELECT " + CAMPOS + " FROM proyecto p WHERE id=?id"
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("id", Id)
            Dim Da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Dr As DataRow
                Dr = Dt.Rows(0)
                CargarFila(Dr, Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Copies all four values into a new object; both copies are independent because strings are
    ''' immutable.
    ''' </summary>
    Public Function Clone() As proyecto
        Dim _copy As New proyecto
        _copy.id = Me.id
        _copy.nombre = Me.nombre
        _copy.ensamblado = Me.ensamblado
        _copy.EstadoFila = Me.EstadoFila
        Return _copy
    End Function
    ''' <summary>
    ''' The id column is left out so the server assigns it; the generated id is stored in Me.id and
    ''' returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Cmd As New MySqlParameter
        Dim _Resultado As Integer
        Dim _Transaccion As MySqlTransaction
        Using _cmmInsert As New MySqlCommand
            ' The connection is opened here if needed but never closed by this method, so it stays
            ' open afterwards.
            If _Conexion.State <> ConnectionState.Open Then : _Conexion.Open() : End If
            ' Only a transaction started on this line is committed or rolled back below; a
            ' passed-in transaction is left for the caller to finish.
            If IsNothing(_tran) Then _Transaccion = _Conexion.BeginTransaction Else _Transaccion = _tran
            _cmmInsert.Transaction = _Transaccion
            _cmmInsert.Connection = _Conexion
            Try
                _cmmInsert.CommandText = "INSERT INTO proyecto (nombre,ensamblado)" +
            " VALUES (?nombre,?ensamblado)"

                _cmmInsert.Parameters.Add("?nombre", MySqlDbType.VarChar, 60).Value = Me.nombre
                _cmmInsert.Parameters.Add("?ensamblado", MySqlDbType.VarChar, 20).Value = Me.ensamblado


                _cmmInsert.ExecuteNonQuery()
                If IsNothing(_tran) Then : _Transaccion.Commit()
                End If
            Catch ex As Exception
                If IsNothing(_tran) Then : _Transaccion.Rollback()
                End If
                ' Rethrows with only the message, so callers see a plain Exception.
                Throw New Exception(ex.Message)
            End Try
            ' Read after the Try, so it runs only when the insert succeeded.
            Me.id = _cmmInsert.LastInsertedId
            _Resultado = _cmmInsert.LastInsertedId
        End Using
        Return _Resultado
    End Function
    ''' <summary>
    ''' Writes nombre and ensamblado to the row whose id equals Me.id. Returns True whenever no
    ''' exception occurs, even if no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Cmd As New MySqlParameter
        Dim _Resultado As Boolean
        Dim _Transaccion As MySqlTransaction
        Using _cmmUpdate As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then : _Conexion.Open() : End If
            If IsNothing(_tran) Then _Transaccion = _Conexion.BeginTransaction Else _Transaccion = _tran
            _cmmUpdate.Transaction = _Transaccion
            _cmmUpdate.Connection = _Conexion
            Try
                _cmmUpdate.CommandText = "UPDATE proyecto SET nombre=?nombre,ensamblado=?ensamblado WHERE id=?id"
                _cmmUpdate.Parameters.Add("?id", MySqlDbType.UInt16, 3).Value = Me.id
                _cmmUpdate.Parameters.Add("?nombre", MySqlDbType.VarChar, 60).Value = Me.nombre
                _cmmUpdate.Parameters.Add("?ensamblado", MySqlDbType.VarChar, 20).Value = Me.ensamblado


                _cmmUpdate.ExecuteNonQuery()
                If IsNothing(_tran) Then : _Transaccion.Commit()
                End If
            Catch ex As Exception
                If IsNothing(_tran) Then : _Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            _Resultado = True
        End Using
        Return _Resultado
    End Function
    ''' <summary>
    ''' Upsert. An id of 0 is sent as NULL so the server generates one. A nonzero id either inserts
    ''' that id or, if the key already exists, updates the two text columns.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Resultado As Integer
        Dim _Cmd As New MySqlParameter
        Dim _Transaccion As MySqlTransaction
        Using _cmmInsert As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then : _Conexion.Open() : End If
            If IsNothing(_tran) Then _Transaccion = _Conexion.BeginTransaction Else _Transaccion = _tran
            _cmmInsert.Transaction = _Transaccion
            _cmmInsert.Connection = _Conexion
            Try
                ' The CR LF pair only splits the SQL text across two lines; MySQL treats it as
                ' whitespace.
                _cmmInsert.CommandText = "INSERT INTO proyecto (id,nombre,ensamblado) VALUES (?id,?nombre,?ensamblado)" + Chr(13) + Chr(10) +
                    " ON DUPLICATE KEY UPDATE nombre=?nombre,ensamblado=?ensamblado"
                _Cmd = _cmmInsert.Parameters.Add("?id", MySqlDbType.UInt16, 3)
                If Me.id = 0 Then _Cmd.Value = DBNull.Value Else _Cmd.Value = Me.id
                _Cmd = _cmmInsert.Parameters.Add("?nombre", MySqlDbType.VarChar, 60)
                _Cmd.Value = Me.nombre
                _Cmd = _cmmInsert.Parameters.Add("?ensamblado", MySqlDbType.VarChar, 20)
                _Cmd.Value = Me.ensamblado

                _cmmInsert.ExecuteNonQuery()
                If IsNothing(_tran) Then : _Transaccion.Commit()
                End If
            Catch ex As Exception
                If IsNothing(_tran) Then : _Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Me.id is replaced only when a positive id comes back, so a returned 0 leaves the
            ' known id in place. The raw LastInsertedId is returned, not Me.id.
            If _cmmInsert.LastInsertedId > 0 Then Me.id = _cmmInsert.LastInsertedId
            _Resultado = _cmmInsert.LastInsertedId
        End Using
        Return _Resultado
    End Function
    ''' <summary>
    ''' Deletes the row with Me.id and returns True even if no row matched; the object's fields are
    ''' left unchanged.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Cmd As New MySqlParameter
        Dim _Resultado As Boolean
        Dim _Transaccion As MySqlTransaction
        Using _cmmDelete As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then : _Conexion.Open() : End If
            If IsNothing(_tran) Then _Transaccion = _Conexion.BeginTransaction Else _Transaccion = _tran
            _cmmDelete.Transaction = _Transaccion
            _cmmDelete.Connection = _Conexion
            Try
                _cmmDelete.CommandText = "DELETE FROM proyecto WHERE id=?id"
                _cmmDelete.Parameters.Add("?id", MySqlDbType.UInt16, 3).Value = Me.id

                _cmmDelete.ExecuteNonQuery()
                If IsNothing(_tran) Then : _Transaccion.Commit()
                End If
            Catch ex As Exception
                If IsNothing(_tran) Then : _Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            _Resultado = True
        End Using
        Return _Resultado
    End Function
#End Region
End Class
