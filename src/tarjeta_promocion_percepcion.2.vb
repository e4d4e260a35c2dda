' Maps rows of the tarjeta_promocion_percepcion table, which pairs a tarjeta_promocion id with a
' tarjeta_percepcion id, to objects of this class, and writes them back. The shared FillList
' methods run a SELECT over CAMPOS, fill a DataTable and turn each row into an object through
' CargarLista and CargarFila. The instance methods Insert, Update, InsertUpdate and Delete share
' one connection and transaction pattern. The two related objects are loaded lazily from the
' stored ids on first access.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports modFunciones
Imports modRecursos
Public Class tarjeta_promocion_percepcion
    Public Property tarjeta_promocion_id As Integer
    Public Property tarjeta_percepcion_id As Integer
    Public Property EstadoFila As Char
    ''' <summary>
    ''' Cache for the Tarjeta_percepcion property; it stays Nothing until the getter first runs or a
    ''' caller assigns it.
    ''' </summary>
    Private _Tarjeta_percepcion As tarjeta_percepcion
    Private _Tarjeta_promocion As tarjeta_promocion
    Public Property Tarjeta_percepcion As tarjeta_percepcion
        Get
            ' Once cached, the object is not refreshed, so changing tarjeta_percepcion_id
            ' afterwards does not change what this property returns until it is set again.
            If _Tarjeta_percepcion Is Nothing Then
                _Tarjeta_percepcion = New tarjeta_percepcion
                ' An id of 0 (the constructor default and the value CargarFila uses for NULL)
                ' skips the lookup, so the getter returns a blank tarjeta_percepcion rather than
                ' Nothing.
                If _tarjeta_percepcion_id > 0 Then
                    ' Looks the id up in the in-memory list held by ClsEnumerados.Instancia, with
                    ' no database query; if no entry matches, the blank object created above is
                    ' kept.
                    Dim obj As tarjeta_percepcion = ClsEnumerados.Instancia.lst_tarjeta_percepcion.Find(Function(x) x.id = _tarjeta_percepcion_id)
                    If obj IsNot Nothing Then _Tarjeta_percepcion = obj
                End If
            End If
            Return _Tarjeta_percepcion
        End Get
        Set(value As tarjeta_percepcion)
            _Tarjeta_percepcion = value
        End Set
    End Property
    Public Property Tarjeta_promocion As tarjeta_promocion
        Get
            ' Lazy loading works as in Tarjeta_percepcion, but the data comes from the database
            ' through the session connection, so the first read of this property can run a query
            ' and can throw if that query fails.
            If _Tarjeta_promocion Is Nothing Then
                _Tarjeta_promocion = New tarjeta_promocion
                If _tarjeta_promocion_id > 0 Then
                    _Tarjeta_promocion.FillBytarjeta_promocion(_tarjeta_promocion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Tarjeta_promocion
        End Get
        Set(value As tarjeta_promocion)
            _Tarjeta_promocion = value
        End Set
    End Property
    ''' <summary>
    ''' Column list shared by every SELECT here; the alias t must match the FROM clause, and any
    ''' column added must also be read by name in CargarFila.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "t.tarjeta_promocion_id,t.tarjeta_percepcion_id"
        End Get
    End Property
    Public Sub New()
        Me.tarjeta_promocion_id = 0
        Me.tarjeta_percepcion_id = 0

    End Sub
    ''' <summary>
    ''' Returns every row of the table with no filter; an empty table gives an empty list, never
    ''' Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_promocion_percepcion)
        Using command As New MySqlCommand
            Dim Lista As New List(Of tarjeta_promocion_percepcion)
            With command
                .CommandText = "SELECT " & campos & " FROM tarjeta_promocion_percepcion t"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(command)
                Dim dt As New DataTable
                da.Fill(dt)
                cargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns only the links for one percepción id, passed as a parameter rather than concatenated
    ''' into the SQL text.
    ''' </summary>
    Public Shared Function FillListByTarjeta_percepcion(tarjeta_percepcion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_promocion_percepcion)
        Using command As New MySqlCommand
            Dim Lista As New List(Of tarjeta_promocion_percepcion)
            With command
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_promocion_percepcion t" & vbCrLf
                .CommandText += "WHERE tarjeta_percepcion_id = ?tarjeta_percepcion_id"
                .Parameters.AddWithValue("?tarjeta_percepcion_id", tarjeta_percepcion_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(command)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByTarjeta_promocion(tarjeta_promocion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_promocion_percepcion)
        Using command As New MySqlCommand
            Dim Lista As New List(Of tarjeta_promocion_percepcion)
            With command
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_promocion_percepcion t" & vbCrLf
                .CommandText += "WHERE tarjeta_promocion_id = ?tarjeta_promocion_id"
                .Parameters.AddWithValue("?tarjeta_promocion_id", tarjeta_promocion_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(command)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list it is given rather than replacing it; each row becomes a new object
    ''' filled by CargarFila, and an empty table adds nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_promocion_percepcion))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim obj As New tarjeta_promocion_percepcion
                cargarFila(Fila, obj)
                Lista.Add(obj)
            Next
        End If
    End Sub
    ''' <summary>
    ''' A NULL column becomes 0, which the lazy getters treat as having no related object; for
    ''' example, a row with a NULL tarjeta_percepcion_id yields a blank Tarjeta_percepcion without
    ''' any lookup.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_promocion_percepcion)
        If Not Fila("tarjeta_promocion_id") Is DBNull.Value Then
            O.tarjeta_promocion_id = Fila("tarjeta_promocion_id")
        Else
            O.tarjeta_promocion_id = 0
        End If
        If Not Fila("tarjeta_percepcion_id") Is DBNull.Value Then
            O.tarjeta_percepcion_id = Fila("tarjeta_percepcion_id")
        Else
            O.tarjeta_percepcion_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Loads into this instance rather than returning a new one, using only the first matching row;
    ''' when nothing matches, the current field values are left as they were.
    ''' </summary>
    Public Sub FillBytarjeta_promocion_percepcion(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using command As New MySqlCommand
            With command
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_promocion_percepcion t WHERE tarjeta_promocion_id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(command)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = dt.Rows(0)
                    cargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Copies the two ids and EstadoFila but not the cached related objects, so the copy loads its
    ''' own Tarjeta_percepcion and Tarjeta_promocion on first access.
    ''' </summary>
    Public Function Clone() As tarjeta_promocion_percepcion
        Dim Tmp As New tarjeta_promocion_percepcion
        With Tmp
            .tarjeta_promocion_id = tarjeta_promocion_id
            .tarjeta_percepcion_id = tarjeta_percepcion_id
            .EstadoFila = EstadoFila
        End With
        Return Tmp
    End Function
    ''' <summary>
    ''' Opens the connection if needed and leaves it open afterwards; the caller owns closing it.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _p As New MySqlParameter
        Dim myTrans As MySqlTransaction
        Using objCmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' With no caller transaction, the method starts its own transaction and commits or
            ' rolls it back itself; a transaction passed in is only used and is left for the
            ' caller to finish.
            If _tran Is Nothing Then
                myTrans = _Conexion.BeginTransaction
            Else
                myTrans = _tran
            End If
            objCmd.Transaction = myTrans
            objCmd.Connection = _Conexion
            Try
                objCmd.CommandText = "INSERT INTO tarjeta_promocion_percepcion (tarjeta_promocion_id,tarjeta_percepcion_id) VALUES (?tarjeta_promocion_id,?tarjeta_percepcion_id)"
                ' Both ids are sent as unsigned 24-bit values, so the ids must lie between 0 and
                ' 16777215.
                _p = objCmd.Parameters.Add("?tarjeta_promocion_id", MySqlDbType.UInt24, 5)
                _p.Value = tarjeta_promocion_id
                _p = objCmd.Parameters.Add("?tarjeta_percepcion_id", MySqlDbType.UInt24, 5)
                _p.Value = tarjeta_percepcion_id
                objCmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    myTrans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    myTrans.Rollback()
                End If
                ' Any failure is rethrown as a plain Exception that carries only the original
                ' message, so callers cannot catch MySqlException by type here.
                Throw New Exception(ex.Message)
            End Try
            ' A positive id reported by the server is written into tarjeta_promocion_id; the
            ' reported value is returned.
            If objCmd.LastInsertedId > 0 Then Me.tarjeta_promocion_id = objCmd.LastInsertedId
            Return objCmd.LastInsertedId()
        End Using
    End Function
    ''' <summary>
    ''' Returns True whenever no exception occurs, whatever number of rows the statement changed.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _p As New MySqlParameter
        Dim myTrans As MySqlTransaction
        Using objCmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                myTrans = _Conexion.BeginTransaction
            Else
                myTrans = _tran
            End If
            objCmd.Transaction = myTrans
            objCmd.Connection = _Conexion
            Try
                objCmd.CommandText = "UPDATE tarjeta_promocion_percepcion SET tarjeta_promocion_id=?tarjeta_promocion_id WHERE tarjeta_promocion_id=?tarjeta_promocion_id"
                _p = objCmd.Parameters.Add("?tarjeta_promocion_id", MySqlDbType.UInt24, 5)
                _p.Value = tarjeta_promocion_id
                _p = objCmd.Parameters.Add("?tarjeta_percepcion_id", MySqlDbType.UInt24, 5)
                _p.Value = tarjeta_percepcion_id
                objCmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    myTrans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    myTrans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _p As New MySqlParameter
        Dim myTrans As MySqlTransaction
        Using objCmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                myTrans = _Conexion.BeginTransaction
            Else
                myTrans = _tran
            End If
            objCmd.Transaction = myTrans
            objCmd.Connection = _Conexion
            Try
                ' A row whose key already exists is not rejected: the ON DUPLICATE KEY clause
                ' overwrites its tarjeta_percepcion_id with this object's value.
                objCmd.CommandText = "INSERT INTO tarjeta_promocion_percepcion (tarjeta_promocion_id,tarjeta_percepcion_id) VALUES (?tarjeta_promocion_id,?tarjeta_percepcion_id)" & vbCrLf
                objCmd.CommandText += " ON DUPLICATE KEY UPDATE tarjeta_percepcion_id=?tarjeta_percepcion_id"
                _p = objCmd.Parameters.Add("?tarjeta_promocion_id", MySqlDbType.UInt24, 5)
                _p.Value = tarjeta_promocion_id
                _p = objCmd.Parameters.Add("?tarjeta_percepcion_id", MySqlDbType.UInt24, 5)
                _p.Value = tarjeta_percepcion_id
                objCmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    myTrans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    myTrans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Only a positive id reported by the server replaces tarjeta_promocion_id, and the
            ' reported value is returned as the result.
            If objCmd.LastInsertedId > 0 Then
                Me.tarjeta_promocion_id = objCmd.LastInsertedId
            End If
            Return objCmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Deletes only the row that matches both ids, so both fields must hold the stored values; like
    ''' Update, it returns True even when no row matched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _p As New MySqlParameter
        Dim myTrans As MySqlTransaction
        Using objCmd As New MySqlCommand
            ' Follows the same connection and transaction ownership rules as Insert: it opens the
            ' connection if needed and only commits or rolls back a transaction it started itself.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                myTrans = _Conexion.BeginTransaction
            Else
                myTrans = _tran
            End If
            objCmd.Transaction = myTrans
            objCmd.Connection = _Conexion
            Try
                objCmd.CommandText = "DELETE FROM tarjeta_promocion_percepcion WHERE tarjeta_promocion_id=?tarjeta_promocion_id AND tarjeta_percepcion_id=?tarjeta_percepcion_id"
                _p = objCmd.Parameters.Add("?tarjeta_promocion_id", MySqlDbType.UInt24, 5)
                _p.Value = tarjeta_promocion_id
                _p = objCmd.Parameters.Add("?tarjeta_percepcion_id", MySqlDbType.UInt24, 5)
                _p.Value = tarjeta_percepcion_id
                objCmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    myTrans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    myTrans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
End Class
