' Computes read-only summary values for a remito from its line list lst_RemitoLinea, such as
' costs, prices, quantities, package counts and linked purchase orders. It also queries MySQL for
' the next free document numbers. Every property recomputes from the lines each time it is read,
' so it reflects whatever lines are loaded at that moment. Refresh clears the writable public
' state and reloads the remito by id. The numbering functions read the session connection and the
' current branch from ClsVariablesSesion.
Imports MySql.Data.MySqlClient

Partial Public Class remito

    ''' <summary>
    ''' Uses Exists, so the scan stops at the first line whose getDiferenciaLineaNCyRemito is not
    ''' blank; otherwise the result is the empty string.
    ''' </summary>
    Public ReadOnly Property vDiferenciaNCyRemito() As String
        Get

            If lst_RemitoLinea.Exists(Function(x) Not String.IsNullOrWhiteSpace(x.getDiferenciaLineaNCyRemito)) Then
                Return "El Remito difiere de la NC"
            End If
            Return ""

        End Get
    End Property

    ''' <summary>
    ''' Turns the excluir_control_factura flag into "SI" or "NO" text for display.
    ''' </summary>
    Public ReadOnly Property vExcluirControl() As String
        Get

            If excluir_control_factura Then
                Return "SI"
            End If
            Return "NO"

        End Get
    End Property

    ''' <summary>
    ''' The loop exits at the first line with at least one purchase-order link; an empty line list
    ''' yields False.
    ''' </summary>
    Public ReadOnly Property vTieneOrdenCompra As Boolean
        Get
            Dim lTieneOrdenCompra As Boolean = False

            For Each rl_linea In lst_RemitoLinea

                If rl_linea.lst_ordencompra_linea_comprobante_linea.Count > 0 Then
                    lTieneOrdenCompra = True
                    Exit For
                End If

            Next

            Return lTieneOrdenCompra

        End Get
    End Property

    ''' <summary>
    ''' Joins nro_orden of each order returned by vLstOrdenCompra with " | ". For example, orders 15
    ''' and 22 give "15 | 22", and no orders give "".
    ''' </summary>
    Public ReadOnly Property vNroOrdenCompra As String
        Get

            Dim vstr_orden_compra As String = String.Join(" | ", vLstOrdenCompra.Select(Function(x) x.nro_orden))

            Return vstr_orden_compra

        End Get
    End Property

    ''' <summary>
    ''' Flattens the purchase-order links of all lines into their order lines. It then keeps one
    ''' ordencompra per distinct ordencompra_id, in order of first appearance.
    ''' </summary>
    Public ReadOnly Property vLstOrdenCompra() As List(Of ordencompra)
        Get

            Dim lst_ordencompra_linea As New List(Of ordencompra_linea)
            Dim lst_ordencompra As New List(Of ordencompra)

            Dim vListComprobanteLinea As New List(Of ordencompra_linea_comprobante_linea)

            For Each rl In lst_RemitoLinea
                vListComprobanteLinea.AddRange(rl.lst_ordencompra_linea_comprobante_linea)
            Next

            For Each entidad In vListComprobanteLinea
                lst_ordencompra_linea.Add(entidad.Ordencompra_linea)
            Next

            ' Grouping removes duplicates. Links to order lines of orders 7, 7 and 9 produce two
            ' groups, and the order for each group is read from its first order line.
            Dim groupsordencompra_linea = lst_ordencompra_linea.GroupBy(Function(x) x.ordencompra_id, Function(ordencompra_id, elementos) New With {.ordencompra_id = ordencompra_id, .Group = elementos})
            lst_ordencompra = groupsordencompra_linea.Select(Function(x) x.Group.First.Ordencompra).ToList

            Return lst_ordencompra

        End Get
    End Property

    ''' <summary>
    ''' Adds each line's v_CostoLinea; an empty list sums to 0.
    ''' </summary>
    Public ReadOnly Property v_totalCosto() As Decimal
        Get
            Return lst_RemitoLinea.Sum(Function(x) x.v_CostoLinea)
        End Get
    End Property

    ''' <summary>
    ''' The first line alone picks the price source for every line. A stock product id uses
    ''' Producto_Stk.v_PrecioPublico, a product id uses Producto.vPrecioVta, and otherwise the price
    ''' comes from the invoice line. The first two branches add one price per line without
    ''' multiplying by cantidad.
    ''' </summary>
    Public ReadOnly Property v_totalPrecio() As Decimal
        Get
            If lst_RemitoLinea.Count > 0 Then
                If lst_RemitoLinea.First.producto_stk_id > 0 Then
                    Return lst_RemitoLinea.Sum(Function(rl) rl.Producto_Stk.v_PrecioPublico)
                ElseIf lst_RemitoLinea.First.producto_id > 0 Then
                    Return lst_RemitoLinea.Sum(Function(rl) rl.Producto.vPrecioVta)
                Else
                    ' Lines without an invoice line id drop out. The rest are grouped so that each
                    ' invoice line is priced once and then scaled by how many remito lines point
                    ' to it.
                    Dim groupsProdLinea = lst_RemitoLinea.
                        Where(Function(rl) rl.factura_linea_id > 0).
                        GroupBy(Function(rl) rl.factura_linea_id, Function(factura_linea_id, elementos) New With {.factura_linea_id = factura_linea_id, .Group = elementos})

                    ' The unit price is the invoice subtotal divided by its cantidad. For example,
                    ' subtotal 300 with cantidad 3 and two remito lines gives 100 * 2 = 200. The
                    ' total is rounded to 2 decimals.
                    Return Math.Round(groupsProdLinea.Select(Function(x) (x.Group.First.Factura_Linea.v_Subtotal / x.Group.First.Factura_Linea.cantidad) * x.Group.Count()).Sum(), 2)
                End If
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Accumulates each line's vCostoEstrategicoPesosSubtotal; no lines gives 0.
    ''' </summary>
    Public ReadOnly Property vTotalCostoEstrategicoPesos() As Decimal
        Get
            Dim total As Decimal = 0
            For Each lRL In lst_RemitoLinea
                total += lRL.vCostoEstrategicoPesosSubtotal
            Next
            Return total
        End Get
    End Property

    ''' <summary>
    ''' Unlike v_totalCosto, this multiplies the stock product cost by line quantity. Cost 10 with
    ''' cantidad 3 plus cost 5 with cantidad 2 gives 40. A list that is Nothing or empty gives 0.
    ''' </summary>
    Public ReadOnly Property v_SumaCostos() As Decimal
        Get
            If Not lst_RemitoLinea Is Nothing AndAlso lst_RemitoLinea.Count <> 0 Then
                Return lst_RemitoLinea.Sum(Function(rl) rl.Producto_Stk.costo * rl.cantidad)
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Total quantity over all lines; a list that is Nothing or empty gives 0.
    ''' </summary>
    Public ReadOnly Property v_SumaCantidad() As Decimal
        Get
            If Not lst_RemitoLinea Is Nothing AndAlso lst_RemitoLinea.Count <> 0 Then
                Return lst_RemitoLinea.Sum(Function(l) l.cantidad)
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Adds quantity only for lines tied to a product or a stock product (id &gt; 0); lines with
    ''' neither are ignored.
    ''' </summary>
    Public ReadOnly Property v_CantProd() As Decimal
        Get
            If Not lst_RemitoLinea Is Nothing AndAlso lst_RemitoLinea.Count <> 0 Then
                Return lst_RemitoLinea.Where(Function(x) x.producto_id > 0 Or x.producto_stk_id > 0).Sum(Function(l) l.cantidad)
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Counts distinct vNroBolsa values, so several lines in the same bag count as one package.
    ''' </summary>
    Public ReadOnly Property v_CantBultos() As Decimal
        Get
            If Not lst_RemitoLinea Is Nothing AndAlso lst_RemitoLinea.Count <> 0 Then
                Dim cantBolsasDist = lst_RemitoLinea.GroupBy(Function(rl) rl.vNroBolsa).Count()
                Return cantBolsasDist
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Builds text such as "2A-1B". For each distinct vCodBolsa it writes the number of distinct
    ''' bags with that code, then the code, separated by "-".
    ''' </summary>
    Public ReadOnly Property vStrTipoBulto() As String
        Get
            Dim lStrTipoBulto As String = ""
            If Not lst_RemitoLinea Is Nothing AndAlso lst_RemitoLinea.Count <> 0 Then
                Dim groups = lst_RemitoLinea.
                GroupBy(Function(l) l.vCodBolsa, Function(vCodBolsa, b) New With {.vCodBolsa = vCodBolsa, .Group = b}).
                Select(Function(x) x.Group).
                ToList
                For Each groupBolsa In groups
                    ' For example, code A on bags 1, 1 and 2 plus code B on bag 3 appends "2A-"
                    ' and then "1B-".
                    lStrTipoBulto = lStrTipoBulto & groupBolsa.GroupBy(Function(x) x.vNroBolsa).Count() & groupBolsa.First.vCodBolsa & "-"
                Next
                ' Removes the trailing separator left by the loop. This point is only reached when
                ' at least one group was appended, so the string is not empty.
                If CStr(lStrTipoBulto.Last) = "-" Then : lStrTipoBulto = lStrTipoBulto.Remove(lStrTipoBulto.Length - 1) : End If
            End If
            Return lStrTipoBulto
        End Get
    End Property

    ''' <summary>
    ''' Uses the same first-line rule as v_totalPrecio but reads v_CostoVariable. There is no
    ''' Producto branch, so lines carrying only producto_id fall through to the invoice-derived
    ''' value.
    ''' </summary>
    Public ReadOnly Property v_costo_prod_st() As Decimal
        Get
            If lst_RemitoLinea.Count > 0 Then
                If lst_RemitoLinea.First.producto_stk_id > 0 Then
                    Return lst_RemitoLinea.Sum(Function(rl) rl.Producto_Stk.v_CostoVariable)
                Else
                    Dim groupsProdLinea = lst_RemitoLinea.
                        Where(Function(rl) rl.factura_linea_id > 0).
                        GroupBy(Function(rl) rl.factura_linea_id, Function(factura_linea_id, elementos) New With {.factura_linea_id = factura_linea_id, .Group = elementos})

                    Return Math.Round(groupsProdLinea.Select(Function(x) (x.Group.First.Factura_Linea.v_Subtotal / x.Group.First.Factura_Linea.cantidad) * x.Group.Count()).Sum(), 2)
                End If
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Values each line as Producto.vPrecioVta times cantidad, which needs a Producto on every
    ''' line; no lines gives 0.
    ''' </summary>
    Public ReadOnly Property v_ValorizarRemito() As Decimal
        Get
            If lst_RemitoLinea.Count > 0 Then
                Return lst_RemitoLinea.Select(Function(l) l.Producto.vPrecioVta * l.cantidad).Sum
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Adds each line's vImportesAdicionalesPesos.
    ''' </summary>
    Public ReadOnly Property vImportesAdicionalesPesos() As Decimal
        Get
            Return lst_RemitoLinea.Sum(Function(x) x.vImportesAdicionalesPesos)
        End Get
    End Property

    ''' <summary>
    ''' Passes the distinct ids of this remito's lines to FillListByVNLFactOrRemLineaIds with the
    ''' session connection. It returns the first remito found, or a new empty remito when the list
    ''' is empty.
    ''' </summary>
    Public ReadOnly Property RemitoVNL() As remito
        Get
            Dim lstFiltroElementos = lst_RemitoLinea.Select(Function(rl) rl.id).Distinct.Distinct.ToList
            Dim lstRemito = FillListByVNLFactOrRemLineaIds(lstFiltroElementos, False, ClsVariablesSesion.Instancia.getConn)

            If lstRemito.Any Then : Return lstRemito.First : Else : Return New remito : End If
        End Get
    End Property

    Public Sub Refresh()
        ' id is saved first because the loop below may set it to Nothing if it is a public
        ' writable property, and FillByremito needs it to reload.
        Dim lId As Integer = id
        For Each prop As System.Reflection.PropertyInfo In Me.GetType().GetProperties()
            ' CanWrite skips the read-only computed properties of this class; each public setter
            ' gets Nothing.
            If prop.CanWrite AndAlso prop.GetSetMethod().IsPublic Then
                prop.SetValue(Me, Nothing, Nothing)
            End If
        Next
        FillByremito(lId, ClsVariablesSesion.Instancia.getConn)
    End Sub

    ''' <summary>
    ''' Next remito number: the part of num_remito after the first '-' is converted to an unsigned
    ''' integer, and the result is the maximum plus 1. For example, "0003-00000125" gives 126. When
    ''' no row matches, the result is 1.
    ''' </summary>
    Public Function ReturnLastNro(Optional pto_vta_id As Integer = 0, Optional esRemitoNFU As Boolean = False) As Integer
        Using cmd As New MySqlCommand
            With cmd
                .Connection = ClsVariablesSesion.Instancia.getConn
                .CommandText = "SELECT IFNULL(MAX(CONVERT(RIGHT(num_remito, LENGTH(num_remito) - LOCATE('-', num_remito)),UNSIGNED INTEGER))+1,1) AS nuevo " & vbCrLf &
                               " FROM remito " & vbCrLf &
                               " WHERE 1=1 "
                ' A set origin entity wins unless the remito is NFU. NFU remitos filter by the
                ' session branch as destination, and all other remitos filter by it as origin.
                If entidad_origen_id > 0 AndAlso Not esRemitoNFU Then
                    .CommandText &= " AND entidad_origen_id=?entidad_origen_id"
                    .Parameters.AddWithValue("?entidad_origen_id", entidad_origen_id)
                ElseIf esRemitoNFU Then
                    .CommandText &= " AND sucursal_destino_id = ?sucursal_id "
                    .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                Else
                    .CommandText &= " AND sucursal_origen_id = ?sucursal_id "
                    .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                End If
                ' A pto_vta_id of 0 (the default) leaves the sales point unfiltered.
                If pto_vta_id > 0 Then
                    .CommandText &= " AND pto_vta_id=?pto_vta_id"
                    .Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
                End If
                ' The NFU number series only counts remitos whose tipo is 'NFU'.
                If esRemitoNFU Then
                    .CommandText &= " AND tipo = 'NFU'"
                End If
                Return CInt(.ExecuteScalar())
            End With
        End Using
    End Function

    ''' <summary>
    ''' Replenishment series: only remitos whose origin and destination are both the session branch
    ''' and that have no origin or destination entity. It uses the same parse-and-increment rule.
    ''' </summary>
    Public Function ReturnLastNroReposicion() As Integer
        Using cmd As New MySqlCommand
            cmd.Connection = ClsVariablesSesion.Instancia.getConn
            cmd.CommandText = "SELECT IFNULL(MAX(CONVERT(RIGHT(num_remito, LENGTH(num_remito) - LOCATE('-', num_remito)),UNSIGNED INTEGER))+1,1) AS nuevo " & vbCrLf &
                              " FROM remito " & vbCrLf &
                              " WHERE sucursal_origen_id = ?sucursal_id AND sucursal_destino_id = ?sucursal_id  AND ISNULL(entidad_destino_id) AND ISNULL(entidad_origen_id) "
            With cmd
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                Return CInt(.ExecuteScalar())
            End With
        End Using
    End Function

    ''' <summary>
    ''' Reads the last 8 characters of num_remito as the number, limited to the sales point and to
    ''' rows whose first 4 characters equal the branch nro. For example, "0002-00000045" gives 46;
    ''' no rows give 1.
    ''' </summary>
    Public Function ReturnLastNroRemitoVNL(pto_vta_id As Integer) As Integer
        Using cmd As New MySqlCommand
            cmd.Connection = ClsVariablesSesion.Instancia.getConn
            cmd.CommandText = "SELECT IFNULL(MAX(RIGHT(num_remito, 8)),0)+1  AS nuevo " & vbCrLf &
                              " FROM remito " & vbCrLf &
                              " WHERE pto_vta_id = ?pto_vta_id AND  LEFT(num_remito, 4) = ?NroSucursal "
            With cmd
                .Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
                .Parameters.AddWithValue("?NroSucursal", ClsVariablesSesion.Instancia.Sucursal.nro)
                Return CInt(.ExecuteScalar())
            End With
        End Using
    End Function

    ''' <summary>
    ''' Act numbers use the last 8 characters of nro_acta among remitos received by the session
    ''' branch, returning the maximum plus 1, or 1 when there are none.
    ''' </summary>
    Public Function ReturnLastNroActaMercaderia() As Integer
        Using cmd As New MySqlCommand
            cmd.Connection = ClsVariablesSesion.Instancia.getConn
            cmd.CommandText = "SELECT IFNULL(MAX(RIGHT(nro_acta, 8)),0)+1  AS nuevo " & vbCrLf &
                              " FROM remito " & vbCrLf &
                              " WHERE sucursal_destino_id = ?sucursal_id "
            With cmd
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                Return CInt(.ExecuteScalar())
            End With
        End Using
    End Function
End Class
