' Holds one row of the remito table plus its list of remito_linea objects, and works out totals,
' quantities and package summaries from that list each time one is read. Most computed properties
' walk lst_RemitoLinea and follow each line's related product, stock product or invoice line, so
' the list and those relations must be loaded before reading them. The ReturnLastNro functions
' query the remito table through the session connection and return the next number within a given
' scope. Refresh clears the object and reloads it by id, and FillListByRemitosVNL builds a list of
' records for a date range.
Imports MySql.Data.MySqlClient

Partial Public Class remito
    Inherits fbBaseBDD
    Implements IComparable, IRemito, IPtoVta

    Public Property id As Integer Implements IId.id
    Public Property num_remito As String Implements IRemito.num_remito
    Public Property fechahora As DateTime Implements IRemito.fechahora
    Public Property pertenece As String Implements IRemito.pertenece
    Public Property sucursal_origen_id As Integer Implements IRemito.sucursal_origen_id
    Public Property sucursal_destino_id As Integer Implements IRemito.sucursal_destino_id
    Public Property entidad_origen_id As Integer Implements IRemito.entidad_origen_id
    Public Property entidad_destino_id As Integer Implements IRemito.entidad_destino_id
    Public Property pto_vta_id As Integer Implements IRemito.pto_vta_id
    Public Property tipo As String Implements IRemito.tipo
    Public Property nro_acta As String Implements IRemito.nro_acta
    '----------------------LISTA REMITO LINEAS
    Public Property lst_RemitoLinea As List(Of remito_linea) Implements IRemito.lst_RemitoLinea
    Protected Shared ReadOnly Property CAMPOS As String

    ''' <summary>
    ''' Collects the purchase-order link rows of every line and maps each one to its
    ''' ordencompra_linea. It then keeps one Ordencompra per ordencompra_id, so an order reached by
    ''' several lines appears only once. A Nothing line list throws here.
    ''' </summary>
    Public ReadOnly Property vLstOrdenCompra As List(Of ordencompra)
        Get
            Dim lst_OC_linea As New List(Of ordencompra_linea)
            Dim lstOC = New List(Of ordencompra)
            Dim lstOCLL = New List(Of ordencompra_linea_comprobante_linea)
            For Each rl As remito_linea In lst_RemitoLinea
                lstOCLL.AddRange(rl.lst_ordencompra_linea_comprobante_linea)
            Next
            For Each ocll In lstOCLL
                lst_OC_linea.Add(ocll.Ordencompra_linea)
            Next


            ' Groups by ordencompra_id and takes the order of the first line in each group; for
            ' example, lines with order ids 5, 5 and 7 give two orders.
            lstOC = lst_OC_linea.GroupBy(Function(x) x.ordencompra_id,
                                         Function(ordencompra_id, gr) New With {.ordencompra_id = ordencompra_id,
                                         .Group = gr}).Select(Function(x) x.Group.First.Ordencompra).ToList


            Return lstOC
        End Get
    End Property

    Public ReadOnly Property v_totalCosto As Decimal
        Get
            Return lst_RemitoLinea.Sum(Function(x) x.v_CostoLinea)
        End Get
    End Property
    ''' <summary>
    ''' The pricing branch is chosen from the first line alone, and every line is then priced that
    ''' way. Stock-product and product prices are summed once per line and are not multiplied by
    ''' cantidad.
    ''' </summary>
    Public ReadOnly Property v_totalPrecio As Decimal 'PRECIO DE VTA
        Get
            If lst_RemitoLinea.Count > 0 Then
                If lst_RemitoLinea.First.producto_stk_id > 0 Then
                    Return lst_RemitoLinea.Sum(Function(rl) rl.Producto_Stk.v_PrecioPublico)
                ElseIf lst_RemitoLinea.First.producto_id > 0 Then
                    Return lst_RemitoLinea.Sum(Function(rl) rl.Producto.vPrecioVta)
                Else 'Si no tiene producto es que es una linea de factura
                    ' For invoice lines, remito lines are grouped by factura_linea_id and each
                    ' group counts unit price times the number of remito lines in it. For example,
                    ' a subtotal of 300 over cantidad 3, with two remito lines, gives 100 × 2 =
                    ' 200. Lines whose factura_linea_id is 0 are left out.
                    Dim linea_aux = lst_RemitoLinea.Where(Function(rl) rl.factura_linea_id > 0).
                       GroupBy(Function(rl) rl.factura_linea_id, Function(factura_linea_id, gr) New With {.factura_linea_id = factura_linea_id, .Group = gr}).
                       Select(Function(x) x.Group.First.Factura_Linea.v_Subtotal / x.Group.First.Factura_Linea.cantidad * x.Group.Count)
                    Return Math.Round(linea_aux.Sum, 2)
                End If
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property vTotalCostoEstrategicoPesos As Decimal
        Get
            Dim val As Decimal = 0
            For Each rl In lst_RemitoLinea
                val += rl.vCostoEstrategicoPesosSubtotal
            Next
            Return val
        End Get
    End Property
    ''' <summary>
    ''' Stock-product cost times cantidad, summed over all lines; a Nothing or empty list gives 0.
    ''' For example, costs 10 and 4 with quantities 2 and 3 give 32.
    ''' </summary>
    Public ReadOnly Property v_SumaCostos As Decimal
        Get
            If Not Me.lst_RemitoLinea Is Nothing Then
                If Me.lst_RemitoLinea.Count <> 0 Then
                    Return Me.lst_RemitoLinea.Sum(Function(rl) rl.Producto_Stk.costo * rl.cantidad)
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property v_SumaCantidad As Decimal
        Get
            If Not Me.lst_RemitoLinea Is Nothing Then
                If Me.lst_RemitoLinea.Count <> 0 Then
                    Return Me.lst_RemitoLinea.Sum(Function(l) l.cantidad)
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Only lines tied to a product or a stock product add their quantities, so lines that point
    ''' only to an invoice line are not counted.
    ''' </summary>
    Public ReadOnly Property v_CantProd As Decimal
        Get
            If Not Me.lst_RemitoLinea Is Nothing Then
                If Me.lst_RemitoLinea.Count <> 0 Then
                    Return Me.lst_RemitoLinea.Where(Function(x) x.producto_id > 0 Or x.producto_stk_id > 0).Sum(Function(l) l.cantidad)
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Counts distinct vNroBolsa values, so lines in bags 1, 1 and 2 give 2 packages.
    ''' </summary>
    Public ReadOnly Property v_CantBultos As Decimal
        Get
            If Not Me.lst_RemitoLinea Is Nothing Then
                If Me.lst_RemitoLinea.Count <> 0 Then
                    Dim cont = Me.lst_RemitoLinea.GroupBy(Function(rl) rl.vNroBolsa)
                    Return cont.Count
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property vStrTipoBulto As String
        Get
            Dim ret As String = ""
            If Not Me.lst_RemitoLinea Is Nothing Then
                If Me.lst_RemitoLinea.Count <> 0 Then
                    ' For each vCodBolsa group, appends the number of distinct bag numbers
                    ' followed by the code and a dash. For example, code A in bags 1 and 2 plus
                    ' code B in bag 3 gives "2A-1B-" before trimming.
                    For Each grupo In Me.lst_RemitoLinea.GroupBy(Function(l) l.vCodBolsa, Function(vCodBolsa, gr) New With {.vCodBolsa = vCodBolsa, .Group = gr}).Select(Function(x) x.Group).ToList
                        ret += grupo.GroupBy(Function(x) x.vNroBolsa).Count & grupo.First.vCodBolsa & "-"
                    Next
                    ' A non-empty list always yields at least one group, so ret is never empty
                    ' here and Last is safe to call; an empty or Nothing list returns "".
                    If ret.Last = "-" Then ret = ret.Remove(ret.Length - 1) 'Elimino el último guión
                End If
            End If
            Return ret
        End Get
    End Property
    ''' <summary>
    ''' Chosen from the first line as well. Stock products sum v_CostoVariable, and every other case
    ''' uses the same invoice-line unit-price calculation as v_totalPrecio. There is no separate
    ''' branch for producto_id.
    ''' </summary>
    Public ReadOnly Property v_costo_prod_st As Decimal
        Get
            If Me.lst_RemitoLinea.Count > 0 Then
                If Me.lst_RemitoLinea.First.producto_stk_id > 0 Then
                    Return Me.lst_RemitoLinea.Sum(Function(rl) rl.Producto_Stk.v_CostoVariable)
                Else
                    Dim linea_aux = lst_RemitoLinea.Where(Function(rl) rl.factura_linea_id > 0).
                        GroupBy(Function(rl) rl.factura_linea_id, Function(factura_linea_id, gr) New With {.factura_linea_id = factura_linea_id, .Group = gr}).
                        Select(Function(x) x.Group.First.Factura_Linea.v_Subtotal / x.Group.First.Factura_Linea.cantidad * x.Group.Count)
                    Return Math.Round(linea_aux.Sum, 2)
                End If
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property v_ValorizarRemito As Decimal 'Valoriza remito a precio público
        Get
            If Me.lst_RemitoLinea.Count > 0 Then
                ' Each line needs its Producto loaded; the sum is sale price times cantidad.
                Return CDec(Me.lst_RemitoLinea.Select(Function(l) l.Producto.vPrecioVta * l.cantidad).Sum)
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property vImportesAdicionalesPesos As Decimal
        Get
            Return Me.lst_RemitoLinea.Sum(Function(x) x.vImportesAdicionalesPesos)
        End Get
    End Property

    Public ReadOnly Property RemitoVNL As remito
        Get
            ' Looks up remitos linked to this one's line ids, passing False, and falls back to a
            ' new empty remito when none are found.
            Dim lst = FillListByVNLFactOrRemLineaIds(Me.lst_RemitoLinea.Select(Function(rl) rl.id).Distinct.Distinct.ToList, False, ClsVariablesSesion.Instancia.getConn)
            Return If(lst.Any, lst.First, New remito)
        End Get
    End Property
    Public Sub Refresh()
        ' The id is kept in a local because the loop below resets every publicly settable
        ' property, id included, and id would drop to 0 before the reload.
        Dim placeholderId = Me.id

        For Each prpi As Reflection.PropertyInfo In Me.GetType.GetProperties
            ' Setting Nothing on a value-type property stores its default, such as 0 or an empty
            ' date.
            If prpi.CanWrite AndAlso prpi.GetSetMethod.IsPublic Then prpi.SetValue(Me, Nothing)
        Next
        FillByremito(placeholderId, ClsVariablesSesion.Instancia.getConn)
    End Sub

    ''' <summary>
    ''' Returns the highest number after the first '-' in num_remito plus 1, or 1 when no row
    ''' matches. For example, "0003-00000125" makes the result 126.
    ''' </summary>
    Public Function ReturnLastNro(Optional pto_vta_id As Integer = 0, Optional esRemitoNFU As Boolean = False) As Integer
        Dim parameter As New MySqlParameter
        Using cmm As New MySqlCommand
            With cmm
                .Connection = ClsVariablesSesion.Instancia.getConn
                .CommandText = "SELECT IFNULL(MAX(CONVERT(RIGHT(num_remito, LENGTH(num_remito) - LOCATE('-', num_remito)),UNSIGNED INTEGER))+1,1) AS nuevo 
 FROM remito 
 WHERE 1=1 "
                ' The scope is chosen here: origin entity when it is set and the remito is not
                ' NFU; the session branch as destination for NFU; otherwise the session branch as
                ' origin.
                If Me.entidad_origen_id > 0 AndAlso Not esRemitoNFU Then
                    .CommandText &= " AND entidad_origen_id=?entidad_origen_id" : .Parameters.AddWithValue("?entidad_origen_id", Me.entidad_origen_id)
                ElseIf esRemitoNFU Then
                    .CommandText &= " AND sucursal_destino_id = ?sucursal_id "
                    .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                Else
                    .CommandText &= " AND sucursal_origen_id = ?sucursal_id "
                    .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                End If
                ' The point-of-sale filter applies only when a positive id is passed, so the
                ' default 0 counts across all points of sale.
                If pto_vta_id > 0 Then .CommandText &= " AND pto_vta_id=?pto_vta_id" : .Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
                If esRemitoNFU Then .CommandText &= " AND tipo = 'NFU'"
                ' ExecuteScalar returns an Object, which is converted to Integer on return.
                Return .ExecuteScalar
            End With
        End Using
    End Function

    ''' <summary>
    ''' Uses the same number extraction as ReturnLastNro. It counts only remitos whose origin and
    ''' destination are both the session branch and that have no origin or destination entity.
    ''' </summary>
    Public Function ReturnLastNroReposicion() As Integer
        Dim parameter As New MySqlParameter
        Using cmm As New MySqlCommand
            With cmm
                .Connection = ClsVariablesSesion.Instancia.getConn
                .CommandText = "SELECT IFNULL(MAX(CONVERT(RIGHT(num_remito, LENGTH(num_remito) - LOCATE('-', num_remito)),UNSIGNED INTEGER))+1,1) AS nuevo 
 FROM remito 
 WHERE sucursal_origen_id = ?sucursal_id AND sucursal_destino_id = ?sucursal_id  AND ISNULL(entidad_destino_id) AND ISNULL(entidad_origen_id) "
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                Return .ExecuteScalar
            End With
        End Using


    End Function

    Public Function ReturnLastNroRemitoVNL(ByVal pto_vta_id As Integer) As Integer
        Dim parameter As New MySqlParameter
        Using cmm As New MySqlCommand
            With cmm
                .Connection = ClsVariablesSesion.Instancia.getConn
                ' Takes the last eight characters of num_remito and returns their maximum plus 1,
                ' or 1 when nothing matches. For example, "0002-00000041" gives 42.
                .CommandText = "SELECT IFNULL(MAX(RIGHT(num_remito, 8)),0)+1  AS nuevo 
 FROM remito 
 WHERE pto_vta_id = ?pto_vta_id AND  LEFT(num_remito, 4) = ?NroSucursal "
                .Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
                .Parameters.AddWithValue("?NroSucursal", ClsVariablesSesion.Instancia.Sucursal.nro)
                Dim anterior = .ExecuteScalar
                Return anterior
            End With
        End Using
    End Function
    Public Function ReturnLastNroActaMercaderia() As Integer
        Dim parameter As New MySqlParameter
        Using cmm As New MySqlCommand
            With cmm
                .Connection = ClsVariablesSesion.Instancia.getConn
                ' Numbers nro_acta the same way, using its last eight characters, scoped to
                ' remitos whose destination is the session branch.
                .CommandText = "SELECT IFNULL(MAX(RIGHT(nro_acta, 8)),0)+1  AS nuevo 
 FROM remito 
 WHERE sucursal_destino_id = ?sucursal_id "
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                Dim anterior = .ExecuteScalar
                Return anterior
            End With
        End Using
    End Function
    Public Shared Function FillListByRemitosVNL(desde As Date, hasta As Date) As List(Of remito)
        Using cmm As New MySqlCommand
            Dim mireturn As New List(Of remito)
            With cmm
                ' DATE() on both sides makes the range whole days and inclusive, so records from
                ' any time on the hasta day are included.
                .CommandText = "SELECT " & remito.CAMPOS & " FROM remito r
 WHERE DATE(fechahora) BETWEEN DATE(?desde) AND DATE(?hasta)"
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)

                .CommandText &= " AND sucursal_origen_id = ?sucursal_origen_id "
                ' The origin branch comes from configuration rather than the session, and the
                ' pertenece filter below narrows it further.
                .Parameters.AddWithValue("?sucursal_origen_id", cfg_Configuracion.Param_ID_SUCURSAL_VNL)

                .CommandText &= " AND pertenece = 'VNL'"

                .CommandText &= " ORDER BY fechahora DESC"
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim dad As New MySqlDataAdapter(cmm)
                Dim dt As New DataTable
                dad.Fill(dt)
                ' Rows are read into a DataTable and turned into remito objects by CargarLista;
                ' the results come newest first.
                Call CargarLista(dt, mireturn)
            End With
            Return mireturn
        End Using
    End Function

End Class
