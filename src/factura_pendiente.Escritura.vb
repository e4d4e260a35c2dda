' Writes a single factura_pendiente row, keyed by factura_linea_id, through four commands that
' share one pattern. Each opens the connection if needed, uses the caller's transaction or starts
' a private one, binds the object's current property values as parameters and runs one statement.
' When a private transaction was started, the method commits or rolls it back itself. With a
' caller's transaction it leaves both to the caller, so several writes can be grouped. The
' connection is opened when closed but never closed here, and any failure is rethrown as a plain
' Exception that keeps only the original message.
Imports MySql.Data.MySqlClient

Partial Public Class factura_pendiente

    ''' <summary>
    ''' Writes the row with the factura_linea_id already on the object, then returns the driver's
    ''' LastInsertedId and copies it into factura_linea_id when it is positive.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim paramId As New MySqlParameter
        Using cmd As New MySqlCommand
            With cmd
                If _Conexion.State <> ConnectionState.Open Then
                    _Conexion.Open()
                End If
                Dim Tran As MySqlTransaction
                If _tran Is Nothing Then
                    Tran = _Conexion.BeginTransaction
                Else
                    Tran = _tran
                End If
                ' The command must carry the same transaction that is committed or rolled back
                ' below, whether it was begun here or passed in.
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO factura_pendiente (factura_linea_id,producto_id,pendiente,cantidad) VALUES (?factura_linea_id,?producto_id,?pendiente,?cantidad)"
                    ' Values are read from the properties at call time, so every property has to
                    ' be set before calling.
                    .Parameters.Add("?factura_linea_id", MySqlDbType.Int32, 10).Value = factura_linea_id
                    .Parameters.Add("?producto_id", MySqlDbType.Int32, 10).Value = producto_id
                    .Parameters.Add("?pendiente", MySqlDbType.Bit, 1).Value = pendiente
                    .Parameters.Add("?cantidad", MySqlDbType.Decimal, 6).Value = cantidad
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        Tran.Rollback()
                    End If
                    ' Callers get a plain Exception rather than the driver's exception type, so
                    ' they cannot filter by MySqlException here.
                    Throw New Exception(ex.Message)
                End Try
                ' The key is kept when MySQL reports no generated id.
                If .LastInsertedId > 0 Then factura_linea_id = CInt(.LastInsertedId)
                Return CInt(.LastInsertedId)
            End With
        End Using
    End Function

    ''' <summary>
    ''' Matches the row by factura_linea_id and overwrites pendiente, producto_id and cantidad. It
    ''' returns True whenever no exception occurs, even when no row matched, because the
    ''' affected-row count is not checked.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim paramId As New MySqlParameter
        Using cmd As New MySqlCommand
            With cmd
                If _Conexion.State <> ConnectionState.Open Then
                    _Conexion.Open()
                End If
                Dim Tran As MySqlTransaction
                If _tran Is Nothing Then
                    Tran = _Conexion.BeginTransaction
                Else
                    Tran = _tran
                End If
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    .CommandText = "UPDATE factura_pendiente SET pendiente=?pendiente,producto_id=?producto_id,cantidad=?cantidad " &
                        " WHERE factura_linea_id=?factura_linea_id "
                    .Parameters.Add("?factura_linea_id", MySqlDbType.Int32, 10).Value = factura_linea_id
                    .Parameters.Add("?producto_id", MySqlDbType.Int32, 10).Value = producto_id
                    .Parameters.Add("?pendiente", MySqlDbType.Bit, 1).Value = pendiente
                    .Parameters.Add("?cantidad", MySqlDbType.Decimal, 6).Value = cantidad
                    .ExecuteNonQuery()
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
            End With
        End Using
    End Function

    ''' <summary>
    ''' Inserts the row, or, when factura_linea_id already exists, updates only pendiente and
    ''' producto_id. On that update path the stored cantidad keeps its value even though the
    ''' parameter is bound.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim paramId As New MySqlParameter
        Using cmd As New MySqlCommand
            With cmd
                If _Conexion.State <> ConnectionState.Open Then
                    _Conexion.Open()
                End If
                Dim Tran As MySqlTransaction
                If _tran Is Nothing Then
                    Tran = _Conexion.BeginTransaction
                Else
                    Tran = _tran
                End If
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO factura_pendiente (factura_linea_id,producto_id,pendiente,cantidad) VALUES (?factura_linea_id,?producto_id,?pendiente,?cantidad)
 ON DUPLICATE KEY UPDATE pendiente=?pendiente,producto_id=?producto_id"
                    .Parameters.Add("?factura_linea_id", MySqlDbType.Int32, 10).Value = factura_linea_id
                    .Parameters.Add("?producto_id", MySqlDbType.Int32, 10).Value = producto_id
                    .Parameters.Add("?pendiente", MySqlDbType.Bit, 1).Value = pendiente
                    .Parameters.Add("?cantidad", MySqlDbType.Decimal, 6).Value = cantidad

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tran.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        Tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                ' When the driver reports 0, the key already on the object is left as it is and 0
                ' is returned.
                If .LastInsertedId > 0 Then

                    factura_linea_id = CInt(.LastInsertedId)
                End If
                Return CInt(.LastInsertedId)
            End With
        End Using
    End Function

    ''' <summary>
    ''' Removes every row whose factura_linea_id equals the object's. Only that property is bound,
    ''' and True is returned whether or not a row existed.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim paramId As New MySqlParameter
        Using cmd As New MySqlCommand
            With cmd
                If _Conexion.State <> ConnectionState.Open Then
                    _Conexion.Open()
                End If
                Dim Tran As MySqlTransaction
                If _tran Is Nothing Then
                    Tran = _Conexion.BeginTransaction
                Else
                    Tran = _tran
                End If
                .Transaction = Tran
                .Connection = _Conexion
                Try
                    .CommandText = "DELETE FROM factura_pendiente WHERE factura_linea_id=?factura_linea_id"
                    .Parameters.Add("?factura_linea_id", MySqlDbType.Int32, 10).Value = factura_linea_id
                    .ExecuteNonQuery()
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
            End With
        End Using
    End Function


End Class
