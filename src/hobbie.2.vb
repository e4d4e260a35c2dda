' Maps rows of the hobbie table to objects with auto-properties, reading through FillList and
' FillByhobbie and writing through Insert, Update and Delete. Insert and Update are Shared and
' take the column values as arguments, while Delete is an instance method that uses the object's
' own id. The write methods share one transaction rule: they use the caller's transaction when one
' is given, and otherwise begin, commit or roll back their own.
Imports MySql.Data.MySqlClient

Public Class hobbie
    Public Property id As Integer
    Public Property nombre As String
    Public Property fecha_celebracion As DateTime
    ''' <summary>
    ''' No method here sets this property, and Clone does not copy it.
    ''' </summary>
    Public Property EstadoFila As Char

    ''' <summary>
    ''' CargarLista and FillByhobbie skip NULL columns, so these defaults remain; a NULL
    ''' fecha_celebracion, for example, reads back as 1900-01-01.
    ''' </summary>
    Public Sub New()
        id = 0
        nombre = ""
        fecha_celebracion = "1900-01-01 00:00:00"
    End Sub

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of hobbie)
        Using command As New MySqlCommand
            Dim List As New List(Of hobbie)
            With command
                ' Rows come back sorted by nombre, and the returned list keeps that order.
                .CommandText = "SELECT id,nombre,fecha_celebracion FROM hobbie ORDER BY nombre"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(command)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, List)
            End With
            Return List
        End Using
    End Function

    ''' <summary>
    ''' A NULL column is skipped rather than assigned, so the constructor default stays; a row with
    ''' a NULL nombre yields an object whose nombre is an empty string.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of hobbie))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim elem As New hobbie
                If Fila.Item("id") IsNot System.DBNull.Value Then elem.id = CType(Fila.Item("id"), Integer)
                If Fila.Item("nombre") IsNot System.DBNull.Value Then elem.nombre = CType(Fila.Item("nombre"), String)
                If Fila.Item("fecha_celebracion") IsNot System.DBNull.Value Then elem.fecha_celebracion = DateTime.Parse(Fila.Item("fecha_celebracion").ToString)
                Lista.Add(elem)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills this instance from the row with the given id; columns that are NULL keep the values
    ''' the object already had.
    ''' </summary>
    Public Sub FillByhobbie(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using command As New MySqlCommand
            With command
                .CommandText = "SELECT id,nombre,fecha_celebracion FROM hobbie WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(command)
                Dim dt As New DataTable
                da.Fill(dt)
                Dim Fila As DataRow = dt.Rows(0)
                If Fila.Item("id") IsNot System.DBNull.Value Then Me.id = CType(Fila.Item("id"), Integer)
                If Fila.Item("nombre") IsNot System.DBNull.Value Then Me.nombre = CType(Fila.Item("nombre"), String)
                If Fila.Item("fecha_celebracion") IsNot System.DBNull.Value Then Me.fecha_celebracion = DateTime.Parse(CType(Fila.Item("fecha_celebracion"), String))
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Copies the three column values; EstadoFila keeps its default in the copy.
    ''' </summary>
    Public Function Clone() As hobbie
        Dim Ot As New hobbie
        With Ot
            .id = Me.id
            .nombre = Me.nombre
            .fecha_celebracion = Me.fecha_celebracion
        End With
        Return Ot
    End Function

    ''' <summary>
    ''' Without _tran, this method begins its own transaction and commits or rolls it back. With
    ''' _tran, the caller owns the commit. A closed connection is opened first. Returns the new
    ''' auto-increment id.
    ''' </summary>
    Public Shared Function Insert(ByRef _Conexion As MySqlConnection, nombre As String, fecha_celebracion As DateTime, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim oParam As New MySqlParameter
        Dim oTrans As MySqlTransaction
        Dim command As New MySqlCommand
        Try
            ' Only the Closed state triggers Open, whereas garantia opens the connection in any
            ' state other than Open.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then oTrans = _Conexion.BeginTransaction Else oTrans = _tran
            command.Transaction = oTrans
            command.Connection = _Conexion
            Try
                With command
                    .CommandText = "INSERT INTO hobbie (nombre,fecha_celebracion) VALUES (?nombre,?fecha_celebracion)"

                    oParam = .Parameters.Add("?nombre", MySqlDbType.VarChar, 60)
                    oParam.Value = nombre

                    ' Typed as MySqlDbType.Date here, while the garantia dates use DateTime.
                    oParam = .Parameters.Add("?fecha_celebracion", MySqlDbType.Date, 0)
                    oParam.Value = fecha_celebracion

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then oTrans.Commit()
                End With
            Catch ex As Exception
                If _tran Is Nothing Then oTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Returns the generated id, but because the method is Shared it sets it on no object;
            ' callers must store the value themselves.
            Return CType(command.LastInsertedId, Integer)
        Finally
            If command IsNot Nothing Then CType(command, IDisposable).Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Shared, so the row is chosen by the id argument, not by an instance. True is returned
    ''' whenever no exception occurs, whether or not a row matched.
    ''' </summary>
    Public Shared Function Update(ByRef _Conexion As MySqlConnection, nombre As String, fecha_celebracion As DateTime, id As Integer, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim oParam As New MySqlParameter
        Dim oTrans As MySqlTransaction
        Dim command As New MySqlCommand
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then oTrans = _Conexion.BeginTransaction Else oTrans = _tran
            command.Transaction = oTrans
            command.Connection = _Conexion
            Try
                With command
                    .CommandText = "UPDATE hobbie SET nombre=?nombre,fecha_celebracion=?fecha_celebracion WHERE id=?id"

                    oParam = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    oParam.Value = id

                    oParam = .Parameters.Add("?nombre", MySqlDbType.VarChar, 60)
                    oParam.Value = nombre

                    oParam = .Parameters.Add("?fecha_celebracion", MySqlDbType.Date, 0)
                    oParam.Value = fecha_celebracion

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then oTrans.Commit()
                End With
            Catch ex As Exception
                If _tran Is Nothing Then oTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If command IsNot Nothing Then CType(command, IDisposable).Dispose()
        End Try
    End Function

    ''' <summary>
    ''' An instance method, so the caller needs an object whose id has been set, for example through
    ''' FillByhobbie or FillList, before calling it.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim oParam As New MySqlParameter
        Dim oTrans As MySqlTransaction
        Dim command As New MySqlCommand
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then oTrans = _Conexion.BeginTransaction Else oTrans = _tran
            command.Transaction = oTrans
            command.Connection = _Conexion
            Try
                With command
                    .CommandText = "DELETE FROM hobbie WHERE id=?id"

                    oParam = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    oParam.Value = Me.id

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then oTrans.Commit()
                End With
            Catch ex As Exception
                ' As in the other write methods, only a transaction begun here is rolled back, and
                ' the rethrown exception carries only the message.
                If _tran Is Nothing Then oTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If command IsNot Nothing Then CType(command, IDisposable).Dispose()
        End Try
    End Function

End Class
