' Adds named extra values stored through a modEntities.adicional helper bound to this object. It
' also adds a case-insensitive check against the "|"-separated "aplicable" list, which is also
' exposed as the default indexer. Read-only values are taken from Moneda, and the profit tier is
' chosen for a given quantity.
Partial Public Class material
	#Region " Adicionales "
	Private _adicional As New modEntities.adicional(Me)
	Public Function getAdicional(ByVal nombreAdicional As String) As String
		getAdicional = _adicional.getAdicional(nombreAdicional)
	End Function
	Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As String)
		_adicional.setAdicional(nombreAdicional, valor)
	End Sub
	Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores As String())
		_adicional.setAdicional(nombreAdicional, valores)
	End Sub
	Public Function hasAdicional(ByVal nombreAdicional As String, ByVal unValor As String) As Boolean
		hasAdicional = _adicional.hasAdicional(nombreAdicional, unValor)
	End Function
	Public Shared ReadOnly Property vNombreAdicAplicable() As String
		Get
			Return "aplicable"
		End Get
	End Property

	Public ReadOnly Property vLstAplicables() As List(Of String)
		Get
			' Example: a stored value "venta|Compra" becomes ["VENTA", "COMPRA"], so
			' vAplicaA("compra") returns True.
			Return getAdicional(vNombreAdicAplicable).ToUpper().Split("|"c).ToList()
		End Get
	End Property
	Public ReadOnly Property vAplicables() As String
		Get
			Return getAdicional(vNombreAdicAplicable)
		End Get
	End Property
	Default Public ReadOnly Property vAplicaA(operacionAplica As String) As Boolean
		Get
			Return vLstAplicables.Contains(operacionAplica.ToUpper())
		End Get
	End Property
	#End Region
	#Region "Propiedades Nuevas"
	Public ReadOnly Property v_Precio() As Decimal
		Get
			Return Moneda.v_cotizacion
		End Get
	End Property
	Public ReadOnly Property v_moneda() As String
		Get
			Return Moneda.SimbNom
		End Get
	End Property
	Public ReadOnly Property v_cotizacion() As Decimal
		Get
			Return Moneda.v_cotizacion
		End Get
	End Property
	Public ReadOnly Property vUtilidadAplicable(ByVal cantidad As Decimal) As material_utilidad
		Get
			Dim utilidadAplicable As material_utilidad
			' Sorting by cantidad_hasta makes Find return the tier with the smallest upper bound
			' covering the quantity. With tiers up to 10 and 50, a quantity of 20 gets the 50
			' tier. A quantity of 60 gets none, which yields a new empty material_utilidad instead
			' of Nothing.
			utilidadAplicable = lst_MaterialUtilidad.OrderBy(Function(x) x.cantidad_hasta).ToList.Find(Function(x) x.cantidad_hasta >= cantidad)
			If utilidadAplicable IsNot Nothing Then
				Return utilidadAplicable
			End If
			Return New modEntities.material_utilidad()
		End Get
	End Property


	#End Region

End Class
