Imports System.Data
Imports MySql.Data.MySqlClient


''' <summary>
''' Holds one row of promocion_cliente. Every field is a plain value type, so an object that was
''' never loaded still carries the defaults set in the constructor.
''' </summary>
Public Class promocion_cliente
    'Se define una propiedad para cada campo de la tabla
    Public Property id As Int32
    Public Property fecha_inicio As DateTime
    Public Property fecha_fin As DateTime
    Public Property descuento As Decimal
    Public Property cliente_id As Int32
    Public Property promocion_id As Int32
    'EstadoFila determina que se actualizara en la tabla de la base de datos
    Public Property EstadoFila As Char
    'Constructor, se inicializana las propiedades según el valor de su campo en la tabla
    Public Sub New()
        id = 0
        ' The text becomes a DateTime when it is assigned. This date stays in place for any row
        ' whose column came back NULL, because the readers skip NULL columns.
        fecha_inicio = "1900-01-01 00:00:00"
        fecha_fin = "1900-01-01 00:00:00"
        descuento = 0
        cliente_id = 0
        promocion_id = 0
    End Sub

    'Funcion para devolver el contenido de la tabla promocion_cliente
    Function Leer(ByRef _Conexion As MySqlConnection) As DataTable
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT id,fecha_inicio,fecha_fin,descuento,cliente_id,promocion_id FROM promocion_cliente"
                .Connection = _Conexion
            End With
            ' The adapter opens the connection itself if it is closed and closes it again
            ' afterwards. A connection that was already open is left open.
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            Return dt
        End Using
    End Function

    'Funcion que retorna una lista de objetos, la caul contiene la información de todos registro de la tabla promocion_cliente
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of promocion_cliente)

        Using cmd As New MySqlCommand
            Dim lst As New List(Of promocion_cliente)
            With cmd
                .CommandText = "SELECT id,fecha_inicio,fecha_fin,descuento,cliente_id,promocion_id FROM promocion_cliente"
                .Connection = _Conexion
            End With
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            For Each rw As DataRow In dt.Rows
                Dim obj As New promocion_cliente

                ' A NULL column is skipped, so the property keeps its constructor default, for
                ' example 0 for descuento.
                If rw.Item("id") IsNot DBNull.Value Then obj.id = rw.Item("id")
                If rw.Item("fecha_inicio") IsNot DBNull.Value Then obj.fecha_inicio = rw.Item("fecha_inicio")
                If rw.Item("fecha_fin") IsNot DBNull.Value Then obj.fecha_fin = rw.Item("fecha_fin")
                If rw.Item("descuento") IsNot DBNull.Value Then obj.descuento = rw.Item("descuento")
                If rw.Item("cliente_id") IsNot DBNull.Value Then obj.cliente_id = rw.Item("cliente_id")
                If rw.Item("promocion_id") IsNot DBNull.Value Then obj.promocion_id = rw.Item("promocion_id")
                lst.Add(obj)
            Next
            Return lst

        End Using

    End Function

    'Funcion que extrae un registro de la tabla promocion_cliente
    Public Sub FillBypromocion_cliente(ByRef _Conexion As MySqlConnection)

        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT id,fecha_inicio,fecha_fin,descuento,cliente_id,promocion_id FROM promocion_cliente WHERE id = ?id LIMIT 1"
                .Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
                .Connection = _Conexion
            End With
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            ' With no row for this id Rows(0) throws and no property is changed.
            Dim rw As DataRow = dt.Rows(0)
            If rw.Item("id") IsNot DBNull.Value Then id = rw.Item("id")
            If rw.Item("fecha_inicio") IsNot DBNull.Value Then fecha_inicio = rw.Item("fecha_inicio")
            If rw.Item("fecha_fin") IsNot DBNull.Value Then fecha_fin = rw.Item("fecha_fin")
            If rw.Item("descuento") IsNot DBNull.Value Then descuento = rw.Item("descuento")
            If rw.Item("cliente_id") IsNot DBNull.Value Then cliente_id = rw.Item("cliente_id")
            If rw.Item("promocion_id") IsNot DBNull.Value Then promocion_id = rw.Item("promocion_id")

        End Using
    End Sub

    'Funcion que inserta un registro en la tabla promocion_cliente
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        'Una instancia de la clase MySqlCommand y de la clase MySqlParameter
        Dim cmd As New MySqlCommand
        Dim prm As New MySqlParameter

        ' BeginTransaction needs an open connection, so the connection is opened first. It is not
        ' closed here, so the caller keeps it.
        If _Conexion.State <> ConnectionState.Open Then
            _Conexion.Open()
        End If

        Dim Transaction As MySqlTransaction

        'Se adjunta el comando a la transacción en curso
        If _tran Is Nothing Then
            Transaction = _Conexion.BeginTransaction
        Else
            Transaction = _tran
        End If

        cmd.Transaction = Transaction

        cmd.Connection = _Conexion

        Try

            cmd.CommandText = "INSERT INTO promocion_cliente (fecha_inicio,fecha_fin,descuento,cliente_id,promocion_id) VALUES (?fecha_inicio,?fecha_fin,?descuento,?cliente_id,?promocion_id)"

            ' Sent as a date, so only the day is written, not the time of day.
            prm = cmd.Parameters.Add("?fecha_inicio", MySqlDbType.Date)
            prm.Value = fecha_inicio

            prm = cmd.Parameters.Add("?fecha_fin", MySqlDbType.Date)
            prm.Value = fecha_fin

            prm = cmd.Parameters.Add("?descuento", MySqlDbType.Decimal, 7)
            prm.Value = descuento

            prm = cmd.Parameters.Add("?cliente_id", MySqlDbType.UInt32, 10)
            prm.Value = cliente_id

            prm = cmd.Parameters.Add("?promocion_id", MySqlDbType.UInt32, 10)
            prm.Value = promocion_id


            cmd.ExecuteNonQuery()
            If _tran Is Nothing Then Transaction.Commit() 'A menos que la conexión sea externa confirmo la transacción
            'Retorno el id de la inserción
            Return cmd.LastInsertedId
        Catch ex As Exception
            If _tran Is Nothing Then Transaction.Rollback()
            ' The caller receives a plain Exception carrying only the message text of the original
            ' error.
            Throw New Exception(ex.Message)
        End Try

    End Function

    'Funcion que actualiza un registro en la tabla promocion_cliente
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        'Una instancia de la clase MySqlCommand y de la clase MySqlParameter
        Dim cmd As New MySqlCommand
        Dim prm As New MySqlParameter

        If _Conexion.State <> ConnectionState.Open Then
            _Conexion.Open()
        End If

        Dim Transaction As MySqlTransaction

        'Se adjunta el comando a la transacción en curso
        If _tran Is Nothing Then
            Transaction = _Conexion.BeginTransaction
        Else
            Transaction = _tran
        End If

        cmd.Transaction = Transaction

        cmd.Connection = _Conexion

        Try

            ' id is not in the SET list. It only selects the row to change.
            cmd.CommandText = "UPDATE promocion_cliente SET " & _
            " fecha_inicio = ?fecha_inicio," & _
            " fecha_fin = ?fecha_fin," & _
            " descuento = ?descuento," & _
            " cliente_id = ?cliente_id," & _
            " promocion_id = ?promocion_id " & _
            " WHERE  id = ?id "

            prm = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
            prm.Value = id

            prm = cmd.Parameters.Add("?fecha_inicio", MySqlDbType.Date)
            prm.Value = fecha_inicio

            prm = cmd.Parameters.Add("?fecha_fin", MySqlDbType.Date)
            prm.Value = fecha_fin

            prm = cmd.Parameters.Add("?descuento", MySqlDbType.Decimal, 7)
            prm.Value = descuento

            prm = cmd.Parameters.Add("?cliente_id", MySqlDbType.UInt32, 10)
            prm.Value = cliente_id

            prm = cmd.Parameters.Add("?promocion_id", MySqlDbType.UInt32, 10)
            prm.Value = promocion_id


            cmd.ExecuteNonQuery()
            If _tran Is Nothing Then Transaction.Commit()     'A menos que la conexión sea externa confirmo la transacción
            ' Returns True whenever the statement runs, even when no row has this id, such as 0 on
            ' an object that was never loaded.
            Return True

        Catch ex As Exception
            If _tran Is Nothing Then Transaction.Rollback()
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
