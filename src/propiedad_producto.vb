Imports MySql.Data.MySqlClient
Imports modFunciones

''' <summary>
''' The value of a property for a product. valor holds the text; for a SELECCION property
''' propiedad_valor_id also names the chosen value of the property.
''' </summary>
Public Class propiedad_producto
    ''' <summary>
    ''' The ids are plain auto-properties. Changing propiedad_id or propiedad_valor_id after the
    ''' first read of Propiedad or Propiedad_valor does not refresh those cached objects.
    ''' </summary>
    Public Property producto_id As Integer
    Public Property propiedad_id As Integer
    Public Property propiedad_valor_id As Integer
    Public Property valor As String
    Public Property EstadoFila As Char
    Private _Propiedad As propiedad
    Public Property Propiedad As propiedad
        Get
            If _Propiedad Is Nothing Then
                ' The shared list in ClsEnumerados is searched first, so the common case needs no
                ' query.
                _Propiedad = ClsEnumerados.Instancia.lst_Propiedad.Find(Function(p) p.id = propiedad_id)
                If _Propiedad Is Nothing Then
                    ' A property added after the list was loaded is read from the database.
                    _Propiedad = New propiedad
                    ' With a propiedad_id of zero or less, the result is an empty propiedad, and
                    ' it stays cached.
                    If propiedad_id > 0 Then _Propiedad.FillBypropiedad(propiedad_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Propiedad
        End Get
        Set(value As propiedad)
            ' Setting Nothing clears the cache, so the next read looks the property up again.
            _Propiedad = value
        End Set
    End Property
    Private _Propiedad_valor As propiedad_valor
    Public Property Propiedad_valor As propiedad_valor
        Get
            If _Propiedad_valor Is Nothing Then
                ' Reading Propiedad here may query the database. The value is looked up by
                ' propiedad_valor_id among that property's values. When no value matches, an empty
                ' propiedad_valor is cached in its place, so this never returns Nothing.
                _Propiedad_valor = Propiedad.lst_PropiedadValor.Find(Function(x) x.id = propiedad_valor_id)
                If _Propiedad_valor Is Nothing Then _Propiedad_valor = New propiedad_valor
            End If
            Return _Propiedad_valor
        End Get
        Set(value As propiedad_valor)
            _Propiedad_valor = value
        End Set
    End Property
    Public ReadOnly Property vNombreValor As String
        Get
            ' For nombre "Color" and valor "Rojo" this gives "Color=Rojo". A Nothing valor gives
            ' "Color=", since & treats Nothing as empty text.
            Return Propiedad.nombre & "=" & valor
        End Get
    End Property

    Private Shared ReadOnly Property tabla As String
        Get
            Return "propiedad_producto"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Shared Function FillListByProducto(ByVal producto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of propiedad_producto)
        Dim Lista As New List(Of propiedad_producto)
        ' The id goes in as a MySqlParameter, not as text in the filter.
        CargarLista(Consultar("producto_id=?producto_id", _Conexion, New MySqlParameter("?producto_id", producto_id)), Lista)
        Return Lista
    End Function
    Public Shared Function FillListByPropiedad(ByVal propiedad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of propiedad_producto)
        Dim Lista As New List(Of propiedad_producto)
        CargarLista(Consultar("propiedad_id=?propiedad_id", _Conexion, New MySqlParameter("?propiedad_id", propiedad_id)), Lista)
        Return Lista
    End Function
    Public Shared Function FillListByProductoIds(ByVal lstIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of propiedad_producto)
        Dim Lista As New List(Of propiedad_producto)
        ' A Nothing or empty list returns an empty list without querying. Otherwise the ids are
        ' joined into one text parameter: for {3, 17} this is "3,17". MySQL's FIND_IN_SET then
        ' gives a nonzero position for producto_id 3 or 17, and 0 for any other id.
        If lstIds IsNot Nothing AndAlso lstIds.Any Then CargarLista(Consultar("FIND_IN_SET(producto_id,?ids)", _Conexion, New MySqlParameter("?ids", String.Join(",", lstIds))), Lista)
        Return Lista
    End Function
    ''' <summary>
    ''' The filter goes after WHERE (none when empty); its values come as parameters.
    ''' </summary>
    Private Shared Function Consultar(ByVal filtro As String, ByRef _Conexion As MySqlConnection, ParamArray parametros() As MySqlParameter) As DataTable
        Return dbTABLAS.Consultar(tabla, filtro, _Conexion, parametros)
    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of propiedad_producto))
        For Each Fila As DataRow In Dt.Rows
            ' Each row starts from New, so Nuevo runs before CargarFila copies the row's columns
            ' over it.
            Dim O As New propiedad_producto
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As propiedad_producto)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
End Class
