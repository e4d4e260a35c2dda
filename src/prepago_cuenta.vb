' Maps rows of the MySQL table prepago_cuenta to objects and writes them back. Reads build a
' SELECT from CAMPOS, fill a DataTable and pass each row to CargarFila, which swaps database NULLs
' for the same defaults the constructor sets. Insert, Update, InsertUpdate and Delete share one
' pattern: they open the connection if it is closed and leave it open, and they join the caller's
' transaction when one is passed. Otherwise they begin their own transaction, commit it on success
' and roll it back on error. The related bank account and prefactura_pago objects are resolved
' lazily on first read and then cached.
Imports MySql.Data.MySqlClient
Public Class prepago_cuenta
    Private _id As Integer
    Private _nro_referencia As String
    Private _fechahora As Date
    Private _prefactura_pago_id As Integer
    Private _banco_sucursal_cuenta_id As Integer
    ''' <summary>
    ''' Not in CAMPOS or in any SQL statement here, so it is never read from or written to the
    ''' table, and the constructor leaves it at its default; only Clone copies it.
    ''' </summary>
    Private _EstadoFila As Char
    ''' <summary>
    ''' Cache behind the lazy Banco_sucursal_cuenta getter; it stays Nothing until that getter first
    ''' runs or a caller assigns it.
    ''' </summary>
    Private _Banco_sucursal_cuenta As banco_sucursal_cuenta
    Private _Prefactura_pago As prefactura_pago

    Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property
    Property nro_referencia() As String
        Get
            Return _nro_referencia
        End Get
        Set(ByVal Value As String)
            _nro_referencia = Value
        End Set
    End Property
    Property fechahora() As Date
        Get
            Return _fechahora
        End Get
        Set(ByVal Value As Date)
            _fechahora = Value
        End Set
    End Property
    Property prefactura_pago_id() As Integer
        Get
            Return _prefactura_pago_id
        End Get
        Set(ByVal Value As Integer)
            _prefactura_pago_id = Value
        End Set
    End Property
    Property banco_sucursal_cuenta_id() As Integer
        Get
            Return _banco_sucursal_cuenta_id
        End Get
        Set(ByVal Value As Integer)
            _banco_sucursal_cuenta_id = Value
        End Set
    End Property
    Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property
    Property Banco_sucursal_cuenta() As banco_sucursal_cuenta
        Get
            ' The cache is filled once and never rebuilt, so changing banco_sucursal_cuenta_id
            ' after the first read does not change the object returned. With an id of 0, or an id
            ' missing from the shared list, an empty banco_sucursal_cuenta is cached and returned
            ' instead of Nothing.
            If _Banco_sucursal_cuenta Is Nothing Then
                _Banco_sucursal_cuenta = New banco_sucursal_cuenta()
                If _banco_sucursal_cuenta_id > 0 Then
                    ' Looks the account up in the in-memory list held by ClsEnumerados.Instancia
                    ' rather than querying the database.
                    Dim banco_sucursal_cuentaX = ClsEnumerados.Instancia.lst_banco_sucursal_cuenta.Find(Function(x As banco_sucursal_cuenta) x.id = _banco_sucursal_cuenta_id)
                    If banco_sucursal_cuentaX IsNot Nothing Then
                        _Banco_sucursal_cuenta = banco_sucursal_cuentaX
                    End If
                End If
            End If

            Return _Banco_sucursal_cuenta
        End Get
        Set(ByVal Value As banco_sucursal_cuenta)
            _Banco_sucursal_cuenta = Value
        End Set
    End Property
    Property Prefactura_pago() As prefactura_pago
        Get
            ' Same caching rule as Banco_sucursal_cuenta, but the data is fetched with a query on
            ' the session connection from ClsVariablesSesion. With an id of 0 no query runs and an
            ' empty prefactura_pago is cached.
            If _Prefactura_pago Is Nothing Then
                _Prefactura_pago = New prefactura_pago()
                If _prefactura_pago_id > 0 Then
                    _Prefactura_pago.FillByprefactura_pago(_prefactura_pago_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If

            Return _Prefactura_pago
        End Get
        Set(ByVal Value As prefactura_pago)
            _Prefactura_pago = Value
        End Set
    End Property
    ''' <summary>
    ''' Every SELECT in this class uses the alias p, and CargarFila reads the result by these exact
    ''' column names, so a column added here must also be handled there.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "p.id,p.nro_referencia,p.fechahora,p.prefactura_pago_id,p.banco_sucursal_cuenta_id"
        End Get
    End Property
    Public Sub New()
        MyBase.New()
        id = 0
        nro_referencia = ""
        ' The string is implicitly converted to a Date; 1900-01-01 marks "no date" and matches the
        ' value CargarFila uses for a NULL fechahora.
        fechahora = "1900-01-01 00:00:00"
        prefactura_pago_id = 0
        banco_sucursal_cuenta_id = 0

    End Sub
    ''' <summary>
    ''' Copies only the scalar fields. The cached related objects are not copied, so the copy
    ''' resolves them again on first access.
    ''' </summary>
    Public Function Clone() As prepago_cuenta
        Dim O As New prepago_cuenta()
        O.id = id
        O.nro_referencia = nro_referencia
        O.fechahora = fechahora
        O.prefactura_pago_id = prefactura_pago_id
        O.banco_sucursal_cuenta_id = banco_sucursal_cuenta_id

        O.EstadoFila = EstadoFila
        Return O
    End Function
    ''' <summary>
    ''' Returns every row of the table, or an empty list when there are none. The data adapter opens
    ''' a closed connection for the fill and closes it afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of prepago_cuenta)
        Using Cmd As New MySqlCommand()
            Dim Lista As New List(Of prepago_cuenta)
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM prepago_cuenta p"
            Cmd.Connection = _Conexion
            Dim DaDatos As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable()
            DaDatos.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns only the rows whose banco_sucursal_cuenta_id equals the argument; the id is passed
    ''' as a parameter, not concatenated into the SQL.
    ''' </summary>
    Public Shared Function FillListByBanco_sucursal_cuenta(ByVal banco_sucursal_cuenta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of prepago_cuenta)
        Using Cmd As New MySqlCommand()
            Dim Lista As New List(Of prepago_cuenta)
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM prepago_cuenta p" & vbCrLf

            Cmd.CommandText += "WHERE banco_sucursal_cuenta_id = ?banco_sucursal_cuenta_id"

            Cmd.Parameters.AddWithValue("?banco_sucursal_cuenta_id", banco_sucursal_cuenta_id)


            Cmd.Connection = _Conexion
            Dim DaDatos As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable()
            DaDatos.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Overwrites this instance's fields from the first matching row. Without an ORDER BY, which
    ''' row comes first is up to the server when several match; with no match the object keeps its
    ''' current values.
    ''' </summary>
    Public Sub FillByPrefactura_Pago(ByVal prefactura_pago_id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM prepago_cuenta p WHERE prefactura_pago_id=?prefactura_pago_id"
            Cmd.Connection = _Conexion
            Cmd.Parameters.AddWithValue("prefactura_pago_id", prefactura_pago_id)
            Dim DaDatos As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable()
            DaDatos.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)

            End If

        End Using
    End Sub
    ''' <summary>
    ''' Appends to the caller's list rather than replacing it, creating one new object per row in
    ''' DataTable order.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of prepago_cuenta))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New prepago_cuenta()
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column maps to one field, and NULL becomes 0, an empty string or 1900-01-01. Non-null
    ''' values are assigned through implicit conversion from the boxed database value.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As prepago_cuenta)
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Fila("nro_referencia") IsNot DBNull.Value Then
            O.nro_referencia = Fila("nro_referencia")
        Else
            O.nro_referencia = ""
        End If
        If Fila("fechahora") IsNot DBNull.Value Then
            ' The value is formatted as text and parsed back, so it goes through the current
            ' culture's date format.
            O.fechahora = DateTime.Parse(Fila("fechahora").ToString)
        Else
            O.fechahora = "1900-01-01 00:00:00"
        End If
        If Fila("prefactura_pago_id") IsNot DBNull.Value Then
            O.prefactura_pago_id = Fila("prefactura_pago_id")
        Else
            O.prefactura_pago_id = 0
        End If
        If Fila("banco_sucursal_cuenta_id") IsNot DBNull.Value Then
            O.banco_sucursal_cuenta_id = Fila("banco_sucursal_cuenta_id")
        Else
            O.banco_sucursal_cuenta_id = 0
        End If

    End Sub

    ''' <summary>
    ''' Loads by primary key; when no row has this id, the instance is left unchanged.
    ''' </summary>
    Sub FillByprepago_cuenta(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM prepago_cuenta p WHERE id=?id"
            Cmd.Connection = _Conexion
            Cmd.Parameters.AddWithValue("id", Id)
            Dim DaDatos As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable()
            DaDatos.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' The id column is left out so the database assigns it. If the caller passes a transaction,
    ''' commit and rollback are left to the caller; only a transaction begun here is ended here. On
    ''' failure a plain Exception carrying just the original message is thrown, so the provider's
    ''' exception type and stack are not passed on.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Mparameter As New MySqlParameter
        Dim Transaccion As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()

            End If
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction
            Else
                Transaccion = _tran
            End If

            Cmd.Transaction = Transaccion
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "INSERT INTO prepago_cuenta (nro_referencia,fechahora,prefactura_pago_id,banco_sucursal_cuenta_id) VALUES (?nro_referencia,?fechahora,?prefactura_pago_id,?banco_sucursal_cuenta_id)"

                Cmd.Parameters.Add("?nro_referencia", MySqlDbType.VarChar, 15).Value = nro_referencia
                Cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0).Value = fechahora
                Cmd.Parameters.Add("?prefactura_pago_id", MySqlDbType.UInt32, 10).Value = prefactura_pago_id
                Cmd.Parameters.Add("?banco_sucursal_cuenta_id", MySqlDbType.UInt24, 5).Value = banco_sucursal_cuenta_id


                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            ' Stores the generated key on this instance as well as returning it; LastInsertedId is
            ' a Long and is narrowed to Integer.
            id = Cmd.LastInsertedId
            Return Cmd.LastInsertedId

        End Using

    End Function
    ''' <summary>
    ''' Matches the row by id; the result is True whenever no exception occurs, even if no row had
    ''' that id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Mparameter As New MySqlParameter
        Dim Transaccion As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()

            End If
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction
            Else
                Transaccion = _tran
            End If

            Cmd.Transaction = Transaccion
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "UPDATE prepago_cuenta SET nro_referencia=?nro_referencia,fechahora=?fechahora,prefactura_pago_id=?prefactura_pago_id,banco_sucursal_cuenta_id=?banco_sucursal_cuenta_id WHERE id=?id"
                Cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5).Value = id
                Cmd.Parameters.Add("?nro_referencia", MySqlDbType.VarChar, 15).Value = nro_referencia
                Cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0).Value = fechahora
                Cmd.Parameters.Add("?prefactura_pago_id", MySqlDbType.UInt32, 10).Value = prefactura_pago_id
                Cmd.Parameters.Add("?banco_sucursal_cuenta_id", MySqlDbType.UInt24, 5).Value = banco_sucursal_cuenta_id

                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            Return True

        End Using

    End Function
    ''' <summary>
    ''' An id of 0 is sent as NULL, so the database inserts a new row with a generated key. A
    ''' nonzero id either inserts with that key or, through ON DUPLICATE KEY UPDATE, overwrites the
    ''' existing row's other four columns. For example, id 0 yielding a new key of 57 returns 57.
    ''' Transaction and error handling match Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Mparameter As New MySqlParameter
        Dim Transaccion As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction
            Else
                Transaccion = _tran
            End If

            Cmd.Transaction = Transaccion
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "INSERT INTO prepago_cuenta (id,nro_referencia,fechahora,prefactura_pago_id,banco_sucursal_cuenta_id) VALUES (?id,?nro_referencia,?fechahora,?prefactura_pago_id,?banco_sucursal_cuenta_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE nro_referencia=?nro_referencia,fechahora=?fechahora,prefactura_pago_id=?prefactura_pago_id,banco_sucursal_cuenta_id=?banco_sucursal_cuenta_id"
                Mparameter = Cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                ' Sending NULL rather than 0 is what lets the database generate a key instead of
                ' inserting or updating a row with id 0.
                If id = 0 Then
                    Mparameter.Value = DBNull.Value
                Else
                    Mparameter.Value = id

                End If

                Mparameter = Cmd.Parameters.Add("?nro_referencia", MySqlDbType.VarChar, 15)
                Mparameter.Value = nro_referencia
                Mparameter = Cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                Mparameter.Value = fechahora
                Mparameter = Cmd.Parameters.Add("?prefactura_pago_id", MySqlDbType.UInt32, 10)
                Mparameter.Value = prefactura_pago_id
                Mparameter = Cmd.Parameters.Add("?banco_sucursal_cuenta_id", MySqlDbType.UInt24, 5)
                Mparameter.Value = banco_sucursal_cuenta_id


                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' For example, an update of existing row 12 reports no generated key, so id stays 12
            ' and 12 is returned; only a positive generated key replaces id.
            If Cmd.LastInsertedId > 0 Then
                id = Cmd.LastInsertedId
            End If
            Return id

        End Using

    End Function
    ''' <summary>
    ''' Deletes by id and returns True whenever no exception occurs, including when no row matched.
    ''' Transaction and error handling match Insert.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Mparameter As New MySqlParameter
        Dim Transaccion As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()

            End If
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction
            Else
                Transaccion = _tran
            End If

            Cmd.Transaction = Transaccion
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "DELETE FROM prepago_cuenta WHERE id=?id"
                Cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5).Value = id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            Return True

        End Using

    End Function
End Class
