' Maps rows of the producto_sucursal table, one per product and branch pair with stock minimum,
' maximum, reserve and limit values, to objects. Column lists, field loading, cloning and all
' writes are delegated to dbTABLAS, keyed by the table name. The shared Fill functions select
' CAMPOS into a DataTable and turn each row into an object through CargarLista and CargarFila. The
' related branch is resolved lazily from the cached list in ClsEnumerados, and the related product
' through a query on the ClsVariablesSesion connection.
Imports MySql.Data.MySqlClient

Public Class producto_sucursal

    Private _producto_id As Integer
    Private _sucursal_id As Integer
    Private _stockminimo As Decimal
    Private _stockmaximo As Decimal
    Private _stock_reserva As Decimal
    Private _cantidad_limite As Decimal
    Private _EstadoFila As Char

    ''' <summary>
    ''' Cached related objects; they stay Nothing until the Sucursal or Producto property is first
    ''' read.
    ''' </summary>
    Private _Sucursal As sucursal
    Private _Producto As producto

    ''' <summary>
    ''' Builds the IN list inline, e.g. ids {3,7,12} become "3,7,12" once the trailing comma is
    ''' removed. An empty list skips the query and returns an empty list.
    ''' </summary>
    Public Shared Function FillListByProductoIds(ProductoIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of producto_sucursal)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of producto_sucursal)
            Dim ARows As String = ""
            For Each i As Integer In ProductoIds
                ARows = ARows & i & ","
            Next

            If ARows.Length > 0 Then
                ARows = ARows.Remove(ARows.Length - 1)

                ' The column list comes from dbTABLAS, so the SELECT follows whatever columns it
                ' reports for this table.
                Comando.CommandText = "SELECT " & producto_sucursal.CAMPOS & " FROM producto_sucursal p" & vbCrLf
                Comando.CommandText &= "WHERE producto_id IN(" & ARows & ") "
                Comando.Connection = _Conexion

                Dim da As New MySqlDataAdapter(Comando)
                Dim _dt As New DataTable
                da.Fill(_dt)

                CargarLista(_dt, Lista)
            End If

            Return Lista
        End Using
    End Function

#Region "Propiedades"
    Public Property producto_id As Integer
        Get
            Return _producto_id
        End Get
        Set(ByVal value As Integer)
            _producto_id = value
        End Set
    End Property

    Public Property sucursal_id As Integer
        Get
            Return _sucursal_id
        End Get
        Set(ByVal value As Integer)
            _sucursal_id = value
        End Set
    End Property

    Public Property stockminimo As Decimal
        Get
            Return _stockminimo
        End Get
        Set(ByVal value As Decimal)
            _stockminimo = value
        End Set
    End Property

    Public Property stockmaximo As Decimal
        Get
            Return _stockmaximo
        End Get
        Set(ByVal value As Decimal)
            _stockmaximo = value
        End Set
    End Property

    Public Property stock_reserva As Decimal
        Get
            Return _stock_reserva
        End Get
        Set(ByVal value As Decimal)
            _stock_reserva = value
        End Set
    End Property

    Public Property cantidad_limite As Decimal
        Get
            Return _cantidad_limite
        End Get
        Set(ByVal value As Decimal)
            _cantidad_limite = value
        End Set
    End Property


    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' On first read, this creates an empty sucursal and replaces it with the matching entry from
    ''' ClsEnumerados.Instancia.lst_Sucursal when sucursal_id is above 0. An unmatched or zero id
    ''' caches the empty object, and a later change to sucursal_id does not refresh it unless the
    ''' property is set to Nothing.
    ''' </summary>
    Public Property Sucursal As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal

                If _sucursal_id > 0 Then
                    Dim obj = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = _sucursal_id)
                    If obj IsNot Nothing Then
                        _Sucursal = obj
                    End If
                End If

            End If
            Return _Sucursal
        End Get
        Set(value As sucursal)
            _Sucursal = value
        End Set
    End Property

    ''' <summary>
    ''' Loads the product through FillByproducto on the session connection when producto_id is above
    ''' 0; otherwise an empty producto is cached. Like Sucursal, it is not reloaded if producto_id
    ''' changes afterward.
    ''' </summary>
    Public Property Producto As producto
        Get
            If _Producto Is Nothing Then
                _Producto = New producto

                If _producto_id > 0 Then
                    With ClsVariablesSesion.Instancia
                        _Producto.FillByproducto(_producto_id, .getConn)
                    End With
                End If

            End If
            Return _Producto
        End Get
        Set(value As producto)
            _Producto = value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' The key for every dbTABLAS call; it must match the table name written into the SQL strings
    ''' below.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "producto_sucursal"
        End Get
    End Property

    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.get_prefijo(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.get_lstColumnas(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Every instance, including the ones CargarLista and Clone create, goes through dbTABLAS.Nuevo
    ''' before any row is loaded into it.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As producto_sucursal
        Dim Copia As New producto_sucursal
        dbTABLAS.Clone(Me, tabla, Copia)
        Return Copia
    End Function

    ''' <summary>
    ''' Returns every row of the table, with no filter.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of producto_sucursal)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of producto_sucursal)
            Comando.CommandText = "SELECT " & CAMPOS & " FROM producto_sucursal p"
            Comando.Connection = _Conexion

            Dim da As New MySqlDataAdapter(Comando)
            Dim _dt As New DataTable
            da.Fill(_dt)

            CargarLista(_dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' The branch id is sent as a parameter, and only rows for that branch are returned; an empty
    ''' list means no rows matched.
    ''' </summary>
    Public Shared Function FillListBySucursal(sucursal_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of producto_sucursal)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of producto_sucursal)
            Comando.CommandText = "SELECT " & CAMPOS & " FROM producto_sucursal p" & vbCrLf
            Dim _dt As DataTable
            With Comando
                .CommandText &= "WHERE sucursal_id = ?sucursal_id"
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Connection = _Conexion
            End With

            Dim da As New MySqlDataAdapter(Comando)
            _dt = New DataTable
            da.Fill(_dt)

            CargarLista(_dt, Lista)
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByProducto(producto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of producto_sucursal)
        Using Comando As New MySqlCommand
            Dim Lista As New List(Of producto_sucursal)
            Comando.CommandText = "SELECT " & CAMPOS & " FROM producto_sucursal p" & vbCrLf
            Dim _dt As DataTable
            With Comando
                .CommandText &= "WHERE producto_id = ?producto_id"
                .Parameters.AddWithValue("?producto_id", producto_id)
                .Connection = _Conexion
            End With

            Dim da As New MySqlDataAdapter(Comando)
            _dt = New DataTable
            da.Fill(_dt)

            CargarLista(_dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends one object per row, in row order, to the list the caller passes in; an empty table
    ''' leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of producto_sucursal))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New producto_sucursal
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As producto_sucursal)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Loads only the first matching row into this instance; if nothing matches, the current field
    ''' values stay as they were.
    ''' </summary>
    Public Sub FillByproducto_sucursal(producto_id As Integer, sucursal_id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comando As New MySqlCommand
            Comando.CommandText = "SELECT " & CAMPOS & " FROM producto_sucursal p WHERE producto_id=?producto_id AND sucursal_id=?sucursal_id"
            Comando.Connection = _Conexion
            With Comando
                .Parameters.AddWithValue("producto_id", producto_id)
                .Parameters.AddWithValue("sucursal_id", sucursal_id)
            End With

            Dim da As New MySqlDataAdapter(Comando)
            Dim _dt As New DataTable
            da.Fill(_dt)

            If _dt.Rows.Count > 0 Then
                Dim Fila As DataRow = _dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Returns producto_id as it stands after dbTABLAS.Insert, rather than any separately generated
    ''' key.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return producto_id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' The return value is producto_id, whichever path dbTABLAS.InsertUpdate takes.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        Return producto_id
    End Function

    ''' <summary>
    ''' The Boolean comes directly from dbTABLAS.Delete for this object's row.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

End Class
