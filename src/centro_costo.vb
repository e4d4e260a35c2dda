' Maps rows of the centro_costo table to objects and writes them back over a MySQL connection. The
' read methods build a SELECT from CAMPOS and fill a DataTable, then hand it to CargarLista, which
' runs each row through CargarFila to turn database nulls into 0 or an empty string. Insert,
' Update, InsertUpdate and Delete share one pattern: open the connection if it is closed, use the
' caller's transaction or start their own, and commit or roll back only the one they started.
' entidad_id is the key for lookups, updates and deletes, and it also drives the lazy loading of
' the related entidad.
Imports modFunciones
Imports MySql.Data.MySqlClient

Public Class centro_costo

#Region "Propiedades"

    Public Property entidad_id As Int32
    Public Property nombre As String
    Public Property descripcion As String

    ''' <summary>
    ''' Only Clone touches this value here; it is not read from or written to the table.
    ''' </summary>
    Public Property EstadoFila As Char
    ''' <summary>
    ''' Stays Nothing until Entidad is first read or assigned.
    ''' </summary>
    Private _Entidad As [entidad]
    ''' <summary>
    ''' The first Get creates an empty entidad and fills it from the session connection only when
    ''' entidad_id is above 0. The result is cached, so changing entidad_id afterwards does not
    ''' reload it.
    ''' </summary>
    Public Property Entidad As [entidad]
        Get
            If _Entidad Is Nothing Then
                _Entidad = New [entidad]
                If _entidad_id > 0 Then _Entidad.FillByEntidad(_entidad_id, ClsVariablesSesion.Instancia.getConn)

            End If
            Return _Entidad
        End Get
        Set(ByVal value As [entidad])
            _Entidad = value
        End Set
    End Property

#End Region

#Region "Metodos"
    ''' <summary>
    ''' Every column carries the alias c, so each SELECT that uses this list must alias the table as
    ''' c.
    ''' </summary>
    Shared ReadOnly Property CAMPOS() As String
        Get
            CAMPOS = "c.entidad_id,c.nombre,c.descripcion"
        End Get
    End Property

    ''' <summary>
    ''' These defaults match what CargarFila writes for null columns, so a new object and a row of
    ''' nulls look the same.
    ''' </summary>
    Public Sub New()
        Me.entidad_id = 0

        Me.nombre = ""

        Me.descripcion = ""

    End Sub

    ''' <summary>
    ''' The cached _Entidad is not copied, so the clone loads its own entidad the first time it is
    ''' read.
    ''' </summary>
    Public Function Clone() As centro_costo
        Dim _Ret As New centro_costo

        _Ret.entidad_id = Me.entidad_id
        _Ret.nombre = Me.nombre
        _Ret.descripcion = Me.descripcion

        _Ret.EstadoFila = Me.EstadoFila

        Return _Ret

    End Function

    ''' <summary>
    ''' Returns every row with no filter or ordering; an empty table gives an empty list. Fill opens
    ''' and closes the connection itself when it is passed in closed.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of centro_costo)
        Using _Cmd As New MySqlCommand
            Dim Dt As New DataTable
            Dim _Ret As New List(Of centro_costo)
            _Cmd.CommandText = "SELECT " & CAMPOS & " FROM centro_costo c"
            _Cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(_Cmd)
            da.Fill(Dt)
            CargarLista(Dt, _Ret)
            Return _Ret
        End Using
    End Function

    Public Shared Function FillListByEntidad(ByVal entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of centro_costo)
        Using _Cmd As New MySqlCommand
            Dim Dt As DataTable
            Dim _Ret As New List(Of centro_costo)
            _Cmd.CommandText = "SELECT " & CAMPOS & " FROM centro_costo c
"
            ' The line break inside the previous literal separates the table alias from WHERE;
            ' without it the SQL would read "cWHERE".
            _Cmd.CommandText += "WHERE entidad_id = ?entidad_id"
            _Cmd.Parameters.AddWithValue("?entidad_id", entidad_id)
            _Cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(_Cmd)
            Dt = New DataTable
            da.Fill(Dt)
            CargarLista(Dt, _Ret)
            Return _Ret
        End Using
    End Function

    ''' <summary>
    ''' Rows are appended in DataTable order, and any items already in Lista are kept.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of centro_costo))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim _centro_costo As New centro_costo
                CargarFila(Fila, _centro_costo)
                Lista.Add(_centro_costo)
            Next

        End If
    End Sub

    ''' <summary>
    ''' Each non-null column value is assigned through implicit conversion from Object, so the
    ''' column types must convert to Int32 and String.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As centro_costo)
        If Fila("entidad_id") IsNot DBNull.Value Then
            O.entidad_id = Fila("entidad_id")
        Else
            O.entidad_id = 0
        End If
        If Fila("nombre") IsNot DBNull.Value Then
            O.nombre = Fila("nombre")
        Else
            O.nombre = ""
        End If
        If Fila("descripcion") IsNot DBNull.Value Then
            O.descripcion = Fila("descripcion")
        Else
            O.descripcion = ""
        End If

    End Sub

    ''' <summary>
    ''' Copies the first row whose entidad_id equals Id into this instance; when no row matches, the
    ''' current values are left as they were.
    ''' </summary>
    Public Sub FillBycentro_costo(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)

        Using cmd As New MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM centro_costo c WHERE entidad_id=?Id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' With a caller transaction, nothing is committed here and the caller decides the outcome;
    ''' without one, a private transaction is committed on success. On any error, only the private
    ''' transaction is rolled back, and a new Exception carrying just the message is thrown.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion

            'si hubiese error no hay commit y por lo tanto, no se guarda nada en la tabla
            Try
                cmd.CommandText = "INSERT INTO centro_costo (entidad_id,nombre,descripcion) VALUES (?entidad_id,?nombre,?descripcion)"
                param = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                param.Value = entidad_id
                param = cmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                param.Value = nombre
                param = cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 250)
                ' An empty description is stored as NULL, which CargarFila reads back as "", so
                ' the value round-trips.
                If Me.descripcion = "" Then param.Value = DBNull.Value Else param.Value = Me.descripcion
                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            ' Runs only after a successful execute, and it overwrites entidad_id with the id the
            ' driver reports; the same number is returned.
            Me.entidad_id = cmd.LastInsertedId
            Insert = cmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Returns True whenever no exception was raised, whether or not a row had entidad_id equal to
    ''' this key; failures arrive only as exceptions.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion

            'si hubiese error no hay commit y por lo tanto, no se guarda nada en la tabla
            Try
                ' Parameters bind by name, so their order of addition need not follow the order in
                ' the SQL.
                cmd.CommandText = "UPDATE centro_costo SET nombre=?nombre,descripcion=?descripcion WHERE entidad_id=?entidad_id"
                param = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                param.Value = entidad_id
                param = cmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                param.Value = nombre
                param = cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 250)
                If Me.descripcion = "" Then param.Value = DBNull.Value Else param.Value = Me.descripcion
                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserts the row, or updates nombre and descripcion when the entidad_id hits an existing
    ''' unique key. It follows the same transaction and error rules as Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion

            'si hubiese error no hay commit y por lo tanto, no se guarda nada en la tabla
            Try
                cmd.CommandText = "INSERT INTO centro_costo (entidad_id,nombre,descripcion) VALUES (?entidad_id,?nombre,?descripcion)
 ON DUPLICATE KEY UPDATE nombre=?nombre,descripcion=?descripcion"
                param = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                param.Value = entidad_id
                param = cmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                param.Value = nombre
                param = cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 250)
                If Me.descripcion = "" Then param.Value = DBNull.Value Else param.Value = Me.descripcion
                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            ' entidad_id is overwritten only when the driver reports a positive id, so an update
            ' path that reports 0 keeps the existing key while still returning 0.
            If cmd.LastInsertedId > 0 Then Me.entidad_id = cmd.LastInsertedId
            InsertUpdate = cmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Deletes by entidad_id under the same transaction rules, and returns True whenever no
    ''' exception was raised.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion

            'si hubiese error no hay commit y por lo tanto, no se guarda nada en la tabla
            Try
                cmd.CommandText = "DELETE FROM centro_costo WHERE entidad_id=?entidad_id"
                cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10).Value = entidad_id
                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using
    End Function

    ''' <summary>
    ''' Reading this property can trigger the lazy load in Entidad and therefore a query on the
    ''' session connection.
    ''' </summary>
    Public ReadOnly Property vEntidad As String
        Get
            Return Entidad.ApeyNom

        End Get
    End Property
#End Region

#Region "Listas"
    ''' <summary>
    ''' The ids are joined into the IN list; for example, {3, 7} gives "IN (3,7)", and duplicates
    ''' are harmless there.
    ''' </summary>
    Public Shared Function FillListByIds(ByVal lstIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of centro_costo)

        Using _Cmd As New MySqlCommand

            Dim Dt As DataTable
            Dim _Lista As New List(Of centro_costo)
            ' An empty id list returns an empty result without querying, since "IN ()" is not
            ' valid SQL.
            If lstIds.Count > 0 Then
                With _Cmd
                    Dim strIds As String = String.Join(",", lstIds)
                    .CommandText = "SELECT " & CAMPOS & "
 FROM centro_costo c 
 WHERE entidad_id IN (" & strIds & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(_Cmd)
                    Dt = New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, _Lista)
                End With
            End If
            Return _Lista
        End Using
    End Function

#End Region

End Class
