' Maps rows of the prepago_ctacte table to objects and back through the MySQL connector. Every
' read takes the same path: a command selecting the CAMPOS columns under the alias p fills a
' DataTable, and CargarFila copies each row into an instance, turning database nulls into zeros or
' the 1900-01-01 date. The writers (Insert, Update, InsertUpdate, Delete) open the connection if
' it is closed. They then either join a transaction the caller passes in or run inside one of
' their own, which they commit or roll back themselves. The linked prefactura_pago is loaded
' lazily from pago_id through the session connection.
Imports MySql.Data.MySqlClient

''' <summary>
''' One instance holds one row. The constructor sets id and pago_id to 0, and the Prefactura_pago
''' getter treats a pago_id of 0 or less as having no payment to load.
''' </summary>
Public Class prepago_ctacte
    Private _id As Int32
    Public Property id() As Int32
        Get
            Return _id
        End Get
        Set(ByVal Value As Int32)
            _id = Value
        End Set
    End Property

    Private _cuotas As Int32
    Public Property cuotas() As Int32
        Get
            Return _cuotas
        End Get
        Set(ByVal Value As Int32)
            _cuotas = Value
        End Set
    End Property

    Private _interes As Decimal
    Public Property interes() As Decimal
        Get
            Return _interes
        End Get
        Set(ByVal Value As Decimal)
            _interes = Value
        End Set
    End Property

    Private _vencimiento As Date
    Public Property vencimiento() As Date
        Get
            Return _vencimiento
        End Get
        Set(ByVal Value As Date)
            _vencimiento = Value
        End Set
    End Property

    Private _pago_id As Int32
    Public Property pago_id() As Int32
        Get
            Return _pago_id
        End Get
        Set(ByVal Value As Int32)
            _pago_id = Value
        End Set
    End Property

    ''' <summary>
    ''' No SQL in this class reads or writes EstadoFila; only Clone copies it. The constructor
    ''' leaves it at the default Char value.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property

    ''' <summary>
    ''' Loads into this instance the row whose pago_id matches, reusing CargarFila so that nulls map
    ''' the same way as in the list loaders.
    ''' </summary>
    Public Sub FillPrepagoCtacteByPago(ByVal PagoId As Integer, ByRef _Conexion As MySqlConnection)
        Using _Command As New MySqlCommand
            _Command.CommandText = "SELECT " + CAMPOS + " FROM prepago_ctacte p WHERE pago_id=?pago_id"
            _Command.Connection = _Conexion
            With _Command
                .Parameters.AddWithValue("pago_id", PagoId)
            End With
            Dim _Da As New MySqlDataAdapter(_Command)
            Dim _Dt As New DataTable
            _Da.Fill(_Dt)
            ' Only the first matching row is used. When nothing matches, the current property
            ' values stay unchanged rather than being reset.
            If _Dt.Rows.Count > 0 Then
                CargarFila(_Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    Private _Prefactura_pago As prefactura_pago
    Public Property Prefactura_pago() As prefactura_pago
        Get
            ' The payment object is built on first read and then cached. If pago_id changes later,
            ' the cached object is not reloaded unless the setter replaces it. With pago_id 0, the
            ' getter returns an empty prefactura_pago without querying.
            If _Prefactura_pago Is Nothing Then
                _Prefactura_pago = New prefactura_pago
                If _pago_id > 0 Then
                    _Prefactura_pago.FillByprefactura_pago(_pago_id, ClsVariablesSesion.Instancia.getConn)
                End If

            End If
            Return _Prefactura_pago
        End Get
        Set(ByVal Value As prefactura_pago)
            _Prefactura_pago = Value
        End Set
    End Property


    ''' <summary>
    ''' Every SELECT in this class must alias the table as p, because these column names carry that
    ''' prefix.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "p.id,p.cuotas,p.interes,p.vencimiento,p.pago_id"
        End Get
    End Property

    Public Sub New()
        id = 0
        cuotas = 0
        interes = 0
        ' The string is converted implicitly to a Date. The 1900-01-01 value is the same
        ' placeholder CargarFila uses for a null vencimiento.
        vencimiento = "1900-01-01 00:00:00"
        pago_id = 0
    End Sub

    ''' <summary>
    ''' Returns every row of the table. An empty table yields an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of prepago_ctacte)
        Using _Command As New MySqlCommand
            Dim _Lista As New List(Of prepago_ctacte)
            _Command.CommandText = "SELECT " + CAMPOS + " FROM prepago_ctacte p"
            _Command.Connection = _Conexion
            Dim _Da As New MySqlDataAdapter(_Command)
            Dim _Dt As New DataTable
            _Da.Fill(_Dt)
            CargarLista(_Dt, _Lista)
            Return _Lista
        End Using
    End Function

    Public Shared Function FillListByPrefactura_pago(ByVal pago_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of prepago_ctacte)
        Using _Command As New MySqlCommand
            Dim _Lista As New List(Of prepago_ctacte)
            ' The line break inside this literal is what separates the table alias from the WHERE
            ' clause appended below.
            _Command.CommandText = "SELECT " + CAMPOS + " FROM prepago_ctacte p
"
            With _Command
                .CommandText &= "WHERE pago_id = ?pago_id"
                .Parameters.AddWithValue("?pago_id", pago_id)
                .Connection = _Conexion
            End With

            Dim _Da As New MySqlDataAdapter(_Command)
            Dim _Dt As New DataTable
            _Da.Fill(_Dt)
            CargarLista(_Dt, _Lista)
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given, so rows already in Lista are kept. A table with no rows
    ''' adds nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of prepago_ctacte))
        Dim _T As prepago_ctacte
        If Dt.Rows.Count > 0 Then
            For Each _Fila As DataRow In Dt.Rows
                _T = New prepago_ctacte
                CargarFila(_Fila, _T)
                Lista.Add(_T)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each column is checked for DBNull before conversion, so a null becomes 0, or 1900-01-01 for
    ''' vencimiento, instead of raising a cast error.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As prepago_ctacte)
        If Fila.Item("id") IsNot DBNull.Value Then
            O.id = CType(Fila("id"), Int32)
        Else
            O.id = 0
        End If
        If Fila.Item("cuotas") IsNot DBNull.Value Then
            O.cuotas = CType(Fila("cuotas"), Int32)
        Else
            O.cuotas = 0
        End If
        If Fila.Item("interes") IsNot DBNull.Value Then
            O.interes = CType(Fila("interes"), Decimal)
        Else
            O.interes = 0
        End If
        If Fila.Item("vencimiento") IsNot DBNull.Value Then
            ' The date goes through its text form and DateTime.Parse, so the conversion depends on
            ' that string being parseable in the current culture.
            O.vencimiento = DateTime.Parse(Fila("vencimiento").ToString())
        Else
            O.vencimiento = "1900-01-01 00:00:00"
        End If
        If Fila.Item("pago_id") IsNot DBNull.Value Then
            O.pago_id = CType(Fila("pago_id"), Int32)
        Else
            O.pago_id = 0
        End If

    End Sub

    ''' <summary>
    ''' Works like FillPrepagoCtacteByPago but matches on the primary key. A missing id leaves the
    ''' instance untouched.
    ''' </summary>
    Public Sub FillByprepago_ctacte(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Command As New MySqlCommand
            _Command.CommandText = "SELECT " + CAMPOS + " FROM prepago_ctacte p WHERE id=?id"
            _Command.Connection = _Conexion
            With _Command
                .Parameters.AddWithValue("id", Id)
            End With
            Dim _Da As New MySqlDataAdapter(_Command)
            Dim _Dt As New DataTable
            _Da.Fill(_Dt)
            If _Dt.Rows.Count > 0 Then
                CargarFila(_Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Copies only the scalar fields. The cached Prefactura_pago is not copied, so the clone loads
    ''' its own on first access.
    ''' </summary>
    Public Function Clone() As prepago_ctacte
        Dim _T As New prepago_ctacte
        _T.id = id
        _T.cuotas = cuotas
        _T.interes = interes
        _T.vencimiento = vencimiento
        _T.pago_id = pago_id
        _T.EstadoFila = EstadoFila

        Return _T
    End Function

    ''' <summary>
    ''' Writes a new row and returns the generated key, also storing it in id. The id property
    ''' itself is never sent.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim _Mysqlparameter As New MySqlParameter
        Dim _Return = 0
        Using _Command As New MySqlCommand
            Dim _TI As MySqlTransaction
            ' The connection is opened here when needed and is not closed by this method, so the
            ' caller keeps ownership of it.
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            ' Without a caller transaction, the insert runs in its own and commits at once. With
            ' one, commit and rollback are left to the caller, so several writes can succeed or
            ' fail together.
            If _tran Is Nothing Then
                _TI = _Conexion.BeginTransaction
            Else
                _TI = _tran
            End If
            _Command.Transaction = _TI
            _Command.Connection = _Conexion
            Try
                _Command.CommandText = "INSERT INTO prepago_ctacte (cuotas,interes,vencimiento,pago_id) VALUES (?cuotas,?interes,?vencimiento,?pago_id)"
                _Mysqlparameter = _Command.Parameters.Add("?cuotas", MySqlDbType.UInt16, 3)
                _Mysqlparameter.Value = cuotas
                _Mysqlparameter = _Command.Parameters.Add("?interes", MySqlDbType.Decimal, 5)
                _Mysqlparameter.Value = interes
                _Mysqlparameter = _Command.Parameters.Add("?vencimiento", MySqlDbType.Date, 0)
                _Mysqlparameter.Value = vencimiento
                _Mysqlparameter = _Command.Parameters.Add("?pago_id", MySqlDbType.UInt32, 10)
                _Mysqlparameter.Value = pago_id

                _Command.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _TI.Commit()
                End If

            Catch Ex As Exception
                If _tran Is Nothing Then
                    _TI.Rollback()
                End If
                ' Only the message of the original error is carried into the new exception. The
                ' caller's transaction, if any, is not rolled back here.
                Throw New Exception(Ex.Message)
            End Try

            ' This is reached only after a successful execute. A failed insert therefore leaves id
            ' unchanged.
            id = _Command.LastInsertedId
            _Return = _Command.LastInsertedId
        End Using
        Return _Return
    End Function

    ''' <summary>
    ''' Rewrites every column of the row matched by id, using the same transaction handling as
    ''' Insert. It returns True whenever execution does not throw; the affected row count is not
    ''' checked.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Mysqlparameter As New MySqlParameter
        Using _Command As New MySqlCommand
            Dim _TU As MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _TU = _Conexion.BeginTransaction
            Else
                _TU = _tran
            End If
            _Command.Transaction = _TU
            _Command.Connection = _Conexion

            Try

                _Command.CommandText = "UPDATE prepago_ctacte SET cuotas=?cuotas,interes=?interes,vencimiento=?vencimiento,pago_id=?pago_id WHERE id=?id"
                _Mysqlparameter = _Command.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                _Mysqlparameter.Value = id
                _Mysqlparameter = _Command.Parameters.Add("?cuotas", MySqlDbType.UInt16, 3)
                _Mysqlparameter.Value = cuotas
                _Mysqlparameter = _Command.Parameters.Add("?interes", MySqlDbType.Decimal, 5)
                _Mysqlparameter.Value = interes
                _Mysqlparameter = _Command.Parameters.Add("?vencimiento", MySqlDbType.Date, 0)
                _Mysqlparameter.Value = vencimiento
                _Mysqlparameter = _Command.Parameters.Add("?pago_id", MySqlDbType.UInt32, 10)
                _Mysqlparameter.Value = pago_id

                _Command.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _TU.Commit()
                End If

            Catch Ex As Exception
                If _tran Is Nothing Then
                    _TU.Rollback()
                End If
                Throw New Exception(Ex.Message)
            End Try
        End Using
        Return True
    End Function


    ''' <summary>
    ''' Inserts the row, or updates its columns when the id already exists as a key, in one
    ''' statement.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim _Mysqlparameter As New MySqlParameter
        Dim lastID As Integer
        Using _Command As New MySqlCommand
            Dim _TU As MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _TU = _Conexion.BeginTransaction
            Else
                _TU = _tran
            End If
            _Command.Transaction = _TU
            _Command.Connection = _Conexion

            Try

                _Command.CommandText = "INSERT INTO prepago_ctacte (id,cuotas,interes,vencimiento,pago_id) VALUES (?id,?cuotas,?interes,?vencimiento,?pago_id)
 ON DUPLICATE KEY UPDATE cuotas=?cuotas,interes=?interes,vencimiento=?vencimiento,pago_id=?pago_id"
                _Mysqlparameter = _Command.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' For an Int32, Nothing equals 0. An id of 0 is therefore sent as NULL rather than
                ' 0, while any other id is sent as is.
                If id = Nothing Then
                    _Mysqlparameter.Value = DBNull.Value
                Else
                    _Mysqlparameter.Value = id
                End If
                _Mysqlparameter = _Command.Parameters.Add("?cuotas", MySqlDbType.UInt16, 3)
                _Mysqlparameter.Value = cuotas
                _Mysqlparameter = _Command.Parameters.Add("?interes", MySqlDbType.Decimal, 5)
                _Mysqlparameter.Value = interes
                _Mysqlparameter = _Command.Parameters.Add("?vencimiento", MySqlDbType.Date, 0)
                _Mysqlparameter.Value = vencimiento
                _Mysqlparameter = _Command.Parameters.Add("?pago_id", MySqlDbType.UInt32, 10)
                _Mysqlparameter.Value = pago_id

                _Command.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _TU.Commit()
                End If

            Catch Ex As Exception
                If _tran Is Nothing Then
                    _TU.Rollback()
                End If
                Throw New Exception(Ex.Message)
            End Try

            ' id is overwritten only when the connector reports a positive generated key. The raw
            ' LastInsertedId is returned either way, so a 0 return leaves the existing id in
            ' place.
            If _Command.LastInsertedId > 0 Then
                id = _Command.LastInsertedId
            End If
            lastID = _Command.LastInsertedId
        End Using
        Return lastID
    End Function

    ''' <summary>
    ''' Removes the row matched by the current id, with the same open-connection and transaction
    ''' rules as the other writers. It returns True unless execution throws, and this instance's
    ''' fields are left as they were.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Mysqlparameter As New MySqlParameter
        Using _Command As New MySqlCommand
            Dim _Td As MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Td = _Conexion.BeginTransaction
            Else
                _Td = _tran
            End If
            _Command.Transaction = _Td
            _Command.Connection = _Conexion

            Try

                _Command.CommandText = "DELETE FROM prepago_ctacte WHERE id=?id"
                _Mysqlparameter = _Command.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                _Mysqlparameter.Value = id

                _Command.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Td.Commit()
                End If

            Catch Ex As Exception
                If _tran Is Nothing Then
                    _Td.Rollback()
                End If
                Throw New Exception(Ex.Message)
            End Try
        End Using
        Return True
    End Function


End Class
