''' <summary>
''' Maps rows of the entidad_retencion_percepcion table, each linking an entidad to a retencion
''' and/or a percepcion with alta and baja dates, to objects, and reads and writes them through
''' MySQL. The Fill methods run a SELECT over the CAMPOS column list into a DataTable, and
''' CargarLista and CargarFila turn each row into an object, mapping NULLs to 0 or to the sentinel
''' date the constructor assigns. The write methods open the connection if needed, start their own
''' transaction unless one is passed in, and send that sentinel date as NULL. The Retencion,
''' Percepcion and entidad properties load their related rows lazily on the session connection, and
''' the read-only v properties read display values through them.
''' </summary>
Public Class entidad_retencion_percepcion


    ''' <summary>
    ''' Primary key. It stays 0 until loaded from a row or set from the generated key by Insert or
    ''' InsertUpdate.
    ''' </summary>
    Public Property id As Integer
    Public Property retencion_id As Integer
    Public Property percepcion_id As Integer
    Public Property entidad_id As Integer
    ''' <summary>
    ''' Set by the server with NOW() on insert, not from this property. The constructor's sentinel
    ''' date stands for "no value" here and in baja.
    ''' </summary>
    Public Property alta As Date
    Public Property baja As Date

    ''' <summary>
    ''' Row-state flag copied by Clone. CargarFila does not set it and no write method sends it to
    ''' the database.
    ''' </summary>
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Caches for the lazy properties below. Once one is filled it is returned as is, so changing
    ''' the matching *_id afterwards does not reload it unless the property is set again.
    ''' </summary>
    Private _Retencion As retencion
    Private _Percepcion As percepcion
    Private _Entidad As entidad
    ''' <summary>
    ''' The first read creates the object and, only when retencion_id is positive, fills it with a
    ''' query on the session connection. With an id of 0 the caller gets an empty, unsaved retencion
    ''' rather than Nothing.
    ''' </summary>
    Public Property Retencion As retencion
        Get
            If _Retencion Is Nothing Then
                _Retencion = New retencion
                If Me._retencion_id > 0 Then
                    _Retencion.FillByretencion(Me._retencion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Retencion
        End Get
        Set(value As retencion)
            _Retencion = value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy pattern as Retencion, keyed on percepcion_id.
    ''' </summary>
    Public Property Percepcion As percepcion
        Get
            If _Percepcion Is Nothing Then
                _Percepcion = New percepcion
                If Me._percepcion_id > 0 Then
                    _Percepcion.FillBypercepcion(Me._percepcion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Percepcion
        End Get
        Set(value As percepcion)
            _Percepcion = value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy pattern, keyed on entidad_id. vAyN reads through this property, so that read can
    ''' trigger the query.
    ''' </summary>
    Public Property entidad As entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                If Me._entidad_id > 0 Then
                    _Entidad.FillByEntidad(Me._entidad_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Entidad
        End Get
        Set(value As entidad)
            _Entidad = value
        End Set
    End Property

    ''' <summary>
    ''' Every column is prefixed with the alias e, so any query using this list must name the table
    ''' as e.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "e.id,e.retencion_id,e.entidad_id,e.alta,e.baja,e.percepcion_id"
        End Get
    End Property

    ''' <summary>
    ''' Ids start at 0, meaning no related row, and both dates start at the sentinel that the write
    ''' methods send as NULL.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.retencion_id = 0
        Me.entidad_id = 0
        Me.alta = CDate("1900-01-01 00:00:00")
        Me.baja = CDate("1900-01-01 00:00:00")
        Me.percepcion_id = 0
    End Sub

    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila. The cached related objects are not copied, so
    ''' the clone loads its own on first access.
    ''' </summary>
    Public Function Clone() As entidad_retencion_percepcion
        Dim target = New entidad_retencion_percepcion
        With target
            .id = Me.id
            .retencion_id = Me.retencion_id
            .entidad_id = Me.entidad_id
            .alta = Me.alta
            .baja = Me.baja
            .percepcion_id = Me.percepcion_id
            .EstadoFila = Me.EstadoFila
        End With
        Return target
    End Function
    ''' <summary>
    ''' Returns every row of the table, unfiltered. An empty table gives an empty list, never
    ''' Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of entidad_retencion_percepcion)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of entidad_retencion_percepcion)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM entidad_retencion_percepcion e"
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Filters on retencion_id, using the value passed in as retencion_id.
    ''' </summary>
    Public Shared Function FillListBypercepcion(ByVal retencion_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of entidad_retencion_percepcion)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of entidad_retencion_percepcion)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM entidad_retencion_percepcion e" & vbCrLf
                .CommandText &= "WHERE retencion_id = ?retencion_id"
                .Parameters.AddWithValue("?retencion_id", retencion_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Filters on percepcion_id, using the value passed in as percepcion_id.
    ''' </summary>
    Public Shared Function FillListByretencion(ByVal percepcion_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of entidad_retencion_percepcion)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of entidad_retencion_percepcion)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM entidad_retencion_percepcion e" & vbCrLf
                .CommandText &= "WHERE percepcion_id = ?percepcion_id"
                .Parameters.AddWithValue("?percepcion_id", percepcion_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Returns the links of one entidad. With no match the list is empty.
    ''' </summary>
    Public Shared Function FillListByEntidad(ByVal entidad_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of entidad_retencion_percepcion)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of entidad_retencion_percepcion)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM entidad_retencion_percepcion e" & vbCrLf
                .CommandText &= "WHERE entidad_id = ?entidad_id"
                .Parameters.AddWithValue("?entidad_id", entidad_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Each row becomes a new object appended to the caller's list, so a list that already has
    ''' items keeps them and grows.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of entidad_retencion_percepcion))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim entidad_retencion_percepcio As New entidad_retencion_percepcion
                CargarFila(Fila, entidad_retencion_percepcio)
                Lista.Add(entidad_retencion_percepcio)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A NULL id column becomes 0 and a NULL date becomes the sentinel, so the lazy properties and
    ''' the write methods treat it as unset.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As entidad_retencion_percepcion)
        If (Fila("id") Is DBNull.Value) = False Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If (Fila("retencion_id") Is DBNull.Value) = False Then
            O.retencion_id = Fila("retencion_id")
        Else
            O.retencion_id = 0
        End If
        If (Fila("entidad_id") Is DBNull.Value) = False Then
            O.entidad_id = Fila("entidad_id")
        Else
            O.entidad_id = 0
        End If
        If (Fila("alta") Is DBNull.Value) = False Then
            ' The column value is turned into text and parsed back with Date.Parse, so it goes
            ' through the current culture's date format both ways.
            O.alta = Date.Parse(Fila("alta").ToString)
        Else
            O.alta = CDate("1900-01-01 00:00:00")
        End If
        If (Fila("baja") Is DBNull.Value) = False Then
            O.baja = Date.Parse(Fila("baja").ToString)
        Else
            O.baja = CDate("1900-01-01 00:00:00")
        End If
        If (Fila("percepcion_id") Is DBNull.Value) = False Then
            O.percepcion_id = Fila("percepcion_id")
        Else
            O.percepcion_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Loads the row with the given id into this instance. With no match the object is left
    ''' unchanged, so a missing id is not an error and the fields keep their old values.
    ''' </summary>
    Public Sub FillByentidad_retencion(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM entidad_retencion_percepcion e WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub


    ''' <summary>
    ''' Adds a new row and returns the generated id, which is also stored in id. The alta property
    ''' is ignored and is not refreshed with the server time. The connection is opened if needed and
    ''' is left open afterwards.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim RetVal As Integer
        Dim prm As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using camIns As New MySql.Data.MySqlClient.MySqlCommand
            Try
                If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
                ' Without a caller transaction this method owns tran and commits or rolls it back
                ' itself. With one, commit and rollback are left to the caller.
                If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran
                camIns.Transaction = tran
                camIns.Connection = _Conexion
                Try
                    camIns.CommandText = "INSERT INTO entidad_retencion_percepcion (retencion_id,entidad_id,alta,baja,percepcion_id) VALUES (?retencion_id,?entidad_id,NOW(),?baja,?percepcion_id)"
                    prm = camIns.Parameters.Add("?retencion_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    prm.Value = retencion_id
                    prm = camIns.Parameters.Add("?entidad_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    prm.Value = entidad_id
                    prm = camIns.Parameters.Add("?baja", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                    ' The sentinel date is written as NULL. Any other baja value is written as is.
                    If baja = CDate("1900-01-01 00:00:00") Then
                        prm.Value = DBNull.Value
                    Else
                        prm.Value = baja
                    End If
                    prm = camIns.Parameters.Add("?percepcion_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    prm.Value = percepcion_id
                    camIns.ExecuteNonQuery()
                    If _tran Is Nothing Then tran.Commit()
                Catch ex As System.Exception
                    If _tran Is Nothing Then tran.Rollback()
                    ' The original exception is replaced by a plain System.Exception carrying only
                    ' its message, so callers cannot catch the specific MySQL exception type.
                    Throw New System.Exception(ex.Message)
                End Try
                ' Read after the commit from the command just run. On failure this line is never
                ' reached, because the exception above leaves the method.
                Me.id = CInt(camIns.LastInsertedId)
                RetVal = id
            Finally
            End Try
        End Using
        Return RetVal
    End Function

    ''' <summary>
    ''' Writes all fields to the row matching id and returns True. The affected-row count is not
    ''' checked, so a missing id still returns True. Any failure is rethrown as in Insert.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim prm As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmUpd As New MySql.Data.MySqlClient.MySqlCommand
            Try
                If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
                If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran
                cmUpd.Transaction = tran
                cmUpd.Connection = _Conexion
                Try
                    ' Unlike Insert, this writes alta from the property, an unset one as NULL.
                    cmUpd.CommandText = "UPDATE entidad_retencion_percepcion SET retencion_id=?retencion_id,entidad_id=?entidad_id,alta=?alta,baja=?baja,percepcion_id=?percepcion_id WHERE id=?id"
                    prm = cmUpd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    prm.Value = id
                    prm = cmUpd.Parameters.Add("?retencion_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    prm.Value = retencion_id
                    prm = cmUpd.Parameters.Add("?entidad_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    prm.Value = entidad_id
                    prm = cmUpd.Parameters.Add("?alta", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                    If alta = CDate("1900-01-01 00:00:00") Then
                        prm.Value = DBNull.Value
                    Else
                        prm.Value = alta
                    End If
                    prm = cmUpd.Parameters.Add("?baja", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                    If baja = CDate("1900-01-01 00:00:00") Then
                        prm.Value = DBNull.Value
                    Else
                        prm.Value = baja
                    End If
                    prm = cmUpd.Parameters.Add("?percepcion_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    prm.Value = percepcion_id
                    cmUpd.ExecuteNonQuery()
                    If _tran Is Nothing Then tran.Commit()
                Catch ex As System.Exception
                    If _tran Is Nothing Then tran.Rollback()
                    Throw New System.Exception(ex.Message)
                End Try
                Return True
            Finally
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Upsert keyed on id. With id 0 the id goes as NULL, so the server generates a new key and the
    ''' insert branch runs, setting alta to NOW(). With a nonzero id that already exists, for
    ''' example 7, the ON DUPLICATE KEY UPDATE branch runs instead and writes alta from the
    ''' property.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim prm As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmIdUp As New MySql.Data.MySqlClient.MySqlCommand
            Try
                If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
                If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran
                cmIdUp.Transaction = tran
                cmIdUp.Connection = _Conexion
                Try
                    ' The two branches treat alta differently. A new row gets the server time,
                    ' while an updated row gets ?alta, so an unset alta property overwrites the
                    ' stored value with NULL.
                    cmIdUp.CommandText = "INSERT INTO entidad_retencion_percepcion (id,retencion_id,entidad_id,alta,baja,percepcion_id) VALUES (?id,?retencion_id,?entidad_id,NOW(),?baja,?percepcion_id)" & vbCrLf _
                       & " ON DUPLICATE KEY UPDATE retencion_id=?retencion_id,entidad_id=?entidad_id,alta=?alta,baja=?baja,percepcion_id=?percepcion_id"
                    prm = cmIdUp.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    If id = 0 Then prm.Value = DBNull.Value Else prm.Value = id
                    prm = cmIdUp.Parameters.Add("?retencion_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    prm.Value = retencion_id
                    prm = cmIdUp.Parameters.Add("?entidad_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    prm.Value = entidad_id
                    prm = cmIdUp.Parameters.Add("?alta", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                    If alta = CDate("1900-01-01 00:00:00") Then
                        prm.Value = DBNull.Value
                    Else
                        prm.Value = alta
                    End If
                    prm = cmIdUp.Parameters.Add("?baja", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                    If baja = CDate("1900-01-01 00:00:00") Then
                        prm.Value = DBNull.Value
                    Else
                        prm.Value = baja
                    End If
                    prm = cmIdUp.Parameters.Add("?percepcion_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    prm.Value = percepcion_id
                    cmIdUp.ExecuteNonQuery()
                    If _tran Is Nothing Then tran.Commit()
                Catch ex As System.Exception
                    If _tran Is Nothing Then tran.Rollback()
                    Throw New System.Exception(ex.Message)
                End Try
                ' id is replaced only when the driver reports a positive inserted id. Otherwise
                ' the id already held is returned.
                If cmIdUp.LastInsertedId > 0 Then id = CInt(cmIdUp.LastInsertedId)
                Return id
            Finally
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Deletes the row matching id and returns True. With id 0, or an id that no longer exists,
    ''' nothing is deleted and True is still returned.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim prm As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmDel As New MySql.Data.MySqlClient.MySqlCommand
            Try
                If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
                If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran
                cmDel.Transaction = tran
                cmDel.Connection = _Conexion
                Try
                    cmDel.CommandText = "DELETE FROM entidad_retencion_percepcion WHERE id=?id"
                    prm = cmDel.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    prm.Value = id
                    cmDel.ExecuteNonQuery()
                    If _tran Is Nothing Then tran.Commit()
                Catch ex As System.Exception
                    If _tran Is Nothing Then tran.Rollback()
                    Throw New System.Exception(ex.Message)
                End Try
                Return True
            Finally
            End Try
        End Using
    End Function
    ''' <summary>
    ''' True when baja differs from what dbCOLUMNS.getDefaultValue returns for the Date type. This
    ''' does not compare against the constructor's sentinel date.
    ''' </summary>
    Public ReadOnly Property vDadoDeBaja As Boolean
        Get
            If Me.baja = dbCOLUMNS.getDefaultValue(Me.baja.GetType) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
    ''' <summary>
    ''' Like every v property below, this reads through a lazy related object, so the first read may
    ''' query the database on the session connection.
    ''' </summary>
    Public ReadOnly Property vAyN As String
        Get
            Return Me.entidad.ApeyNom
        End Get
    End Property
    Public ReadOnly Property vNombreRetencion As String
        Get
            Return Me.Retencion.nombre
        End Get
    End Property
    ''' <summary>
    ''' Returns a field of the lazily loaded retencion, typed here as String. When retencion_id is 0
    ''' it reads from an empty retencion.
    ''' </summary>
    Public ReadOnly Property vPorcInscripto As String
        Get
            Return Me.Retencion.porc_inscripto
        End Get
    End Property
    Public ReadOnly Property vPorcNoInscripto As String
        Get
            Return Me.Retencion.porc_noinscripto
        End Get
    End Property
    Public ReadOnly Property vMinInscripto As String
        Get
            Return Me.Retencion.minimo_inscripto
        End Get
    End Property
    Public ReadOnly Property vMinNoInscripto As String
        Get
            Return Me.Retencion.minimo_noinscripto
        End Get
    End Property
    Public ReadOnly Property vTributo As String
        Get
            Return Me.Retencion.tributo
        End Get
    End Property
    ''' <summary>
    ''' Reaches the Provincia of the lazily loaded retencion, one level further than the other
    ''' retencion properties.
    ''' </summary>
    Public ReadOnly Property vProvinciaRet As String
        Get
            Return Me.Retencion.Provincia.nombre
        End Get
    End Property
    Public ReadOnly Property vNombrePercepcion As String
        Get
            Return Me.Percepcion.descripcion
        End Get
    End Property
    ''' <summary>
    ''' Reaches the Impuesto of the lazily loaded percepcion. vGrupo reads a second field through
    ''' the same path.
    ''' </summary>
    Public ReadOnly Property vValor As String
        Get
            Return Me.Percepcion.Impuesto.valor
        End Get
    End Property
    Public ReadOnly Property vProvinciaPerc As String
        Get
            Return Me.Percepcion.Provincia.nombre
        End Get
    End Property
    Public ReadOnly Property vGrupo As String
        Get
            Return Me.Percepcion.Impuesto.grupo
        End Get
    End Property

End Class
