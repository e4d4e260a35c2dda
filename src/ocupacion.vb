' Maps rows of the MySQL ocupacion table to objects and back. FillList and FillByocupacion build a
' SELECT from CAMPOS, fill a DataTable and pass each row to CargarFila, which turns NULL columns
' into 0, an empty string or the 1900-01-01 date. Insert, Update, InsertUpdate and Delete write
' the current property values with one shared pattern: open the connection if it is closed, use
' the caller's transaction or start their own, and commit or roll back only their own. The
' 1900-01-01 date means "no date" in both directions and is written back as NULL.
Imports modEntities.ClsFunciones
Imports modEntities.ClsVariablesSesion
Imports System.Data.Common
Imports MySql.Data.MySqlClient
Public Class ocupacion
    Private _id As Integer
    Private _ocupacion As String
    Private _fecha_celebracion As Date
    Private _EstadoFila As Char
    ''' <summary>
    ''' Backing cache for lst_Cliente; Nothing means the client list has not been loaded yet.
    ''' </summary>
    Private _lst_Cliente As List(Of cliente)
    Public ReadOnly Property vOcupacionFecha As String
        Get
            ' The name is trimmed, and the date is appended in the "m" month-day pattern only when
            ' it differs from what dbCOLUMNS.getDefaultValue returns for the Date type. For
            ' example, "Boda " dated 15 March gives "Boda March 15" under an en-US culture.
            vOcupacionFecha = Me.ocupacion.Trim
            If Me.fecha_celebracion <> dbCOLUMNS.getDefaultValue(Me.fecha_celebracion.GetType) Then
                vOcupacionFecha &= " " & Me.fecha_celebracion.ToString("m")
            End If
        End Get
    End Property
    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property
    Public Property ocupacion As String
        Get
            Return _ocupacion
        End Get
        Set(value As String)
            _ocupacion = value
        End Set
    End Property
    Public Property fecha_celebracion As Date
        Get
            Return _fecha_celebracion
        End Get
        Set(value As Date)
            _fecha_celebracion = value
        End Set
    End Property
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property
    Public Property lst_Cliente() As List(Of cliente)
        Get
            ' The list is queried once, on the first read, with the id at that moment. Later id
            ' changes do not refresh it, but assigning Nothing makes the next read query again.
            If _lst_Cliente Is Nothing Then
                _lst_Cliente = cliente.FillListByOcupacion(Me.id, Instancia.getConn)
            End If
            Return _lst_Cliente
        End Get
        Set(ByVal value As List(Of cliente))
            _lst_Cliente = value
        End Set
    End Property

    ''' <summary>
    ''' Each column carries the alias o, so any query using this list must alias the table as o.
    ''' CargarFila then reads the columns by their bare names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            'Se usa p. ej. para poder hacer SELECT o.CAMPOS, o2.CAMPOS FROM ocupacion o INNER JOIN ...
            Return "o.id,o.ocupacion,o.fecha_celebracion"
        End Get
    End Property
    Public Sub New()
        ' 1900-01-01 is the "no date" marker that CargarFila and the write methods also use.
        ' EstadoFila keeps the default Char.
        Me.id = 0
        Me.ocupacion = ""
        Me.fecha_celebracion = "1900-01-01 00:00:00"
    End Sub
    ''' <summary>
    ''' Returns one object per row, or an empty list for an empty table. The adapter's Fill opens a
    ''' closed connection and closes it again.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of ocupacion)
        Using com As New MySqlCommand
            Dim _List As New List(Of modEntities.ocupacion)
            com.CommandText = "SELECT " & modEntities.ocupacion.CAMPOS & " FROM ocupacion o"
            com.Connection = _Conexion
            Dim da As New MySqlDataAdapter(com)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, _List)
            Return _List
        End Using
    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of modEntities.ocupacion))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim Temp As New modEntities.ocupacion
                modEntities.ocupacion.CargarFila(Fila, Temp)
                Lista.Add(Temp)
            Next
        End If
    End Sub
    ''' <summary>
    ''' The column names must match those in CAMPOS. Each NULL column gets the same default that the
    ''' constructor sets.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As modEntities.ocupacion)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CInt(Fila("id"))
        Else
            O.id = 0
        End If
        If Fila("ocupacion") IsNot DBNull.Value Then
            O.ocupacion = CStr(Fila("ocupacion"))
        Else
            O.ocupacion = ""
        End If
        If Fila("fecha_celebracion") IsNot DBNull.Value Then
            ' The value is parsed from its text form, so the current culture must read back what
            ' ToString produced.
            O.fecha_celebracion = Date.Parse(Fila("fecha_celebracion").ToString)
        Else
            O.fecha_celebracion = "1900-01-01 00:00:00"
        End If
    End Sub
    ''' <summary>
    ''' Overwrites this instance's fields when a row matches the id. If no row matches, the object
    ''' is left unchanged.
    ''' </summary>
    Public Sub FillByocupacion(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using com As New MySqlCommand
            com.CommandText = "SELECT " & modEntities.ocupacion.CAMPOS & " FROM ocupacion o WHERE id=?id"
            com.Connection = _Conexion
            com.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(com)
            Dim Dt As New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                modEntities.ocupacion.CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Copies the scalar fields but not the cached client list, so the clone loads its own list on
    ''' first read.
    ''' </summary>
    Public Function Clone() As ocupacion
        Dim _Clase As New modEntities.ocupacion()
        _Clase.id = Me.id
        _Clase.ocupacion = Me.ocupacion
        _Clase.fecha_celebracion = Me.fecha_celebracion
        _Clase.EstadoFila = Me.EstadoFila
        Return _Clase
    End Function

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim _Param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using com As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            ' A transaction is started here only when the caller passes none. A transaction passed
            ' in is never committed or rolled back by this method, because the caller owns it.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            com.Transaction = tran
            com.Connection = _Conexion

            Try
                'Preparamos el comando 
                com.CommandText = "INSERT INTO ocupacion (ocupacion,fecha_celebracion) VALUES (?ocupacion,?fecha_celebracion)"

                'Parámetros 
                _Param = com.Parameters.Add("?ocupacion", MySqlDbType.VarChar, 60)
                _Param.Value = Me.ocupacion


                _Param = com.Parameters.Add("?fecha_celebracion", MySqlDbType.Date, 0)
                ' The 1900-01-01 marker is stored as NULL, which CargarFila turns back into the
                ' same marker.
                If Me.fecha_celebracion = "1900-01-01 00:00:00" Then
                    _Param.Value = DBNull.Value
                Else
                    _Param.Value = Me.fecha_celebracion
                End If

                com.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()

                End If
                ' After rolling back its own transaction, the method rethrows a plain Exception
                ' that carries only the message. As a result, callers cannot catch it by the
                ' provider's exception type.
                Throw New Exception(ex.Message)
            End Try
            ' The id is read from the command after the commit. It reflects the INSERT that this
            ' command ran.
            Me.id = com.LastInsertedId
            Insert = com.LastInsertedId
        End Using

    End Function

    ''' <summary>
    ''' Returns True whenever no exception occurs, even when no row has this id. Connection and
    ''' transaction handling are the same as in Insert.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Param As New MySqlParameter
        Dim tran As MySqlTransaction

        Using com As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            com.Transaction = tran
            com.Connection = _Conexion

            Try
                'Preparamos el comando 
                com.CommandText = "UPDATE ocupacion SET ocupacion=?ocupacion,fecha_celebracion=?fecha_celebracion WHERE id=?id"
                'Parámetros 
                _Param = com.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                _Param.Value = Me.id


                _Param = com.Parameters.Add("?ocupacion", MySqlDbType.VarChar, 60)
                _Param.Value = Me.ocupacion


                _Param = com.Parameters.Add("?fecha_celebracion", MySqlDbType.Date, 0)
                ' Same marker-to-NULL rule as in Insert.
                If Me.fecha_celebracion = "1900-01-01 00:00:00" Then
                    _Param.Value = DBNull.Value
                Else
                    _Param.Value = Me.fecha_celebracion
                End If

                com.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()

                End If
                Throw New Exception(ex.Message)
            End Try

            Update = True

        End Using
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim _Param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using com As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            com.Transaction = tran
            com.Connection = _Conexion

            Try
                'Preparamos el comando 
                com.CommandText = "INSERT INTO ocupacion (id,ocupacion,fecha_celebracion) VALUES (?id,?ocupacion,?fecha_celebracion)
 ON DUPLICATE KEY UPDATE ocupacion=?ocupacion,fecha_celebracion=?fecha_celebracion"
                'Parámetros 
                _Param = com.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' When id is 0, NULL is sent so that the database assigns a new id. Otherwise an
                ' existing row with that key is updated in place by the ON DUPLICATE KEY clause.
                If Me.id = 0 Then
                    _Param.Value = DBNull.Value
                Else
                    _Param.Value = Me.id
                End If

                _Param = com.Parameters.Add("?ocupacion", MySqlDbType.VarChar, 60)
                _Param.Value = Me.ocupacion


                _Param = com.Parameters.Add("?fecha_celebracion", MySqlDbType.Date, 0)
                If Me.fecha_celebracion = "1900-01-01 00:00:00" Then
                    _Param.Value = DBNull.Value
                Else
                    _Param.Value = Me.fecha_celebracion
                End If

                com.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()

                End If
                Throw New Exception(ex.Message)
            End Try
            ' Me.id is replaced only when the driver reports a positive id. The return value is
            ' that reported id, not necessarily Me.id.
            If com.LastInsertedId > 0 Then
                Me.id = com.LastInsertedId
            End If

            InsertUpdate = com.LastInsertedId
        End Using

    End Function

    ''' <summary>
    ''' Returns True whenever no exception occurs, even when no row was deleted. The in-memory
    ''' object keeps its id and fields.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using com As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            com.Transaction = tran
            com.Connection = _Conexion

            Try
                'Preparamos el comando 
                com.CommandText = "DELETE FROM ocupacion WHERE id=?id"
                'Parámetros 
                com.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id

                com.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()

                End If
                Throw New Exception(ex.Message)
            End Try
            Delete = True
        End Using
    End Function
End Class
