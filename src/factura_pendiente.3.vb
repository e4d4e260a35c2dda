' Maps rows of the factura_pendiente table to objects that each carry an invoice line id, a
' product, a quantity and a pending flag. The shared FillList functions build a parameterised
' SELECT over CAMPOS, fill a DataTable and pass it to CargarLista, which builds one object per row
' through CargarFila. FillByfactura_pendiente uses CargarFila to load the current instance instead
' of a list. The related invoice line and product load lazily through the session connection, and
' the v_ properties read through them for display. Insert, Update, InsertUpdate and Delete all
' find the row by factura_linea_id and run inside either the caller's transaction or one they open
' and finish themselves.
Imports MySql.Data.MySqlClient
Public Class factura_pendiente
    ''' <summary>
    ''' Key used by Update, Delete, FillByfactura_pendiente and FillListByFactura_linea, and also
    ''' the id used to load the related invoice line.
    ''' </summary>
    Public Property factura_linea_id As Integer = 0
    Public Property producto_id As Integer = 0
    ''' <summary>
    ''' Defaults to True, and CargarFila also falls back to True when the column is NULL, so a row
    ''' with no value counts as pending.
    ''' </summary>
    Public Property pendiente As Boolean = True
    Public Property cantidad As Decimal = 0

    ''' <summary>
    ''' Not stored in the database and never set by the loaders; Clone is the only code here that
    ''' copies it.
    ''' </summary>
    Public Property EstadoFila As Char

    Private _Factura_linea As factura_linea
    Public Property Factura_linea As factura_linea
        Get
            ' The first read creates the object and caches it, so later changes to
            ' factura_linea_id do not reload it. Assigning Nothing through the setter makes the
            ' next read load it again.
            If _Factura_linea Is Nothing Then
                _Factura_linea = New factura_linea
                ' With an id of 0 or less the cached object stays empty and is never filled.
                If factura_linea_id > 0 Then _Factura_linea.FillByfactura_linea(factura_linea_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Factura_linea
        End Get
        Set(value As factura_linea)
            _Factura_linea = value
        End Set
    End Property

    Private _Producto As producto
    Public Property Producto As producto
        Get
            ' Same lazy rule as Factura_linea; _producto_id is the backing field of the
            ' producto_id auto-property, since VB names are case-insensitive.
            If _Producto Is Nothing Then
                _Producto = New producto
                If _producto_id > 0 Then _Producto.FillByproducto(_producto_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Producto
        End Get
        Set(value As producto)
            _Producto = value
        End Set
    End Property


    ''' <summary>
    ''' Every column has the alias f, so any query that uses CAMPOS must name factura_pendiente as
    ''' f.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "f.factura_linea_id,f.producto_id,f.pendiente,f.cantidad"
        End Get
    End Property

#Region "Propiedades para Listar"
    ''' <summary>
    ''' Reading any of these display properties triggers the lazy Factura_linea or Producto load the
    ''' first time it is used.
    ''' </summary>
    Public ReadOnly Property v_FacNro As String
        Get
            Return Factura_linea.Factura.nro_factura
        End Get

    End Property

    Public ReadOnly Property v_Sucursal As String
        Get
            Return Factura_linea.Factura.v_SucursalNombre
        End Get

    End Property

    Public ReadOnly Property v_Cliente As String
        Get
            Return Factura_linea.Factura.Entidad.vAyN
        End Get

    End Property

    Public ReadOnly Property v_Fecha As Date
        Get
            Return Factura_linea.Factura.fecha
        End Get

    End Property


    Public ReadOnly Property v_Producto As String
        Get
            Return Producto.descripcion
        End Get

    End Property


#End Region
    Public Sub New()

    End Sub

#Region "GET Method"
    ''' <summary>
    ''' Returns only rows whose flag matches pendiente, so the default lists pending rows and False
    ''' lists settled ones.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection, Optional pendiente As Boolean = True) As List(Of factura_pendiente)
        Using cmd As New MySqlCommand
            With cmd
                Dim Lista As New List(Of factura_pendiente)
                .CommandText = "SELECT " & CAMPOS & " FROM factura_pendiente f WHERE pendiente=?pendiente"
                .Parameters.AddWithValue("?pendiente", pendiente)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                ' If the query returns no rows, CargarLista adds nothing and the caller gets an
                ' empty list, not Nothing.
                CargarLista(dt, Lista)
                Return Lista
            End With
        End Using
    End Function
    Public Shared Function FillListByFactura_linea(factura_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_pendiente)
        Using cmd As New MySqlCommand
            With cmd
                Dim Lista As New List(Of factura_pendiente)
                .CommandText = "SELECT " & CAMPOS & " FROM factura_pendiente f" & vbCrLf
                .CommandText += "WHERE factura_linea_id = ?factura_linea_id"
                .Parameters.AddWithValue("?factura_linea_id", factura_linea_id)

                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
                Return Lista
            End With
        End Using
    End Function

    Public Shared Function FillListPendientesBySucursal(sucursal_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_pendiente)
        Using cmd As New MySqlCommand
            With cmd
                Dim Lista As New List(Of factura_pendiente)
                .CommandText = "SELECT " & CAMPOS & " FROM factura_pendiente f" & vbCrLf
                ' The two joins reach factura through the invoice line, because sucursal_id lives
                ' on the invoice and not on this table.
                .CommandText += " JOIN factura_linea fl on fl.id=f.factura_linea_id " & vbCrLf
                .CommandText += " JOIN factura fa on fa.id=fl.factura_id" &
                                " WHERE fa.sucursal_id = ?sucursal_id" & vbCrLf
                ' Only pending rows are returned here, whatever their quantity.
                .CommandText += " AND pendiente=TRUE"
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)

                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
                Return Lista
            End With
        End Using
    End Function

    ''' <summary>
    ''' pendiente "A" means no filter on the flag; any other string adds an equality condition with
    ''' that value.
    ''' </summary>
    Public Shared Function FillListByProducto(producto_id As Integer, ByRef _Conexion As MySqlConnection, Optional pendiente As String = "A") As List(Of factura_pendiente)
        Using cmd As New MySqlCommand
            With cmd
                Dim Lista As New List(Of factura_pendiente)
                .CommandText = "SELECT " & CAMPOS & " FROM factura_pendiente f WHERE producto_id = ?producto_id " & vbCrLf
                If pendiente <> "A" Then
                    .CommandText += " AND pendiente=?pendiente"
                    .Parameters.AddWithValue("?pendiente", pendiente)
                End If

                .Parameters.AddWithValue("?producto_id", producto_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
                Return Lista
            End With
        End Using
    End Function
    ''' <summary>
    ''' lstproductoId is a comma-separated list of product ids.
    ''' </summary>
    Public Shared Function FillListByLstProductoId(lstproductoId As String, ByRef _Conexion As MySqlConnection, Optional pendiente As String = "A") As List(Of factura_pendiente)
        Using cmd As New MySqlCommand
            With cmd
                Dim Lista As New List(Of factura_pendiente)
                ' Each id gets its own numbered parameter instead of being pasted into the SQL.
                ' For example "3, 7" gives ?pid0 = "3" and ?pid1 = "7", and the query ends up with
                ' IN (?pid0,?pid1).
                Dim ids() As String = Split(lstproductoId, ",")
                Dim nombres As New List(Of String)
                For i As Integer = 0 To ids.Length - 1
                    nombres.Add("?pid" & i)
                    .Parameters.AddWithValue("?pid" & i, Trim(ids(i)))
                Next
                .CommandText = "SELECT " & CAMPOS & " FROM factura_pendiente f WHERE producto_id IN  (" & String.Join(",", nombres) & ")" & vbCrLf
                ' Same "A" rule as FillListByProducto.
                If pendiente <> "A" Then
                    .CommandText += " AND pendiente=?pendiente"
                    .Parameters.AddWithValue("?pendiente", pendiente)
                End If
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
                Return Lista
            End With
        End Using
    End Function


    ''' <summary>
    ''' Appends to the list it is given, so any items already in Lista stay at the front.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of factura_pendiente))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New factura_pendiente
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Every NULL column falls back to the same default as the property initialiser, so a loaded
    ''' object never holds DBNull.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As factura_pendiente)
        If Fila("factura_linea_id") IsNot DBNull.Value Then O.factura_linea_id = CInt(Fila("factura_linea_id")) Else O.factura_linea_id = 0
        If Fila("producto_id") IsNot DBNull.Value Then O.producto_id = CInt(Fila("producto_id")) Else O.producto_id = 0
        If Fila("pendiente") IsNot DBNull.Value Then O.pendiente = CBool(Fila("pendiente")) Else O.pendiente = True
        If Fila("cantidad") IsNot DBNull.Value Then O.cantidad = CDec(Fila("cantidad")) Else O.cantidad = 0
    End Sub

    ''' <summary>
    ''' Fills the current instance from the first matching row and leaves its fields unchanged if no
    ''' row matches. The cached Factura_linea and Producto are not cleared.
    ''' </summary>
    Public Sub FillByfactura_pendiente(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM factura_pendiente f WHERE factura_linea_id=?factura_linea_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("factura_linea_id", Id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

#End Region

#Region "Clone"
    ''' <summary>
    ''' Copies only the scalar fields, not the cached Factura_linea or Producto, so the copy loads
    ''' those again when it first reads them.
    ''' </summary>
    Public Function Clone() As factura_pendiente
        Dim copia As New factura_pendiente
        With copia
            .factura_linea_id = Me.factura_linea_id
            .producto_id = Me.producto_id
            .pendiente = Me.pendiente
            .cantidad = Me.cantidad
            .EstadoFila = Me.EstadoFila
        End With
        Return copia
    End Function
#End Region

#Region "Insert"

    ''' <summary>
    ''' The connection is opened if closed but never closed here. When _tran is Nothing a local
    ''' transaction is started and committed or rolled back inside this method; otherwise the caller
    ''' owns commit and rollback.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim param As New MySqlParameter
        Dim trans As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                trans = _Conexion.BeginTransaction
            Else
                trans = _tran
            End If

            cmd.Transaction = trans
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "INSERT INTO factura_pendiente (factura_linea_id,producto_id,pendiente,cantidad) VALUES (?factura_linea_id,?producto_id,?pendiente,?cantidad)"

                param = cmd.Parameters.Add("?factura_linea_id", MySqlDbType.Int32, 10)
                param.Value = factura_linea_id

                param = cmd.Parameters.Add("?producto_id", MySqlDbType.Int32, 10)
                param.Value = producto_id

                param = cmd.Parameters.Add("?pendiente", MySqlDbType.Bit, 1)
                param.Value = pendiente

                ' Decimal parameter with size 6; the cantidad value is passed as it stands.
                param = cmd.Parameters.Add("?cantidad", MySqlDbType.Decimal, 6)
                param.Value = cantidad

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then trans.Commit()
            Catch MyExc As Exception
                If _tran Is Nothing Then trans.Rollback()
                Throw New Exception(MyExc.Message)
            End Try

            ' When the driver reports a generated id, it replaces factura_linea_id, and the same
            ' value is returned; it is 0 when none is reported.
            If cmd.LastInsertedId > 0 Then factura_linea_id = CInt(cmd.LastInsertedId)

            Return CInt(cmd.LastInsertedId)
        End Using
    End Function
#End Region

#Region "Update"

    ''' <summary>
    ''' Returns True whenever no exception is thrown, even if no row matched factura_linea_id.
    ''' Transactions are handled as in Insert.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim trans As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                trans = _Conexion.BeginTransaction
            Else
                trans = _tran
            End If

            cmd.Transaction = trans
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "UPDATE factura_pendiente SET pendiente=?pendiente,producto_id=?producto_id,cantidad=?cantidad " & _
                    " WHERE factura_linea_id=?factura_linea_id "

                param = cmd.Parameters.Add("?factura_linea_id", MySqlDbType.Int32, 10)
                param.Value = factura_linea_id
                param = cmd.Parameters.Add("?producto_id", MySqlDbType.Int32, 10)
                param.Value = producto_id
                param = cmd.Parameters.Add("?pendiente", MySqlDbType.Bit, 1)
                param.Value = pendiente
                param = cmd.Parameters.Add("?cantidad", MySqlDbType.Decimal, 6)
                param.Value = cantidad

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then trans.Commit()
            Catch MyExc As Exception
                If _tran Is Nothing Then trans.Rollback()
                Throw New Exception(MyExc.Message)
            End Try

            Return True
        End Using
    End Function
#End Region

#Region "InsertUpdate"

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim param As New MySqlParameter
        Dim trans As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                trans = _Conexion.BeginTransaction
            Else
                trans = _tran
            End If

            cmd.Transaction = trans
            cmd.Connection = _Conexion

            Try
                ' On a duplicate key only pendiente and producto_id are overwritten; an existing
                ' row keeps its stored cantidad.
                cmd.CommandText = "INSERT INTO factura_pendiente (factura_linea_id,producto_id,pendiente,cantidad) VALUES (?factura_linea_id,?producto_id,?pendiente,?cantidad)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE pendiente=?pendiente,producto_id=?producto_id"


                param = cmd.Parameters.Add("?factura_linea_id", MySqlDbType.Int32, 10)
                param.Value = factura_linea_id
                param = cmd.Parameters.Add("?producto_id", MySqlDbType.Int32, 10)
                param.Value = producto_id

                param = cmd.Parameters.Add("?pendiente", MySqlDbType.Bit, 1)
                param.Value = pendiente

                param = cmd.Parameters.Add("?cantidad", MySqlDbType.Decimal, 6)
                param.Value = cantidad

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then trans.Commit()

            Catch MyExc As Exception
                If _tran Is Nothing Then trans.Rollback()
                Throw New Exception(MyExc.Message)
            End Try
            ' Same id handling as Insert, so the value returned after an update on a duplicate key
            ' depends on what the driver reports.
            If cmd.LastInsertedId > 0 Then factura_linea_id = CInt(cmd.LastInsertedId)

            Return CInt(cmd.LastInsertedId)
        End Using
    End Function
#End Region

#Region "Delete"
    ''' <summary>
    ''' Deletes the row keyed by factura_linea_id and returns True whenever no exception is thrown,
    ''' even if nothing was deleted. Transactions are handled as in Insert.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim trans As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                trans = _Conexion.BeginTransaction
            Else
                trans = _tran
            End If

            cmd.Transaction = trans
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "DELETE FROM factura_pendiente WHERE factura_linea_id=?factura_linea_id"

                param = cmd.Parameters.Add("?factura_linea_id", MySqlDbType.Int32, 10)
                param.Value = factura_linea_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then trans.Commit()
            Catch MyExc As Exception
                If _tran Is Nothing Then trans.Rollback()
                Throw New Exception(MyExc.Message)
            End Try

            Return True
        End Using
    End Function
#End Region

End Class
