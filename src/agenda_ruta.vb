' Maps rows of the MySQL table agenda_ruta to objects of this class and writes them back. The
' shared FillList methods run a SELECT over CAMPOS, load the result into a DataTable and pass it
' through CargarLista, which builds one object per row with CargarFila. Insert, Update,
' InsertUpdate and Delete act on the current instance and share one transaction pattern: open the
' connection if needed, run inside the caller's transaction or a new one, and commit or roll back
' only a transaction they created themselves. The Vehiculo and lstAgendaRutaLinea properties load
' related data on first read through the session connection and cache it.
Imports MySql.Data.MySqlClient


Public Class agenda_ruta

#Region "PROPIEDADES"

    Public Property id As Int32
    Public Property codigo As String
    Public Property dias As String
    Public Property hora As Int32
    Public Property inicio As DateTime
    Public Property fin As DateTime
    Public Property vehiculo_id As Int32
    Public Property EstadoFila As Char


    ''' <summary>
    ''' Backing field for the lazily loaded vehicle; it stays Nothing until Vehiculo is first read
    ''' or assigned.
    ''' </summary>
    Private _Vehiculo As vehiculo
    Public Property Vehiculo() As vehiculo
        Get
            ' The vehicle is built once and cached, so changing vehiculo_id afterwards does not
            ' reload it; assign Nothing to Vehiculo to force a reload.
            If _Vehiculo Is Nothing Then
                _Vehiculo = New vehiculo
                ' With vehiculo_id 0 no query runs and an empty vehiculo is returned, so callers
                ' never get Nothing from this getter.
                If Me._vehiculo_id > 0 Then
                    _Vehiculo.FillByvehiculo(Me._vehiculo_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Vehiculo
        End Get
        Set(value As vehiculo)
            _Vehiculo = value
        End Set
    End Property


    Private _lstAgendaRutaLinea As List(Of agenda_ruta_linea)
    Public Property lstAgendaRutaLinea() As List(Of agenda_ruta_linea)
        Get
            ' The line list is loaded once for the current id and then cached. An object read
            ' before it is saved (id 0) keeps the list from that first read until the property is
            ' set to Nothing again.
            If _lstAgendaRutaLinea Is Nothing Then
                _lstAgendaRutaLinea = agenda_ruta_linea.FillListByAgenda_ruta(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstAgendaRutaLinea
        End Get
        Set(value As List(Of agenda_ruta_linea))
            _lstAgendaRutaLinea = value
        End Set
    End Property


#End Region

#Region "Funciones del Sistema"

    ''' <summary>
    ''' Column list shared by every SELECT here. It uses the alias a, so each query must name the
    ''' table as "agenda_ruta a", and CargarFila reads these same column names, so both must change
    ''' together.
    ''' </summary>
    Shared ReadOnly Property CAMPOS() As String
        Get
            Return _
                "a.id,a.codigo,a.dias,a.hora,a.inicio,a.fin,a.vehiculo_id"
        End Get
    End Property


    ''' <summary>
    ''' Gives each field the same defaults that CargarFila uses for NULL columns, including
    ''' 1900-01-01 as the "no date" value. EstadoFila is left at the default Char.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.codigo = ""
        Me.dias = ""
        Me.hora = 0
        Me.inicio = "1900-01-01 00:00:00"
        Me.fin = "1900-01-01 00:00:00"
        Me.vehiculo_id = 0

    End Sub

    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila. The cached vehicle and line list are not
    ''' copied, so the clone loads them again on first access.
    ''' </summary>
    Public Function Clone() As agenda_ruta
        Dim O As New agenda_ruta
        O.id = Me.id
        O.codigo = Me.codigo
        O.dias = Me.dias
        O.hora = Me.hora
        O.inicio = Me.inicio
        O.fin = Me.fin
        O.vehiculo_id = Me.vehiculo_id
        O.EstadoFila = Me.EstadoFila

        Return O
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of agenda_ruta)
        Using comando As New MySqlCommand
            Dim Lista As New List(Of agenda_ruta)
            ' No WHERE clause, so every row in the table is returned.
            comando.CommandText = "SELECT " & CAMPOS & " FROM agenda_ruta a"
            comando.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(comando)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByVehiculo(vehiculo_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of agenda_ruta)
        Using comando As New MySqlCommand
            Dim Lista As New List(Of agenda_ruta)
            ' The vbCrLf only separates the two parts of the statement; the WHERE clause is
            ' appended on the next line.
            comando.CommandText = "SELECT " & CAMPOS & " FROM agenda_ruta a" & vbCrLf
            comando.CommandText &= "WHERE vehiculo_id = ?vehiculo_id"
            comando.Parameters.AddWithValue("?vehiculo_id", vehiculo_id)
            comando.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(comando)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given rather than creating one, so an empty result leaves the
    ''' caller's list empty but not Nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of agenda_ruta))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New agenda_ruta
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As agenda_ruta)
        ' Each column falls back to the constructor's default when it is NULL, so a row with only
        ' an id still gives a usable object.
        If Fila("id") IsNot DBNull.Value Then O.id = Fila("id") Else O.id = 0
        If Fila("codigo") IsNot DBNull.Value Then O.codigo = Fila("codigo") Else O.codigo = ""
        If Fila("dias") IsNot DBNull.Value Then O.dias = Fila("dias") Else O.dias = ""
        If Fila("hora") IsNot DBNull.Value Then O.hora = Fila("hora") Else O.hora = 0
        ' Dates pass through text and DateTime.Parse, so the result depends on how the value's
        ' ToString output parses in the current culture.
        If Fila("inicio") IsNot DBNull.Value Then O.inicio = DateTime.Parse(Fila("inicio").ToString) Else O.inicio = "1900-01-01 00:00:00"
        If Fila("fin") IsNot DBNull.Value Then O.fin = DateTime.Parse(Fila("fin").ToString) Else O.fin = "1900-01-01 00:00:00"
        If Fila("vehiculo_id") IsNot DBNull.Value Then O.vehiculo_id = Fila("vehiculo_id") Else O.vehiculo_id = 0
    End Sub

    ''' <summary>
    ''' Fills the current instance rather than returning a new one; when no row has this id, the
    ''' object keeps its previous values.
    ''' </summary>
    Public Sub FillByagenda_ruta(Id As Int32, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            Dim Dt As New DataTable
            Comm.CommandText = "SELECT " & CAMPOS & " FROM agenda_ruta a WHERE id=?id"
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("id", Id)
            Dim Da As New MySqlDataAdapter(Comm)
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The id column is left out of the INSERT, so the database assigns it and the new key is
    ''' written back to Me.id after the command runs.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim Arg As New MySqlParameter
        Dim Trans As MySqlTransaction
        Using Comm As New MySqlCommand
            ' Callers may pass a closed connection; it is opened here and left open afterwards.
            ' When _tran is given, committing and rolling back stay with the caller.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Trans = _Conexion.BeginTransaction
            Else
                Trans = _tran
            End If
            Comm.Transaction = Trans
            Comm.Connection = _Conexion

            Try
                Comm.CommandText = "INSERT INTO agenda_ruta (codigo,dias,hora,inicio,fin,vehiculo_id) VALUES (?codigo,?dias,?hora,?inicio,?fin,?vehiculo_id)"
                Comm.Parameters.Add("?codigo", MySqlDbType.VarChar, 20).Value = codigo
                ' dias is sent as a SET value; FillListByNombreDia later searches it with LIKE.
                Comm.Parameters.Add("?dias", MySqlDbType.Set, 0).Value = dias
                Comm.Parameters.Add("?hora", MySqlDbType.UInt16, 3).Value = hora
                Comm.Parameters.Add("?inicio", MySqlDbType.Date, 0).Value = inicio
                Comm.Parameters.Add("?fin", MySqlDbType.Date, 0).Value = fin
                Comm.Parameters.Add("?vehiculo_id", MySqlDbType.UInt16, 3).Value = vehiculo_id

                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Trans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Trans.Rollback()
                End If
                ' The rethrown exception keeps only the message, not the original exception type
                ' or inner exception.
                Throw New Exception(ex.Message)
            End Try
            ' When the caller owns the transaction, Me.id is set before that transaction commits,
            ' so a later rollback leaves the object holding an id that no longer exists.
            Me.id = Comm.LastInsertedId
            Return Comm.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Returns True whenever the statement runs without error, even if no row had this id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Arg As New MySqlParameter
        Dim Trans As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Trans = _Conexion.BeginTransaction
            Else
                Trans = _tran
            End If
            Comm.Transaction = Trans
            Comm.Connection = _Conexion

            Try
                Comm.CommandText = "UPDATE agenda_ruta SET codigo=?codigo,dias=?dias,hora=?hora,inicio=?inicio,fin=?fin,vehiculo_id=?vehiculo_id WHERE id=?id"

                Comm.Parameters.Add("?id", MySqlDbType.UInt24, 5).Value = id
                Comm.Parameters.Add("?codigo", MySqlDbType.VarChar, 20).Value = codigo
                Comm.Parameters.Add("?dias", MySqlDbType.Set, 0).Value = dias
                Comm.Parameters.Add("?hora", MySqlDbType.UInt16, 3).Value = hora
                Comm.Parameters.Add("?inicio", MySqlDbType.Date, 0).Value = inicio
                Comm.Parameters.Add("?fin", MySqlDbType.Date, 0).Value = fin
                Comm.Parameters.Add("?vehiculo_id", MySqlDbType.UInt16, 3).Value = vehiculo_id

                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Trans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Trans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Single call for both new and existing records: the row is inserted, or updated in place when
    ''' a row with the same key already exists.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim Arg As New MySqlParameter
        Dim Trans As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Trans = _Conexion.BeginTransaction
            Else
                Trans = _tran
            End If
            Comm.Transaction = Trans
            Comm.Connection = _Conexion

            Try
                Comm.CommandText = "INSERT INTO agenda_ruta (id,codigo,dias,hora,inicio,fin,vehiculo_id) VALUES (?id,?codigo,?dias,?hora,?inicio,?fin,?vehiculo_id)" &
                    vbCrLf & " ON DUPLICATE KEY " &
                    "UPDATE codigo=?codigo,dias=?dias,hora=?hora,inicio=?inicio,fin=?fin,vehiculo_id=?vehiculo_id"

                Arg = Comm.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                ' An id of 0 is sent as NULL so the database assigns a new key. For example, id 0
                ' inserts a new row and Me.id takes the key the server returns, while id 7 for an
                ' existing row updates that row.
                If Me.id = 0 Then Arg.Value = DBNull.Value Else Arg.Value = Me.id

                Arg = Comm.Parameters.Add("?codigo", MySqlDbType.VarChar, 20)
                Arg.Value = Me.codigo

                Arg = Comm.Parameters.Add("?dias", MySqlDbType.Set, 0)
                Arg.Value = Me.dias

                Arg = Comm.Parameters.Add("?hora", MySqlDbType.UInt16, 3)
                Arg.Value = Me.hora

                Arg = Comm.Parameters.Add("?inicio", MySqlDbType.Date, 0)
                Arg.Value = Me.inicio

                Arg = Comm.Parameters.Add("?fin", MySqlDbType.Date, 0)
                Arg.Value = Me.fin

                Arg = Comm.Parameters.Add("?vehiculo_id", MySqlDbType.UInt16, 3)
                Arg.Value = Me.vehiculo_id


                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Trans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Trans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Me.id changes only when the server reports a positive inserted id, so when no new id
            ' is reported the object keeps its current id; the raw value is still returned.
            If Comm.LastInsertedId > 0 Then Me.id = Comm.LastInsertedId
            Return Comm.LastInsertedId
        End Using
    End Function


    ''' <summary>
    ''' Deletes by the current id only; it returns True even when no row matched, and the object's
    ''' fields are left unchanged.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Arg As New MySqlParameter
        Dim Trans As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Trans = _Conexion.BeginTransaction
            Else
                Trans = _tran
            End If
            Comm.Transaction = Trans
            Comm.Connection = _Conexion

            Try
                Comm.CommandText = "DELETE FROM agenda_ruta WHERE id=?id"
                Comm.Parameters.Add("?id", MySqlDbType.UInt24, 5).Value = id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Trans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Trans.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
#End Region

#Region "Propiedades Adicionales"
    ''' <summary>
    ''' Reading this triggers the lazy load of Vehiculo, which can run a query on the session
    ''' connection the first time.
    ''' </summary>
    Public ReadOnly Property vVehiculo As String
        Get
            Return Vehiculo.v_Descripcion
        End Get
    End Property

#End Region

#Region "Funciones Adicionales"

    ''' <summary>
    ''' Matches Dia anywhere inside the dias value by wrapping it in %. An empty Dia therefore
    ''' matches every row with a non-NULL dias, and % or _ inside Dia act as LIKE wildcards.
    ''' </summary>
    Public Shared Function FillListByNombreDia(Dia As String, ByRef _Conexion As MySqlConnection) As List(Of agenda_ruta)
        Using comando As New MySqlCommand
            Dim Lista As New List(Of agenda_ruta)
            comando.CommandText = "SELECT " & CAMPOS & " FROM agenda_ruta a" & vbCrLf
            comando.CommandText &= "WHERE dias LIKE ?dia"
            comando.Parameters.AddWithValue("?dia", "%" & Dia & "%")
            comando.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(comando)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function


#End Region


End Class
