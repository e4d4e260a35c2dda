' Maps rows of the promocion_cliente table to objects that tie a client to a promotion, with a
' date range and a discount. Reads come in three shapes: Leer returns the raw DataTable, FillList
' builds one object per row, and FillBypromocion_cliente loads the row whose id is already set on
' the instance. Insert and Update write the current property values and share one transaction
' pattern. When no transaction is passed, each opens its own and commits or rolls it back;
' otherwise it uses the caller's transaction and leaves finishing it to the caller. Reads leave
' connection handling to the data adapter, while writes open a closed connection and leave it
' open.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class promocion_cliente
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Private _fecha_inicio As Date
    Public Property fecha_inicio() As Date
        Get
            Return _fecha_inicio
        End Get
        Set(ByVal value As Date)
            _fecha_inicio = value
        End Set
    End Property
    Private _fecha_fin As Date
    Public Property fecha_fin() As Date
        Get
            Return _fecha_fin
        End Get
        Set(ByVal value As Date)
            _fecha_fin = value
        End Set
    End Property
    Private _descuento As Decimal
    Public Property descuento() As Decimal
        Get
            Return _descuento
        End Get
        Set(ByVal value As Decimal)
            _descuento = value
        End Set
    End Property
    Private _cliente_id As Integer
    Public Property cliente_id() As Integer
        Get
            Return _cliente_id
        End Get
        Set(ByVal value As Integer)
            _cliente_id = value
        End Set
    End Property
    Private _promocion_id As Integer
    Public Property promocion_id() As Integer
        Get
            Return _promocion_id
        End Get
        Set(ByVal value As Integer)
            _promocion_id = value
        End Set
    End Property
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Seeds every field so that an object read from a row with NULL columns keeps these values:
    ''' zero ids and discount, and 1900-01-01 for both ends of the range. The string literals become
    ''' Dates through implicit conversion.
    ''' </summary>
    Public Sub New()
        id = 0
        fecha_inicio = "1900-01-01 00:00:00"
        fecha_fin = "1900-01-01 00:00:00"
        descuento = 0.00
        cliente_id = 0
        promocion_id = 0
    End Sub
    ''' <summary>
    ''' Returns every row of the table unfiltered and ignores the instance's own values. Fill opens
    ''' and closes the connection itself when it receives it closed, so this works whether the
    ''' connection is open or not.
    ''' </summary>
    Public Function Leer(ByRef _Conexion As MySqlConnection) As DataTable
        Using command As New MySqlCommand
            command.CommandText = "SELECT id,fecha_inicio,fecha_fin,descuento,cliente_id,promocion_id FROM promocion_cliente"
            command.Connection = _Conexion
            Dim sqlDa As New MySqlDataAdapter(command)
            Dim dtDatos As New DataTable
            sqlDa.Fill(dtDatos)
            Return dtDatos
        End Using
    End Function
    ''' <summary>
    ''' Shared, so callers need no instance. The query and the column copying match
    ''' FillBypromocion_cliente, but this covers all rows. The list is empty when the table has no
    ''' rows.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of promocion_cliente)
        Using command As New MySqlCommand
            Dim _Lista As New List(Of promocion_cliente)
            command.CommandText = "SELECT id,fecha_inicio,fecha_fin,descuento,cliente_id,promocion_id FROM promocion_cliente"
            command.Connection = _Conexion
            Dim sqlDa As New MySqlDataAdapter(command)
            Dim dtDatos As New DataTable
            sqlDa.Fill(dtDatos)
            ' A column is copied only when it is not DBNull, so a NULL leaves the constructor
            ' default in place. For example, a row with descuento NULL yields an object with
            ' descuento 0.00.
            For Each _Row As DataRow In dtDatos.Rows
                Dim _temp As New promocion_cliente
                If _Row("id") IsNot DBNull.Value Then _temp.id = CType(_Row("id"), Integer)
                If _Row("fecha_inicio") IsNot DBNull.Value Then _temp.fecha_inicio = CType(_Row("fecha_inicio"), Date)
                If _Row("fecha_fin") IsNot DBNull.Value Then _temp.fecha_fin = CType(_Row("fecha_fin"), Date)
                If _Row("descuento") IsNot DBNull.Value Then _temp.descuento = CType(_Row("descuento"), Decimal)
                If _Row("cliente_id") IsNot DBNull.Value Then _temp.cliente_id = CType(_Row("cliente_id"), Integer)
                If _Row("promocion_id") IsNot DBNull.Value Then _temp.promocion_id = CType(_Row("promocion_id"), Integer)
                _Lista.Add(_temp)
            Next
            Return _Lista
        End Using
    End Function
    ''' <summary>
    ''' Requires id to be set beforehand, since it is the only input. The other properties are
    ''' overwritten from the matched row.
    ''' </summary>
    Public Sub FillBypromocion_cliente(ByRef _Conexion As MySqlConnection)
        Using command As New MySqlCommand
            command.CommandText = "SELECT id,fecha_inicio,fecha_fin,descuento,cliente_id,promocion_id FROM promocion_cliente WHERE id = ?id LIMIT 1"
            command.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
            command.Connection = _Conexion
            Dim sqlDa As New MySqlDataAdapter(command)
            Dim dtDatos As New DataTable
            sqlDa.Fill(dtDatos)
            ' Rows(0) assumes a match exists. When no row has this id, the table is empty and this
            ' line throws rather than leaving the object unchanged.
            With dtDatos.Rows(0)
                If .Item("id") IsNot DBNull.Value Then id = CType(.Item("id"), Integer)
                If .Item("fecha_inicio") IsNot DBNull.Value Then fecha_inicio = CType(.Item("fecha_inicio"), Date)
                If .Item("fecha_fin") IsNot DBNull.Value Then fecha_fin = CType(.Item("fecha_fin"), Date)
                If .Item("descuento") IsNot DBNull.Value Then descuento = CType(.Item("descuento"), Decimal)
                If .Item("cliente_id") IsNot DBNull.Value Then cliente_id = CType(.Item("cliente_id"), Integer)
                If .Item("promocion_id") IsNot DBNull.Value Then promocion_id = CType(.Item("promocion_id"), Integer)
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Writes every property except id, which the table assigns. Returns that generated id read
    ''' from LastInsertedId and converted to Integer.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim cmd As New MySqlCommand
        ' Opened here only when closed, because BeginTransaction needs an open connection. It is
        ' not closed again afterwards.
        If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
        Dim tran As MySqlTransaction
        ' Whether the transaction was created here decides who finishes it. This method commits or
        ' rolls back only its own transaction and never touches one supplied by the caller.
        If _tran Is Nothing Then
            tran = _Conexion.BeginTransaction()
        Else
            tran = _tran
        End If
        cmd.Transaction = tran
        cmd.Connection = _Conexion
        Try
            cmd.CommandText = "INSERT INTO promocion_cliente (fecha_inicio,fecha_fin,descuento,cliente_id,promocion_id) VALUES (?fecha_inicio,?fecha_fin,?descuento,?cliente_id,?promocion_id)"
            cmd.Parameters.Add("?fecha_inicio", MySqlDbType.Date).Value = fecha_inicio
            cmd.Parameters.Add("?fecha_fin", MySqlDbType.Date).Value = fecha_fin
            cmd.Parameters.Add("?descuento", MySqlDbType.Decimal, 7).Value = descuento
            cmd.Parameters.Add("?cliente_id", MySqlDbType.UInt32, 10).Value = cliente_id
            cmd.Parameters.Add("?promocion_id", MySqlDbType.UInt32, 10).Value = promocion_id
            cmd.ExecuteNonQuery()
            If _tran Is Nothing Then tran.Commit()
        Catch ex As Exception
            If _tran Is Nothing Then tran.Rollback()
            ' Callers receive a plain Exception carrying only the original message, so the
            ' specific MySqlException type and its error number do not reach them.
            Throw New Exception(ex.Message)
        End Try
        Return cmd.LastInsertedId
    End Function

    ''' <summary>
    ''' Overwrites all non-key columns of the row matching id with the current properties. Returns
    ''' True whenever no exception occurs, including when no row has that id and nothing changes.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim cmd As New MySqlCommand
        If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
        Dim tran As MySqlTransaction
        If _tran Is Nothing Then
            tran = _Conexion.BeginTransaction()
        Else
            tran = _tran
        End If
        cmd.Transaction = tran
        cmd.Connection = _Conexion
        Try
            cmd.CommandText = "UPDATE promocion_cliente SET  fecha_inicio = ?fecha_inicio, fecha_fin = ?fecha_fin, descuento = ?descuento, cliente_id = ?cliente_id, promocion_id = ?promocion_id " & _
            " WHERE  id = ?id "
            ' The ?id parameter is added before the others, but parameters bind by name, so their
            ' order relative to the SQL text does not matter.
            cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
            cmd.Parameters.Add("?fecha_inicio", MySqlDbType.Date).Value = fecha_inicio
            cmd.Parameters.Add("?fecha_fin", MySqlDbType.Date).Value = fecha_fin
            cmd.Parameters.Add("?descuento", MySqlDbType.Decimal, 7).Value = descuento
            cmd.Parameters.Add("?cliente_id", MySqlDbType.UInt32, 10).Value = cliente_id
            cmd.Parameters.Add("?promocion_id", MySqlDbType.UInt32, 10).Value = promocion_id
            cmd.ExecuteNonQuery()
            ' As in Insert, a caller-supplied transaction is left uncommitted here, and the caller
            ' must commit it for the change to persist.
            If _tran Is Nothing Then tran.Commit()
        Catch ex As Exception
            If _tran Is Nothing Then tran.Rollback()
            Throw New Exception(ex.Message)
        End Try
        Return True
    End Function

End Class
