' Maps rows of the menu_plato table, each linking a menu_id to a plato_id with a sustituto flag,
' to objects and back through MySQL commands. Reads select the shared CAMPOS column list and pass
' each row through CargarFila. Writes bind the object's fields as parameters and send a zero
' foreign key as NULL. Insert, Update, InsertUpdate and Delete either join a caller-supplied
' transaction or open, commit and roll back their own. Menu and Plato are looked up lazily from
' lists on ClsEnumerados.Instancia and cached, and the display properties at the end read text
' from the cached Plato.
Imports MySql.Data.MySqlClient
Public Class menu_plato
    Public Property id As Integer
    Public Property sustituto As Boolean
    Public Property menu_id As Integer
    Public Property plato_id As Integer
    ''' <summary>
    ''' Not filled by CargarFila or written by any query here; Clone copies it.
    ''' </summary>
    Public Property EstadoFila As Char

    Private _Menu As menu
    ''' <summary>
    ''' The first read resolves and caches the menu, so changing menu_id afterwards does not refresh
    ''' it unless the property is set to Nothing again.
    ''' </summary>
    Public Property Menu As menu
        Get
            If _Menu Is Nothing Then
                ' An empty menu is the fallback, so the getter never returns Nothing even when
                ' menu_id is 0 or has no match in lstMenu.
                _Menu = New modEntities.menu
                If menu_id > 0 Then
                    Dim objMenu As modEntities.menu
                    objMenu = ClsEnumerados.Instancia.lstMenu.Find(Function(x) x.id = menu_id)
                    If objMenu IsNot Nothing Then _Menu = objMenu
                End If
            End If
            Return _Menu
        End Get
        Set(value As modEntities.menu)
            _Menu = value
        End Set
    End Property

    Private _Plato As plato
    ''' <summary>
    ''' Same lazy lookup as Menu, against lstPlato by plato_id; the result, found or empty, is
    ''' cached on first read.
    ''' </summary>
    Public Property Plato As plato
        Get
            If _Plato Is Nothing Then
                _Plato = New modEntities.plato
                If plato_id > 0 Then
                    Dim objPlato As modEntities.plato
                    objPlato = ClsEnumerados.Instancia.lstPlato.Find(Function(x) x.id = plato_id)
                    If objPlato IsNot Nothing Then _Plato = objPlato
                End If
            End If
            Return _Plato
        End Get
        Set(value As modEntities.plato)
            _Plato = value
        End Set
    End Property

    Private _lstCalendarioProducto As List(Of calendario_producto)
    ''' <summary>
    ''' Created empty on first read so callers can Add without a null check; nothing in this class
    ''' loads it from the database.
    ''' </summary>
    Public Property lstCalendarioProducto As List(Of calendario_producto)
        Get
            If _lstCalendarioProducto Is Nothing Then
                _lstCalendarioProducto = New List(Of calendario_producto)
            End If
            Return _lstCalendarioProducto
        End Get
        Set(value As List(Of calendario_producto))
            _lstCalendarioProducto = value
        End Set
    End Property

    ''' <summary>
    ''' Every column carries the alias m, so each SELECT built from this must name the table as
    ''' "menu_plato m". CargarFila reads these same four column names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "m.id,m.sustituto,m.menu_id,m.plato_id"
        End Get
    End Property

    Public Sub New()
        id = 0
        ' Assigning Nothing to a Boolean gives False.
        sustituto = Nothing
        menu_id = 0
        plato_id = 0
    End Sub

    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila; the clone's Menu, Plato and
    ''' lstCalendarioProducto start unset and are looked up again on first read.
    ''' </summary>
    Public Function Clone() As menu_plato
        Dim _menu_plato As New modEntities.menu_plato
        _menu_plato.id = id
        _menu_plato.sustituto = sustituto
        _menu_plato.menu_id = menu_id
        _menu_plato.plato_id = plato_id
        _menu_plato.EstadoFila = EstadoFila
        Return _menu_plato
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of menu_plato)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of menu_plato)
            Comm.CommandText = "SELECT " & CAMPOS & " FROM menu_plato m"
            Comm.Connection = _Conexion
            ' The data adapter opens the connection for Fill if it is closed and returns it to its
            ' earlier state.
            Dim DA As New MySqlDataAdapter(Comm)
            Dim DT As New DataTable
            DA.Fill(DT)

            CargarLista(DT, Lista)
            Return Lista

        End Using
    End Function

    ''' <summary>
    ''' Builds one new menu_plato per row, in table order; an empty table leaves Lista unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of menu_plato))

        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim objmenu_plato As New menu_plato
                CargarFila(Fila, objmenu_plato)
                Lista.Add(objmenu_plato)
            Next
        End If
    End Sub

    Public Shared Function FillListByMenu(menu_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of menu_plato)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of menu_plato)
            Comm.CommandText = "SELECT " & CAMPOS & " FROM menu_plato m" & vbCrLf
            Comm.CommandText += "WHERE menu_id = ?menu_id"
            ' menu_id is sent as a bound parameter, so the value is never spliced into the SQL
            ' text.
            Comm.Parameters.AddWithValue("?menu_id", menu_id)
            Comm.Connection = _Conexion
            Dim DA As New MySqlDataAdapter(Comm)
            Dim DT As New DataTable
            DA.Fill(DT)

            CargarLista(DT, Lista)
            Return Lista

        End Using
    End Function

    ''' <summary>
    ''' Any NULL column falls back to the constructor's default: 0 for the ids and False for
    ''' sustituto.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As menu_plato)
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Fila("sustituto") IsNot DBNull.Value Then
            O.sustituto = Fila("sustituto")
        Else
            O.sustituto = Nothing
        End If
        If Fila("menu_id") IsNot DBNull.Value Then
            O.menu_id = Fila("menu_id")
        Else
            O.menu_id = 0
        End If
        If Fila("plato_id") IsNot DBNull.Value Then
            O.plato_id = Fila("plato_id")
        Else
            O.plato_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Loads into the current instance instead of returning a new one; if no row has this Id, every
    ''' field keeps its current value.
    ''' </summary>
    Public Sub FillBymenu_plato(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            Comm.CommandText = "SELECT " & CAMPOS & " FROM menu_plato m WHERE id=?id"
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("id", Id)
            Dim DA As New MySqlDataAdapter(Comm)
            Dim DT As New DataTable
            DA.Fill(DT)

            If DT.Rows.Count > 0 Then
                Dim Fila As DataRow = DT.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The INSERT leaves out id so the database assigns it, and the new value is read back after
    ''' the command runs.
    ''' </summary>
    Public Overloads Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Parameter As New MySqlParameter
        Dim Transaction As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' With no caller transaction the method owns one and commits or rolls it back itself;
            ' with _tran given, committing and rolling back are left to the caller.
            If _tran Is Nothing Then
                Transaction = _Conexion.BeginTransaction
            Else
                Transaction = _tran
            End If

            Comm.Transaction = Transaction
            Comm.Connection = _Conexion

            Try
                Comm.CommandText = "INSERT INTO menu_plato (sustituto,menu_id,plato_id) VALUES (?sustituto,?menu_id,?plato_id)"
                Parameter = Comm.Parameters.Add("?sustituto", MySqlDbType.Bit, 1)
                Parameter.Value = sustituto
                Parameter = Comm.Parameters.Add("?menu_id", MySqlDbType.UInt16, 3)
                ' A zero menu_id is written as NULL rather than as 0.
                If menu_id = 0 Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = menu_id
                End If
                Parameter = Comm.Parameters.Add("?plato_id", MySqlDbType.UInt24, 5)
                If plato_id = 0 Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = plato_id
                End If

                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then Transaction.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Transaction.Rollback()
                ' The rethrown exception is a plain Exception carrying only the original message
                ' text.
                Throw New Exception(ex.Message)
            End Try
            ' Stores the generated key on the object, so a later Update or Delete targets the new
            ' row.
            id = CInt(Comm.LastInsertedId)
            Return CInt(Comm.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Matches the row by id and overwrites all three data columns; it returns True whenever no
    ''' exception occurs, even if no row had that id.
    ''' </summary>
    Public Overloads Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Parameter As New MySqlParameter
        Dim Transaction As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Transaction = _Conexion.BeginTransaction
            Else
                Transaction = _tran
            End If

            Comm.Transaction = Transaction
            Comm.Connection = _Conexion

            Try
                Comm.CommandText = "UPDATE menu_plato SET sustituto=?sustituto,menu_id=?menu_id,plato_id=?plato_id WHERE id=?id"
                Parameter = Comm.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                Parameter.Value = id
                Parameter = Comm.Parameters.Add("?sustituto", MySqlDbType.Bit, 1)
                Parameter.Value = sustituto
                Parameter = Comm.Parameters.Add("?menu_id", MySqlDbType.UInt16, 3)
                If menu_id = 0 Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = menu_id
                End If
                Parameter = Comm.Parameters.Add("?plato_id", MySqlDbType.UInt24, 5)
                If plato_id = 0 Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = plato_id
                End If

                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then Transaction.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Transaction.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Upsert: with id 0 the id parameter is NULL and the database assigns a key; with a known id,
    ''' an existing row is updated in place through ON DUPLICATE KEY UPDATE.
    ''' </summary>
    Public Overloads Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Parameter As New MySqlParameter
        Dim Transaction As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Transaction = _Conexion.BeginTransaction
            Else
                Transaction = _tran
            End If

            Comm.Transaction = Transaction
            Comm.Connection = _Conexion

            Try
                Comm.CommandText = "INSERT INTO menu_plato (id,sustituto,menu_id,plato_id) VALUES (?id,?sustituto,?menu_id,?plato_id)" & vbCrLf & _
                    " ON DUPLICATE KEY UPDATE sustituto=?sustituto,menu_id=?menu_id,plato_id=?plato_id"
                Parameter = Comm.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                If id = 0 Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = id
                End If
                Parameter = Comm.Parameters.Add("?sustituto", MySqlDbType.Bit, 1)
                Parameter.Value = sustituto
                Parameter = Comm.Parameters.Add("?menu_id", MySqlDbType.UInt16, 3)
                If menu_id = 0 Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = menu_id
                End If
                Parameter = Comm.Parameters.Add("?plato_id", MySqlDbType.UInt24, 5)
                If plato_id = 0 Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = plato_id
                End If

                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then Transaction.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Transaction.Rollback()
                Throw New Exception(ex.Message)
            End Try

            ' id is only replaced when the driver reports a positive key, so an id the object
            ' already had is kept otherwise.
            If Comm.LastInsertedId > 0 Then
                id = CInt(Comm.LastInsertedId)
            End If

            Return CInt(Comm.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Deletes by id alone and returns True whenever no exception occurs, whether or not a row was
    ''' removed.
    ''' </summary>
    Public Overloads Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Parameter As New MySqlParameter
        Dim Transaction As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Transaction = _Conexion.BeginTransaction
            Else
                Transaction = _tran
            End If

            Comm.Transaction = Transaction
            Comm.Connection = _Conexion

            Try
                Comm.CommandText = "DELETE FROM menu_plato WHERE id=?id"
                Parameter = Comm.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                Parameter.Value = id

                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then Transaction.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Transaction.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Reading this triggers the lazy Plato lookup; with no matching plato it returns the
    ''' description of the empty fallback object.
    ''' </summary>
    Public ReadOnly Property vPlato As String
        Get
            Return Plato.descripcion
        End Get
    End Property

    ''' <summary>
    ''' For a substitute the trimmed description is wrapped in brackets, so "  Sopa " becomes
    ''' "(Sopa)"; otherwise it comes back untrimmed as "  Sopa ".
    ''' </summary>
    Public ReadOnly Property vPlatoSust As String
        Get
            If sustituto = True Then
                Return "(" & vPlato.Trim & ")"
            Else
                Return vPlato
            End If
        End Get
    End Property

    ''' <summary>
    ''' Goes through the cached Plato, so it reflects the plato found by plato_id on first access.
    ''' </summary>
    Public ReadOnly Property v_rubro As String
        Get
            Return Plato.Rubro.descripcion
        End Get
    End Property

End Class
