' Maps rows of the contrato_producto_stk table to objects and back, handing column lists, row
' loading, cloning and insert/update/delete to the shared dbTABLAS helper keyed by the table name.
' The shared Fill functions build a SELECT over CAMPOS with the alias "cps", fill a DataTable
' through MySqlDataAdapter, and turn each row into an instance through CargarLista and CargarFila.
' Related contrato, producto_stk, producto and deposito objects load lazily on first read using
' the session connection from ClsVariablesSesion.Instancia, so the matching id fields must be set
' before those properties are read. The display properties pick the stock item or the plain
' product depending on whether producto_stk_id is positive.
Imports MySql.Data.MySqlClient
Public Class contrato_producto_stk
    Private _id As Integer
    Private _contrato_id As Integer
    Private _producto_stk_id As Integer
    Private _producto_id As Integer
    Private _observacion As String
    Private _deposito_id As Integer
    Private _codigo As String
    Private _EstadoFila As Char
    Private _Contrato As contrato
    Private _ProductoStk As producto_stk
    Private _Producto As producto
    Private _ProductoCantidad As producto_cantidad
    Private _Deposito As deposito

    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property
    Public Property contrato_id As Integer
        Get
            Return _contrato_id
        End Get
        Set(value As Integer)
            _contrato_id = value
        End Set
    End Property
    Public Property producto_stk_id As Integer
        Get
            Return _producto_stk_id
        End Get
        Set(value As Integer)
            _producto_stk_id = value
        End Set
    End Property
    Public Property producto_id As Integer
        Get
            Return _producto_id
        End Get
        Set(value As Integer)
            _producto_id = value
        End Set
    End Property
    Public Property observacion As String
        Get
            Return _observacion
        End Get
        Set(value As String)
            _observacion = value
        End Set
    End Property
    Public Property deposito_id As Integer
        Get
            Return _deposito_id
        End Get
        Set(value As Integer)
            _deposito_id = value
        End Set
    End Property
    Public Property codigo As String
        Get
            Return _codigo
        End Get
        Set(value As String)
            _codigo = value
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
    Public Property Contrato As contrato
        Get
            ' The first read caches the object, so a later change to contrato_id is not reflected
            ' until Nothing is assigned through the setter. With an id of zero or less, an empty
            ' contrato is returned and no query runs.
            If _Contrato Is Nothing Then
                _Contrato = New contrato
                If _contrato_id > 0 Then
                    _Contrato.FillBycontrato(_contrato_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Contrato
        End Get
        Set(value As contrato)
            _Contrato = value
        End Set
    End Property
    Public Property ProductoStk As producto_stk
        Get
            ' Same lazy pattern as Contrato: it is cached after the first read and queried only
            ' when producto_stk_id is positive.
            If _ProductoStk Is Nothing Then
                _ProductoStk = New producto_stk
                If _producto_stk_id > 0 Then
                    _ProductoStk.FillByproducto_stk(_producto_stk_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _ProductoStk
        End Get
        Set(value As producto_stk)
            _ProductoStk = value
        End Set
    End Property
    Public Property Producto As producto
        Get
            ' Same lazy pattern, keyed on producto_id. The display properties below also reach
            ' this getter.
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
    Public Property ProductoCantidad As producto_cantidad
        Get
            If _ProductoCantidad Is Nothing Then
                _ProductoCantidad = New producto_cantidad
                ' Never queries the database. It only seeds producto_id and deposito_id when the
                ' row points at a plain product: no stock item id, a positive product id, and a
                ' product not flagged es_producto_stk. Evaluating that flag can trigger the lazy
                ' load of Producto. In every other case a blank producto_cantidad is cached and
                ' returned.
                If producto_stk_id = 0 AndAlso producto_id > 0 AndAlso Not Producto.es_producto_stk Then
                    _ProductoCantidad.producto_id = producto_id
                    _ProductoCantidad.deposito_id = deposito_id
                End If
            End If
            Return _ProductoCantidad
        End Get
        Set(value As producto_cantidad)
            _ProductoCantidad = value
        End Set
    End Property
    Public Property Deposito As deposito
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
        Set(value As deposito)
            _Deposito = value
        End Set
    End Property

    ''' <summary>
    ''' Table name used as the key for every dbTABLAS call in this class.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "contrato_producto_stk"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            ' Alias used in every FROM clause, which CAMPOS rewrites the column list to match.
            Return "cps"
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            ' Takes the column list dbTABLAS holds for this table and replaces its registered
            ' alias plus dot with "cps.", so the qualified columns resolve against the alias
            ' written in the FROM clauses.
            Return dbTABLAS.CAMPOS(tabla).Replace(dbTABLAS.prefijo(tabla) & ".", prefijo & ".")
        End Get
    End Property
    Public Sub New()
        ' Every instance, including those made by CargarLista and Clone, is initialised through
        ' dbTABLAS for this table before any values are loaded.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of contrato_producto_stk)
        Using _Command As New MySqlCommand

            Dim Lista As New List(Of contrato_producto_stk)
            With _Command
                ' There is no WHERE clause, so this returns every row of the table.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .Connection = _Conexion


                Dim _Adapter As New MySqlDataAdapter(_Command)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByContrato(contrato_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of contrato_producto_stk)
        Using _Command As New MySqlCommand

            Dim Lista As New List(Of contrato_producto_stk)
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                ' The filter is appended after the vbCrLf ending the FROM line. The same shape is
                ' repeated for producto_stk_id and producto_id below.
                .CommandText &= "WHERE contrato_id = ?contrato_id"
                .Parameters.AddWithValue("?contrato_id", contrato_id)
                .Connection = _Conexion


                Dim _Adapter As New MySqlDataAdapter(_Command)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByProducto_stk(producto_stk_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of contrato_producto_stk)
        Using _Command As New MySqlCommand

            Dim Lista As New List(Of contrato_producto_stk)
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE producto_stk_id = ?producto_stk_id"
                .Parameters.AddWithValue("?producto_stk_id", producto_stk_id)
                .Connection = _Conexion


                Dim _Adapter As New MySqlDataAdapter(_Command)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByProducto(producto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of contrato_producto_stk)
        Using _Command As New MySqlCommand

            Dim Lista As New List(Of contrato_producto_stk)
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE producto_id = ?producto_id"
                .Parameters.AddWithValue("?producto_id", producto_id)
                .Connection = _Conexion


                Dim _Adapter As New MySqlDataAdapter(_Command)
                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list passed in rather than replacing it. An empty DataTable leaves the list
    ''' unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of contrato_producto_stk))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim c As New contrato_producto_stk
                CargarFila(Fila, c)
                Lista.Add(c)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As contrato_producto_stk)
        ' Column values are copied from the row into the object by dbTABLAS, using the column
        ' metadata of this table.
        dbTABLAS.CargarFila(O, tabla, Fila)

    End Sub
    Public Sub FillBycontrato_producto_stk(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Command As New MySqlCommand()
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE id = ?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim _Adapter As New MySqlDataAdapter(_Command)

                Dim Dt As New DataTable
                _Adapter.Fill(Dt)
                ' Only the first returned row is loaded. If no row matches, the instance keeps
                ' whatever values it already had.
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    Public Function Clone() As contrato_producto_stk
        Dim Clon As New contrato_producto_stk
        ' The clone is built through the normal constructor first, then dbTABLAS copies the column
        ' values of this table into it.
        dbTABLAS.Clone(Me, tabla, Clon)
        Return Clon

    End Function

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        ' The value returned by dbTABLAS is stored in id, so the object carries its new key after
        ' a successful insert.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id

    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        ' id is overwritten only when the helper reports a positive value. For example, a result
        ' of 0 with id 15 leaves id at 15 and returns 15.
        Dim Resultado As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If Resultado > 0 Then
            id = Resultado
        End If
        Return id

    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        ' Returns the helper's boolean result unchanged; the instance itself is not cleared.
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)

    End Function

    Public ReadOnly Property ProdStkDescCompleta As String
        Get
            ' Produces "descripcion - marca (cod_bar)" from the stock item when one is linked,
            ' otherwise from the product. Either branch may trigger a lazy database load.
            If producto_stk_id > 0 Then
                Return ProductoStk.descripcion & " - " & ProductoStk.marca & " (" & ProductoStk.cod_bar & ")"
            Else
                Return Producto.descripcion & " - " & Producto.marca & " (" & Producto.cod_bar & ")"
            End If
        End Get
    End Property
    Public ReadOnly Property ProductoCodigo_barra As String
        Get
            If producto_stk_id > 0 Then
                ' For stock items the barcode comes from the product linked to the stock item, not
                ' from the stock item itself.
                Return ProductoStk.Producto.cod_bar
            Else
                Return Producto.cod_bar
            End If
        End Get
    End Property
    Public ReadOnly Property vPropiedades As String
        Get
            ' Follows the same stock-item-or-product choice as the two properties above.
            If producto_stk_id > 0 Then
                Return ProductoStk.v_Propiedades
            Else
                Return Producto.v_Propiedades
            End If
        End Get
    End Property

    Public Shared Function FillListByContratoIds(ContratoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of contrato_producto_stk)
        Using _Command As New MySqlCommand
            Dim sb As String
            Dim Lista As New List(Of contrato_producto_stk)
            ' An empty list returns an empty result without querying. This also keeps the Remove
            ' call below from running on an unset string.
            If ContratoIDs.Count > 0 Then
                With _Command
                    For Each x As Integer In ContratoIDs
                        ' sb starts as Nothing, which string concatenation treats as empty. For
                        ' IDs 3 and 7 it becomes "3,7," and the next step trims the final comma to
                        ' give "3,7".
                        sb += x & ","
                    Next
                    sb = sb.Remove(sb.Length - 1)


                    ' The IDs are written into the SQL text as integers rather than passed as
                    ' parameters, and the table name and alias are spelled out here instead of
                    ' using tabla and prefijo.
                    .CommandText = "SELECT " & CAMPOS & " FROM contrato_producto_stk cps" & vbCrLf &
                                   " WHERE contrato_id IN (" & sb & ")"
                    .Connection = _Conexion


                    Dim _Adapter As New MySqlDataAdapter(_Command)
                    Dim Dt As New DataTable
                    _Adapter.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If

            Return Lista
        End Using
    End Function

End Class
