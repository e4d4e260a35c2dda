' Adds a row-state character and two related objects that load on first read and are then cached
' in their backing fields. The card payment is fetched from the database through the session
' connection, and the perception entry is taken from a shared in-memory list.
Partial Public Class tarjeta_cupon_gastos
    Private _EstadoFila As Char
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

	Private _Pago_Tarjeta As pago_tarjeta
	Public Property Pago_Tarjeta As pago_tarjeta
		Get
			' Cached after the first read, so changing pago_tarjeta_id later does not reload it;
			' an id of 0 or less yields an empty object.
			If _Pago_Tarjeta Is Nothing Then
				_Pago_Tarjeta = New pago_tarjeta()
				If pago_tarjeta_id > 0 Then
					_Pago_Tarjeta.FillBypago_tarjeta(pago_tarjeta_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _Pago_Tarjeta
		End Get
		Set(value As pago_tarjeta)
			_Pago_Tarjeta = value
		End Set
	End Property

	Private _Tarjeta_Percepcion As tarjeta_percepcion
	Public Property Tarjeta_Percepcion As tarjeta_percepcion
		Get
			If _Tarjeta_Percepcion Is Nothing Then
				_Tarjeta_Percepcion = New tarjeta_percepcion
				If tarjeta_percepcion_id > 0 Then
					' If the shared list holds no entry with this id, the empty one is kept.
					_Tarjeta_Percepcion = If((From tp As tarjeta_percepcion In ClsEnumerados.Instancia.lst_tarjeta_percepcion Where tp.id = _tarjeta_percepcion_id).FirstOrDefault, _Tarjeta_Percepcion)
				End If
			End If
			Return _Tarjeta_Percepcion
		End Get
		Set(value As tarjeta_percepcion)
			_Tarjeta_Percepcion = value
		End Set
	End Property
End Class
