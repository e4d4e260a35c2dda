' Maps rows of the tarjeta_liquidacion_linea MySQL table, each pairing a tarjeta_liquidacion id
' with a pago_tarjeta id, to objects of this class and writes them back. The shared FillList
' functions build a SELECT from CAMPOS, fill a DataTable through a MySqlDataAdapter and hand it to
' CargarLista, which builds one object per row through CargarFila. Insert, Update, InsertUpdate
' and Delete each open the connection if it is closed, then either join the caller's transaction
' or start, commit and roll back their own. Pago_tarjeta and Tarjeta_liquidacion load their
' related records lazily on first read, using the session connection.
Imports MySql.Data.MySqlClient
Partial Public Class tarjeta_liquidacion_linea
    Inherits pago_tarjeta
    Public Property id() As Int32
        Get
            Return _id
        End Get
        Set(value As Int32)
            _id = value
        End Set
    End Property
    Public Property tarjeta_liquidacion_id() As Int32
        Get
            Return _tarjeta_liquidacion_id
        End Get
        Set(value As Int32)
            _tarjeta_liquidacion_id = value
        End Set
    End Property
    Public Property pago_tarjeta_id() As Int32
        Get
            Return _pago_tarjeta_id
        End Get
        Set(value As Int32)
            _pago_tarjeta_id = value
        End Set
    End Property
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property
    ''' <summary>
    ''' On first read this creates an empty pago_tarjeta and queries the database only when
    ''' _pago_tarjeta_id is above 0, then caches it; changing pago_tarjeta_id afterwards does not
    ''' refresh the cached object unless it is set to Nothing first.
    ''' </summary>
    Public Property Pago_tarjeta() As pago_tarjeta
        Get
            If _Pago_tarjeta Is Nothing Then
                _Pago_tarjeta = New pago_tarjeta
                If _pago_tarjeta_id > 0 Then _Pago_tarjeta.FillBypago_tarjeta(_pago_tarjeta_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Pago_tarjeta
        End Get
        Set(value As pago_tarjeta)
            _Pago_tarjeta = value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy pattern as Pago_tarjeta: with _tarjeta_liquidacion_id at 0 the caller gets a blank
    ''' tarjeta_liquidacion, and later id changes leave the cached instance as it was.
    ''' </summary>
    Public Property Tarjeta_liquidacion() As tarjeta_liquidacion
        Get
            If _Tarjeta_liquidacion Is Nothing Then
                _Tarjeta_liquidacion = New tarjeta_liquidacion
                If _tarjeta_liquidacion_id > 0 Then _Tarjeta_liquidacion.FillBytarjeta_liquidacion(_tarjeta_liquidacion_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Tarjeta_liquidacion
        End Get
        Set(value As tarjeta_liquidacion)
            _Tarjeta_liquidacion = value
        End Set
    End Property
    ''' <summary>
    ''' Never returns Nothing, because an empty list is created on first read; nothing in this class
    ''' fills it from the database, and Clone does not copy it.
    ''' </summary>
    Public Property lst_TarjetaLiquidacionGastos() As List(Of tarjeta_cupon_gastos)
        Get
            If _lst_TarjetaLiquidacionGastos Is Nothing Then
                _lst_TarjetaLiquidacionGastos = New List(Of tarjeta_cupon_gastos)
            End If
            Return _lst_TarjetaLiquidacionGastos
        End Get
        Set(value As List(Of tarjeta_cupon_gastos))
            _lst_TarjetaLiquidacionGastos = value
        End Set
    End Property
    ''' <summary>
    ''' An id of 0 marks a line not yet stored: InsertUpdate sends it as NULL so the database
    ''' assigns a new key, and the lazy getters skip loading for 0 references.
    ''' </summary>
    Public Sub New()
        id = 0
        tarjeta_liquidacion_id = 0
        pago_tarjeta_id = 0
    End Sub
    ''' <summary>
    ''' Columns carry the alias t, so every query that uses this list must name the table as t.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "t.id,t.tarjeta_liquidacion_id,t.pago_tarjeta_id"
        End Get
    End Property
    ''' <summary>
    ''' Reads the whole table with no filter; with no rows the result is an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_linea)
        Using Cmd As New MySqlCommand
            Dim lst As New List(Of tarjeta_liquidacion_linea)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_linea t"
                .Connection = _Conexion

                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt = New DataTable
                Da.Fill(Dt)

                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' The id is bound as a parameter, so any Int32 value, including 0, yields a list that may be
    ''' empty.
    ''' </summary>
    Public Shared Function FillListByPago_tarjeta(ByVal pago_tarjeta_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_linea)
        Using Cmd As New MySqlCommand
            Dim lst As New List(Of tarjeta_liquidacion_linea)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_linea t" & vbCrLf
                .CommandText += "WHERE pago_tarjeta_id = ?pago_tarjeta_id"
                .Parameters.AddWithValue("?pago_tarjeta_id", pago_tarjeta_id)
                .Connection = _Conexion

                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt = New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function

    Public Shared Function FillListByTarjeta_liquidacion(ByVal tarjeta_liquidacion_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_linea)
        Using Cmd As New MySqlCommand
            Dim lst As New List(Of tarjeta_liquidacion_linea)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_linea t" & vbCrLf
                .CommandText += "WHERE tarjeta_liquidacion_id = ?tarjeta_liquidacion_id"
                .Parameters.AddWithValue("?tarjeta_liquidacion_id", tarjeta_liquidacion_id)
                .Connection = _Conexion

                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt = New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Unlike the other list functions this returns Nothing for an empty id list, so callers must
    ''' check before iterating; a Nothing argument throws on Count.
    ''' </summary>
    Public Shared Function FillListByTarjetaLiquidacionIds(ByVal TarjetaLiquidacionIds As List(Of Int32), ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_linea)
        If TarjetaLiquidacionIds.Count > 0 Then
            Using Cmd As New MySqlCommand
                Dim lst As New List(Of tarjeta_liquidacion_linea)
                With Cmd
                    ' Builds the IN list by concatenation, for example {4, 7} gives "4,7," and the
                    ' Remove below trims it to "4,7"; values are Int32, so the text holds only
                    ' digits, minus signs and commas.
                    Dim Ids As String = ""
                    For Each i As Int32 In TarjetaLiquidacionIds
                        Ids += i & ","
                    Next
                    ' Needs at least one id, which the Count check guarantees; with an empty
                    ' string Length - 1 is -1 and Remove would throw.
                    Ids = Ids.Remove(Ids.Length - 1)

                    .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_linea t" & vbCrLf
                    .CommandText += "WHERE tarjeta_liquidacion_id IN (" & Ids & ")"
                    .Connection = _Conexion

                    Dim Da As New MySqlDataAdapter(Cmd)
                    Dim Dt = New DataTable
                    Da.Fill(Dt)

                    CargarLista(Dt, lst)
                End With
                Return lst
            End Using
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Appends to the list it receives rather than replacing it; zero rows leave the list
    ''' unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_liquidacion_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim n As New tarjeta_liquidacion_linea
                CargarFila(Fila, n)
                Lista.Add(n)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each DBNull column becomes 0, so a missing reference reads the same as an unset one;
    ''' non-null values are converted to Int32 on assignment.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_liquidacion_linea)
        If Not Fila("id") Is DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Not Fila("tarjeta_liquidacion_id") Is DBNull.Value Then
            O.tarjeta_liquidacion_id = Fila("tarjeta_liquidacion_id")
        Else
            O.tarjeta_liquidacion_id = 0
        End If
        If Not Fila("pago_tarjeta_id") Is DBNull.Value Then
            O.pago_tarjeta_id = Fila("pago_tarjeta_id")
        Else
            O.pago_tarjeta_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Loads into the current instance; if no row matches, every field keeps its previous value, so
    ''' the caller cannot tell a miss from a hit by the return.
    ''' </summary>
    Public Sub FillBytarjeta_liquidacion_linea(ByVal Id As Int32, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_liquidacion_linea t WHERE id=?id"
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
    ''' <summary>
    ''' Copies only the four scalar fields; the cached related objects and the gastos list are not
    ''' carried over, so the copy reloads them lazily from its ids.
    ''' </summary>
    Public Function Clone() As tarjeta_liquidacion_linea
        Dim n As New tarjeta_liquidacion_linea
        With n
            .id = id
            .tarjeta_liquidacion_id = tarjeta_liquidacion_id
            .pago_tarjeta_id = pago_tarjeta_id
            .EstadoFila = EstadoFila
        End With
        Return n
    End Function
    ''' <summary>
    ''' The id column is left out of the INSERT so the database assigns it; after success the new
    ''' key is stored in id and returned. A connection opened here is left open.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim par As New MySqlParameter
        Dim T As MySqlTransaction
        Dim Cmd As New MySqlCommand
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' Transaction ownership: with no _tran this method starts, commits or rolls back its
            ' own; with one supplied it only runs inside it and the caller must commit.
            If _tran Is Nothing Then T = _Conexion.BeginTransaction() Else T = _tran
            Cmd.Transaction = T
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "INSERT INTO tarjeta_liquidacion_linea (tarjeta_liquidacion_id,pago_tarjeta_id) VALUES (?tarjeta_liquidacion_id,?pago_tarjeta_id)"
                par = Cmd.Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.Int32, 10)
                par.Value = tarjeta_liquidacion_id
                par = Cmd.Parameters.Add("?pago_tarjeta_id", MySqlDbType.Int32, 10)
                par.Value = pago_tarjeta_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then T.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then T.Rollback()
                ' Callers receive a plain Exception carrying only the original message, after any
                ' owned transaction has been rolled back.
                Throw New System.Exception(ex.Message)
            End Try
            ' Read after the commit, so a caller-supplied transaction that is later rolled back
            ' leaves id holding a key that no longer exists.
            id = Cmd.LastInsertedId
            Return Cmd.LastInsertedId
        Finally
            ' Runs on both success and failure, disposing the command while keeping the connection
            ' open for the caller.
            If Not Cmd Is Nothing Then DirectCast(Cmd, IDisposable).Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Matches on id and returns True whenever no exception occurs, even if no row had that id,
    ''' because the affected row count is not checked.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim par As New MySqlParameter
        Dim T As MySqlTransaction
        Dim Cmd As New MySqlCommand
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then T = _Conexion.BeginTransaction() Else T = _tran
            Cmd.Transaction = T
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "UPDATE tarjeta_liquidacion_linea SET tarjeta_liquidacion_id=?tarjeta_liquidacion_id,pago_tarjeta_id=?pago_tarjeta_id WHERE id=?id"
                par = Cmd.Parameters.Add("?id", MySqlDbType.Int32, 10)
                par.Value = id
                par = Cmd.Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.Int32, 10)
                par.Value = tarjeta_liquidacion_id
                par = Cmd.Parameters.Add("?pago_tarjeta_id", MySqlDbType.Int32, 10)
                par.Value = pago_tarjeta_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then T.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then T.Rollback()
                Throw New System.Exception(ex.Message)
            End Try
            Return True
        Finally
            If Not Cmd Is Nothing Then DirectCast(Cmd, IDisposable).Dispose()
        End Try
    End Function
    ''' <summary>
    ''' One statement covers both cases: id 0 is sent as NULL so a new row is inserted, while an
    ''' existing id collides on the key and the ON DUPLICATE KEY clause updates the two reference
    ''' columns instead.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim par As New MySqlParameter
        Dim T As MySqlTransaction
        Dim Cmd As New MySqlCommand
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then T = _Conexion.BeginTransaction() Else T = _tran

            Cmd.Transaction = T
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "INSERT INTO tarjeta_liquidacion_linea (id,tarjeta_liquidacion_id,pago_tarjeta_id) VALUES (?id,?tarjeta_liquidacion_id,?pago_tarjeta_id)" & vbCrLf & _
                " ON DUPLICATE KEY UPDATE tarjeta_liquidacion_id=?tarjeta_liquidacion_id,pago_tarjeta_id=?pago_tarjeta_id"
                par = Cmd.Parameters.Add("?id", MySqlDbType.Int32, 10)
                If id = 0 Then par.Value = DBNull.Value Else par.Value = id
                par = Cmd.Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.Int32, 10)
                par.Value = tarjeta_liquidacion_id
                par = Cmd.Parameters.Add("?pago_tarjeta_id", MySqlDbType.Int32, 10)
                par.Value = pago_tarjeta_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then T.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then T.Rollback()
                Throw New System.Exception(ex.Message)
            End Try

            ' For example, id 0 inserted with LastInsertedId 15 sets id to 15; id is overwritten
            ' only when a positive value is reported, so an id already set is otherwise kept.
            If Cmd.LastInsertedId > 0 Then id = Cmd.LastInsertedId
            Return Cmd.LastInsertedId
        Finally
            If Not Cmd Is Nothing Then DirectCast(Cmd, IDisposable).Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes by the current id and returns True even when no row matched; id is not reset, so a
    ''' later InsertUpdate on this object would recreate the row under the same key.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim par As New MySqlParameter
        Dim T As MySqlTransaction
        Dim Cmd As New MySqlCommand
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then T = _Conexion.BeginTransaction() Else T = _tran
            Cmd.Transaction = T
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "DELETE FROM tarjeta_liquidacion_linea WHERE id=?id"
                par = Cmd.Parameters.Add("?id", MySqlDbType.Int32, 10)
                par.Value = id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then T.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then T.Rollback()
                Throw New System.Exception(ex.Message)
            End Try
            Return True
        Finally
            If Not Cmd Is Nothing Then DirectCast(Cmd, IDisposable).Dispose()
        End Try
    End Function
End Class
