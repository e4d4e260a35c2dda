' Maps rows of the MySQL table cupo_historico to objects holding a timestamp, a legal quota, the
' amount used from it, an HTML text and an entity id. All three readers (FillList,
' FillBycupo_historico, FillByClienteLast) turn rows into objects through CargarFila, so NULL
' columns always become the defaults set by the constructor. The writers (Insert, Update,
' InsertUpdate, Delete) share one pattern. They open the connection if needed, start their own
' transaction when the caller passes none, and commit or roll back only a transaction they
' started. Related ayuda_economica records and the cliente are loaded lazily through the session
' connection the first time they are read.
Imports System.Data
Imports MySql.Data.MySqlClient

Public Class cupo_historico
#Region "Propiedades"
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property
    Private _fechahora As DateTime
    Public Property fechahora() As DateTime
        Get
            Return _fechahora
        End Get
        Set(ByVal Value As DateTime)
            _fechahora = Value
        End Set
    End Property
    Private _cupo_ley As Decimal
    Public Property cupo_ley() As Decimal
        Get
            Return _cupo_ley
        End Get
        Set(ByVal Value As Decimal)
            _cupo_ley = Value
        End Set
    End Property
    Private _utilizado As Decimal
    Public Property utilizado() As Decimal
        Get
            Return _utilizado
        End Get
        Set(ByVal Value As Decimal)
            _utilizado = Value
        End Set
    End Property
    Private _html_ecom As String
    Public Property html_ecom() As String
        Get
            Return _html_ecom
        End Get
        Set(ByVal Value As String)
            _html_ecom = Value
        End Set
    End Property
    Private _entidad_id As Integer
    Public Property entidad_id() As Integer
        Get
            Return _entidad_id
        End Get
        Set(ByVal Value As Integer)
            _entidad_id = Value
        End Set
    End Property
    ''' <summary>
    ''' Not set by the constructor or by CargarFila and never written to the table; only Clone
    ''' copies it, so it stays whatever the caller assigns.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property
    Private _lstAyudaEconomica As List(Of ayuda_economica)
    Public Property lstAyudaEconomica As List(Of ayuda_economica)
        Get
            ' The list is fetched once, using the id current at first access, and then cached.
            ' Changing id later does not reload it; assign Nothing to force a reload.
            If _lstAyudaEconomica Is Nothing Then
                _lstAyudaEconomica = New List(Of ayuda_economica)
                _lstAyudaEconomica = ayuda_economica.FillListByCupo_historico(id, ClsVariablesSesion.Instancia.getConn)
            End If

            Return _lstAyudaEconomica
        End Get
        Set(value As List(Of ayuda_economica))
            _lstAyudaEconomica = value
        End Set
    End Property
    Private _Cliente As cliente
    Public Property Cliente As cliente
        Get
            ' When entidad_id is zero or negative, an empty cliente with default values is cached
            ' without a query. Setting entidad_id afterwards does not refresh it unless the
            ' property is first reset to Nothing.
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                If entidad_id > 0 Then _Cliente.FillBycliente(entidad_id, ClsVariablesSesion.Instancia.getConn)
            End If

            Return _Cliente
        End Get
        Set(value As cliente)
            _Cliente = value
        End Set
    End Property


    ''' <summary>
    ''' Every column is prefixed with the alias c, so each query using this list must select FROM
    ''' cupo_historico c. CargarFila reads the columns by these names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.id,c.fechahora,c.cupo_ley,c.utilizado,c.html_ecom,c.entidad_id"
        End Get
    End Property

#End Region
#Region " Constructores "
    Public Sub New()
        id = 0
        ' The string is converted to a DateTime of 1900-01-01 midnight. CargarFila uses the same
        ' value when fechahora is NULL, so it serves as the "no date" marker.
        fechahora = "1900-01-01 00:00:00"
        cupo_ley = 0
        utilizado = 0
        html_ecom = ""
        entidad_id = 0
    End Sub
#End Region
#Region " Clonador "
    ''' <summary>
    ''' Copies the scalar fields and EstadoFila but not the cached ayuda_economica list or cliente.
    ''' The clone therefore reloads them from the database on first access.
    ''' </summary>
    Public Function Clone() As cupo_historico
        Dim _Nuevo As New cupo_historico
        _Nuevo.id = id
        _Nuevo.fechahora = fechahora
        _Nuevo.cupo_ley = cupo_ley
        _Nuevo.utilizado = utilizado
        _Nuevo.html_ecom = html_ecom
        _Nuevo.entidad_id = entidad_id
        _Nuevo.EstadoFila = EstadoFila
        Return _Nuevo
    End Function
#End Region
#Region " Metodos Generador "
    ''' <summary>
    ''' Returns every row of the table, with no filter or order; an empty table yields an empty
    ''' list. The data adapter opens and closes the connection itself if it is closed.
    ''' </summary>
    Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cupo_historico)
        Using Comm As New MySqlCommand
            Dim _Items As New List(Of cupo_historico)
            Comm.CommandText = "SELECT " & CAMPOS & " FROM cupo_historico c"
            Comm.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, _Items)
            Return _Items
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list passed in rather than replacing it, so any items already there are kept.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cupo_historico))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim _Item As New cupo_historico
                CargarFila(Fila, _Item)
                Lista.Add(_Item)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each NULL column maps to the constructor default. This mirrors the writers, which send 0 and
    ''' "" as NULL. For example, cupo_ley 0 is stored as NULL and reads back as 0, so a save and
    ''' reload gives the same values.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cupo_historico)
        If Fila("id") IsNot DBNull.Value Then O.id = Fila("id") Else O.id = 0
        ' The value goes through ToString and DateTime.Parse rather than a direct cast, so it is
        ' converted using the current culture's text format.
        If Fila("fechahora") IsNot DBNull.Value Then O.fechahora = DateTime.Parse(Fila("fechahora").ToString) Else O.fechahora = "1900-01-01 00:00:00"
        If Fila("cupo_ley") IsNot DBNull.Value Then O.cupo_ley = Fila("cupo_ley") Else O.cupo_ley = 0
        If Fila("utilizado") IsNot DBNull.Value Then O.utilizado = Fila("utilizado") Else O.utilizado = 0
        If Fila("html_ecom") IsNot DBNull.Value Then O.html_ecom = Fila("html_ecom") Else O.html_ecom = ""
        If Fila("entidad_id") IsNot DBNull.Value Then O.entidad_id = Fila("entidad_id") Else O.entidad_id = 0
    End Sub
    ''' <summary>
    ''' If no row has this id, the object keeps its current values unchanged and no error is raised.
    ''' </summary>
    Public Sub FillBycupo_historico(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            Comm.CommandText = "SELECT " & CAMPOS & " FROM cupo_historico c WHERE id=?id"
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("id", Id)
            Dim Dt As New DataTable
            Dim Da As New MySqlDataAdapter(Comm)
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim R As DataRow = Dt.Rows(0)
                CargarFila(R, Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' The id is not sent; the database generates it. After the insert, the new key is stored in id
    ''' and returned, so a later Update or Delete on this object targets the new row.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _prm As New MySqlParameter
        Dim _Tx As MySqlTransaction
        Using Comm As New MySqlCommand
            Try
                ' The connection is opened here when closed and is left open when the method
                ' returns; closing it is up to the caller.
                If _Conexion.State <> ConnectionState.Open Then
                    _Conexion.Open()
                End If
                ' Only a transaction started here is committed or rolled back below. A transaction
                ' passed in by the caller is left open for the caller to finish.
                If _tran Is Nothing Then
                    _Tx = _Conexion.BeginTransaction()
                Else
                    _Tx = _tran
                End If
                Comm.Transaction = _Tx
                Comm.Connection = _Conexion
                Try
                    Comm.CommandText = "INSERT INTO cupo_historico (fechahora,cupo_ley,utilizado,html_ecom,entidad_id) VALUES (?fechahora,?cupo_ley,?utilizado,?html_ecom,?entidad_id)"
                    _prm = Comm.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                    _prm.Value = fechahora
                    _prm = Comm.Parameters.Add("?cupo_ley", MySqlDbType.Decimal, 10)
                    ' A zero amount is written as NULL; utilizado and html_ecom follow the same
                    ' rule with 0 and the empty string.
                    If cupo_ley = 0 Then _prm.Value = DBNull.Value Else _prm.Value = cupo_ley
                    _prm = Comm.Parameters.Add("?utilizado", MySqlDbType.Decimal, 10)
                    If utilizado = 0 Then _prm.Value = DBNull.Value Else _prm.Value = utilizado
                    _prm = Comm.Parameters.Add("?html_ecom", MySqlDbType.Text, 0)
                    If html_ecom = "" Then _prm.Value = DBNull.Value Else _prm.Value = html_ecom
                    _prm = Comm.Parameters.Add("?entidad_id", MySqlDbType.Int32, 32)
                    _prm.Value = entidad_id
                    Comm.ExecuteNonQuery()
                    If _tran Is Nothing Then _Tx.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then _Tx.Rollback()
                    ' The caller receives a plain Exception carrying only the original message,
                    ' not the original exception type.
                    Throw New Exception(ex.Message)
                End Try
                id = Comm.LastInsertedId
                Return Comm.LastInsertedId
            Finally

            End Try
        End Using
    End Function
    ''' <summary>
    ''' Returns True whenever no exception occurs. The number of affected rows is not checked, so an
    ''' id with no matching row still yields True.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _prm As New MySqlParameter
        Dim _Tx As MySqlTransaction
        Using Comm As New MySqlCommand
            Try
                If _Conexion.State <> ConnectionState.Open Then
                    _Conexion.Open()
                End If
                If _tran Is Nothing Then
                    _Tx = _Conexion.BeginTransaction()
                Else
                    _Tx = _tran
                End If
                Comm.Transaction = _Tx
                Comm.Connection = _Conexion
                Try
                    Comm.CommandText = "UPDATE cupo_historico SET fechahora=?fechahora,cupo_ley=?cupo_ley,utilizado=?utilizado,html_ecom=?html_ecom,entidad_id=?entidad_id WHERE id=?id"
                    ' The id is bound as an unsigned integer; the WHERE clause uses it to pick the
                    ' row whose columns are all overwritten.
                    _prm = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    _prm.Value = id
                    _prm = Comm.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                    _prm.Value = fechahora
                    _prm = Comm.Parameters.Add("?cupo_ley", MySqlDbType.Decimal, 10)
                    If cupo_ley = 0 Then _prm.Value = DBNull.Value Else _prm.Value = cupo_ley
                    _prm = Comm.Parameters.Add("?utilizado", MySqlDbType.Decimal, 10)
                    If utilizado = 0 Then _prm.Value = DBNull.Value Else _prm.Value = utilizado
                    _prm = Comm.Parameters.Add("?html_ecom", MySqlDbType.Text, 0)
                    If html_ecom = "" Then _prm.Value = DBNull.Value Else _prm.Value = html_ecom
                    _prm = Comm.Parameters.Add("?entidad_id", MySqlDbType.Int32, 32)
                    _prm.Value = entidad_id
                    Comm.ExecuteNonQuery()
                    If _tran Is Nothing Then _Tx.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then _Tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            Finally

            End Try
        End Using
    End Function
    ''' <summary>
    ''' With id 0 the key is sent as NULL, so the database assigns a new auto-increment row. With an
    ''' existing id, ON DUPLICATE KEY UPDATE overwrites that row's other columns instead of failing.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _prm As New MySqlParameter
        Dim _Tx As MySqlTransaction
        Using Comm As New MySqlCommand
            Try
                If _Conexion.State <> ConnectionState.Open Then
                    _Conexion.Open()
                End If
                If _tran Is Nothing Then
                    _Tx = _Conexion.BeginTransaction()
                Else
                    _Tx = _tran
                End If
                Comm.Transaction = _Tx
                Comm.Connection = _Conexion
                Try
                    Comm.CommandText = "INSERT INTO cupo_historico (id,fechahora,cupo_ley,utilizado,html_ecom,entidad_id) VALUES (?id,?fechahora,?cupo_ley,?utilizado,?html_ecom,?entidad_id)" & ControlChars.NewLine &
                    " ON DUPLICATE KEY UPDATE fechahora=?fechahora,cupo_ley=?cupo_ley,utilizado=?utilizado,html_ecom=?html_ecom,entidad_id=?entidad_id"
                    _prm = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    ' The same NULL substitution as the other amounts lets a new object (id 0)
                    ' take the insert path.
                    If id = 0 Then _prm.Value = DBNull.Value Else _prm.Value = id
                    _prm = Comm.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                    _prm.Value = fechahora
                    _prm = Comm.Parameters.Add("?cupo_ley", MySqlDbType.Decimal, 10)
                    If cupo_ley = 0 Then _prm.Value = DBNull.Value Else _prm.Value = cupo_ley
                    _prm = Comm.Parameters.Add("?utilizado", MySqlDbType.Decimal, 10)
                    If utilizado = 0 Then _prm.Value = DBNull.Value Else _prm.Value = utilizado
                    _prm = Comm.Parameters.Add("?html_ecom", MySqlDbType.Text, 0)
                    If html_ecom = "" Then _prm.Value = DBNull.Value Else _prm.Value = html_ecom
                    _prm = Comm.Parameters.Add("?entidad_id", MySqlDbType.Int32, 32)
                    _prm.Value = entidad_id
                    Comm.ExecuteNonQuery()
                    If _tran Is Nothing Then _Tx.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then _Tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' The id is replaced only when the driver reports a positive key. If it reports 0,
                ' the current id is kept, while the return value is that reported 0.
                If Comm.LastInsertedId > 0 Then
                    id = Comm.LastInsertedId
                End If
                Return Comm.LastInsertedId
            Finally

            End Try
        End Using
    End Function
    ''' <summary>
    ''' Deletes the row matching the current id and returns True even when no row matched; the
    ''' object's fields are left as they are.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _prm As New MySqlParameter
        Dim _Tx As MySqlTransaction
        Using Comm As New MySqlCommand
            Try
                If _Conexion.State <> ConnectionState.Open Then
                    _Conexion.Open()
                End If
                If _tran Is Nothing Then
                    _Tx = _Conexion.BeginTransaction()
                Else
                    _Tx = _tran
                End If
                Comm.Transaction = _Tx
                Comm.Connection = _Conexion
                Try
                    Comm.CommandText = "DELETE FROM cupo_historico WHERE id=?id"
                    ' The id is bound as an unsigned integer, like in Update and InsertUpdate.
                    Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
                    Comm.ExecuteNonQuery()
                    If _tran Is Nothing Then _Tx.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then _Tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            Finally

            End Try
        End Using
    End Function

#End Region

    ''' <summary>
    ''' Computed on every read from the two stored amounts, so it is never out of step with them.
    ''' For example, cupo_ley 1000 and utilizado 250 give 750; if utilizado exceeds cupo_ley the
    ''' result is negative.
    ''' </summary>
    Public ReadOnly Property v_Disponible As Decimal
        Get
            Return cupo_ley - utilizado
        End Get
    End Property

    ''' <summary>
    ''' Loads the entity's most recent row by fechahora. If several rows share the latest timestamp,
    ''' which one comes first is not determined by the query. The parameter shadows the entidad_id
    ''' property, and that property is set only by CargarFila once a row is found.
    ''' </summary>
    Public Sub FillByClienteLast(entidad_id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            Comm.CommandText = "SELECT " & CAMPOS & vbNewLine &
                               " FROM cupo_historico c" & vbNewLine
            ' DESC with LIMIT 1 returns at most one row, the newest one.
            Comm.CommandText &= "WHERE entidad_id=?entidad_id ORDER BY fechahora DESC LIMIT 1"
            Comm.Parameters.AddWithValue("?entidad_id", entidad_id)
            Comm.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            ' With no matching row, the object keeps its current values, so a fresh instance
            ' reports v_Disponible 0.
            If Dt.Rows.Count > 0 Then
                Da.Fill(Dt)
                Dim R As DataRow
                R = Dt.Rows(0)
                CargarFila(R, Me)
            End If
        End Using
    End Sub
End Class
