' Maps rows of the tarjeta_cupon_gastos table to objects and writes them back through MySQL
' commands. Each static Fill method builds a SELECT over CAMPOS, fills a DataTable and passes it
' to CargarLista, which turns every row into a new object through CargarFila;
' FillBytarjeta_cupon_gastos uses CargarFila to load one row into the current instance instead.
' Insert, Update, InsertUpdate and Delete share one pattern: open the connection if it is closed,
' use the caller's transaction or start their own, and commit or roll back only a transaction they
' started. The Pago_Tarjeta and Tarjeta_Percepcion properties build their related objects on first
' read and keep them.
Imports MySql.Data.MySqlClient

Public Class tarjeta_cupon_gastos
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property
    ''' <summary>
    ''' Loads every row whose pago_tarjeta_id is in the list, in one query. The ids are joined into
    ''' the IN clause as text, so {3, 7} becomes "3,7,", then "3,7" after the trim below. An empty
    ''' list takes the empty Else branch, and the function returns Nothing rather than an empty
    ''' list, so callers must check for Nothing.
    ''' </summary>
    Public Shared Function FillListByPagoTarjetaIds(PagoTarjetaIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of tarjeta_cupon_gastos)
        If PagoTarjetaIds.Count > 0 Then
            Using _cmd As New MySqlCommand

                Dim _lst As New List(Of tarjeta_cupon_gastos)

                Dim cadena As String = ""
                For Each Id As Integer In PagoTarjetaIds
                    cadena &= Id & ","
                Next

                ' The list is known to be non-empty here, so the string always ends with a comma
                ' that has to be dropped.
                cadena = cadena.Remove(cadena.Length - 1)

                With _cmd
                    ' CAMPOS prefixes every column with t, so each query that uses it must alias
                    ' the table as t.
                    .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_cupon_gastos t" & vbCrLf
                    .CommandText &= "WHERE pago_tarjeta_id IN (" & cadena & ")"

                    .Connection = _Conexion
                    Dim _da As New MySqlDataAdapter(_cmd)

                    Dim _dt As New DataTable
                    _da.Fill(_dt)

                    CargarLista(_dt, _lst)

                End With
                Return _lst
            End Using
        Else

        End If
    End Function
    Private _importe As Decimal
    Public Property importe() As Decimal
        Get
            Return _importe
        End Get
        Set(ByVal Value As Decimal)
            _importe = Value
        End Set
    End Property
    Private _formula As String
    Public Property formula() As String
        Get
            Return _formula
        End Get
        Set(ByVal Value As String)
            _formula = Value
        End Set
    End Property
    Private _pago_tarjeta_id As Integer
    Public Property pago_tarjeta_id() As Integer
        Get
            Return _pago_tarjeta_id
        End Get
        Set(ByVal Value As Integer)
            _pago_tarjeta_id = Value
        End Set
    End Property
    Private _tarjeta_percepcion_id As Integer
    Public Property tarjeta_percepcion_id() As Integer
        Get
            Return _tarjeta_percepcion_id
        End Get
        Set(ByVal Value As Integer)
            _tarjeta_percepcion_id = Value
        End Set
    End Property

    ''' <summary>
    ''' No database method reads or writes EstadoFila; only Clone copies it, so it lives only in
    ''' memory.
    ''' </summary>
    Private _EstadoFila As Char

    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    Private _Pago_Tarjeta As pago_tarjeta

    Public Property Pago_Tarjeta() As pago_tarjeta
        Get
            ' Loads once through the session connection, not the caller's, and keeps the result. A
            ' later change to pago_tarjeta_id is not reflected until this property is set to
            ' Nothing. With an id of 0, an empty pago_tarjeta is returned and cached.
            If _Pago_Tarjeta Is Nothing Then
                _Pago_Tarjeta = New pago_tarjeta
                If Me.pago_tarjeta_id > 0 Then _Pago_Tarjeta.FillBypago_tarjeta(Me.pago_tarjeta_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Pago_Tarjeta
        End Get
        Set(value As pago_tarjeta)
            _Pago_Tarjeta = value
        End Set
    End Property

    Private _Tarjeta_Percepcion As tarjeta_percepcion

    Public Property Tarjeta_Percepcion() As tarjeta_percepcion
        Get
            ' Cached the same way as Pago_Tarjeta: setting the property to Nothing makes the next
            ' read look the id up again.
            If _Tarjeta_Percepcion Is Nothing Then
                _Tarjeta_Percepcion = New tarjeta_percepcion
                If Me.tarjeta_percepcion_id > 0 Then
                    ' Searches the in-memory list in ClsEnumerados, not the database. If no entry
                    ' has this id, the empty one is kept.
                    _Tarjeta_Percepcion = If((From tp As tarjeta_percepcion In ClsEnumerados.Instancia.lst_tarjeta_percepcion Where tp.id = _tarjeta_percepcion_id).FirstOrDefault, _Tarjeta_Percepcion)
                End If
            End If
            Return _Tarjeta_Percepcion
        End Get
        Set(value As tarjeta_percepcion)
            _Tarjeta_Percepcion = value
        End Set
    End Property

    ''' <summary>
    ''' EstadoFila is not set here, so it keeps the default Char value.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.importe = 0
        Me.formula = ""
        Me.pago_tarjeta_id = 0
        Me.tarjeta_percepcion_id = 0
    End Sub

    ''' <summary>
    ''' Returns every row of the table, with no filter.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_cupon_gastos)
        Using _cmd As MySqlCommand = New MySqlCommand()

            Dim _lst As New List(Of tarjeta_cupon_gastos)

            With _cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_cupon_gastos t"
                .Connection = _Conexion
                Dim _da As New MySqlDataAdapter(_cmd)

                Dim _dt As New DataTable
                _da.Fill(_dt)

                CargarLista(_dt, _lst)

            End With
            Return _lst
        End Using
    End Function
    ''' <summary>
    ''' Same flow as FillList, but limited to one pago_tarjeta_id and sent as a parameter.
    ''' </summary>
    Public Shared Function FillListByPagoTarjeta(pago_tarjeta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_cupon_gastos)
        Using _cmd As MySqlCommand = New MySqlCommand()

            Dim _lst As New List(Of tarjeta_cupon_gastos)

            With _cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_cupon_gastos t" & vbCrLf
                .CommandText &= "WHERE pago_tarjeta_id = ?pago_tarjeta_id"
                .Parameters.AddWithValue("?pago_tarjeta_id", pago_tarjeta_id)
                .Connection = _Conexion
                Dim _da As New MySqlDataAdapter(_cmd)

                Dim _dt As New DataTable
                _da.Fill(_dt)

                CargarLista(_dt, _lst)

            End With
            Return _lst
        End Using
    End Function
    ''' <summary>
    ''' Same flow as FillList, filtered by tarjeta_percepcion_id through a parameter.
    ''' </summary>
    Public Shared Function FillListByTarjeta_Percepcion(tarjeta_percepcion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_cupon_gastos)
        Using _cmd As MySqlCommand = New MySqlCommand()

            Dim _lst As New List(Of tarjeta_cupon_gastos)

            With _cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_cupon_gastos t" & vbCrLf
                .CommandText &= "WHERE tarjeta_percepcion_id = ?tarjeta_percepcion_id"
                .Parameters.AddWithValue("?tarjeta_percepcion_id", tarjeta_percepcion_id)
                .Connection = _Conexion
                Dim _da As New MySqlDataAdapter(_cmd)

                Dim _dt As New DataTable
                _da.Fill(_dt)

                CargarLista(_dt, _lst)

            End With
            Return _lst
        End Using
    End Function
    ''' <summary>
    ''' The column list used by every SELECT in the class. CargarFila reads these columns by name,
    ''' so a new column has to be added both here and there.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "t.id,t.importe,t.formula,t.pago_tarjeta_id,t.tarjeta_percepcion_id"
        End Get
    End Property
    ''' <summary>
    ''' Adds to the list the caller passes in rather than making a new one. An empty table leaves
    ''' the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_cupon_gastos))

        If Dt.Rows.Count > 0 Then
            For Each oRow As DataRow In Dt.Rows
                Dim O As New tarjeta_cupon_gastos
                CargarFila(oRow, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' A NULL column becomes Nothing, which for Integer and Decimal fields means 0. A NULL formula
    ''' becomes "", which matches the write methods, where "" is stored as NULL. Each assignment
    ''' from a non-null column relies on Visual Basic's implicit conversion from Object to the
    ''' field's type.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_cupon_gastos)

        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")

        Else
            O.id = Nothing

        End If

        If Fila("importe") IsNot DBNull.Value Then
            O.importe = Fila("importe")

        Else
            O.importe = Nothing

        End If

        If Fila("formula") IsNot DBNull.Value Then
            O.formula = Fila("formula")

        Else
            O.formula = ""

        End If

        If Fila("pago_tarjeta_id") IsNot DBNull.Value Then
            O.pago_tarjeta_id = Fila("pago_tarjeta_id")

        Else
            O.pago_tarjeta_id = Nothing

        End If

        If Fila("tarjeta_percepcion_id") IsNot DBNull.Value Then
            O.tarjeta_percepcion_id = Fila("tarjeta_percepcion_id")

        Else
            O.tarjeta_percepcion_id = Nothing

        End If

    End Sub
    ''' <summary>
    ''' Fills the current instance from the row with this id. When no row matches, every field keeps
    ''' its previous value and no error is raised.
    ''' </summary>
    Public Sub FillBytarjeta_cupon_gastos(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _cmd As MySqlCommand = New MySqlCommand()
            With _cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_cupon_gastos t WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)

                Dim _da As New MySqlDataAdapter(_cmd)

                Dim _dt As New DataTable
                _da.Fill(_dt)


                If _dt.Rows.Count > 0 Then
                    CargarFila(_dt.Rows(0), Me)
                End If

            End With
        End Using
    End Sub

    ''' <summary>
    ''' Copies the scalar fields and EstadoFila but not the cached Pago_Tarjeta or
    ''' Tarjeta_Percepcion objects. The copy builds its own on first read.
    ''' </summary>
    Public Function Clone() As tarjeta_cupon_gastos
        Dim _tarjeta_cupon_gastos As New tarjeta_cupon_gastos
        With _tarjeta_cupon_gastos
            .id = Me.id
            .importe = Me.importe
            .formula = Me.formula
            .pago_tarjeta_id = Me.pago_tarjeta_id
            .tarjeta_percepcion_id = Me.tarjeta_percepcion_id
            .EstadoFila = Me.EstadoFila
        End With
        Return _tarjeta_cupon_gastos
    End Function

    ''' <summary>
    ''' id is not in the column list, so the database supplies it. That value is read back through
    ''' LastInsertedId, stored in id and returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _param As New MySqlParameter
        Dim _tr As MySqlTransaction

        Using cmd As New MySqlCommand
            Try
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                ' A transaction passed by the caller is only joined; this method commits or rolls
                ' back only one it began itself. That lets several calls share one unit of work.
                If _tran Is Nothing Then _tr = _Conexion.BeginTransaction Else _tr = _tran
                cmd.Transaction = _tr
                cmd.Connection = _Conexion
                Try
                    cmd.CommandText = "INSERT INTO tarjeta_cupon_gastos (importe,formula,pago_tarjeta_id,tarjeta_percepcion_id) VALUES (?importe,?formula,?pago_tarjeta_id,?tarjeta_percepcion_id)"
                    _param = cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                    _param.Value = Me.importe
                    _param = cmd.Parameters.Add("?formula", MySqlDbType.VarChar, 250)
                    ' An empty formula is written as NULL, and CargarFila turns NULL back into "",
                    ' so the value survives a round trip.
                    If formula = "" Then _param.Value = DBNull.Value Else _param.Value = formula
                    _param = cmd.Parameters.Add("?pago_tarjeta_id", MySqlDbType.UInt32, 10)
                    _param.Value = pago_tarjeta_id
                    _param = cmd.Parameters.Add("?tarjeta_percepcion_id", MySqlDbType.UInt24, 5)
                    _param.Value = tarjeta_percepcion_id
                    cmd.ExecuteNonQuery()
                    If _tran Is Nothing Then _tr.Commit()

                Catch ex As Exception
                    ' The error is thrown again as a plain Exception that carries only the
                    ' original message.
                    If _tran Is Nothing Then _tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' Read from the same command after the insert has run. With an outer transaction,
                ' the row is not yet committed at this point.
                Me.id = cmd.LastInsertedId
                Return cmd.LastInsertedId
            Finally

            End Try
        End Using

    End Function

    ''' <summary>
    ''' Writes every field to the row matching id and returns True whenever no exception occurs,
    ''' even when no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _param As New MySqlParameter
        Dim _tr As MySqlTransaction

        Using cmd As New MySqlCommand
            Try
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then _tr = _Conexion.BeginTransaction Else _tr = _tran
                cmd.Transaction = _tr
                cmd.Connection = _Conexion
                Try
                    cmd.CommandText = "UPDATE tarjeta_cupon_gastos SET importe=?importe,formula=?formula,pago_tarjeta_id=?pago_tarjeta_id,tarjeta_percepcion_id=?tarjeta_percepcion_id WHERE id=?id"
                    _param = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    _param.Value = id
                    _param = cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                    _param.Value = Me.importe
                    _param = cmd.Parameters.Add("?formula", MySqlDbType.VarChar, 250)
                    If formula = "" Then _param.Value = DBNull.Value Else _param.Value = formula
                    _param = cmd.Parameters.Add("?pago_tarjeta_id", MySqlDbType.UInt32, 10)
                    _param.Value = pago_tarjeta_id
                    _param = cmd.Parameters.Add("?tarjeta_percepcion_id", MySqlDbType.UInt24, 5)
                    _param.Value = tarjeta_percepcion_id
                    cmd.ExecuteNonQuery()
                    If _tran Is Nothing Then _tr.Commit()

                Catch ex As Exception
                    If _tran Is Nothing Then _tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            Finally

            End Try
        End Using

    End Function

    ''' <summary>
    ''' Inserts a new row or, when the id already exists, updates it in place through ON DUPLICATE
    ''' KEY UPDATE. Transaction handling follows Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _param As New MySqlParameter
        Dim _tr As MySqlTransaction

        Using cmd As New MySqlCommand
            Try
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then _tr = _Conexion.BeginTransaction Else _tr = _tran
                cmd.Transaction = _tr
                cmd.Connection = _Conexion
                Try
                    cmd.CommandText = "INSERT INTO tarjeta_cupon_gastos (id,importe,formula,pago_tarjeta_id,tarjeta_percepcion_id) VALUES (?id,?importe,?formula,?pago_tarjeta_id,?tarjeta_percepcion_id)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE importe=?importe,formula=?formula,pago_tarjeta_id=?pago_tarjeta_id,tarjeta_percepcion_id=?tarjeta_percepcion_id"
                    _param = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    ' An id of 0 is sent as NULL, so the database generates a new id rather than
                    ' inserting a row with id 0.
                    If Me.id = 0 Then _param.Value = DBNull.Value Else _param.Value = id
                    _param = cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                    _param.Value = Me.importe
                    _param = cmd.Parameters.Add("?formula", MySqlDbType.VarChar, 250)
                    If formula = "" Then _param.Value = DBNull.Value Else _param.Value = formula
                    _param = cmd.Parameters.Add("?pago_tarjeta_id", MySqlDbType.UInt32, 10)
                    _param.Value = pago_tarjeta_id
                    _param = cmd.Parameters.Add("?tarjeta_percepcion_id", MySqlDbType.UInt24, 5)
                    _param.Value = tarjeta_percepcion_id
                    cmd.ExecuteNonQuery()
                    If _tran Is Nothing Then _tr.Commit()

                Catch ex As Exception
                    If _tran Is Nothing Then _tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' The guard keeps the current id whenever the command reports no generated id. The
                ' return value is whatever the command reported, which may be 0.
                If cmd.LastInsertedId > 0 Then Me.id = cmd.LastInsertedId
                Return cmd.LastInsertedId
            Finally

            End Try
        End Using

    End Function

    ''' <summary>
    ''' Removes the row matching id and returns True whenever no exception occurs, even when no row
    ''' matched. The object's own fields are left unchanged, including id.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _param As New MySqlParameter
        Dim _tr As MySqlTransaction

        Using cmd As New MySqlCommand
            Try
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then _tr = _Conexion.BeginTransaction Else _tr = _tran
                cmd.Transaction = _tr
                cmd.Connection = _Conexion
                Try
                    cmd.CommandText = "DELETE FROM tarjeta_cupon_gastos WHERE id=?id"
                    _param = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    _param.Value = id
                    cmd.ExecuteNonQuery()
                    If _tran Is Nothing Then _tr.Commit()

                Catch ex As Exception
                    If _tran Is Nothing Then _tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            Finally

            End Try
        End Using

    End Function

End Class
