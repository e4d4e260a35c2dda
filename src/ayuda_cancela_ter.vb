' Maps rows of the MySQL table ayuda_cancela_ter to objects keyed by the pair ayuda_economica_id
' and cancela_ter_id, and writes them back. The read methods build a SELECT from the shared CAMPOS
' column list, fill a DataTable and turn each row into an object through CargarLista and
' CargarFila. Insert, Update, InsertUpdate and Delete share one pattern: open the connection if it
' is closed, use the caller's transaction or start their own, and commit or roll back only the one
' they started. Related ayuda_economica, entidad and pago objects load lazily through the session
' connection, and the v-prefixed properties read through them.
Imports System.Data.Common
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class ayuda_cancela_ter


    ''' <summary>
    ''' Together with cancela_ter_id this forms the key that Update, Delete and
    ''' FillByayuda_cancela_ter match on; 0 is the unset value, also produced when the column is
    ''' NULL.
    ''' </summary>
    Public Property ayuda_economica_id As Integer = 0
    Public Property cancela_ter_id As Integer = 0
    Public Property monto As Decimal = 0
    Public Property libera_cupo As Decimal = 0
    Public Property entidad_id As Integer = 0
    ''' <summary>
    ''' A value of 0 is written to the table as NULL by every write method, and a NULL column reads
    ''' back as 0, so 0 and "no payment" are interchangeable.
    ''' </summary>
    Public Property pago_id As Integer = 0
    'auxiliares de interface 
    Public Property EstadoFila As Char

    'propiedades padre
    Private _Ayuda_economica As ayuda_economica
    ''' <summary>
    ''' On first read the getter creates an empty ayuda_economica and fills it from the session
    ''' connection only when the id is above 0, so it never returns Nothing. The object is cached,
    ''' so changing ayuda_economica_id afterwards does not reload it. The setter replaces the cache
    ''' without touching the id.
    ''' </summary>
    Public Property Ayuda_economica() As ayuda_economica
        Get
            If _Ayuda_economica Is Nothing Then
                _Ayuda_economica = New ayuda_economica()
                If _ayuda_economica_id > 0 Then
                    _Ayuda_economica.FillByayuda_economica(_ayuda_economica_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Ayuda_economica
        End Get
        Set(value As ayuda_economica)
            _Ayuda_economica = value
        End Set
    End Property

    Private _Entidad As entidad
    ''' <summary>
    ''' Same lazy pattern as Ayuda_economica: a blank entidad when entidad_id is 0, otherwise filled
    ''' once and cached regardless of later id changes.
    ''' </summary>
    Public Property Entidad() As entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New entidad()
                If _entidad_id > 0 Then
                    _Entidad.FillByEntidad(_entidad_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Entidad
        End Get
        Set(value As entidad)
            _Entidad = value
        End Set
    End Property

    Private _Pago As pago
    ''' <summary>
    ''' Same lazy pattern: a blank pago when pago_id is 0, otherwise loaded once through the session
    ''' connection and cached.
    ''' </summary>
    Public Property Pago() As pago
        Get
            If _Pago Is Nothing Then
                _Pago = New pago()
                If _pago_id > 0 Then
                    _Pago.FillBypago(_pago_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Pago
        End Get
        Set(value As pago)
            _Pago = value
        End Set
    End Property


    ''' <summary>
    ''' Every column carries the alias a, so any query that uses this list must alias the table as
    ''' a; CargarFila reads the columns by name, not by position.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "a.ayuda_economica_id,a.cancela_ter_id,a.monto,a.libera_cupo,a.entidad_id,a.pago_id"
        End Get
    End Property


    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila; the cached parent objects are not copied, so
    ''' the clone reloads them lazily on first access.
    ''' </summary>
    Public Function Clone() As ayuda_cancela_ter
        Dim o As New ayuda_cancela_ter
        o.cancela_ter_id = cancela_ter_id
        o.monto = monto
        o.libera_cupo = libera_cupo
        o.ayuda_economica_id = ayuda_economica_id
        o.entidad_id = entidad_id
        o.pago_id = pago_id
        o.EstadoFila = EstadoFila
        Return o
    End Function

    ''' <summary>
    ''' Returns every row of the table with no filter; an empty table gives an empty list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of ayuda_cancela_ter)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of ayuda_cancela_ter)
            Comm.CommandText = "SELECT " & CAMPOS & " FROM ayuda_cancela_ter a"
            Comm.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            ' A DataAdapter opens a closed connection for the fill and closes it again, so the
            ' caller need not open it first.
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByAyuda_economica(ayuda_economica_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of ayuda_cancela_ter)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of ayuda_cancela_ter)
            ' The line break keeps the WHERE clause from running into the table alias.
            Comm.CommandText = "SELECT " & CAMPOS & " FROM ayuda_cancela_ter a" & vbCrLf
            Comm.CommandText += "WHERE ayuda_economica_id = ?ayuda_economica_id"
            Comm.Parameters.AddWithValue("?ayuda_economica_id", ayuda_economica_id)
            Comm.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Appends to the list it is given instead of replacing it; with zero rows the list is left
    ''' unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of ayuda_cancela_ter))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim Obj As New ayuda_cancela_ter
                CargarFila(Fila, Obj)
                Lista.Add(Obj)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column is checked for DBNull and defaulted to 0; non-null values are assigned straight
    ''' from Object, relying on implicit conversion to Integer or Decimal.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As ayuda_cancela_ter)
        If Fila("ayuda_economica_id") IsNot DBNull.Value Then
            O.ayuda_economica_id = Fila("ayuda_economica_id")
        Else
            O.ayuda_economica_id = 0
        End If
        If Fila("cancela_ter_id") IsNot DBNull.Value Then
            O.cancela_ter_id = Fila("cancela_ter_id")
        Else
            O.cancela_ter_id = 0
        End If
        If Fila("monto") IsNot DBNull.Value Then
            O.monto = Fila("monto")
        Else
            O.monto = 0
        End If
        If Fila("libera_cupo") IsNot DBNull.Value Then
            O.libera_cupo = Fila("libera_cupo")
        Else
            O.libera_cupo = 0
        End If
        If Fila("entidad_id") IsNot DBNull.Value Then
            O.entidad_id = Fila("entidad_id")
        Else
            O.entidad_id = 0
        End If
        If Fila("pago_id") IsNot DBNull.Value Then
            O.pago_id = Fila("pago_id")
        Else
            O.pago_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Loads into this instance. Only the first matching row is used, and if nothing matches, the
    ''' current field values are left as they were rather than reset.
    ''' </summary>
    Public Sub FillByayuda_cancela_ter(ayuda_economica_id As Integer, cancela_ter_id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand()
            Comm.CommandText = "SELECT " & CAMPOS & " FROM ayuda_cancela_ter a WHERE ayuda_economica_id=?ayuda_economica_id AND cancela_ter_id=?cancela_ter_id"
            Comm.Connection = _Conexion
            With Comm
                .Parameters.AddWithValue("?ayuda_economica_id", ayuda_economica_id)
                .Parameters.AddWithValue("?cancela_ter_id", cancela_ter_id)
            End With
            Dim Da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable()
            Da.Fill(Dt)
            ' With a matching row, every persisted field is overwritten, but cached parent objects
            ' stay as they were.
            If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
        End Using
    End Sub


    ''' <summary>
    ''' Inserts all six columns and returns the cancela_ter_id already held by the object; the
    ''' database does not generate it, so it must be set first, for example from ReturnLastNro.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Param As New MySqlParameter
        Using cmd As New MySqlCommand()
            ' Only a Closed state triggers Open; the connection is not closed again at the end.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim Tran As MySqlTransaction
            ' A transaction is started here only when the caller passes none, and the commit and
            ' rollback below are skipped for a caller's transaction so the outer code decides its
            ' outcome.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If

            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO ayuda_cancela_ter (ayuda_economica_id,cancela_ter_id,monto,libera_cupo,entidad_id,pago_id) VALUES (?ayuda_economica_id,?cancela_ter_id,?monto,?libera_cupo,?entidad_id,?pago_id)"
                Param = cmd.Parameters.Add("?ayuda_economica_id", MySqlDbType.Int32, 10)
                Param.Value = ayuda_economica_id

                Param = cmd.Parameters.Add("?cancela_ter_id", MySqlDbType.Int32, 10)
                Param.Value = cancela_ter_id

                Param = cmd.Parameters.Add("?monto", MySqlDbType.Decimal, 10)
                Param.Value = monto

                Param = cmd.Parameters.Add("?libera_cupo", MySqlDbType.Decimal, 10)
                Param.Value = libera_cupo

                Param = cmd.Parameters.Add("?entidad_id", MySqlDbType.Int32, 10)
                Param.Value = entidad_id

                Param = cmd.Parameters.Add("?pago_id", MySqlDbType.Int32, 10)
                ' Stores NULL instead of 0 so that a missing payment does not point at a pago row
                ' with id 0.
                If (pago_id = 0) Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = pago_id
                End If
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                ' Rethrows a plain Exception with only the original message, so the original
                ' exception type and stack trace do not reach the caller.
                Throw New Exception(ex.Message)
            End Try
            Return cancela_ter_id
        End Using
    End Function

    ''' <summary>
    ''' Updates the non-key columns of the row matching both ids. It returns True whenever no
    ''' exception occurs, even if no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Using cmd As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim Tran As MySqlTransaction
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If

            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE ayuda_cancela_ter SET monto=?monto,libera_cupo=?libera_cupo,entidad_id=?entidad_id,pago_id=?pago_id WHERE ayuda_economica_id=?ayuda_economica_id AND cancela_ter_id=?cancela_ter_id"
                Param = cmd.Parameters.Add("?ayuda_economica_id", MySqlDbType.Int32, 10)
                Param.Value = ayuda_economica_id

                Param = cmd.Parameters.Add("?cancela_ter_id", MySqlDbType.Int32, 10)
                Param.Value = cancela_ter_id

                Param = cmd.Parameters.Add("?monto", MySqlDbType.Decimal, 10)
                Param.Value = monto

                Param = cmd.Parameters.Add("?libera_cupo", MySqlDbType.Decimal, 10)
                Param.Value = libera_cupo

                Param = cmd.Parameters.Add("?entidad_id", MySqlDbType.Int32, 10)
                Param.Value = entidad_id

                Param = cmd.Parameters.Add("?pago_id", MySqlDbType.Int32, 10)
                If (pago_id = 0) Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = pago_id
                End If
                cmd.ExecuteNonQuery()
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
        End Using
    End Function

    ''' <summary>
    ''' Upsert: when the insert collides with an existing primary or unique key, MySQL instead
    ''' overwrites monto, libera_cupo, entidad_id and pago_id of that row. Each named parameter is
    ''' bound once and used in both halves of the statement.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Param As New MySqlParameter
        Using cmd As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim Tran As MySqlTransaction
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If

            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO ayuda_cancela_ter (ayuda_economica_id,cancela_ter_id,monto,libera_cupo,entidad_id,pago_id) VALUES (?ayuda_economica_id,?cancela_ter_id,?monto,?libera_cupo,?entidad_id,?pago_id)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE monto=?monto,libera_cupo=?libera_cupo,entidad_id=?entidad_id,pago_id=?pago_id"
                Param = cmd.Parameters.Add("?ayuda_economica_id", MySqlDbType.Int32, 10)
                Param.Value = ayuda_economica_id

                Param = cmd.Parameters.Add("?cancela_ter_id", MySqlDbType.Int32, 10)
                Param.Value = cancela_ter_id

                Param = cmd.Parameters.Add("?monto", MySqlDbType.Decimal, 10)
                Param.Value = monto

                Param = cmd.Parameters.Add("?libera_cupo", MySqlDbType.Decimal, 10)
                Param.Value = libera_cupo

                Param = cmd.Parameters.Add("?entidad_id", MySqlDbType.Int32, 10)
                Param.Value = entidad_id

                Param = cmd.Parameters.Add("?pago_id", MySqlDbType.Int32, 10)
                If (pago_id = 0) Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = pago_id
                End If
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return cancela_ter_id
        End Using
    End Function

    ''' <summary>
    ''' Removes the row matching both ids; it returns True even when no row was deleted.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Using cmd As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim Tran As MySqlTransaction
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If

            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM ayuda_cancela_ter WHERE ayuda_economica_id=?ayuda_economica_id AND cancela_ter_id=?cancela_ter_id"

                cmd.Parameters.Add("?ayuda_economica_id", MySqlDbType.Int32, 10).Value = ayuda_economica_id

                cmd.Parameters.Add("?cancela_ter_id", MySqlDbType.Int32, 10).Value = cancela_ter_id

                cmd.ExecuteNonQuery()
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
        End Using
    End Function
    ''' <summary>
    ''' Reading this triggers the lazy load of Entidad on first access.
    ''' </summary>
    Public ReadOnly Property vEntidadAyN() As String
        Get
            Return Entidad.vAyN
        End Get
    End Property
    ''' <summary>
    ''' Goes through the lazily loaded Pago, so reading it may query the database.
    ''' </summary>
    Public ReadOnly Property vFormaPago() As String
        Get
            Return Pago.Forma_pago.nombre
        End Get
    End Property
    Public ReadOnly Property vPagado() As Boolean
        Get
            ' True when the payment's Proceso has at least one lst_libro_diario entry; reaching it
            ' loads Pago lazily.
            Return Pago.Proceso.lst_libro_diario.Count > 0
        End Get
    End Property
    ''' <summary>
    ''' Returns the next cancela_ter_id for this object's ayuda_economica_id. For existing ids 1, 2
    ''' and 5 it returns 6. With no rows MAX gives NULL, NULL+1 stays NULL and IFNULL yields 1. The
    ''' number is only read, not reserved.
    ''' </summary>
    Public Function ReturnLastNro() As Integer
        Dim Param As New MySqlParameter
        Using Comm As New MySqlCommand()
            ' Uses the session connection instead of a parameter and runs outside any transaction.
            ' ExecuteScalar does not open the connection itself.
            Comm.Connection = ClsVariablesSesion.Instancia.getConn
            Comm.CommandText = "SELECT IFNULL(MAX(cancela_ter_id) + 1, 1) AS nuevo " & vbCrLf &
                " FROM ayuda_cancela_ter " & vbCrLf &
                " WHERE ayuda_economica_id=?ayuda_economica_id"
            With Comm
                .Parameters.AddWithValue("?ayuda_economica_id", ayuda_economica_id)
            End With
            Return CInt(Comm.ExecuteScalar)
        End Using
    End Function

    ''' <summary>
    ''' With an empty id list no query runs and an empty list is returned. Otherwise the ids are
    ''' joined into a comma-separated IN list: for 3 and 7 the loop builds "3,7," and the trailing
    ''' comma is then cut, giving IN (3,7).
    ''' </summary>
    Public Shared Function FillListByAyudaIds(ByVal AyudasIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of ayuda_cancela_ter)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of ayuda_cancela_ter)

            If AyudasIds.Count > 0 Then
                Dim vlista As String = ""
                For Each v As Integer In AyudasIds
                    vlista = vlista & v & ","
                Next
                ' Removes the last character, the trailing comma left by the loop.
                vlista = vlista.Remove(vlista.Length - 1)

                With Comm
                    .CommandText = "SELECT " & CAMPOS & " FROM ayuda_cancela_ter a " & vbCrLf &
                        " where a.ayuda_economica_id IN (" & vlista & ")"
                    .Connection = _Conexion
                End With
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End If
            Return Lista
        End Using
    End Function

End Class
