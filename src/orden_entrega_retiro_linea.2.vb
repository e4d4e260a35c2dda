' Maps rows of the orden_entrega_retiro_linea table to objects of this class over MySQL; each row
' ties an orden_entrega_retiro to an orden_entrega_linea and, optionally, to a remito line. The
' shared FillList methods build a SELECT from the column list and alias that dbTABLAS supplies,
' fill a DataTable and pass it to CargarLista, which hands each row to CargarFila; the instance
' Fill methods load a single row into Me instead. Insert, Update, InsertUpdate and Delete identify
' a row by the pair orden_entrega_retiro_id plus orden_entrega_linea_id, and either join a
' transaction the caller passes or run in their own. Related objects load lazily on first access
' through the session connection, and the v_ properties read through them to build display text.
Imports modFunciones
Imports MySql.Data.MySqlClient
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Data
Public Class orden_entrega_retiro_linea
    Private _orden_entrega_retiro_id As Int32
    Private _orden_entrega_linea_id As Int32

    ''' <summary>
    ''' CargarFila still writes this field through the property setter, but the getter never reads
    ''' it, because the delivered quantity now comes from the linked remito line.
    ''' </summary>
    <Obsolete("No se utiliza mas este campo. Debe utilizarse la 'cantida' del RemitoLinea asociado.")>
    Private _cantidad_entregada As Decimal
    Private _remito_linea_id As Int32
    ''' <summary>
    ''' Held only in memory: no query in this class reads or writes it.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property orden_entrega_retiro_id() As Int32
        Get
            Return Me._orden_entrega_retiro_id
        End Get
        Set(ByVal Value As Int32)
            Me._orden_entrega_retiro_id = Value
        End Set
    End Property
    Public Property orden_entrega_linea_id() As Int32
        Get
            Return Me._orden_entrega_linea_id
        End Get
        Set(ByVal Value As Int32)
            Me._orden_entrega_linea_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Reading this property triggers the lazy load of Remito_linea, so the result follows
    ''' remito_linea_id and not the last value assigned. For example, after setting 5 the getter
    ''' still returns the remito line's cantidad. Insert, Update and InsertUpdate persist this
    ''' getter's value.
    ''' </summary>
    Public Property cantidad_entregada() As Decimal
        Get
            Return Me.Remito_linea.cantidad
        End Get
        <Obsolete("No se utiliza mas este campo. Debe utilizarse la 'cantida' del RemitoLinea asociado.")>
        Set(ByVal Value As Decimal)
            Me._cantidad_entregada = Value
        End Set
    End Property
    Public Property remito_linea_id() As Int32
        Get
            Return Me._remito_linea_id
        End Get
        Set(ByVal Value As Int32)
            Me._remito_linea_id = Value
        End Set
    End Property
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property

    Private _Remito_linea As remito_linea
    Public Property Remito_linea() As remito_linea
        Get
            ' The first access caches one of two objects: a filled remito_linea when
            ' remito_linea_id is above 0, or an empty new one otherwise. A later change to
            ' remito_linea_id does not reload it unless this property is first set to Nothing or
            ' replaced.
            If _Remito_linea Is Nothing Then
                _Remito_linea = New remito_linea
                If _remito_linea_id > 0 Then _Remito_linea.FillByremito_linea(_remito_linea_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Remito_linea
        End Get
        Set(value As remito_linea)
            _Remito_linea = value
        End Set
    End Property

    Private _Orden_entrega_linea As orden_entrega_linea
    Public Property Orden_entrega_linea() As orden_entrega_linea
        Get
            ' Same lazy, cached load as Remito_linea, keyed by orden_entrega_linea_id, so an id of
            ' 0 yields an empty orden_entrega_linea instead of Nothing.
            If _Orden_entrega_linea Is Nothing Then
                _Orden_entrega_linea = New orden_entrega_linea
                If _orden_entrega_linea_id > 0 Then _Orden_entrega_linea.FillByorden_entrega_linea(_orden_entrega_linea_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Orden_entrega_linea
        End Get
        Set(value As orden_entrega_linea)
            _Orden_entrega_linea = value
        End Set
    End Property

    Private _Orden_entrega_retiro As orden_entrega_retiro
    Public Property Orden_entrega_retiro() As orden_entrega_retiro
        Get
            ' Same lazy pattern, keyed by orden_entrega_retiro_id; the v_ properties below rely on
            ' it never returning Nothing.
            If _Orden_entrega_retiro Is Nothing Then
                _Orden_entrega_retiro = New orden_entrega_retiro
                If _orden_entrega_retiro_id > 0 Then _Orden_entrega_retiro.FillByorden_entrega_retiro(_orden_entrega_retiro_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Orden_entrega_retiro
        End Get
        Set(value As orden_entrega_retiro)
            _Orden_entrega_retiro = value
        End Set
    End Property

#Region "Constructor"
    ''' <summary>
    ''' Table name that each shared helper passes to dbTABLAS to look up the alias, columns and
    ''' field list.
    ''' </summary>
    Private Shared ReadOnly Property tabla() As String
        Get
            Return "orden_entrega_retiro_linea"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo() As String
        Get
            Return dbTABLAS.get_prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.get_lstColumnas(tabla)
        End Get
    End Property
    ''' <summary>
    ''' Both filters are optional; leaving one as Nothing passes Nothing through to
    ''' dbTABLAS.get_misColumnas for that criterion.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Nullable(Of Boolean) = Nothing,
                                                   Optional esAutoIncrement As Nullable(Of Boolean) = Nothing) As List(Of String)
        Get
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Initialization is delegated to dbTABLAS with this table's name, so defaults come from that
    ''' shared helper.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Builds a fresh instance and lets dbTABLAS copy this object's values into it.
    ''' </summary>
    Public Function Clone() As orden_entrega_retiro_linea
        Dim obj As New orden_entrega_retiro_linea()
        dbTABLAS.Clone(Me, tabla, obj)
        Return obj
    End Function

#End Region

#Region "Metodo FillList"
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of orden_entrega_retiro_linea)
        Using comm As New MySqlCommand()
            Dim ls As New List(Of orden_entrega_retiro_linea)()
            With comm
                ' prefijo follows the table name, so it becomes the table alias in the FROM
                ' clause; the query has no filter and loads every row.
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(comm)
                Dim dt As New DataTable()
                da.Fill(dt)
                CargarLista(dt, ls)
            End With

            Return ls

        End Using

    End Function

    Public Shared Function FillListByRemito_linea(remito_linea_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of orden_entrega_retiro_linea)
        Using comm As New MySqlCommand()
            Dim ls As New List(Of orden_entrega_retiro_linea)()
            With comm
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo + vbCrLf
                ' The id goes in as a parameter, so the SQL text stays fixed whatever value is
                ' passed.
                .CommandText += "WHERE remito_linea_id = ?remito_linea_id"
                .Parameters.AddWithValue("?remito_linea_id", remito_linea_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(comm)
                Dim dt As New DataTable()
                da.Fill(dt)
                CargarLista(dt, ls)
            End With

            Return ls

        End Using

    End Function

    Public Shared Function FillListByOrden_entrega_linea(orden_entrega_linea_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of orden_entrega_retiro_linea)
        Using comm As New MySqlCommand()
            Dim ls As New List(Of orden_entrega_retiro_linea)()
            With comm
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo + vbCrLf
                .CommandText += "WHERE orden_entrega_linea_id = ?orden_entrega_linea_id"
                .Parameters.AddWithValue("?orden_entrega_linea_id", orden_entrega_linea_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(comm)
                Dim dt As New DataTable()
                da.Fill(dt)
                CargarLista(dt, ls)
            End With

            Return ls

        End Using

    End Function

    Public Shared Function FillListByOrden_entrega_retiro(orden_entrega_retiro_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of orden_entrega_retiro_linea)
        Using comm As New MySqlCommand()
            Dim ls As New List(Of orden_entrega_retiro_linea)()
            With comm
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo + vbCrLf
                .CommandText += "WHERE orden_entrega_retiro_id = ?orden_entrega_retiro_id"
                .Parameters.AddWithValue("?orden_entrega_retiro_id", orden_entrega_retiro_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(comm)
                Dim dt As New DataTable()
                da.Fill(dt)
                CargarLista(dt, ls)
            End With

            Return ls

        End Using

    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of orden_entrega_retiro_linea))
        ' An empty result returns at once and leaves the list empty, so callers get an empty list
        ' instead of Nothing.
        If Not (Dt.Rows.Count > 0) Then Return
        For Each Fila As DataRow In Dt.Rows
            Dim obj As New orden_entrega_retiro_linea()
            CargarFila(Fila, obj)
            Lista.Add(obj)
        Next
    End Sub
#End Region

#Region "Metodos Fill"
    ''' <summary>
    ''' Each DBNull column becomes 0. A row whose remito_linea_id is NULL therefore loads as 0,
    ''' which the lazy Remito_linea and the v_ properties treat as having no remito line.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As orden_entrega_retiro_linea)
        If Not (Fila("orden_entrega_retiro_id") Is DBNull.Value) Then
            O.orden_entrega_retiro_id = CType(Fila("orden_entrega_retiro_id"), Int32)
        Else
            O.orden_entrega_retiro_id = 0
        End If
        If Not (Fila("orden_entrega_linea_id") Is DBNull.Value) Then
            O.orden_entrega_linea_id = CType(Fila("orden_entrega_linea_id"), Int32)
        Else
            O.orden_entrega_linea_id = 0
        End If
        If Not (Fila("cantidad_entregada") Is DBNull.Value) Then
            ' Goes through the obsolete setter, so the loaded quantity is kept only in the unused
            ' field; reads still return the remito line's cantidad.
            O.cantidad_entregada = CType(Fila("cantidad_entregada"), Decimal)
        Else
            O.cantidad_entregada = 0.0
        End If
        If Not (Fila("remito_linea_id") Is DBNull.Value) Then
            O.remito_linea_id = CType(Fila("remito_linea_id"), Int32)
        Else
            O.remito_linea_id = 0
        End If
    End Sub

    Public Sub FillByorden_entrega_retiro_linea(Id As Int32, ByRef _Conexion As MySqlConnection)
        Using comm As New MySqlCommand()
            With comm
                ' The row is matched on this instance's current orden_entrega_retiro_id and
                ' orden_entrega_linea_id, so both must be set before the call. If no row matches,
                ' Me stays unchanged.
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo + vbCrLf
                .CommandText += " WHERE orden_entrega_retiro_id =?orden_entrega_retiro_id And orden_entrega_linea_id=?orden_entrega_linea_id Limit 1"
                .Connection = _Conexion
                .Parameters.AddWithValue("orden_entrega_retiro_id", orden_entrega_retiro_id)
                .Parameters.AddWithValue("orden_entrega_linea_id", orden_entrega_linea_id)
                Dim da As New MySqlDataAdapter(comm)
                Dim dt As New DataTable()
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    Public Sub FillByRemitoLinea(remito_linea_id As Int32, ByRef _Conexion As MySqlConnection)
        Using comm As New MySqlCommand()
            With comm
                .CommandText = "SELECT " + CAMPOS + " FROM " + tabla + " " + prefijo + vbCrLf
                ' Limit 1 without ORDER BY: when several rows share the remito line, the database
                ' chooses which one loads.
                .CommandText += " WHERE remito_linea_id=?remito_linea_id Limit 1"
                .Connection = _Conexion
                .Parameters.AddWithValue("remito_linea_id", remito_linea_id)
                Dim da As New MySqlDataAdapter(comm)
                Dim dt As New DataTable()
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
#End Region

#Region "Metodos Insert, Update, InsertUpdate, Delete"
    ''' <summary>
    ''' Runs in the caller's transaction when one is given and then leaves commit or rollback to the
    ''' caller. Otherwise it opens the connection if needed, starts its own transaction and commits
    ''' or rolls back here.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim prm As New MySqlParameter()
        Dim tran As MySqlTransaction
        Using comm As New MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            comm.Transaction = tran
            comm.Connection = _Conexion
            Try
                comm.CommandText = "INSERT INTO orden_entrega_retiro_linea (orden_entrega_retiro_id, orden_entrega_linea_id, cantidad_entregada, remito_linea_id) VALUES (?orden_entrega_retiro_id,?orden_entrega_linea_id,?cantidad_entregada,?remito_linea_id)"
                prm = comm.Parameters.Add("?orden_entrega_retiro_id", MySqlDbType.UInt24, 5)
                prm.Value = orden_entrega_retiro_id
                prm = comm.Parameters.Add("?orden_entrega_linea_id", MySqlDbType.UInt32, 10)
                prm.Value = orden_entrega_linea_id
                prm = comm.Parameters.Add("?cantidad_entregada", MySqlDbType.Decimal, 7)
                ' Reading cantidad_entregada here may query the remito line through the session
                ' connection, which is separate from this command's transaction.
                prm.Value = cantidad_entregada
                prm = comm.Parameters.Add("?remito_linea_id", MySqlDbType.UInt32, 10)
                ' For Int32, Nothing equals 0, so a remito_linea_id of 0 is stored as NULL. A
                ' value of 12 is stored as 12.
                If remito_linea_id = Nothing Then
                    prm.Value = DBNull.Value
                Else
                    prm.Value = remito_linea_id
                End If

                comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                ' The error is rethrown as a plain Exception carrying only the original message,
                ' so callers cannot catch the MySQL exception type.
                Throw New System.Exception(ex.Message)
            End Try

            ' Read after the Using block's command has executed; the value is whatever the driver
            ' reports for this INSERT.
            Insert = comm.LastInsertedId

        End Using
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim prm As New MySqlParameter()
        Dim tran As MySqlTransaction
        Using comm As New MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            comm.Transaction = tran
            comm.Connection = _Conexion
            Try
                ' Only cantidad_entregada and remito_linea_id change; the two key columns select
                ' the row. A key pair that matches nothing still reaches Return True.
                comm.CommandText = "UPDATE orden_entrega_retiro_linea SET cantidad_entregada=?cantidad_entregada,remito_linea_id=?remito_linea_id WHERE orden_entrega_retiro_id=?orden_entrega_retiro_id AND orden_entrega_linea_id=?orden_entrega_linea_id"
                prm = comm.Parameters.Add("?orden_entrega_retiro_id", MySqlDbType.UInt24, 5)
                prm.Value = orden_entrega_retiro_id
                prm = comm.Parameters.Add("?orden_entrega_linea_id", MySqlDbType.UInt32, 10)
                prm.Value = orden_entrega_linea_id
                prm = comm.Parameters.Add("?cantidad_entregada", MySqlDbType.Decimal, 7)
                prm.Value = cantidad_entregada
                prm = comm.Parameters.Add("?remito_linea_id", MySqlDbType.UInt32, 10)
                If remito_linea_id = Nothing Then
                    prm.Value = DBNull.Value
                Else
                    prm.Value = remito_linea_id
                End If

                comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New System.Exception(ex.Message)
            End Try

            Return True

        End Using
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim prm As New MySqlParameter()
        Dim tran As MySqlTransaction
        Using comm As New MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            comm.Transaction = tran
            comm.Connection = _Conexion
            Try
                ' Inserts a new key pair, or, when the pair already exists, overwrites its
                ' quantity and remito line. One call therefore covers both new and edited rows.
                comm.CommandText = "INSERT INTO orden_entrega_retiro_linea (orden_entrega_retiro_id,orden_entrega_linea_id,cantidad_entregada,remito_linea_id) VALUES (?orden_entrega_retiro_id,?orden_entrega_linea_id,?cantidad_entregada,?remito_linea_id)" + vbCrLf + " ON DUPLICATE KEY UPDATE cantidad_entregada=?cantidad_entregada,remito_linea_id=?remito_linea_id"
                prm = comm.Parameters.Add("?orden_entrega_retiro_id", MySqlDbType.UInt24, 5)
                prm.Value = orden_entrega_retiro_id
                prm = comm.Parameters.Add("?orden_entrega_linea_id", MySqlDbType.UInt32, 10)
                prm.Value = orden_entrega_linea_id
                prm = comm.Parameters.Add("?cantidad_entregada", MySqlDbType.Decimal, 7)
                prm.Value = cantidad_entregada
                prm = comm.Parameters.Add("?remito_linea_id", MySqlDbType.UInt32, 10)
                If remito_linea_id = Nothing Then
                    prm.Value = DBNull.Value
                Else
                    prm.Value = remito_linea_id
                End If

                comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New System.Exception(ex.Message)
            End Try

            ' When the driver reports an inserted id above 0, that id is copied into
            ' orden_entrega_retiro_id before it is returned; otherwise the key stays as it was.
            If comm.LastInsertedId > 0 Then
                orden_entrega_retiro_id = comm.LastInsertedId
            End If
            Return comm.LastInsertedId
        End Using
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim prm As New MySqlParameter()
        Dim tran As MySqlTransaction
        Using comm As New MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            comm.Transaction = tran
            comm.Connection = _Conexion
            Try
                ' Deletes by the same key pair as Update. It returns True whether or not a row
                ' matched, so callers cannot tell from the result that nothing was deleted.
                comm.CommandText = "DELETE FROM orden_entrega_retiro_linea WHERE orden_entrega_retiro_id=?orden_entrega_retiro_id AND orden_entrega_linea_id=?orden_entrega_linea_id"
                prm = comm.Parameters.Add("?orden_entrega_retiro_id", MySqlDbType.UInt24, 5)
                prm.Value = orden_entrega_retiro_id
                prm = comm.Parameters.Add("?orden_entrega_linea_id", MySqlDbType.UInt32, 10)
                prm.Value = orden_entrega_linea_id
                comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New System.Exception(ex.Message)
            End Try

            Return True

        End Using
    End Function
#End Region

#Region "Propiedades Visuales"
    Public ReadOnly Property v_NombreRetira As String
        Get
            Return Orden_entrega_retiro.retira
        End Get
    End Property

    Public ReadOnly Property v_FechaRetiro As String
        Get
            ' CStr applies the current culture's date format to fecha_retiro.
            Return CStr(Me.Orden_entrega_retiro.fecha_retiro)
        End Get
    End Property
    ''' <summary>
    ''' Joins the withdrawal's observation and, when the line has a remito number, the remito's
    ''' client branch on a new line. For example, "Urgent" plus remito 0001 gives "Urgent", a line
    ''' break, then the branch text. An empty observation leaves only the branch text.
    ''' </summary>
    Public ReadOnly Property v_Observacion As String
        Get
            Dim ret As String = ""
            If Orden_entrega_retiro.observacion.Length > 0 Then
                ret = Orden_entrega_retiro.observacion
            End If
            ' v_RemitoNro goes through Remito_linea.Remito, so this check alone can trigger the
            ' lazy loads.
            If v_RemitoNro.Length > 0 Then
                If ret.Length > 0 Then ret = ret & vbCrLf
                ret = ret & Remito_linea.Remito.v_ClienteSucursal
            End If

            Return ret
        End Get
    End Property

    Public ReadOnly Property v_UsuarioNombre As String
        Get
            Return Me.Orden_entrega_retiro.Usuario.ApeyNom
        End Get
    End Property

    Public ReadOnly Property v_Deposito As String
        Get
            ' When the order counts as complete for the session's branch, the withdrawal's depot
            ' is shown; otherwise the origin depot recorded on the remito line is shown.
            If Me.Orden_entrega_linea.Orden_entrega.v_EsCompletaDeSucursalSesion Then
                Return Me.Orden_entrega_retiro.Deposito.v_NombreDesc
            Else
                Return Me.Remito_linea.v_DepositoEmpresaSucursalOrigen
            End If
        End Get
    End Property
    Public ReadOnly Property v_RemitoNro As String
        Get
            Return Me.Remito_linea.Remito.num_remito
        End Get
    End Property
    ''' <summary>
    ''' The remito line takes precedence over the order line whenever remito_linea_id is above 0.
    ''' Within either line, a product barcode wins over a job number, and "" is returned when
    ''' neither id is set.
    ''' </summary>
    Public ReadOnly Property v_Codigo As String
        Get
            ' A remito line with neither a product nor a job still returns "" and does not fall
            ' back to the order line.
            If Me.remito_linea_id > 0 Then
                If Me.Remito_linea.producto_id > 0 Then
                    Return Me.Remito_linea.Producto.cod_bar
                ElseIf Me.Remito_linea.trabajo_precio_id > 0 Then
                    Return Me.Remito_linea.Trabajo_Precio.nro_trabajo
                End If
            Else
                If Me.Orden_entrega_linea.producto_id > 0 Then
                    Return Me.Orden_entrega_linea.Producto.cod_bar
                ElseIf Me.Orden_entrega_linea.trabajo_precio_id > 0 Then
                    Return Me.Orden_entrega_linea.Trabajo_Precio.nro_trabajo
                End If
            End If
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' Same precedence as v_Codigo: the remito line's description when one is linked, else the
    ''' order line's.
    ''' </summary>
    Public ReadOnly Property v_Descripcion As String
        Get
            If Me.remito_linea_id > 0 Then
                Return Remito_linea.descripcion
            Else
                Return Me.Orden_entrega_linea.descripcion
            End If
        End Get
    End Property
    Public ReadOnly Property v_Servicio As String
        Get
            Return Me.Orden_entrega_linea.Servicio.descripcion
        End Get
    End Property
    ''' <summary>
    ''' Falls back from the description to the service description, and to "" when both are blank or
    ''' only whitespace; whitespace-only text counts as blank.
    ''' </summary>
    Public ReadOnly Property v_ProductoOServicio As String
        Get
            If Me.v_Descripcion.Trim.Length > 0 Then
                Return Me.v_Descripcion
            ElseIf Me.v_Servicio.Trim.Length > 0 Then
                Return Me.v_Servicio
            End If
            Return ""
        End Get
    End Property
#End Region

#Region "TraerByPadreDirecto"
    ''' <summary>
    ''' Despite the parameter name, the list is matched against orden_entrega_retiro_id. An empty
    ''' list returns an empty list without touching the database.
    ''' </summary>
    Public Shared Function FillListByOrdenEntregaRetiroIds(OrdenEntregaLineaIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_entrega_retiro_linea)
        Using comm As New MySqlCommand()
            Dim ls As New List(Of orden_entrega_retiro_linea)()
            If OrdenEntregaLineaIds.Count > 0 Then
                Dim ids As String = ""
                For Each oId As Integer In OrdenEntregaLineaIds
                    ' Builds the IN list by concatenation: {3, 7, 9} becomes "3,7,9," and then
                    ' "3,7,9" after the trailing comma is removed.
                    ids = ids & oId & ","
                Next
                If ids.Length > 0 Then
                    ids = ids.Remove(ids.Length - 1) '## Saco la última ','
                End If
                With comm
                    ' The table is aliased o directly here instead of using prefijo.
                    .CommandText = "SELECT " + CAMPOS + " FROM orden_entrega_retiro_linea o" + vbCrLf
                    ' Duplicate ids in the list are harmless, because IN matches each row once.
                    .CommandText += "WHERE o.orden_entrega_retiro_id IN (" + ids + ")  "
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(comm)
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    CargarLista(dt, ls)
                End With
            End If
            Return ls
        End Using
    End Function

    ''' <summary>
    ''' Same comma-list IN query as above, filtered on orden_entrega_linea_id; an empty list skips
    ''' the query and returns an empty list.
    ''' </summary>
    Public Shared Function FillListByOrdenEntregaLineaIds(OrdenEntregaLineaIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_entrega_retiro_linea)
        Using comm As New MySqlCommand()
            Dim ls As New List(Of orden_entrega_retiro_linea)()
            If OrdenEntregaLineaIds.Count > 0 Then
                Dim ids As String = ""
                For Each oId As Integer In OrdenEntregaLineaIds
                    ids = ids & oId & ","
                Next
                If ids.Length > 0 Then
                    ids = ids.Remove(ids.Length - 1) '## Saco la última ','
                End If
                With comm
                    .CommandText = "SELECT " + CAMPOS + " FROM orden_entrega_retiro_linea o" + vbCrLf
                    ' Every row for any of the given order lines comes back in one round trip,
                    ' instead of one query per line as FillListByOrden_entrega_linea needs.
                    .CommandText += "WHERE o.orden_entrega_linea_id IN (" + ids + ")  "
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(comm)
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    CargarLista(dt, ls)
                End With
            End If
            Return ls
        End Using
    End Function

#End Region


End Class
