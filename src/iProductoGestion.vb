' Declares a product record for MySQL persistence: descriptive and barcode fields, stock minimum,
' warranty, a rubro link, a row-state character, stock entries and read-only display strings, plus
' insert, update, clone, row loading and fill by id.
Imports MySql.Data.MySqlClient
Public Interface iProductoGestion

    'Properties Productos
    Property id As Integer
    Property descripcion As String
    Property marca As String
    Property cod_bar As String
    Property cod_bar_proveedor As String
    Property detalles As String
    Property stockminimo As Integer
    Property garantia As Integer
    Property rubro_id As Integer

    Property EstadoFila As Char
    Property Rubro As rubro

    Property lstProducto_stk() As List(Of producto_stk)

    ReadOnly Property v_cod_bar() As String
    ReadOnly Property v_StringRubro() As String

    ReadOnly Property v_DescMarc() As String 'el campo marca ahora es el id de un tabla marca._descripcion

    Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

    Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

    Function Clone() As producto

    Sub CargarFila(ByRef Fila As DataRow, ByRef O As producto)

    ''' <summary>
    ''' Takes the id by value and needs only a connection, with no transaction parameter, unlike
    ''' Insert and Update.
    ''' </summary>
    Sub FillByproducto(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)

End Interface
