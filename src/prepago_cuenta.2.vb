' Maps rows of the MySQL table prepago_cuenta to prepago_cuenta objects and writes them back.
' Reads build a SELECT from CAMPOS, fill a DataTable, and pass each row through CargarLista and
' CargarFila, which swap DBNull for the same defaults the constructor sets. Insert, Update,
' InsertUpdate and Delete open the connection if needed. Each one runs in the caller's transaction
' when one is passed, and otherwise begins, commits or rolls back its own. The two object
' properties load their related record lazily on first read: one from a cached list in
' ClsEnumerados, the other by a query on the session connection.
Imports MySql.Data.MySqlClient

Public Class prepago_cuenta
    Public Property id As Integer
    Public Property nro_referencia As String
    Public Property fechahora As DateTime
    Public Property prefactura_pago_id As Integer
    Public Property banco_sucursal_cuenta_id As Integer

    ''' <summary>
    ''' No method in this class sets EstadoFila; Clone only copies it.
    ''' </summary>
    Public Property EstadoFila As Char

    ''' <summary>
    ''' On the first read with nothing cached, an empty banco_sucursal_cuenta is created. If
    ''' banco_sucursal_cuenta_id is above 0, the getter looks for a match in the ClsEnumerados list
    ''' and uses it when found, otherwise it keeps the empty object. The result stays cached, so a
    ''' later change to banco_sucursal_cuenta_id is not reflected until the property is set to
    ''' Nothing.
    ''' </summary>
    Public Property Banco_sucursal_cuenta As banco_sucursal_cuenta
        Get
            If _Banco_sucursal_cuenta Is Nothing Then
                _Banco_sucursal_cuenta = New banco_sucursal_cuenta
                If _banco_sucursal_cuenta_id > 0 Then
                    ' List.Find returns Nothing when no entry has this id, which the next check
                    ' relies on to keep the empty object.
                    Dim _Obj = ClsEnumerados.Instancia.lst_banco_sucursal_cuenta.Find(Function(x) x.id = _banco_sucursal_cuenta_id)
                    If Not _Obj Is Nothing Then
                        _Banco_sucursal_cuenta = _Obj
                    End If
                End If
            End If
            Return _Banco_sucursal_cuenta
        End Get
        Set(value As banco_sucursal_cuenta)
            _Banco_sucursal_cuenta = value
        End Set
    End Property
    Private _Banco_sucursal_cuenta As banco_sucursal_cuenta

    ''' <summary>
    ''' Works like Banco_sucursal_cuenta, but the related record comes from a database query on the
    ''' session connection rather than a cached list. Whatever state FillByprefactura_pago leaves in
    ''' the new object is cached and returned on every later read.
    ''' </summary>
    Public Property Prefactura_pago As prefactura_pago
        Get
            If _Prefactura_pago Is Nothing Then
                _Prefactura_pago = New prefactura_pago
                If _prefactura_pago_id > 0 Then
                    With ClsVariablesSesion.Instancia
                        _Prefactura_pago.FillByprefactura_pago(_prefactura_pago_id, .getConn)
                    End With
                End If
            End If
            Return _Prefactura_pago
        End Get
        Set(value As prefactura_pago)
            _Prefactura_pago = value
        End Set
    End Property
    Private _Prefactura_pago As prefactura_pago

    ''' <summary>
    ''' Every column is prefixed with the alias p, so each SELECT that uses CAMPOS must alias the
    ''' table as p. These names must also match the ones CargarFila reads.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "p.id,p.nro_referencia,p.fechahora,p.prefactura_pago_id,p.banco_sucursal_cuenta_id"
        End Get
    End Property

    ''' <summary>
    ''' An id of 0 marks an unsaved row, which InsertUpdate sends as NULL. The date string converts
    ''' implicitly to DateTime and is the same placeholder CargarFila uses for a NULL fechahora.
    ''' </summary>
    Public Sub New()
        id = 0
        nro_referencia = ""
        fechahora = "1900-01-01 00:00:00"
        prefactura_pago_id = 0
        banco_sucursal_cuenta_id = 0
    End Sub

    ''' <summary>
    ''' Only the scalar fields and EstadoFila are copied. The clone's cached related objects start
    ''' empty and load again from its own ids on first read.
    ''' </summary>
    Public Function Clone() As prepago_cuenta
        Dim R As New prepago_cuenta
        With R
            .id = id
            .nro_referencia = nro_referencia
            .fechahora = fechahora
            .prefactura_pago_id = prefactura_pago_id
            .banco_sucursal_cuenta_id = banco_sucursal_cuenta_id

            .EstadoFila = EstadoFila
        End With
        Return R
    End Function


#Region "SELECT ........................."
    ''' <summary>
    ''' Returns every row with no filter or order. An empty table gives an empty list, not Nothing.
    ''' The data adapter opens a closed connection for the fill and closes it again.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of prepago_cuenta)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of prepago_cuenta)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM prepago_cuenta p"
                .Connection = _Conexion

                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByBanco_sucursal_cuenta(banco_sucursal_cuenta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of prepago_cuenta)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of prepago_cuenta)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM prepago_cuenta p" & vbCrLf
                ' The column is unqualified, which works because the query reads a single table.
                .CommandText &= "WHERE banco_sucursal_cuenta_id = ?banco_sucursal_cuenta_id"
                .Parameters.AddWithValue("?banco_sucursal_cuenta_id", banco_sucursal_cuenta_id)
                .Connection = _Conexion

                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Loads into this instance the first row whose prefactura_pago_id matches. If several rows
    ''' match, only the first row returned is used. If none match, the object keeps its current
    ''' values.
    ''' </summary>
    Public Sub FillByPrefactura_Pago(prefactura_pago_id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM prepago_cuenta p WHERE prefactura_pago_id=?prefactura_pago_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("prefactura_pago_id", prefactura_pago_id)
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of prepago_cuenta))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim o As New prepago_cuenta
                CargarFila(Fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies one row into O by column name, so the row must hold every column listed in CAMPOS.
    ''' Any NULL becomes 0, an empty string or the 1900-01-01 placeholder, matching the constructor.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As prepago_cuenta)
        If Not Fila.Item("id") Is DBNull.Value Then
            ' The Object from the row converts implicitly to the property's type, which relies on
            ' Option Strict being off.
            O.id = Fila.Item("id")
        Else
            O.id = 0
        End If

        If Not Fila.Item("nro_referencia") Is DBNull.Value Then
            O.nro_referencia = Fila.Item("nro_referencia")
        Else
            O.nro_referencia = ""
        End If

        If Not Fila.Item("fechahora") Is DBNull.Value Then
            ' The date is parsed from its text form under the current culture rather than cast
            ' directly.
            O.fechahora = DateTime.Parse(Fila.Item("fechahora").ToString)
        Else
            O.fechahora = "1900-01-01 00:00:00"
        End If

        If Not Fila.Item("prefactura_pago_id") Is DBNull.Value Then
            O.prefactura_pago_id = Fila.Item("prefactura_pago_id")
        Else
            O.prefactura_pago_id = 0
        End If

        If Not Fila.Item("banco_sucursal_cuenta_id") Is DBNull.Value Then
            O.banco_sucursal_cuenta_id = Fila.Item("banco_sucursal_cuenta_id")
        Else
            O.banco_sucursal_cuenta_id = 0
        End If
    End Sub


    ''' <summary>
    ''' Same pattern as FillByPrefactura_Pago, but looks up the primary key, so at most one row is
    ''' expected.
    ''' </summary>
    Public Sub FillByprepago_cuenta(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM prepago_cuenta p WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

#End Region

#Region "INSERT UPDATE DELETE ........................."

    ''' <summary>
    ''' The id column is left out so the database assigns it. The new key is read back through
    ''' LastInsertedId, stored in id and returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Err As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Cmd = New MySqlCommand()
            ' BeginTransaction needs an open connection. A connection opened here is left open
            ' afterwards.
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            ' When the caller supplies a transaction, committing and rolling back are left to the
            ' caller. Only a transaction begun here is finished here.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion

            Try
                Cmd.CommandText = "INSERT INTO prepago_cuenta (nro_referencia,fechahora,prefactura_pago_id,banco_sucursal_cuenta_id) " _
                                & "VALUES (?nro_referencia,?fechahora,?prefactura_pago_id,?banco_sucursal_cuenta_id)"

                ' The VarChar size is 15. Each UInt24 parameter maps to MEDIUMINT UNSIGNED, whose
                ' range is 0 to 16,777,215.
                _Err = Cmd.Parameters.Add("?nro_referencia", MySqlDbType.VarChar, 15)
                _Err.Value = nro_referencia

                _Err = Cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                _Err.Value = fechahora

                _Err = Cmd.Parameters.Add("?prefactura_pago_id", MySqlDbType.UInt32, 10)
                _Err.Value = prefactura_pago_id

                _Err = Cmd.Parameters.Add("?banco_sucursal_cuenta_id", MySqlDbType.UInt24, 5)
                _Err.Value = banco_sucursal_cuenta_id

                Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                ' Only the message is carried into the new exception; the original exception type
                ' and stack trace are not passed on.
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is a Long and narrows implicitly into the Integer id.
            Me.id = Cmd.LastInsertedId
            Return Cmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Matches the row by id and overwrites all four other columns. It returns True whenever no
    ''' exception occurs, even if no row had that id, because the ExecuteNonQuery count is ignored.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Err As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Cmd = New MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion

            Try
                Cmd.CommandText = "UPDATE prepago_cuenta SET nro_referencia=?nro_referencia,fechahora=?fechahora" _
                                & ",prefactura_pago_id=?prefactura_pago_id,banco_sucursal_cuenta_id=?banco_sucursal_cuenta_id WHERE id=?id"

                _Err = Cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                _Err.Value = id

                _Err = Cmd.Parameters.Add("?nro_referencia", MySqlDbType.VarChar, 15)
                _Err.Value = nro_referencia

                _Err = Cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                _Err.Value = fechahora

                _Err = Cmd.Parameters.Add("?prefactura_pago_id", MySqlDbType.UInt32, 10)
                _Err.Value = prefactura_pago_id

                _Err = Cmd.Parameters.Add("?banco_sucursal_cuenta_id", MySqlDbType.UInt24, 5)
                _Err.Value = banco_sucursal_cuenta_id
                Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserts or updates in one statement. With id 0, the id parameter is NULL and a new row gets
    ''' a generated key. With an id such as 12, the statement inserts row 12, or, if that key
    ''' already exists, updates its other columns in place.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Err As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Cmd = New MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion

            Try
                Cmd.CommandText = "INSERT INTO prepago_cuenta (id,nro_referencia,fechahora,prefactura_pago_id,banco_sucursal_cuenta_id) " _
                                & "VALUES (?id,?nro_referencia,?fechahora,?prefactura_pago_id,?banco_sucursal_cuenta_id)" & vbCrLf _
                                & " ON DUPLICATE KEY UPDATE nro_referencia=?nro_referencia,fechahora=?fechahora,prefactura_pago_id=?prefactura_pago_id" _
                                & ",banco_sucursal_cuenta_id=?banco_sucursal_cuenta_id"

                _Err = Cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                ' Sending NULL instead of 0 lets the database generate the key for a new row.
                If id = 0 Then
                    _Err.Value = DBNull.Value
                Else
                    _Err.Value = id
                End If

                _Err = Cmd.Parameters.Add("?nro_referencia", MySqlDbType.VarChar, 15)
                _Err.Value = nro_referencia

                _Err = Cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                _Err.Value = fechahora

                _Err = Cmd.Parameters.Add("?prefactura_pago_id", MySqlDbType.UInt32, 10)
                _Err.Value = prefactura_pago_id

                _Err = Cmd.Parameters.Add("?banco_sucursal_cuenta_id", MySqlDbType.UInt24, 5)
                _Err.Value = banco_sucursal_cuenta_id

                Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' si se inserto un nuevo registro actualizo el Id
            If Cmd.LastInsertedId > 0 Then id = Cmd.LastInsertedId
            ' For a new row, id now holds the generated key, for example 57. Otherwise it keeps
            ' the value the caller set.
            Return id
        End Using
    End Function

    ''' <summary>
    ''' Deletes the row whose primary key equals id. It returns True whenever no exception occurs,
    ''' including when no row matched. The object's own fields are left unchanged.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Err As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Cmd = New MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion

            Try
                Cmd.CommandText = "DELETE FROM prepago_cuenta WHERE id=?id"
                _Err = Cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                _Err.Value = id

                Cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                ' As in the other write methods, a transaction begun here is rolled back first,
                ' then the error is raised again with only its message.
                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using
    End Function

#End Region

End Class
