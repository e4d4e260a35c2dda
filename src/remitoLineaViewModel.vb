''' <summary>
''' Turns rows of a DataTable into a list of delivery-note line objects that carry ids, quantities,
''' codes, costs and deposit names for display. The shared list function creates one instance per
''' row, in row order, and hands each to the private row loader, which fills only a subset of the
''' properties. A column that is missing, holds DBNull or fails to convert leaves its property at 0
''' or an empty string instead of raising an error. Every property the loader does not read keeps
''' its initializer, so deposit ids and names, pedido quantities and most ids stay 0 or empty.
''' </summary>
Public Class remitoLineaViewModel
    Public Property factura_linea_id As Integer = 0
    Public Property deposito_origen_id As Integer = 0
    Public Property deposito_destino_id As Integer = 0
    Public Property pedido_linea_id As Integer = 0
    Public Property producto_id As Integer = 0
    Public Property producto_stk_id As Integer = 0
    Public Property gasto_tipo_id As Integer = 0

    Public Property cantidad As Decimal = 0
    Public Property v_cantidad_recibida As Decimal = 0
    Public Property CantidadPendienteEnPedidoLinea As Decimal = 0
    Public Property CantidadPedidoLinea As Decimal = 0 'Cantidad pendiente de ingreso de la linea de pedido a proveedor
    Public Property cod_bar As String = ""
    ''' <summary>
    ''' Unlike cod_bar, this has no initializer and starts as Nothing; the row loader never sets it,
    ''' and the same is true of v_CodProducto.
    ''' </summary>
    Public Property CodigoBarra As String
    Public Property descripcion As String = ""

    Public Property costoUnitario As Decimal = 0
    Public Property costoTotal As Decimal = 0
    Public Property precioVenta As Decimal = 0
    Public Property DepositoDestinoNombre As String = ""
    Public Property DepositoOrigenNombre As String = ""
    ''' <summary>
    ''' Each instance gets its own new list and remito_linea object, so instances share no line
    ''' data; the row loader leaves both untouched.
    ''' </summary>
    Public Property lstRemitoLinea As List(Of remito_linea) = New List(Of remito_linea)
    Public Property RemitoLinea As remito_linea = New remito_linea


    Public Property codigo As String = ""
    Public Property nroFactura As String = ""

    Public Property v_CodigoBarra As String = ""
    Public Property vDescripcionCompleta As String = ""
    Public Property v_CantidadPendienteFacturaLinea As Decimal = 0
    Public Property v_CodProducto As String
    Public Property v_CantPendienteIngr As Decimal = 0
    Public Property vCodBarProvCatalogo As String = ""
    Public Property vAdicOrden As String = ""

    ''' <summary>
    ''' An empty table yields an empty list, never Nothing, while a Nothing table throws on Dt.Rows;
    ''' Dt is declared ByRef but is not reassigned.
    ''' </summary>
    Public Shared Function CargarListaremitoLineaViewModel(ByRef Dt As DataTable) As List(Of remitoLineaViewModel)
        Dim lstLineas As List(Of remitoLineaViewModel) = New List(Of remitoLineaViewModel)

        If Dt.Rows.Count > 0 Then
            For Each fila As DataRow In Dt.Rows
                Dim lineaViewModel As remitoLineaViewModel = New remitoLineaViewModel

                CargarFilaremitoLineaViewModel(fila, lineaViewModel)
                lstLineas.Add(lineaViewModel)
            Next

        End If

        Return lstLineas

    End Function

    ''' <summary>
    ''' Each column sits in its own Try, so a column absent from the query only zeroes or blanks
    ''' that one field and the remaining columns still load.
    ''' </summary>
    Private Shared Sub CargarFilaremitoLineaViewModel(ByRef Fila As DataRow, ByRef O As remitoLineaViewModel)


        Try
            If Fila("cantidad") IsNot DBNull.Value Then
                ' A value that cannot convert, such as the text "abc", reaches the Catch and
                ' becomes 0; conversion of text depends on the current culture.
                O.cantidad = CDec(Fila("cantidad"))
            Else
                O.cantidad = 0
            End If
        Catch ex As Exception
            O.cantidad = 0
        End Try

        Try
            If Fila("codigo") IsNot DBNull.Value Then
                ' The product code is copied into v_CodigoBarra as well, so v_CodigoBarra mirrors
                ' codigo rather than cod_bar or CodigoBarra.
                O.codigo = CStr(Fila("codigo"))
                O.v_CodigoBarra = CStr(Fila("codigo"))
            Else
                O.codigo = ""
                O.v_CodigoBarra = ""
            End If
        Catch ex As Exception
            O.codigo = ""
            O.v_CodigoBarra = ""
        End Try

        Try
            If Fila("descripcion") IsNot DBNull.Value Then
                ' vDescripcionCompleta receives the same text as descripcion; nothing is added to
                ' form a longer description.
                O.descripcion = CStr(Fila("descripcion"))
                O.vDescripcionCompleta = CStr(Fila("descripcion"))
            Else
                O.descripcion = ""
                O.vDescripcionCompleta = ""
            End If
        Catch ex As Exception
            O.descripcion = ""
            O.vDescripcionCompleta = ""
        End Try

        Try
            If Fila("producto_stk_id") IsNot DBNull.Value Then
                ' CInt rounds fractional values to the nearest even integer, so 2.5 loads as 2 and
                ' 3.5 as 4.
                O.producto_stk_id = CInt(Fila("producto_stk_id"))
            Else
                O.producto_stk_id = 0
            End If
        Catch ex As Exception
            O.producto_stk_id = 0
        End Try

        Try
            If Fila("costoUnitario") IsNot DBNull.Value Then
                O.costoUnitario = CDec(Fila("costoUnitario"))
            Else
                O.costoUnitario = 0
            End If
        Catch ex As Exception
            O.costoUnitario = 0
        End Try

        Try
            If Fila("costoTotal") IsNot DBNull.Value Then
                O.costoTotal = CDec(Fila("costoTotal"))
            Else
                O.costoTotal = 0
            End If
        Catch ex As Exception
            O.costoTotal = 0
        End Try

        Try
            If Fila("precioVenta") IsNot DBNull.Value Then
                O.precioVenta = CDec(Fila("precioVenta"))
            Else
                O.precioVenta = 0
            End If
        Catch ex As Exception
            O.precioVenta = 0
        End Try

        Try
            If Fila("nroFactura") IsNot DBNull.Value Then
                O.nroFactura = CStr(Fila("nroFactura"))
            Else
                O.nroFactura = ""
            End If
        Catch ex As Exception
            O.nroFactura = ""
        End Try

        Try
            If Fila("nroFactura") IsNot DBNull.Value Then
                O.nroFactura = CStr(Fila("nroFactura"))
            Else
                O.nroFactura = ""
            End If
        Catch ex As Exception
            O.nroFactura = ""
        End Try

        Try
            If Fila("v_CantidadPendienteFacturaLinea") IsNot DBNull.Value Then
                O.v_CantidadPendienteFacturaLinea = CDec(Fila("v_CantidadPendienteFacturaLinea"))
            Else
                O.v_CantidadPendienteFacturaLinea = 0
            End If
        Catch ex As Exception
            O.v_CantidadPendienteFacturaLinea = 0
        End Try

        Try
            If Fila("v_CantPendienteIngr") IsNot DBNull.Value Then
                O.v_CantPendienteIngr = CDec(Fila("v_CantPendienteIngr"))
            Else
                O.v_CantPendienteIngr = 0
            End If
        Catch ex As Exception
            O.v_CantPendienteIngr = 0
        End Try

        Try
            ' This column is read only for vCodBarProvCatalogo and never fills cod_bar or the
            ' other barcode properties.
            If Fila("vCodBarProvCatalogo") IsNot DBNull.Value Then
                O.vCodBarProvCatalogo = CStr(Fila("vCodBarProvCatalogo"))
            Else
                O.vCodBarProvCatalogo = ""
            End If
        Catch ex As Exception
            O.vCodBarProvCatalogo = ""
        End Try

    End Sub


End Class
