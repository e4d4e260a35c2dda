Imports MySql.Data.MySqlClient
Imports modFunciones

''' <summary>
''' A past value of a price component of a product (see producto_calculo), as it stood at fechahora;
''' producto.ObtenerPrecioFinalHistorico rebuilds the price from these rows.
''' </summary>
Public Class producto_calculo_historico
    Public Property id As Integer
    Public Property producto_id As Integer
    Public Property tipo_producto_calculo_id As Integer
    Public Property proveedor_id As Integer
    Public Property empresa_id As Integer
    Public Property moneda_id As Integer
    Public Property lista_precio_id As Integer
    Public Property importe As Decimal
    Public Property texto As String
    Public Property fechahora As Date
    Public Property EstadoFila As Char
    Private _Tipo_Producto_Calculo As tipo_producto_calculo
    ''' <summary>
    ''' Resolved once and then cached: first from the shared list in ClsEnumerados, then from the
    ''' database with the session connection. With tipo_producto_calculo_id at zero or below, an
    ''' empty tipo_producto_calculo is kept, so the getter does not return Nothing unless Nothing
    ''' was set.
    ''' </summary>
    Public Property Tipo_Producto_Calculo As tipo_producto_calculo
        Get
            If _Tipo_Producto_Calculo Is Nothing Then
                _Tipo_Producto_Calculo = ClsEnumerados.Instancia.lstTipoProductoCalculo.Find(Function(x) x.id = tipo_producto_calculo_id)
                If _Tipo_Producto_Calculo Is Nothing Then
                    ' A type added after the list was loaded is read from the database.
                    _Tipo_Producto_Calculo = New tipo_producto_calculo
                    ' Changing tipo_producto_calculo_id after the first read does not refresh the
                    ' cached object; only the setter replaces it.
                    If tipo_producto_calculo_id > 0 Then _Tipo_Producto_Calculo.FillBytipo_producto_calculo(tipo_producto_calculo_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Tipo_Producto_Calculo
        End Get
        Set(value As tipo_producto_calculo)
            _Tipo_Producto_Calculo = value
        End Set
    End Property
    Private _Moneda As moneda
    Public Property Moneda As moneda
        Get
            ' Unlike Tipo_Producto_Calculo, there is no database fallback. A moneda_id missing
            ' from lst_Moneda gives an empty moneda that stays cached.
            If _Moneda Is Nothing Then
                _Moneda = ClsEnumerados.Instancia.lst_Moneda.Find(Function(x) x.id = moneda_id)
                If _Moneda Is Nothing Then _Moneda = New moneda
            End If
            Return _Moneda
        End Get
        Set(value As moneda)
            _Moneda = value
        End Set
    End Property
    Public ReadOnly Property vImportePeso As Decimal
        Get
            ' Recomputed on every read from importe and the cached Moneda, so later changes to
            ' importe show up at once.
            Return Moneda.Cotizar(importe)
        End Get
    End Property

    ''' <summary>
    ''' The table name is used only by the constructor here; rows of this class are read elsewhere.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "producto_calculo_historico"
        End Get
    End Property

    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
End Class
