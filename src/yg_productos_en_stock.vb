' Maps rows of the yg_productos_en_stock table, each pairing a product id, a warehouse id and a
' quantity, to objects and back. The shared Fill methods build a SELECT from the column list and
' prefix that dbTABLAS supplies for this table name and run it on the session connection. They
' then pass the resulting DataTable through CargarLista and CargarFila, where dbTABLAS sets each
' new object's fields from a row. Insert, Update, InsertUpdate and Delete hand the object and
' table name to dbTABLAS with the caller's connection and optional transaction. Producto and
' Deposito load their related record lazily on first read.
Imports MySql.Data.MySqlClient

Public Class yg_productos_en_stock
    Public Property producto_id As Integer
    Public Property deposito_id As Integer
    Public Property cantidad As Integer
    Private _EstadoFila As Char

    Private _Producto As producto
    Public Property Producto As producto
        Get
            ' The first Get creates an empty producto and fills it from the database only when
            ' producto_id is positive, so an id of 0 yields an empty object rather than Nothing.
            ' Later reads return the cached object even if producto_id changes, until the setter
            ' replaces it.
            If (_Producto Is Nothing) Then
                _Producto = New producto
                If (_producto_id > 0) Then _Producto.FillByproducto(_producto_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Producto
        End Get
        Set(value As producto)
            _Producto = value
        End Set
    End Property

    Private _Deposito As deposito
    Public Property Deposito As deposito
        Get
            ' Same lazy load as Producto: filled only for a positive deposito_id, then cached
            ' until the setter replaces it.
            If (_Deposito Is Nothing) Then
                _Deposito = New deposito
                If (_deposito_id > 0) Then _Deposito.FillBydeposito(_deposito_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Deposito
        End Get
        Set(value As deposito)
            _Deposito = value
        End Set
    End Property

#Region "DB"

    ''' <summary>
    ''' This name is the key that every dbTABLAS call in the class uses to look up columns, prefix
    ''' and row mapping.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Dim TablaNAme As String = "yg_productos_en_stock"
            Return TablaNAme
        End Get
    End Property

    Protected Shared ReadOnly Property prefijo As String
        Get
            ' The prefix is placed right after the table name in each FROM clause built below.
            Return dbTABLAS.get_prefijo(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.get_lstColumnas(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            ' Nothing for either filter is passed straight through to dbTABLAS. The last argument
            ' is always True.
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' dbTABLAS initialises each new instance for this table, including the empty ones that
        ' CargarLista fills.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As yg_productos_en_stock
        Dim o As New yg_productos_en_stock
        ' dbTABLAS copies the field values from Me into the fresh instance o, which is returned.
        dbTABLAS.Clone(Me, tabla, o)
        Return o
    End Function

    ''' <summary>
    ''' Trae un listado de todas las filas de yg_productos_en_stock
    ''' </summary>
    Public Shared Function FillList() As List(Of yg_productos_en_stock)
        Using mySqlCmd As New MySqlCommand
            Dim lstResult As New List(Of yg_productos_en_stock)
            With mySqlCmd
                ' There is no WHERE clause, so every row of the table is returned.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim _Adapter As New MySqlDataAdapter(mySqlCmd)
                Dim _dtDatos As New DataTable
                _Adapter.Fill(_dtDatos)

                CargarLista(_dtDatos, lstResult)
            End With
            Return lstResult
        End Using
    End Function

    Public Shared Function FillListByProductosDepositos(lstProductosIds As List(Of Integer), lstDepositosIds As List(Of Integer), CantidadMinimaStock As Integer) As List(Of yg_productos_en_stock)
        Using mySqlCmd As New MySqlCommand
            Dim lstResult As New List(Of yg_productos_en_stock)
            With mySqlCmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                ' With WHERE 1=1 in place, each optional filter below is appended the same way
                ' with " AND ...". Any combination of filters, including none, still forms a valid
                ' query.
                .CommandText &= $"  WHERE 1=1"
                ' A Nothing or empty list skips this filter. For example, ids {3,7} give
                ' "producto_id IN (3,7)".
                If (lstProductosIds IsNot Nothing AndAlso lstProductosIds.Count > 0) Then .CommandText &= $" AND producto_id IN ({String.Join(",", lstProductosIds.ToList())})"
                If (lstDepositosIds IsNot Nothing AndAlso lstDepositosIds.Count > 0) Then .CommandText &= $" AND deposito_id IN ({String.Join(",", lstDepositosIds.ToList())})"
                ' A minimum of zero or less skips the quantity filter. For example, 5 adds
                ' "cantidad >= 5", which keeps rows holding at least 5 units.
                If (CantidadMinimaStock > 0) Then .CommandText &= $" AND cantidad >= {CantidadMinimaStock} "
                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim _Adapter As New MySqlDataAdapter(mySqlCmd)
                Dim _dtDatos As New DataTable
                _Adapter.Fill(_dtDatos)

                CargarLista(_dtDatos, lstResult)
            End With
            Return lstResult
        End Using
    End Function

    Public Shared Function FillListByProducto(producto_id As Integer) As List(Of yg_productos_en_stock)
        Using mySqlCmd As New MySqlCommand
            Dim lstResult As New List(Of yg_productos_en_stock)
            With mySqlCmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= " WHERE producto_id = ?producto_id"
                ' The product id is bound as the ?producto_id parameter instead of being joined
                ' into the text.
                .Parameters.AddWithValue("?producto_id", producto_id)
                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim _Adapter As New MySqlDataAdapter(mySqlCmd)
                Dim _dtDatos As New DataTable
                _Adapter.Fill(_dtDatos)

                CargarLista(_dtDatos, lstResult)
            End With
            Return lstResult
        End Using
    End Function
    Public Shared Function FillListByDeposito(deposito_id As Integer) As List(Of yg_productos_en_stock)
        Using mySqlCmd As New MySqlCommand
            Dim lstResult As New List(Of yg_productos_en_stock)
            With mySqlCmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                ' The vbCrLf that ends the previous line separates this WHERE from the prefix, so
                ' no leading space is needed.
                .CommandText &= "WHERE deposito_id = ?deposito_id"
                .Parameters.AddWithValue("?deposito_id", deposito_id)
                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim _Adapter As New MySqlDataAdapter(mySqlCmd)
                Dim _dtDatos As New DataTable
                _Adapter.Fill(_dtDatos)

                CargarLista(_dtDatos, lstResult)
            End With
            Return lstResult
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of yg_productos_en_stock))
        ' An empty table leaves Lista unchanged. Rows are appended, so any entries already in
        ' Lista are kept ahead of them.
        If (Dt.Rows.Count > 0) Then
            For Each oRow As DataRow In Dt.Rows
                Dim o As New yg_productos_en_stock
                CargarFila(oRow, o)
                Lista.Add(o)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As yg_productos_en_stock)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The value returned by dbTABLAS.Insert is stored in producto_id and also returned to the
        ' caller.
        producto_id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return producto_id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Res As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' A result of zero or less leaves producto_id as it was. For example, Res 0 with
        ' producto_id 12 returns 12.
        If (Res > 0) Then producto_id = Res
        Return producto_id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

#End Region

End Class
