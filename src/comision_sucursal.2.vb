' Maps rows of the comision_sucursal table, each pairing a comision id with a sucursal id, to
' objects and writes them back through MySQL commands. The Fill methods run a SELECT built from
' CAMPOS, load the result into a DataTable through an adapter, and pass it to CargarLista, which
' creates one object per row and fills it through CargarFila. Insert, Update, InsertUpdate and
' Delete share one pattern: open the connection if needed, use the caller's transaction or begin
' their own, and commit or roll back only a transaction they began. The Sucursal and Comision
' properties resolve the ids lazily against lists held by ClsEnumerados.Instancia.
Imports MySql.Data
Imports MySql.Data.MySqlClient

Public Class comision_sucursal

#Region "Propiedadaes"
    Public Property comision_id As Integer
    Public Property sucursal_id As Integer
    ''' <summary>
    ''' No query here reads or writes this value; only Clone copies it.
    ''' </summary>
    Public Property EstadoFila As Char
    Public Shared ReadOnly Property CAMPOS As String
        Get
            ' The alias c must match the "FROM comision_sucursal c" used by every SELECT in this
            ' class; the result columns keep the plain names comision_id and sucursal_id, which
            ' CargarFila reads.
            Return "c.comision_id,c.sucursal_id"
        End Get
    End Property
    Dim _Sucursal As sucursal
    Public Property Sucursal As sucursal
        Get
            ' The first read caches the result, so a later change to sucursal_id is not reflected
            ' until the property is set to Nothing. The getter never returns Nothing: with
            ' sucursal_id 0 or no match in lst_Sucursal it caches a new blank sucursal, which
            ' v_SucursalNombre relies on.
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal
                If Me.sucursal_id > 0 Then
                    Dim _Datos = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = Me.sucursal_id)
                    If _Datos IsNot Nothing Then
                        _Sucursal = _Datos
                    End If
                End If
            End If
            Return _Sucursal
        End Get
        Set(value As sucursal)
            _Sucursal = value
        End Set
    End Property

    Dim _Comision As comision
    Public Property Comision As comision
        Get
            ' Unlike Sucursal, this getter returns Nothing when comision_id is 0 or lstComision
            ' has no match, and a miss is not cached, so every read repeats the Find until a match
            ' appears.
            If _Comision Is Nothing Then
                If Me.comision_id > 0 Then
                    Dim _Datos = ClsEnumerados.Instancia.lstComision.Find(Function(x) x.id = Me.comision_id)
                    If _Datos IsNot Nothing Then
                        _Comision = _Datos
                    End If
                End If
            End If
            Return _Comision
        End Get
        Set(value As comision)
            _Comision = value
        End Set
    End Property
#End Region

#Region "Constructores"
    'Constructor
    Public Sub New()
        comision_id = 0
        sucursal_id = 0
    End Sub

    ''' <summary>
    ''' Only the ids and EstadoFila are copied; the cached Sucursal and Comision objects are not, so
    ''' the clone looks them up again on first read.
    ''' </summary>
    Public Function Clone() As comision_sucursal
        Dim _Clone As New comision_sucursal
        With _Clone
            .comision_id = Me.comision_id
            .sucursal_id = Me.sucursal_id
            .EstadoFila = Me.EstadoFila
        End With
        Return _Clone
    End Function

#End Region

#Region "Metodos Generador"
    ''' <summary>
    ''' Returns every row of the table as a new object; an empty table gives an empty list, never
    ''' Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlClient.MySqlConnection) As List(Of comision_sucursal)
        Using _Comando = New MySqlCommand
            Dim Results As New List(Of comision_sucursal)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM comision_sucursal c"
                .Connection = _Conexion
                Dim DbAdapter As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable()
                DbAdapter.Fill(Dt)
                CargarLista(Dt, Results)
            End With
            Return Results
        End Using
    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of comision_sucursal))
        ' Rows are appended in the order the DataTable holds them; with no rows Lista is left as
        ' it was.
        If Dt.Rows.Count > 0 Then
            For Each Dr As DataRow In Dt.Rows
                Dim _Datos As New comision_sucursal
                CargarFila(Dr, _Datos)
                Lista.Add(_Datos)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As comision_sucursal)
        ' A NULL column becomes 0, the same value the constructor sets, so 0 stands for "no id"
        ' and makes the lazy getters skip their lookup.
        If Fila("comision_id") IsNot DBNull.Value Then
            O.comision_id = Fila("comision_id")
        Else
            O.comision_id = 0
        End If
        If Fila("sucursal_id") IsNot DBNull.Value Then
            O.sucursal_id = Fila("sucursal_id")
        Else
            O.sucursal_id = 0
        End If
    End Sub

    ''' <summary>
    ''' The lookup uses this instance's current comision_id and sucursal_id, not the Id argument.
    ''' For comision_id 3 and sucursal_id 7, only the pair (3, 7) can match; if found, both fields
    ''' are reloaded from the first row, otherwise the object is left unchanged.
    ''' </summary>
    Public Sub FillBycomision_sucursal(Id As Integer, ByRef _Conexion As MySqlClient.MySqlConnection)
        Using _Comando = New MySqlCommand
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM comision_sucursal c WHERE comision_id=?comision_id AND sucursal_id=?sucursal_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?comision_id", Me.comision_id)
                .Parameters.AddWithValue("?sucursal_id", Me.sucursal_id)
                Dim DbAdapter As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable()
                DbAdapter.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    Public Shared Function FillListBySucursal(sucursal_id As Integer, ByRef _Conexion As MySqlClient.MySqlConnection) As List(Of comision_sucursal)
        Dim Results As New List(Of comision_sucursal)
        Using _Comando2 = New MySqlCommand
            With _Comando2
                ' vbCrLf separates the FROM clause from the WHERE clause appended next, so the two
                ' strings join into valid SQL.
                .CommandText = "SELECT " & CAMPOS & " FROM comision_sucursal c" & vbCrLf
                .CommandText += "WHERE sucursal_id=?sucursal_id"
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Connection = _Conexion
                Dim DbAdapter As New MySqlDataAdapter(_Comando2)
                Dim Dt As New DataTable()
                DbAdapter.Fill(Dt)
                CargarLista(Dt, Results)
            End With
        End Using
        Return Results
    End Function
    ''' <summary>
    ''' Returns every link row for one comision, in the same way FillListBySucursal does for one
    ''' sucursal; no match gives an empty list.
    ''' </summary>
    Public Shared Function FillListByComision(comision_id As Integer, ByRef _Conexion As MySqlClient.MySqlConnection) As List(Of comision_sucursal)
        Dim Results As New List(Of comision_sucursal)
        Using _Comando As New MySqlCommand
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM comision_sucursal c" & vbCrLf
                .CommandText += "WHERE  comision_id=?comision_id"
                .Parameters.AddWithValue("?comision_id", comision_id)
                .Connection = _Conexion
                Dim DbAdapter As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable()
                DbAdapter.Fill(Dt)
                CargarLista(Dt, Results)
            End With
        End Using
        Return Results
    End Function

    ''' <summary>
    ''' The result is the command's LastInsertedId, read after the commit and returned as an
    ''' Integer.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Param As New MySqlParameter()
        Dim _tran2 As MySqlTransaction
        Using _Comando As New MySqlCommand
            ' The connection is opened here if needed but never closed by this method, so the
            ' caller keeps ownership of it.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' When the caller passes a transaction, this method neither commits nor rolls it back,
            ' leaving that to the caller; when none is passed it begins one and is responsible for
            ' ending it.
            If _tran Is Nothing Then
                _tran2 = _Conexion.BeginTransaction
            Else
                _tran2 = _tran
            End If
            _Comando.Transaction = _tran2
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "INSERT INTO comision_sucursal (comision_id,sucursal_id) VALUES (?comision_id,?sucursal_id)"

                _Param = _Comando.Parameters.Add("?comision_id", MySqlDbType.UInt16, 3)
                _Param.Value = comision_id
                _Param = _Comando.Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5)
                _Param.Value = sucursal_id
                _Comando.ExecuteNonQuery()

                If _tran Is Nothing Then _tran2.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _tran2.Rollback()
                ' Callers receive a plain Exception carrying only the message text; the original
                ' exception type is not preserved.
                Throw New Exception(ex.Message)
            End Try
            Return _Comando.LastInsertedId
        End Using
    End Function

    Public Function Update(ByRef _Conexion As MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Param As New MySqlParameter()
        Dim _tran2 As MySqlTransaction
        Using _Comando As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                _tran2 = _Conexion.BeginTransaction
            Else
                _tran2 = _tran
            End If
            _Comando.Transaction = _tran2
            _Comando.Connection = _Conexion
            Try
                ' SET and WHERE use the same two parameters, so a matching row is written with the
                ' values it already holds; with no match nothing changes and True is still
                ' returned.
                _Comando.CommandText = "UPDATE comision_sucursal SET comision_id=?comision_id, sucursal_id=?sucursal_id WHERE comision_id=?comision_id AND sucursal_id=?sucursal_id"

                _Param = _Comando.Parameters.Add("?comision_id", MySqlDbType.UInt16, 3)
                _Param.Value = comision_id
                _Param = _Comando.Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5)
                _Param.Value = sucursal_id
                _Comando.ExecuteNonQuery()

                ' Only a transaction begun inside this method is committed here; a caller's
                ' transaction stays open.
                If _tran Is Nothing Then _tran2.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _tran2.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Param As New MySqlParameter()
        Dim _tran2 As MySqlTransaction
        Using _Comando As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                _tran2 = _Conexion.BeginTransaction
            Else
                _tran2 = _tran
            End If
            _Comando.Transaction = _tran2
            _Comando.Connection = _Conexion
            Try
                ' When the pair already exists, ON DUPLICATE KEY turns the insert into an update
                ' that sets comision_id to the value it already has, so the row stays as it was.
                _Comando.CommandText = "INSERT INTO comision_sucursal (comision_id,sucursal_id) VALUES (?comision_id,?sucursal_id)" & vbNewLine &
                                        " ON DUPLICATE KEY UPDATE comision_id=VALUES(comision_id)"

                _Param = _Comando.Parameters.Add("?comision_id", MySqlDbType.UInt16, 3)
                _Param.Value = comision_id
                _Param = _Comando.Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5)
                _Param.Value = sucursal_id
                _Comando.ExecuteNonQuery()

                If _tran Is Nothing Then _tran2.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _tran2.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' comision_id is overwritten only when the command reports a positive LastInsertedId;
            ' otherwise the object keeps the ids it was saved with.
            If _Comando.LastInsertedId > 0 Then
                comision_id = _Comando.LastInsertedId
            End If
            Return _Comando.LastInsertedId
        End Using
    End Function

    Public Function Delete(ByRef _Conexion As MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Param As New MySqlParameter()
        Dim _tran2 As MySqlTransaction
        Using _Comando As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                _tran2 = _Conexion.BeginTransaction
            Else
                _tran2 = _tran
            End If
            _Comando.Transaction = _tran2
            _Comando.Connection = _Conexion
            Try
                ' Only the row matching both ids is removed; True is returned even when no row
                ' matched, since the affected row count is not checked.
                _Comando.CommandText = "DELETE FROM comision_sucursal WHERE comision_id=?comision_id AND sucursal_id=?sucursal_id"

                _Param = _Comando.Parameters.Add("?comision_id", MySqlDbType.UInt16, 3)
                _Param.Value = comision_id
                _Param = _Comando.Parameters.Add("?sucursal_id", MySqlDbType.UInt24, 5)
                _Param.Value = sucursal_id
                _Comando.ExecuteNonQuery()

                ' As in the other write methods, a transaction passed in by the caller is left
                ' open for the caller to commit.
                If _tran Is Nothing Then _tran2.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _tran2.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

#End Region

#Region "Extendidas"
    Public ReadOnly Property v_SucursalNombre As String
        Get
            ' Sucursal never returns Nothing, so this cannot fail on a missing sucursal; it
            ' returns the nombre of a blank sucursal when sucursal_id is 0 or not found.
            Return Me.Sucursal.nombre
        End Get
    End Property

#End Region

End Class
