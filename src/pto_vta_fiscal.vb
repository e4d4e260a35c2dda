' Maps rows of the MySQL table pto_vta_fiscal, keyed by pto_vta_id, to objects and writes them
' back. The shared readers build one SELECT from CAMPOS, fill a DataTable through
' MySqlDataAdapter, and turn each row into an object with CargarLista and CargarFila. The instance
' writers (Insert, Update, InsertUpdate, Delete) share one pattern. Each opens the connection if
' it is closed and leaves it open. Each either joins the caller's transaction or starts and
' finishes its own. Each maps empty strings and zero numbers to NULL.
Imports MySql.Data.MySqlClient
Public Class pto_vta_fiscal
    Private _pto_vta_id As Integer
    Public Property pto_vta_id() As Integer
        Get
            Return _pto_vta_id
        End Get
        Set(ByVal value As Integer)
            _pto_vta_id = value
        End Set
    End Property
    Private _marca As String
    Public Property marca() As String
        Get
            Return _marca
        End Get
        Set(ByVal value As String)
            _marca = value
        End Set
    End Property
    Private _modelo As Integer
    Public Property modelo() As Integer
        Get
            Return _modelo
        End Get
        Set(ByVal value As Integer)
            _modelo = value
        End Set
    End Property
    Private _baudios As Integer
    Public Property baudios() As Integer
        Get
            Return _baudios
        End Get
        Set(ByVal value As Integer)
            _baudios = value
        End Set
    End Property
    Private _transporte As String
    Public Property transporte() As String
        Get
            Return _transporte
        End Get
        Set(ByVal value As String)
            _transporte = value
        End Set
    End Property
    Private _puerto As Integer
    Public Property puerto() As Integer
        Get
            Return _puerto
        End Get
        Set(ByVal value As Integer)
            _puerto = value
        End Set
    End Property
    ''' <summary>
    ''' Neither the constructor nor any reader sets this row-state flag, so it keeps the Char
    ''' default (code point 0) until a caller assigns it; only Clone copies it.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property
    ''' <summary>
    ''' Cache for the related pto_vta; Clone leaves it out, so a copy loads its own on first access.
    ''' </summary>
    Private _Pto_vta As pto_vta
    Public Property Pto_vta() As pto_vta
        Get
            ' Loads lazily on the first read and then reuses the result; a later change to
            ' pto_vta_id does not refresh an object that is already cached.
            If _Pto_vta Is Nothing Then
                _Pto_vta = New pto_vta()
                ' With an id of 0 or less, the getter still returns and caches an empty pto_vta
                ' without a query, so later reads keep that empty object even after the id is set.
                If Me._pto_vta_id > 0 Then
                    _Pto_vta.FillBypto_vta(Me._pto_vta_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Pto_vta
        End Get
        Set(ByVal value As pto_vta)
            _Pto_vta = value
        End Set
    End Property
    ''' <summary>
    ''' All SELECTs use this list with the table aliased as p; the DataTable columns still carry the
    ''' bare names that CargarFila reads, so adding a column means changing both places.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "p.pto_vta_id,p.marca,p.modelo,p.baudios,p.transporte,p.puerto"
        End Get
    End Property
    ''' <summary>
    ''' Gives the same defaults that CargarFila uses for NULL columns, so a new object and a row of
    ''' NULLs look alike, and the writers would send both as NULLs.
    ''' </summary>
    Sub New()
        Me.pto_vta_id = 0
        Me.marca = ""
        Me.modelo = 0
        Me.baudios = 0
        Me.transporte = ""
        Me.puerto = 0
    End Sub
    ''' <summary>
    ''' Copies only the scalar fields plus EstadoFila; the copy shares no state with the source, and
    ''' its Pto_vta is fetched again on demand.
    ''' </summary>
    Public Function Clone() As pto_vta_fiscal
        Dim lc_objeto As New pto_vta_fiscal()
        lc_objeto.pto_vta_id = Me.pto_vta_id
        lc_objeto.marca = Me.marca
        lc_objeto.modelo = Me.modelo
        lc_objeto.baudios = Me.baudios
        lc_objeto.transporte = Me.transporte
        lc_objeto.puerto = Me.puerto
        lc_objeto.EstadoFila = Me.EstadoFila
        Return lc_objeto
    End Function
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of pto_vta_fiscal)
        Using Comm As New MySqlCommand()
            Dim _Lista As New List(Of pto_vta_fiscal)
            Comm.CommandText = "SELECT " + CAMPOS() + " FROM pto_vta_fiscal p"
            Comm.Connection = _Conexion
            Dim da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable()
            ' The adapter opens a closed connection for the fill and closes it afterwards; an
            ' already open connection is left open.
            da.Fill(Dt)
            CargarLista(Dt, _Lista)
            Return _Lista
        End Using
    End Function
    Public Shared Function FillListByPto_vta(ByVal pto_vta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pto_vta_fiscal)
        Using Comm As New MySqlCommand()
            Dim _Lista As New List(Of pto_vta_fiscal)
            ' The line break separates the alias p from the WHERE added below; without it the text
            ' would read "pWHERE" and the alias would change.
            Comm.CommandText = "SELECT " + CAMPOS() + " FROM pto_vta_fiscal p" & vbCrLf
            With Comm
                .CommandText &= "WHERE pto_vta_id = ?pto_vta_id"
                .Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
                .Connection = _Conexion
            End With
            Dim da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable()
            da.Fill(Dt)
            CargarLista(Dt, _Lista)
            Return _Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list it is given, so callers pass a new list; rows are added in the order the
    ''' DataTable holds them.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of pto_vta_fiscal))
        ' An empty result leaves the list untouched, and the caller gets an empty list, not
        ' Nothing.
        If Dt.Rows.Count = 0 Then
            Return
        End If
        For Each Fila As DataRow In Dt.Rows
            Dim O As New pto_vta_fiscal()
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    ''' <summary>
    ''' Each column is checked for DBNull on its own: NULL text becomes "" and NULL numbers become
    ''' 0. A non-null value is converted implicitly to the property type, and a value that cannot
    ''' convert throws.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As pto_vta_fiscal)
        If Fila("pto_vta_id") IsNot DBNull.Value Then
            O.pto_vta_id = Fila("pto_vta_id")
        Else
            O.pto_vta_id = 0
        End If
        If Fila("marca") IsNot DBNull.Value Then
            O.marca = Fila("marca")
        Else
            O.marca = ""
        End If
        If Fila("modelo") IsNot DBNull.Value Then
            O.modelo = Fila("modelo")
        Else
            O.modelo = 0
        End If
        If Fila("baudios") IsNot DBNull.Value Then
            O.baudios = Fila("baudios")
        Else
            O.baudios = 0
        End If
        If Fila("transporte") IsNot DBNull.Value Then
            O.transporte = Fila("transporte")
        Else
            O.transporte = ""
        End If
        If Fila("puerto") IsNot DBNull.Value Then
            O.puerto = Fila("puerto")
        Else
            O.puerto = 0
        End If
    End Sub

    ''' <summary>
    ''' Loads into the current object rather than returning a new one.
    ''' </summary>
    Public Sub FillBypto_vta_fiscal(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand()
            With Comm
                .CommandText = "SELECT " + CAMPOS() + " FROM pto_vta_fiscal p WHERE p.pto_vta_id=?pto_vta_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?pto_vta_id", Id)
            End With
            Dim da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable()
            da.Fill(Dt)
            ' When no row matches, the object keeps whatever values it had before the call; it is
            ' not reset.
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Returns the object's pto_vta_id after the insert. This is either the caller's own id or, if
    ''' the driver reports a generated key, that key.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Param As New MySqlParameter
        Dim objSTran As MySqlTransaction
        Using Comm As New MySqlCommand
            ' The connection is opened here but never closed by this method, so the caller owns
            ' its lifetime.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            ' A transaction passed in belongs to the caller, who must commit or roll back; only a
            ' transaction started here is committed or rolled back here.
            If _tran Is Nothing Then
                objSTran = _Conexion.BeginTransaction()
            Else
                objSTran = _tran
            End If

            Comm.Transaction = objSTran
            Comm.Connection = _Conexion

            Try

                Comm.CommandText = "INSERT INTO pto_vta_fiscal (pto_vta_id,marca,modelo,baudios,transporte,puerto) VALUES (?pto_vta_id,?marca,?modelo,?baudios,?transporte,?puerto)"
                ' The id is always sent, even when it is 0; only the optional columns below are
                ' turned into NULL.
                Param = Comm.Parameters.Add("?pto_vta_id", MySqlDbType.UInt16, 3)
                Param.Value = Me.pto_vta_id
                Param = Comm.Parameters.Add("?marca", MySqlDbType.VarChar, 60)
                ' An empty marca is stored as NULL, so NULL and "" cannot be told apart after a
                ' reload through CargarFila.
                If Me.marca = "" Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.marca
                End If
                Param = Comm.Parameters.Add("?modelo", MySqlDbType.UInt16, 3)
                ' For an Integer, comparing with Nothing is comparing with 0. For example, modelo
                ' 0 is written as NULL and modelo 3 as 3; baudios and puerto follow the same rule.
                If Me.modelo = Nothing Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.modelo
                End If
                Param = Comm.Parameters.Add("?baudios", MySqlDbType.UInt32, 10)
                If Me.baudios = Nothing Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.baudios
                End If
                Param = Comm.Parameters.Add("?transporte", MySqlDbType.VarChar, 30)
                If Me.transporte = "" Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.transporte
                End If
                Param = Comm.Parameters.Add("?puerto", MySqlDbType.UInt16, 3)
                If Me.puerto = Nothing Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.puerto
                End If

                Comm.ExecuteNonQuery()
                ' Commits only a transaction this call began; with a caller's transaction the row
                ' stays uncommitted until the caller acts.
                If _tran Is Nothing Then
                    objSTran.Commit()
                End If
            Catch ex As Exception
                ' Rolls back only a transaction started here, so a caller's transaction stays open
                ' for the caller to handle after the failure.
                If _tran Is Nothing Then
                    objSTran.Rollback()
                End If
                ' Callers receive a plain Exception carrying only the original message, so they
                ' cannot catch MySqlException by type here.
                Throw New Exception(ex.Message)
            End Try

            ' This runs only after a successful execute, since the Catch block rethrows. The id is
            ' kept when the driver reports no generated key.
            If Comm.LastInsertedId > 0 Then Me.pto_vta_id = Comm.LastInsertedId
            Return Me.pto_vta_id
        End Using
    End Function
    ''' <summary>
    ''' Uses the same null mapping and transaction handling as Insert. The row to change is found by
    ''' pto_vta_id, which this statement never alters.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Dim objSTran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                objSTran = _Conexion.BeginTransaction()
            Else
                objSTran = _tran
            End If

            Comm.Transaction = objSTran
            Comm.Connection = _Conexion

            Try

                ' The WHERE uses the same ?pto_vta_id parameter that is added first below;
                ' parameters are matched by name, not by position.
                Comm.CommandText = "UPDATE pto_vta_fiscal SET marca=?marca,modelo=?modelo,baudios=?baudios,transporte=?transporte,puerto=?puerto WHERE pto_vta_id=?pto_vta_id"
                Param = Comm.Parameters.Add("?pto_vta_id", MySqlDbType.UInt16, 3)
                Param.Value = Me.pto_vta_id
                Param = Comm.Parameters.Add("?marca", MySqlDbType.VarChar, 60)
                If Me.marca = "" Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.marca
                End If
                Param = Comm.Parameters.Add("?modelo", MySqlDbType.UInt16, 3)
                If Me.modelo = Nothing Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.modelo
                End If
                Param = Comm.Parameters.Add("?baudios", MySqlDbType.UInt32, 10)
                If Me.baudios = Nothing Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.baudios
                End If
                Param = Comm.Parameters.Add("?transporte", MySqlDbType.VarChar, 30)
                If Me.transporte = "" Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.transporte
                End If
                Param = Comm.Parameters.Add("?puerto", MySqlDbType.UInt16, 3)
                If Me.puerto = Nothing Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.puerto
                End If

                ' The affected-row count is discarded, so an id with no matching row still counts
                ' as success.
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    objSTran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    objSTran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            ' Reached only when no exception was thrown; it does not mean a row was changed.
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Inserts a new row or, if pto_vta_id already exists, overwrites the other five columns, in
    ''' one statement under the same transaction rules as Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Param As New MySqlParameter
        Dim objSTran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                objSTran = _Conexion.BeginTransaction()
            Else
                objSTran = _tran
            End If

            Comm.Transaction = objSTran
            Comm.Connection = _Conexion

            Try

                ' pto_vta_id is not in the UPDATE list, so an existing row keeps its key, and the
                ' same named parameters serve both the INSERT and the UPDATE parts.
                Comm.CommandText = "INSERT INTO pto_vta_fiscal (pto_vta_id,marca,modelo,baudios,transporte,puerto) VALUES (?pto_vta_id,?marca,?modelo,?baudios,?transporte,?puerto)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE marca=?marca,modelo=?modelo,baudios=?baudios,transporte=?transporte,puerto=?puerto"
                Param = Comm.Parameters.Add("?pto_vta_id", MySqlDbType.UInt16, 3)
                Param.Value = Me.pto_vta_id
                Param = Comm.Parameters.Add("?marca", MySqlDbType.VarChar, 60)
                If Me.marca = "" Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.marca
                End If
                Param = Comm.Parameters.Add("?modelo", MySqlDbType.UInt16, 3)
                If Me.modelo = Nothing Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.modelo
                End If
                Param = Comm.Parameters.Add("?baudios", MySqlDbType.UInt32, 10)
                If Me.baudios = Nothing Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.baudios
                End If
                Param = Comm.Parameters.Add("?transporte", MySqlDbType.VarChar, 30)
                If Me.transporte = "" Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.transporte
                End If
                Param = Comm.Parameters.Add("?puerto", MySqlDbType.UInt16, 3)
                If Me.puerto = Nothing Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.puerto
                End If

                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    objSTran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    objSTran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            ' The id is replaced only when the driver reports a positive generated key; otherwise
            ' the object keeps its own id.
            If Comm.LastInsertedId > 0 Then
                Me.pto_vta_id = Comm.LastInsertedId
            End If
            ' Unlike Insert, this returns the driver's value directly instead of Me.pto_vta_id. It
            ' can therefore differ from the object's id when no generated key is reported, so
            ' callers should read pto_vta_id instead.
            Return Comm.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Removes the row whose key equals this object's pto_vta_id. The object's fields are left as
    ''' they were, so calling Insert afterwards can recreate the row.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Dim objSTran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                objSTran = _Conexion.BeginTransaction()
            Else
                objSTran = _tran
            End If

            Comm.Transaction = objSTran
            Comm.Connection = _Conexion

            Try

                ' Every row with this pto_vta_id is deleted. An id with no row deletes nothing and
                ' raises no error.
                Comm.CommandText = "DELETE FROM pto_vta_fiscal WHERE pto_vta_id=?pto_vta_id"
                Param = Comm.Parameters.Add("?pto_vta_id", MySqlDbType.UInt16, 3)
                Param.Value = Me.pto_vta_id

                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    objSTran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    objSTran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            ' True means only that the statement ran without an exception, not that a row was
            ' removed.
            Return True
        End Using
    End Function
End Class
