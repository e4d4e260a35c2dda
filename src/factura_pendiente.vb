' Holds one factura_pendiente row in memory and reads such rows from MySQL. Each shared Fill
' method builds a SELECT over CAMPOS and fills a DataTable through a MySqlDataAdapter. It then
' hands the table to CargarLista, which turns each row into a new object through CargarFila, and
' FillByfactura_pendiente reuses CargarFila to load the current instance. The related
' factura_linea and producto objects load lazily on first access, and the v_ properties read
' through them for display values. Writing back is done by the Insert, Update, InsertUpdate and
' Delete members of the same partial class.
Imports MySql.Data.MySqlClient

Partial Public Class factura_pendiente

    Public Property factura_linea_id As Integer
    Public Property producto_id As Integer
    Public Property pendiente As Boolean
    Public Property cantidad As Decimal
    ''' <summary>
    ''' No query in this class reads or writes EstadoFila. Clone is the only member here that sets
    ''' it.
    ''' </summary>
    Public Property EstadoFila As Char

    Private _Factura_linea As factura_linea
    Private _Producto As producto

    ''' <summary>
    ''' Loads on first read and caches the result. With factura_linea_id 0 it caches an empty
    ''' factura_linea, and a later change to factura_linea_id does not reload it unless the property
    ''' is first set to Nothing.
    ''' </summary>
    Public Property Factura_linea As factura_linea
        Get
            If _Factura_linea Is Nothing Then
                _Factura_linea = New factura_linea
                If factura_linea_id > 0 Then
                    ' Uses the connection from the session instance, not one supplied by the
                    ' caller.
                    _Factura_linea.FillByfactura_linea(factura_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Factura_linea
        End Get
        Set(value As factura_linea)
            _Factura_linea = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same lazy, cached loading as Factura_linea, keyed by producto_id through its
    ''' backing field.
    ''' </summary>
    Public Property Producto As producto
        Get
            If _Producto Is Nothing Then
                _Producto = New producto
                If _producto_id > 0 Then
                    _Producto.FillByproducto(_producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Producto
        End Get
        Set(value As producto)
            _Producto = value
        End Set
    End Property

    ''' <summary>
    ''' Every column carries the alias f, so each query built with it must name factura_pendiente as
    ''' f. CargarFila reads these four columns by name.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "f.factura_linea_id,f.producto_id,f.pendiente,f.cantidad"
        End Get
    End Property

    ''' <summary>
    ''' Each v_ property goes through Factura_linea and its Factura, so the first read may trigger
    ''' database loads.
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

    ''' <summary>
    ''' These defaults match what CargarFila assigns for NULL columns: ids and quantity 0, pendiente
    ''' True.
    ''' </summary>
    Public Sub New()
        factura_linea_id = 0
        producto_id = 0
        pendiente = True
        cantidad = 0
    End Sub


    ''' <summary>
    ''' Returns rows whose pendiente flag equals the argument, so the default True lists only
    ''' pending rows.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection, Optional pendiente As Boolean = True) As List(Of factura_pendiente)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of factura_pendiente)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM factura_pendiente f WHERE pendiente=?pendiente"
            With cmd
                .Parameters.AddWithValue("?pendiente", pendiente)
                .Connection = _Conexion
            End With
            Dim Da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByFactura_linea(factura_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_pendiente)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of factura_pendiente)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM factura_pendiente f
" & "WHERE factura_linea_id = ?factura_linea_id"
            With cmd
                .Parameters.AddWithValue("?factura_linea_id", factura_linea_id)
                .Connection = _Conexion
            End With
            Dim Da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Filters by sucursal_id by joining factura_linea on its id and factura on
    ''' factura_linea.factura_id. The pendiente = TRUE condition is fixed, not optional.
    ''' </summary>
    Public Shared Function FillListPendientesBySucursal(sucursal_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_pendiente)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of factura_pendiente)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM factura_pendiente f
 JOIN factura_linea fl on fl.id=f.factura_linea_id 
 JOIN factura fa on fa.id=fl.factura_id WHERE fa.sucursal_id = ?sucursal_id
 AND pendiente=TRUE"
            With cmd
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Connection = _Conexion
            End With
            Dim Da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' The string "A" means no filter on pendiente. Any other value is bound as ?pendiente and
    ''' appended as an AND clause.
    ''' </summary>
    Public Shared Function FillListByProducto(producto_id As Integer, ByRef _Conexion As MySqlConnection, Optional pendiente As String = "A") As List(Of factura_pendiente)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of factura_pendiente)


            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM factura_pendiente f WHERE producto_id = ?producto_id 
"
                If pendiente <> "A" Then
                    .CommandText &= " AND pendiente=?pendiente"
                    .Parameters.AddWithValue("?pendiente", pendiente)
                End If
                .Parameters.AddWithValue("?producto_id", producto_id)
                .Connection = _Conexion
            End With
            Dim Da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByLstProductoId(lstproductoId As String, ByRef _Conexion As MySqlConnection, Optional pendiente As String = "A") As List(Of factura_pendiente)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of factura_pendiente)


            With cmd
                ' The comma-separated list becomes one named parameter per entry, so no id text is
                ' concatenated into the SQL. For "3, 7" it binds ?producto_id0 = "3" and
                ' ?producto_id1 = "7", and the clause reads IN (?producto_id0,?producto_id1). A
                ' Nothing list is treated like an empty one and still yields one parameter.
                Dim ids() As String = If(lstproductoId, "").Split(","c)
                Dim nombres As New List(Of String)
                For i As Integer = 0 To ids.Length - 1
                    nombres.Add("?producto_id" & i)
                    .Parameters.AddWithValue("?producto_id" & i, ids(i).Trim())
                Next
                .CommandText = "SELECT " & CAMPOS & " FROM factura_pendiente f WHERE producto_id IN " &
                    " (" & String.Join(",", nombres) & ")
"
                If pendiente <> "A" Then
                    .CommandText &= " AND pendiente=?pendiente"
                    .Parameters.AddWithValue("?pendiente", pendiente)
                End If
                .Connection = _Conexion
            End With
            Dim Da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends one new object per row to the list passed in, keeping whatever it already held. An
    ''' empty table adds nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of factura_pendiente))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim obj As New factura_pendiente
                CargarFila(Fila, obj)
                Lista.Add(obj)
            Next
        End If
    End Sub
    ''' <summary>
    ''' A NULL column falls back to the same default the constructor sets. EstadoFila is not
    ''' touched.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As factura_pendiente)
        If Fila("factura_linea_id") IsNot DBNull.Value Then O.factura_linea_id = CType(Fila("factura_linea_id"), Integer) Else O.factura_linea_id = 0
        If Fila("producto_id") IsNot DBNull.Value Then O.producto_id = CType(Fila("producto_id"), Integer) Else O.producto_id = 0
        If Fila("pendiente") IsNot DBNull.Value Then O.pendiente = CType(Fila("pendiente"), Boolean) Else O.pendiente = True
        If Fila("cantidad") IsNot DBNull.Value Then O.cantidad = CType(Fila("cantidad"), Decimal) Else O.cantidad = 0
    End Sub
    ''' <summary>
    ''' Loads only the first matching row into this instance. When nothing matches, the current
    ''' property values stay as they were.
    ''' </summary>
    Public Sub FillByfactura_pendiente(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM factura_pendiente f WHERE factura_linea_id=?factura_linea_id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("factura_linea_id", Id)
            Dim Da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Copies the five scalar properties into a new object. The cached Factura_linea and Producto
    ''' are not copied, so the clone loads its own on first access.
    ''' </summary>
    Public Function Clone() As factura_pendiente
        Dim Obj As New factura_pendiente
        With Me
            Obj.factura_linea_id = factura_linea_id
            Obj.producto_id = producto_id
            Obj.pendiente = pendiente
            Obj.cantidad = cantidad
            Obj.EstadoFila = EstadoFila
        End With
        Return Obj
    End Function
End Class
