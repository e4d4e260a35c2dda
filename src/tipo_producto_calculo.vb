' Maps rows of the tipo_producto_calculo table to objects and passes loading, saving and deleting
' to the shared dbTABLAS helper, keyed by the table name. FillList and FillBytipo_producto_calculo
' build a SELECT from CAMPOS and prefijo and fill a DataTable. Each row is then copied into an
' instance through CargarFila. Insert and InsertUpdate store the resulting id back on the object.
' Named extra settings go through an adicional object built with this instance, and several
' read-only properties turn them into flags. Related producto_calculo rows load lazily on first
' read.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class tipo_producto_calculo

#Region "Constantes"
    Public Const FORMA_CALCULO_IMPORTE = "Importe"
    Public Const FORMA_CALCULO_PORCENTAJE = "Porcentaje"
    Public Const FORMA_CALCULO_TEXTO = "Texto"
    Public Const SIMBOLO_PORCENTAJE = "%"
    Public Const SIMBOLO_PESOS = "$"
    Public Const TIPO_COSTO_BRUTO = "COSTO BRUTO"
    Public Const TIPO_UTILIDAD = "UTILIDAD"
    Public Const TIPO_CODIGO = "CODIGO"
    Public Const TIPO_IVA = "IVA"
    Public Const TIPO_SUNTUARIO = "SUNTUARIO"
    Public Const TIPO_FLETE = "FLETE"
    Public Const TIPO_COSTO_FINANCIERO = "COSTO FINANCIERO"
    Public Const TIPO_PRECIO_VENTA = "PRECIO VENTA"
    Public Const TIPO_MAYORISTA = "MAYORISTA"
    Public Const TIPO_CODIGO_PROV = "CODIGO PROV"
#End Region

    Public Property id As Integer
    Public Property descripcion As String
    Public Property formacalculo As String
    Public Property tipo As String
    Public Property orden As Integer
    Public Property adicionales As String
    Public Property clientes_categoria_id As Integer
    Public Property EstadoFila As Char
    ''' <summary>
    ''' Backing cache for lstProductoCalculo. While it is Nothing, the next read queries the
    ''' database.
    ''' </summary>
    Private _lstProductoCalculo As List(Of producto_calculo)
    Public Property lstProductoCalculo As List(Of producto_calculo)
        Get
            ' The first read queries by the current id on the session connection, so id must
            ' already be set. Later reads return the cached list even if id changes. Assigning
            ' Nothing makes the next read query again.
            If _lstProductoCalculo Is Nothing Then
                _lstProductoCalculo = producto_calculo.FillListByTipo_producto_calculo(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstProductoCalculo
        End Get
        Set(value As List(Of producto_calculo))
            _lstProductoCalculo = value
        End Set
    End Property

#Region "Consultas de Campos"
    ''' <summary>
    ''' This table name is the key every dbTABLAS call uses to find columns, prefix and mapping.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "tipo_producto_calculo"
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
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Nullable(Of Boolean) = Nothing, Optional esAutoIncrement As Nullable(Of Boolean) = Nothing) As List(Of String)
        Get
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property
#End Region

#Region "Nuevo / Clone"
    Sub New()
        ' Default field values come from dbTABLAS.Nuevo, keyed by the table, rather than from code
        ' here.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    Public Function Clone() As tipo_producto_calculo
        Dim _Nuevo As New tipo_producto_calculo
        dbTABLAS.Clone(Me, tabla, _Nuevo)
        Return _Nuevo
    End Function
#End Region

#Region "FillList"
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tipo_producto_calculo)
        Using cmd As New MySqlCommand
            Dim _Lista As New List(Of tipo_producto_calculo)
            With cmd
                ' prefijo follows the table name as its alias in the FROM clause. No WHERE is
                ' added, so every row is read.
                .CommandText = "SELECT " + CAMPOS + " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim adapter = New MySqlDataAdapter(cmd)
                Dim Dt = New DataTable
                adapter.Fill(Dt)
                CargarLista(Dt, _Lista)
            End With

            Return _Lista
        End Using
    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable,
                                   ByRef Lista As List(Of tipo_producto_calculo))

        ' An empty result leaves the list as given, so FillList returns an empty list rather than
        ' Nothing.
        If Dt.Rows.Count = 0 Then Exit Sub

        For Each Fila As DataRow In Dt.Rows
            Dim O As New tipo_producto_calculo
            CargarFila(Fila, O)
            Lista.Add(O)
        Next

    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow,
                                  ByRef O As tipo_producto_calculo)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
#End Region

#Region "FillBytipo_producto_calculo"
    Public Sub FillBytipo_producto_calculo(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                ' The id is bound through the ?id parameter. If no row matches, the instance keeps
                ' whatever field values it already had.
                .CommandText = "SELECT " + CAMPOS + " FROM " & tabla & " " & prefijo & vbCrLf &
                " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim adapter = New MySqlDataAdapter(cmd)
                Dim Dt = New DataTable
                adapter.Fill(Dt)
                ' Only the first row is copied, which is enough when id is unique.
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
#End Region

    Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' Whatever dbTABLAS.Insert returns replaces this object's id, and the same value is
        ' returned.
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function
    Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim id_insertUpdate As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' Only a positive result replaces id. Otherwise the existing id is kept and returned
        ' unchanged.
        If id_insertUpdate > 0 Then
            Me.id = id_insertUpdate
        End If
        Return Me.id
    End Function
    Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Built in the field initializer with a reference to this instance, so it exists before the
    ''' constructor body calls dbTABLAS.Nuevo.
    ''' </summary>
    Private _adicional As New adicional(Me)
    Function getAdicional(nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
    Sub setAdicional(nombreAdicional As String, valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Sub setAdicional(nombreAdicional As String, valores As String())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Function hasAdicional(nombreAdicional As String, unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function

    ''' <summary>
    ''' Unlike the other setting-name properties, this one is Shared, so it can be read without an
    ''' instance.
    ''' </summary>
    Shared ReadOnly Property vNombreAdicIdentificador As String
        Get
            Return "identificador"
        End Get
    End Property
    ReadOnly Property vIdentificador As String
        Get
            Return getAdicional(vNombreAdicIdentificador)
        End Get
    End Property


    ReadOnly Property vNombreAdicDefinePrecio As String
        Get
            Return "define_precio"
        End Get
    End Property
    ReadOnly Property vDefinePrecio As Boolean
        Get
            ' True only when the stored value is exactly "1". A missing setting or any other text
            ' gives False.
            Return getAdicional(vNombreAdicDefinePrecio) = "1"
        End Get
    End Property

    ReadOnly Property vDescripcionCompleta As String
        Get
            ' The comparison ignores case, so "Otro" and "OTRO" both match. tipo must not be
            ' Nothing here. For example, descripcion "Flete extra" with formacalculo "Importe" and
            ' tipo "Otro" gives "Flete extra(Importe)", with no space before the parenthesis.
            If Me.tipo.ToLower = "otro" Then
                Return Me.descripcion & "(" & Me.formacalculo & ")"
            Else
                Return Me.descripcion

            End If

        End Get
    End Property
    ''' <summary>
    ''' Declared without a type, so it returns Object. Spaces become underscores, so "Flete
    ''' extra(Importe)" becomes "Flete_extra(Importe)".
    ''' </summary>
    ReadOnly Property vDescripcionCompletaColumna
        Get
            Return Me.vDescripcionCompleta.Replace(" ", "_")
        End Get
    End Property

    ReadOnly Property vNombreAdicProrrateable As String
        Get
            Return "prorrateable"
        End Get
    End Property
    ReadOnly Property vEsProrrateable As Boolean
        Get
            ' As with vDefinePrecio, only the exact value "1" counts as True.
            Return getAdicional(vNombreAdicProrrateable) = "1"
        End Get
    End Property

End Class
