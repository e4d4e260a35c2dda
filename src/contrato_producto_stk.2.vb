' Maps rows of the contrato_producto_stk table to objects and back, handing column lists, row
' loading, cloning, insert, update and delete to the shared dbTABLAS helper, keyed by the table
' name. Each shared FillList method builds a SELECT over the "cps" alias and fills a DataTable
' through a MySqlDataAdapter. CargarLista then turns each row into a new instance through
' CargarFila. The related contrato, producto_stk, producto and deposito objects are loaded lazily
' on first read, using the stored foreign key ids and the session connection. A row points either
' to a stock product (producto_stk_id > 0) or to a plain product, and the region's read-only
' properties take the description, barcode and properties from whichever one applies.
Imports MySql.Data.MySqlClient
Public Class contrato_producto_stk


    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property

    Private _contrato_id As Integer
    Public Property contrato_id() As Integer
        Get
            Return _contrato_id
        End Get
        Set(ByVal Value As Integer)
            _contrato_id = Value
        End Set
    End Property

    Private _producto_stk_id As Integer
    Public Property producto_stk_id() As Integer
        Get
            Return _producto_stk_id
        End Get
        Set(ByVal Value As Integer)
            _producto_stk_id = Value
        End Set
    End Property

    Private _producto_id As Integer
    Public Property producto_id() As Integer
        Get
            Return _producto_id
        End Get
        Set(ByVal Value As Integer)
            _producto_id = Value
        End Set
    End Property

    Private _observacion As String
    Public Property observacion() As String
        Get
            Return _observacion
        End Get
        Set(ByVal Value As String)
            _observacion = Value
        End Set
    End Property

    Private _deposito_id As Integer
    Public Property deposito_id() As Integer
        Get
            Return _deposito_id
        End Get
        Set(ByVal Value As Integer)
            _deposito_id = Value
        End Set
    End Property

    Private _codigo As String
    Public Property codigo() As String
        Get
            Return _codigo
        End Get
        Set(ByVal Value As String)
            _codigo = Value
        End Set
    End Property

    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property

    Private _Contrato As contrato
    Public Property Contrato() As contrato
        Get
            ' Lazy load: the first read creates an empty contrato and queries it only when
            ' contrato_id is positive, so an id of 0 returns a blank object with no database call.
            ' The cached object is returned from then on, even if contrato_id changes later,
            ' unless the property is set back to Nothing.
            If _Contrato Is Nothing Then
                _Contrato = New contrato
                If _contrato_id > 0 Then
                    _Contrato.FillBycontrato(_contrato_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Contrato
        End Get
        Set(ByVal Value As contrato)
            _Contrato = Value
        End Set
    End Property

    Private _ProductoStk As producto_stk
    Public Property ProductoStk() As producto_stk
        Get
            ' Same lazy pattern as Contrato: loaded once from producto_stk_id, left blank when
            ' that id is 0 or negative, and kept even if the id changes.
            If _ProductoStk Is Nothing Then
                _ProductoStk = New producto_stk
                If _producto_stk_id > 0 Then
                    _ProductoStk.FillByproducto_stk(_producto_stk_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _ProductoStk
        End Get
        Set(ByVal Value As producto_stk)
            _ProductoStk = Value
        End Set
    End Property

    Private _Producto As producto
    Public Property Producto() As producto
        Get
            ' Same lazy pattern, keyed on producto_id; reading this property can run a query on
            ' the session connection.
            If _Producto Is Nothing Then
                _Producto = New producto
                If _producto_id > 0 Then
                    _Producto.FillByproducto(_producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Producto
        End Get
        Set(ByVal Value As producto)
            _Producto = Value
        End Set
    End Property

    Private _ProductoCantidad As producto_cantidad
    Public Property ProductoCantidad() As producto_cantidad
        Get
            If _ProductoCantidad Is Nothing Then
                _ProductoCantidad = New producto_cantidad

                ' The cantidad object is only pre-filled for a plain product row, meaning no stock
                ' id, a positive producto_id, and a product not flagged es_producto_stk. Checking
                ' that flag reads Me.Producto and may trigger its lazy load. Only the two ids are
                ' copied and nothing is fetched, so in every other case the caller gets an empty
                ' producto_cantidad.
                If (Me.producto_stk_id = 0 AndAlso Me.producto_id > 0 AndAlso Not Me.Producto.es_producto_stk) Then
                    _ProductoCantidad.producto_id = Me.producto_id
                    _ProductoCantidad.deposito_id = Me.deposito_id
                End If
            End If
            Return _ProductoCantidad
        End Get
        Set(value As producto_cantidad)
            _ProductoCantidad = value
        End Set
    End Property

    Private _Deposito As deposito
    Public Property Deposito() As deposito
        Get
            ' Same lazy pattern, keyed on deposito_id.
            If _Deposito Is Nothing Then
                _Deposito = New deposito
                If _deposito_id > 0 Then
                    _Deposito.FillBydeposito(_deposito_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Deposito
        End Get
        Set(ByVal Value As deposito)
            _Deposito = Value
        End Set
    End Property

    ''' <summary>
    ''' Table name passed as the key to every dbTABLAS call in this class, and used in the FROM
    ''' clauses.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "contrato_producto_stk"
        End Get
    End Property

    ''' <summary>
    ''' Alias written after the table name in the generated SELECT statements; CAMPOS rewrites the
    ''' column list to match it.
    ''' </summary>
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return "cps"
        End Get
    End Property

    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Both optional filters are passed straight through to dbTABLAS.misColumnas; leaving them as
    ''' Nothing passes Nothing.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing,
                                               Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    Protected Shared ReadOnly Property CAMPOS As String
        Get
            ' Each occurrence of the prefix that dbTABLAS registers for this table, followed by a
            ' dot, becomes "cps.", so the column list lines up with the alias used in the FROM
            ' clauses.
            Return dbTABLAS.CAMPOS(tabla).Replace(dbTABLAS.prefijo(tabla) & ".", prefijo & ".")
        End Get
    End Property

    Sub New()
        ' Every instance, including those built by CargarLista and Clone, is set up by
        ' dbTABLAS.Nuevo before any field is loaded.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of contrato_producto_stk)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of contrato_producto_stk)
            With Comm
                ' No WHERE clause, so every row in the table is returned. The trailing vbCrLf lets
                ' the filtered variants below append their WHERE on a new line.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByContrato(ByVal contrato_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of contrato_producto_stk)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of contrato_producto_stk)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE contrato_id = ?contrato_id"
                ' The filter value goes in as a MySQL parameter rather than being concatenated
                ' into the SQL text.
                .Parameters.AddWithValue("?contrato_id", contrato_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByProducto_stk(ByVal producto_stk_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of contrato_producto_stk)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of contrato_producto_stk)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE producto_stk_id = ?producto_stk_id"
                .Parameters.AddWithValue("?producto_stk_id", producto_stk_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByProducto(ByVal producto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of contrato_producto_stk)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of contrato_producto_stk)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE producto_id = ?producto_id"
                .Parameters.AddWithValue("?producto_id", producto_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of contrato_producto_stk))
        ' An empty result leaves Lista untouched. Lista is appended to and never cleared, so the
        ' caller gets back whatever list was passed in plus the new rows.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New contrato_producto_stk
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As contrato_producto_stk)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Loads into the current instance rather than returning a new one. Only the first matching row
    ''' is used, and if none matches, the fields keep their previous values.
    ''' </summary>
    Public Sub FillBycontrato_producto_stk(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE id = ?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?id", Id)
                Dim da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Clona un contrato_producto_stk
    ''' </summary>
    ''' <returns>Retorna una copia del objeto</returns>
    Public Function Clone() As contrato_producto_stk
        Dim O As New contrato_producto_stk
        ' A fresh instance is built first, so it also passes through dbTABLAS.Nuevo before
        ' dbTABLAS.Clone fills it from this object.
        dbTABLAS.Clone(Me, tabla, O)
        Return O
    End Function

    ''' <summary>
    ''' Guarda un objeto contrato_producto_stk en la base de datos
    ''' </summary>
    ''' <param name="_Conexion">Conexión a la base de MySql</param>
    ''' <param name="_tran">si se desea ejecutar el SQL dentro de una transacción</param>
    ''' <returns>Retorna el valor de la PRIMARY KEY si es AUTO_INCREMENT</returns>
    Public Function Insert(ByRef _Conexion As MySqlConnection,
                             Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The helper's return value is written into id before being returned, so the object and
        ' the caller see the same key.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    ''' <summary>
    ''' Modifica un contrato_producto_stk en la base de datos
    ''' </summary>
    ''' <param name="_Conexion">Conexión a la base de MySql</param>
    ''' <param name="_tran">si se desea ejecutar el SQL dentro de una transacción</param>
    ''' <returns>Retorna si la modificación tuvo éxito</returns>
    Public Function Update(ByRef _Conexion As MySqlConnection,
                             Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Guarda un contrato_producto_stk en la base de datos y actualiza su PrimaryKey en el objeto
    ''' </summary>
    ''' <param name="_Conexion">Conexión a la base de MySql</param>
    ''' <param name="_tran">si se desea ejecutar el SQL dentro de una transacción</param>
    ''' <returns>Retorna el valor de la PRIMARY KEY si es AUTO_INCREMENT</returns>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection,
                             Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' A positive result replaces id; otherwise the existing id is kept. For example, a return
        ' of 42 sets id to 42, while a return of 0 on an object with id 15 leaves 15 and returns
        ' 15.
        Dim nuevoId As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If nuevoId > 0 Then
            Me.id = nuevoId
        End If
        Return Me.id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection,
                             Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' Removal is done entirely by dbTABLAS.Delete, which is given this object and the table
        ' name; the optional transaction is passed through.
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

#Region "logica con producto común o producto stock"

    Public ReadOnly Property ProdStkDescCompleta As String
        Get
            ' Builds "descripcion - marca (cod_bar)" from the stock item when producto_stk_id is
            ' positive, and from the plain product otherwise. Either branch can trigger a lazy
            ' database load.
            If Me.producto_stk_id > 0 Then
                Return Me.ProductoStk.descripcion & " - " & Me.ProductoStk.marca & " (" & Me.ProductoStk.cod_bar & ")"
            Else
                Return Me.Producto.descripcion & " - " & Me.Producto.marca & " (" & Me.Producto.cod_bar & ")"
            End If
        End Get
    End Property

    Public ReadOnly Property ProductoCodigo_barra As String
        Get
            If Me.producto_stk_id > 0 Then
                ' For a stock row, the barcode comes from the product linked to the stock item,
                ' one level deeper than ProdStkDescCompleta, which reads cod_bar from the stock
                ' item itself.
                Return Me.ProductoStk.Producto.cod_bar
            Else
                Return Me.Producto.cod_bar
            End If
        End Get
    End Property

    Public ReadOnly Property vPropiedades As String
        Get
            If Me.producto_stk_id > 0 Then
                ' Uses the same choice as the properties above: stock item properties when
                ' producto_stk_id is positive, product properties otherwise.
                Return Me.ProductoStk.v_Propiedades
            Else
                Return Me.Producto.v_Propiedades
            End If
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Funcion especial agregada a mano para el 1/12/2021
    ''' Trae los productos de un combo de contratos seleccionados en un frm_contrato_combo
    ''' </summary>
    Public Shared Function FillListByContratoIds(ByVal ContratoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of contrato_producto_stk)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of contrato_producto_stk)

            ' An empty id list returns an empty list without querying. This also keeps the
            ' trailing-comma removal below from calling Remove on an empty string, where the start
            ' index would be -1.
            If ContratoIDs.Count > 0 Then
                With Comm

                    Dim inClause As String = ""
                    For Each contratoId As Integer In ContratoIDs
                        ' Each id is appended with a comma after it; for ids 3, 7 and 9 this gives
                        ' "3,7,9,".
                        inClause &= contratoId & ","
                    Next
                    ' Drops the final comma, turning "3,7,9," into "3,7,9" for the IN list.
                    ' Duplicate ids are kept and simply repeat inside IN.
                    inClause = inClause.Remove(inClause.Length - 1)


                    ' The table name and alias are written literally here instead of using tabla
                    ' and prefijo, so they must be kept in step with those properties. The IN list
                    ' is built into the SQL text because the number of values varies.
                    .CommandText = "SELECT " & CAMPOS & " FROM contrato_producto_stk cps" & vbCrLf &
                                    " WHERE contrato_id IN (" & inClause & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(Comm)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With

            End If
            Return Lista
        End Using
    End Function

End Class 'contrato_producto_stk
