' Maps rows of the MySQL table cupon to objects of this class and writes them back. The read
' methods build a SELECT from the shared CAMPOS column list and fill a DataTable through a
' MySqlDataAdapter. CargarFila then copies each row into properties, using fixed defaults for NULL
' columns. The write methods open the connection if needed and run one statement, either inside
' the caller's transaction or inside one they start themselves. They commit or roll back only a
' transaction they started, and rethrow failures as a new Exception carrying the original message.
' Factura, Contrato and lstCuponPago load related records lazily on first read through the session
' connection.
Imports MySql.Data.MySqlClient
Public Class cupon

    ''' <summary>
    ''' Stays 0 until a row is loaded or Insert/InsertUpdate stores the generated key. The write
    ''' methods treat 0 as "no id", because comparing an Integer with Nothing compares it with 0.
    ''' </summary>
    Public Property id As Integer = 0
    ''' <summary>
    ''' VB converts the string literal to a Date. CargarFila assigns the same value when fecha_alta
    ''' is NULL.
    ''' </summary>
    Public Property fecha_alta As Date = "1900-01-01 00:00:00"
    Public Property codigo As String = ""
    Public Property contrato_id As Integer = 0
    Public Property factura_id As Integer = 0
    ''' <summary>
    ''' No SQL in this class reads or writes this value; only Clone carries it over.
    ''' </summary>
    Public Property EstadoFila As Char

    Private _Factura As factura
    ''' <summary>
    ''' On first read this creates an empty factura and fills it from the database only when
    ''' factura_id is positive. The result is cached, so changing factura_id later does not reload
    ''' it unless the cache is first set to Nothing through the setter.
    ''' </summary>
    Public Property Factura As factura
        Get
            If _Factura Is Nothing Then
                _Factura = New factura
                If _factura_id > 0 Then _Factura.FillByfactura(_factura_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Factura
        End Get
        Set(value As factura)
            _Factura = value
        End Set
    End Property

    Private _Contrato As contrato
    ''' <summary>
    ''' Same lazy, cached load as Factura, keyed on contrato_id; a zero or negative contrato_id
    ''' yields an empty contrato.
    ''' </summary>
    Public Property Contrato As contrato
        Get
            If _Contrato Is Nothing Then
                _Contrato = New contrato
                If _contrato_id > 0 Then _Contrato.FillBycontrato(_contrato_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Contrato
        End Get
        Set(value As contrato)
            _Contrato = value
        End Set
    End Property

    Private _lstCuponPago As List(Of cupon_pago)
    ''' <summary>
    ''' Loads the cupon_pago rows for the current id on first read and caches them. If it is read
    ''' while id is still 0, the lookup runs with 0 and that result stays cached.
    ''' </summary>
    Public Property lstCuponPago As List(Of cupon_pago)
        Get
            If _lstCuponPago Is Nothing Then
                _lstCuponPago = New List(Of cupon_pago)
                ' This replaces the empty list created just above with the list returned by
                ' FillListByCupon.
                _lstCuponPago = cupon_pago.FillListByCupon(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstCuponPago
        End Get
        Set(value As List(Of cupon_pago))
            _lstCuponPago = value
        End Set
    End Property


    ''' <summary>
    ''' The column names carry the alias c, so every query using this list must alias the table as
    ''' c. The trailing space lets " FROM" follow directly.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.id,c.fecha_alta,c.codigo,c.contrato_id,c.factura_id "
        End Get
    End Property


    ''' <summary>
    ''' Returns one cupon per row of the whole table, or an empty list when the table has no rows.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cupon)
        Using _Comando As MySqlCommand = New MySqlCommand
            Dim _Lista As List(Of cupon) = New List(Of cupon)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM cupon c"
                .Connection = _Conexion
                Dim _Da As MySqlDataAdapter = New MySqlDataAdapter(_Comando)
                Dim _Dt As DataTable = New DataTable
                _Da.Fill(_Dt)
                CargarLista(_Dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns the cupones whose factura_id matches, bound as a parameter rather than concatenated
    ''' into the SQL. No match gives an empty list.
    ''' </summary>
    Public Shared Function FillListByFactura(ByVal factura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cupon)
        Using _Comando As MySqlCommand = New MySqlCommand
            Dim _Lista As List(Of cupon) = New List(Of cupon)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM cupon c" & vbCrLf
                .CommandText += " WHERE factura_id = ?factura_id"
                .Parameters.AddWithValue("?factura_id", factura_id)

                .Connection = _Conexion
                Dim _Da As MySqlDataAdapter = New MySqlDataAdapter(_Comando)
                Dim _Dt As DataTable = New DataTable
                _Da.Fill(_Dt)
                CargarLista(_Dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given rather than replacing it. The Count check only skips the
    ''' loop for an empty table.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cupon))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim alguno As cupon = New cupon
                CargarFila(Fila, alguno)
                Lista.Add(alguno)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Columns are read by name, so their order in CAMPOS does not matter. A NULL integer column is
    ''' assigned Nothing, which for Integer is 0, so after loading a NULL contrato_id looks the same
    ''' as 0. The write methods turn that 0 back into NULL.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cupon)
        If Fila.Item("id") IsNot DBNull.Value Then
            O.id = CInt(Fila.Item("id"))
        Else
            O.id = Nothing
        End If
        If Fila.Item("fecha_alta") IsNot DBNull.Value Then
            ' The date goes through its string form and back with the current culture's format.
            O.fecha_alta = Date.Parse(Fila.Item("fecha_alta").ToString)
        Else
            O.fecha_alta = "1900-01-01 00:00:00"
        End If
        If Fila.Item("codigo") IsNot DBNull.Value Then
            O.codigo = CStr(Fila.Item("codigo"))
        Else
            O.codigo = ""
        End If
        If Fila.Item("contrato_id") IsNot DBNull.Value Then
            O.contrato_id = CInt(Fila.Item("contrato_id"))
        Else
            O.contrato_id = Nothing
        End If
        If Fila.Item("factura_id") IsNot DBNull.Value Then
            O.factura_id = CInt(Fila.Item("factura_id"))
        Else
            O.factura_id = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Fills this object from the first matching row. If no row matches, every property keeps its
    ''' previous value.
    ''' </summary>
    Public Sub FillBycupon(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Comando As MySqlCommand = New MySqlCommand
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM cupon c WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim _Da As MySqlDataAdapter = New MySqlDataAdapter(_Comando)
                Dim _Dt As DataTable = New DataTable
                _Da.Fill(_Dt)
                If _Dt.Rows.Count > 0 Then
                    CargarFila(_Dt.Rows.Item(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Copies only the scalar properties. The cached Factura, Contrato and lstCuponPago are not
    ''' shared, so the clone loads its own on first access.
    ''' </summary>
    Public Function Clone() As cupon
        Dim _Nuevo_cupon As New cupon
        With _Nuevo_cupon
            .id = id
            .fecha_alta = fecha_alta
            .codigo = codigo
            .contrato_id = contrato_id
            .factura_id = factura_id
            .EstadoFila = EstadoFila
        End With
        Return _Nuevo_cupon
    End Function

    ''' <summary>
    ''' The id column is left out of the INSERT so the database assigns it. The new key is stored in
    ''' id and also returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection,
    Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Parametro As New MySqlParameter
        Dim _MyTran As MySqlTransaction
        Using _Comando = New MySqlCommand
            ' The connection is opened when needed and left open after the call.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' A transaction is started here only when the caller passes none. A caller-supplied
            ' transaction is never committed or rolled back here, which lets several writes share
            ' one commit.
            If _tran Is Nothing Then
                _MyTran = _Conexion.BeginTransaction
            Else
                _MyTran = _tran
            End If
            _Comando.Transaction = _MyTran
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "INSERT INTO cupon (fecha_alta,codigo,contrato_id,factura_id) VALUES (?fecha_alta,?codigo,?contrato_id,?factura_id)"
                _Parametro = _Comando.Parameters.Add("?fecha_alta", MySqlDbType.Date, 0)
                _Parametro.Value = fecha_alta
                _Parametro = _Comando.Parameters.Add("?codigo", MySqlDbType.VarChar, 20)
                _Parametro.Value = codigo
                _Parametro = _Comando.Parameters.Add("?contrato_id", MySqlDbType.UInt32, 5)
                ' A contrato_id of 0 is written as NULL. For example, contrato_id = 0 sends
                ' DBNull, while 15 sends 15.
                If contrato_id = Nothing Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = contrato_id
                End If
                _Parametro = _Comando.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                If factura_id = Nothing Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = factura_id
                End If
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then _MyTran.Commit()
            Catch ex As Exception
                ' Only a transaction started in this call is rolled back. The caller then receives
                ' a plain Exception with the original message, not the original exception type.
                If _tran Is Nothing Then _MyTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is a Long, so it is narrowed into the Integer id here.
            Me.id = _Comando.LastInsertedId
            Return _Comando.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Writes all four data columns to the row whose key equals id. It returns True whenever no
    ''' exception occurs, even if no row had that id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection,
    Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Parametro As New MySqlParameter
        Dim _MyTran As MySqlTransaction
        Using _Comando = New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                _MyTran = _Conexion.BeginTransaction
            Else
                _MyTran = _tran
            End If
            _Comando.Transaction = _MyTran
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "UPDATE cupon SET fecha_alta=?fecha_alta,codigo=?codigo,contrato_id=?contrato_id,factura_id=?factura_id WHERE id=?id"
                ' Parameters bind by name, so the order they are added in need not match their
                ' order in the SQL.
                _Parametro = _Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                _Parametro.Value = id
                _Parametro = _Comando.Parameters.Add("?fecha_alta", MySqlDbType.Date, 0)
                _Parametro.Value = fecha_alta
                _Parametro = _Comando.Parameters.Add("?codigo", MySqlDbType.VarChar, 20)
                _Parametro.Value = codigo
                _Parametro = _Comando.Parameters.Add("?contrato_id", MySqlDbType.UInt32, 5)
                If contrato_id = Nothing Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = contrato_id
                End If
                _Parametro = _Comando.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                If factura_id = Nothing Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = factura_id
                End If
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then _MyTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _MyTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserts or overwrites in one statement. With id = 0, ?id is sent as NULL and the database
    ''' chooses the key. With id = 42 and a row 42 already present, the duplicate key makes MySQL
    ''' update that row's other four columns instead. With id = 42 and no such row, a new row is
    ''' inserted with key 42.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection,
    Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Parametro As New MySqlParameter
        Dim _MyTran As MySqlTransaction
        Using _Comando = New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                _MyTran = _Conexion.BeginTransaction
            Else
                _MyTran = _tran
            End If
            _Comando.Transaction = _MyTran
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "INSERT INTO cupon (id,fecha_alta,codigo,contrato_id,factura_id) " &
                "VALUES (?id,?fecha_alta,?codigo,?contrato_id,?factura_id)" & vbCrLf &
                " ON DUPLICATE KEY UPDATE fecha_alta=?fecha_alta,codigo=?codigo,contrato_id=?contrato_id,factura_id=?factura_id"
                _Parametro = _Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                If id = Nothing Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = id
                End If
                _Parametro = _Comando.Parameters.Add("?fecha_alta", MySqlDbType.Date, 0)
                _Parametro.Value = fecha_alta
                _Parametro = _Comando.Parameters.Add("?codigo", MySqlDbType.VarChar, 20)
                _Parametro.Value = codigo
                _Parametro = _Comando.Parameters.Add("?contrato_id", MySqlDbType.UInt32, 5)
                If contrato_id = Nothing Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = contrato_id
                End If
                _Parametro = _Comando.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                If factura_id = Nothing Then
                    _Parametro.Value = DBNull.Value
                Else
                    _Parametro.Value = factura_id
                End If
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then _MyTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _MyTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is read only when the database chose the key. Otherwise the id
            ' already held is returned unchanged.
            If id = Nothing Then Me.id = _Comando.LastInsertedId
            Return Me.id
        End Using
    End Function

    ''' <summary>
    ''' Removes the row whose key equals id. It returns True whenever no exception occurs, whether
    ''' or not a row was deleted.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection,
    Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Parametro As New MySqlParameter
        Dim _MyTran As MySqlTransaction
        Using _Comando = New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                _MyTran = _Conexion.BeginTransaction
            Else
                _MyTran = _tran
            End If
            _Comando.Transaction = _MyTran
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "DELETE FROM cupon WHERE id=?id"
                _Parametro = _Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                _Parametro.Value = id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then _MyTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _MyTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Despite returning no list, this loads only the first row with the given contrato_id into
    ''' this object. If none matches, the object is left as it was.
    ''' </summary>
    Public Sub FillListByContrato(ByVal contrato_id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Comando As MySqlCommand = New MySqlCommand
            With _Comando
                .CommandText = "SELECT id,fecha_alta,codigo,contrato_id,factura_id FROM cupon" & vbCrLf
                .CommandText += "WHERE contrato_id = ?contrato_id"
                .Parameters.AddWithValue("?contrato_id", contrato_id)
                .Connection = _Conexion
                Dim _Da As MySqlDataAdapter = New MySqlDataAdapter(_Comando)
                Dim _Dt As DataTable = New DataTable
                _Da.Fill(_Dt)
                If _Dt.Rows.Count > 0 Then
                    _Da.Fill(_Dt)
                    CargarFila(_Dt.Rows.Item(0), Me)
                End If
            End With
        End Using
    End Sub

End Class
