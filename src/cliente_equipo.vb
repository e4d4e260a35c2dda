' Turns rows of the cliente_equipo table, which pair a cliente_id with an equipo_id and carry alta
' and baja dates, into objects, and hands column lists, row mapping, insert, update and delete to
' dbTABLAS, keyed by the table name. The shared Fill methods build a SELECT from CAMPOS and the
' alias prefix, fill a DataTable, and pass each row through CargarLista and CargarFila into a new
' instance. The related cliente, equipo and order list load on first access through the session
' connection from ClsVariablesSesion, and are then cached in private fields. The properties
' starting with v derive display values and flags from those related objects and from baja.
Imports Microsoft.VisualBasic
Imports modRecursos
Imports MySql.Data.MySqlClient


Public Class cliente_equipo

    Private _id As Int32
    Public Property id() As Int32
        Get
            Return _id
        End Get
        Set(ByVal value As Int32)
            _id = value
        End Set
    End Property
    Private _equipo_id As Integer
    Public Property equipo_id() As Integer
        Get
            Return _equipo_id
        End Get
        Set(ByVal value As Integer)
            _equipo_id = value
        End Set
    End Property
    Private _cliente_id As Integer
    Public Property cliente_id() As Integer
        Get
            Return _cliente_id
        End Get
        Set(ByVal value As Integer)
            _cliente_id = value
        End Set
    End Property
    Private _alta As Date
    Public Property alta() As Date
        Get
            Return _alta
        End Get
        Set(ByVal value As Date)
            _alta = value
        End Set
    End Property
    Private _baja As Date
    Public Property baja() As Date
        Get
            Return _baja
        End Get
        Set(ByVal value As Date)
            _baja = value
        End Set
    End Property
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    Private _Cliente As cliente
    Public Property Cliente() As cliente
        Get
            ' When cliente_id is 0 or less, an empty cliente is created and cached. Setting
            ' cliente_id later does not reload it unless Cliente is first set back to Nothing.
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                If Me.cliente_id > 0 Then _Cliente.FillBycliente(_cliente_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Cliente
        End Get
        Set(ByVal value As cliente)
            _Cliente = value
        End Set
    End Property
    Private _Equipo As equipo
    Public Property Equipo() As equipo
        Get
            ' Works the same way as Cliente: a non-positive equipo_id caches an empty equipo, and
            ' that cached object stays in place after equipo_id changes.
            If _Equipo Is Nothing Then
                _Equipo = New equipo
                If Me.equipo_id > 0 Then _Equipo.FillByequipo(_equipo_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Equipo
        End Get
        Set(ByVal value As equipo)
            _Equipo = value
        End Set
    End Property

    Private Shared ReadOnly Property tabla As String
        Get
            Return "cliente_equipo"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' Takes the first letter of the table name, so the FROM clause reads "FROM
            ' cliente_equipo c".
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    ''' <summary>
    ''' Both filters are optional and are passed unchanged to dbTABLAS.misColumnas.
    ''' FillBycliente_equipo asks only for primary-key columns.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property

    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property
    Public Sub New()
        ' Every instance goes through dbTABLAS.Nuevo, including the one CargarLista creates for
        ' each row before CargarFila overwrites its values.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As cliente_equipo
        Dim _Ret As New cliente_equipo
        dbTABLAS.Clone(Me, tabla, _Ret)
        Return _Ret
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cliente_equipo)
        Using Comm As New MySqlCommand
            Dim _Ret As New List(Of cliente_equipo)
            With Comm
                ' The trailing line break lets the filtered variants append their WHERE clause on
                ' a new line. With no filter here, every row of the table is returned.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .Connection = _Conexion
                Dim adap As New MySqlDataAdapter(Comm)
                Dim _Dt As New DataTable
                adap.Fill(_Dt)
                CargarLista(_Dt, _Ret)
            End With
            Return _Ret
        End Using
    End Function

    Public Shared Function FillListByCliente(ByVal cliente_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cliente_equipo)
        Using Comm As New MySqlCommand
            Dim _Ret As New List(Of cliente_equipo)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                ' The id is sent as a bound parameter named ?cliente_id, not spliced into the SQL
                ' text.
                .CommandText &= "WHERE cliente_id = ?cliente_id"
                .Parameters.AddWithValue("?cliente_id", cliente_id)
                .Connection = _Conexion
                Dim adap As New MySqlDataAdapter(Comm)
                Dim _Dt As New DataTable
                adap.Fill(_Dt)
                CargarLista(_Dt, _Ret)
            End With
            Return _Ret
        End Using
    End Function

    Public Shared Function FillListByEquipo(ByVal equipo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cliente_equipo)
        Using Comm As New MySqlCommand
            Dim _Ret As New List(Of cliente_equipo)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE equipo_id = ?equipo_id"
                .Parameters.AddWithValue("?equipo_id", equipo_id)
                .Connection = _Conexion
                Dim adap As New MySqlDataAdapter(Comm)
                Dim _Dt As New DataTable
                adap.Fill(_Dt)
                CargarLista(_Dt, _Ret)
            End With
            Return _Ret
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cliente_equipo))
        ' An empty result leaves Lista untouched, so the Fill methods return an empty list rather
        ' than Nothing.
        If Not Dt.Rows.Count > 0 Then Exit Sub
        For Each Fila As DataRow In Dt.Rows
            Dim O As New cliente_equipo
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cliente_equipo)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    Public Sub FillBycliente_equipo(ByVal id As Int32, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            With Comm
                ' The WHERE clause is built as "col=?col" for each primary-key column. Only ?id is
                ' added as a parameter, so the primary key is expected to be the single column id,
                ' giving "WHERE id=?id".
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & String.Join(",", misColumnas(True).Select(Function(x) x & "=?" & x).ToArray)
                .Connection = _Conexion
                .Parameters.AddWithValue("?id", id)
                Dim adap As New MySqlDataAdapter(Comm)
                Dim _Dt As New DataTable
                adap.Fill(_Dt)
                ' Only the first row is mapped. If nothing matches, Me keeps its current values.
                If _Dt.Rows.Count > 0 Then
                    CargarFila(_Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        ' The value returned by dbTABLAS.Insert becomes this object's id, so it can be used right
        ' away as a key.
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim _NI As Int32 = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' Only a positive result replaces id. A result of 0 or less keeps the current id, and that
        ' id is what the caller gets back.
        If _NI > 0 Then Me.id = _NI
        Return Me.id
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    Public ReadOnly Property vDNI() As String
        Get
            ' Reading this property triggers the lazy load of Cliente, and that load queries the
            ' database when cliente_id is positive.
            Return Me.Cliente.nro_documento
        End Get
    End Property

    Public ReadOnly Property vAyN() As String
        Get
            Return Me.Cliente.ApeyNom
        End Get
    End Property

    Public ReadOnly Property vDadoDeBaja() As Boolean
        Get
            ' A baja equal to the default value for its type from dbCOLUMNS.getDefaultValue means
            ' no end date is recorded, so the record counts as active.
            If Me.baja = dbCOLUMNS.getDefaultValue(Me.baja.GetType()) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property vBaja() As String
        Get
            ' Shows the end date in short-date form once one is set, and "Activo" otherwise.
            If Me.vDadoDeBaja Then
                Return Me.baja.ToShortDateString
            Else
                Return "Activo"
            End If
        End Get
    End Property

    Public ReadOnly Property vTieneOrdenPendiente() As Boolean
        Get
            ' An order counts as pending while its fecha_trabajo still holds the type's default
            ' value. Reading vLstOrdenes here can trigger its database load.
            If vLstOrdenes.Exists(Function(x) x.fecha_trabajo = dbCOLUMNS.getDefaultValue(x.fecha_trabajo.GetType())) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Private _v_lstOrdenes As List(Of orden)
    Public Property vLstOrdenes() As List(Of orden)
        Get
            If _v_lstOrdenes Is Nothing Then
                _v_lstOrdenes = New List(Of orden)
                ' Both ids must be positive; otherwise an empty list is cached. Orders are fetched
                ' by equipment and then narrowed to this client. For example, if equipo 5 has
                ' orders for clients 2 and 3, a record with cliente_id 3 keeps only client 3's
                ' orders.
                If Me.cliente_id > 0 AndAlso Me.equipo_id > 0 Then
                    _v_lstOrdenes = orden.FillListByEquipo(Me.equipo_id, ClsVariablesSesion.Instancia.getConn)
                    _v_lstOrdenes = _v_lstOrdenes.FindAll(Function(x) x.cliente_id = Me.cliente_id)
                End If
            End If
            Return _v_lstOrdenes
        End Get
        Set(value As List(Of orden))
            _v_lstOrdenes = value
        End Set
    End Property

End Class
