' Extends prepago_tarjeta with named additional values, all read and written through the
' _adicional member, plus derived read-only properties. The posnet id comes from one of those
' values, the card name from a database lookup on tarjeta_cobro_id, and the lot/coupon label from
' lote and cupon.
Imports MySql.Data.MySqlClient

Partial Public Class prepago_tarjeta

    Public Function getAdicional(ByVal nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function

    Public Function getAdicionales(ByVal nombreAdicional As String) As List(Of String)
        Return _adicional.getAdicionales(nombreAdicional)
    End Function

    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub

    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores() As String)
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub

    Public Function hasAdicional(ByVal nombreAdicional As String, ByVal unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function

    Public Function vLstNombresAdicionales() As List(Of String)
        Return _adicional.vLstNombresAdicionales()
    End Function

    ''' <summary>
    ''' Shared key, so callers can read or set the posnet id through setAdicional without repeating
    ''' the literal.
    ''' </summary>
    Public Shared ReadOnly Property vNombreAdicPosnetId As String
        Get
            Return "posnet_id"
        End Get
    End Property
    Public ReadOnly Property vAdicPosnetId As Integer
        Get
            Dim strId As String = getAdicional(vNombreAdicPosnetId)
            ' Text such as "42" gives 42; non-numeric text gives 0.
            If IsNumeric(strId) Then
                Return CInt(strId)
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property v_TarjetaNombre As String
        Get
            Dim v_tarjeta_cobro As New tarjeta_cobro
            ' Runs a fill on the session connection each time the property is read.
            v_tarjeta_cobro.FillBytarjeta_cobro(tarjeta_cobro_id, ClsVariablesSesion.Instancia.getConn)
            ' A tarjeta_id of zero or less counts as no card, giving an empty name.
            If v_tarjeta_cobro.tarjeta_id > 0 Then
                Return v_tarjeta_cobro.Tarjeta.nombre
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property v_cuponLote As String
        Get
            ' With lote 3 and cupon 15 this returns "3/15"; a cupon of zero or less gives an empty
            ' string.
            If cupon > 0 Then
                Return lote & "/" & cupon
            Else
                Return ""
            End If
        End Get
    End Property
End Class
