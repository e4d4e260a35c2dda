Imports System.Reflection

''' <summary>
''' Sales: each sales table makes the round trip through its class (insert, load by its id,
''' update, upsert, full list, delete) on the session's connection.
''' </summary>
Public Class SalesTablasTests
    ''' <summary>
    ''' Drives each sales entity class through its insert, load, update, upsert, list and delete
    ''' methods, mostly by reflection, so one routine serves every table. IdaYVuelta finds methods
    ''' by name and parameter count through Metodo. It checks each write by reading the row back
    ''' into a fresh instance. PorClave does the same for tables keyed by their columns, calling the
    ''' methods late-bound on an Object. The main Fact gathers every table's failure message and
    ''' fails once with all of them. Azar is shared by every test in the class and gives each run
    ''' different column values and keys.
    ''' </summary>
    Private Shared ReadOnly Azar As New Random()

    ''' <summary>
    ''' Returns the first public method, instance or shared, whose name matches ignoring case and
    ''' whose parameter count is exactly the one asked for. It returns Nothing when none matches,
    ''' which callers use to treat InsertUpdate and FillList as optional. The count picks among
    ''' overloads, so asking for Insert with two parameters skips any one-parameter Insert.
    ''' </summary>
    Private Shared Function Metodo(tipo As Type, nombre As String, parametros As Integer) As MethodInfo
        Return tipo.GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static).
            FirstOrDefault(Function(m) String.Equals(m.Name, nombre, StringComparison.OrdinalIgnoreCase) AndAlso m.GetParameters().Length = parametros)
    End Function

    ''' <summary>
    ''' Inserts a row with one column set, loads it by its id, changes the column with Update and
    ''' then with InsertUpdate, finds it in the full list, deletes it and sees that it is gone.
    ''' </summary>
    Private Shared Sub IdaYVuelta(cn As MySqlConnection, tipo As Type, columna As String, Optional cargar As String = Nothing)
        ' Next's upper bound is exclusive, so n runs from 1000 to 99998. The values built from n,
        ' n + 1 and n + 2 all differ, so each assertion can pass only if that step's write reached
        ' the database.
        Dim n = Azar.Next(1000, 99999)
        ' Both properties are looked up by their exact names. A class without id or without the
        ' column gives Nothing here, and the round trip then fails at the first SetValue or
        ' GetValue; the Fact's catch records that failure.
        Dim pCol = tipo.GetProperty(columna), pId = tipo.GetProperty("id")
        ' A String column gets a prefixed value, so k = 5000 gives "v5000". Any other column gets
        ' k converted to the property's own type, so a Decimal column gets 5000D and Assert.Equal
        ' compares values of the same type. The column's type must therefore be String or one
        ' Convert.ChangeType can produce from an Integer.
        Dim valor = Function(k As Integer) If(pCol.PropertyType Is GetType(String), CObj("v" & k), Convert.ChangeType(k, pCol.PropertyType))
        ' The loader defaults to FillBy followed by the class name, e.g. FillByfactura for
        ' factura, and must take the id and the connection. The optional cargar names another
        ' loader, but the Fact never passes it.
        Dim fill = Metodo(tipo, If(cargar, "FillBy" & tipo.Name), 2)
        ' Every read goes into a new instance, so the assertions see what the database holds
        ' rather than the values still set on fila.
        Dim leer = Function(id As Integer)
                       Dim o = Activator.CreateInstance(tipo)
                       fill.Invoke(o, New Object() {id, cn})
                       Return o
                   End Function

        Dim fila = Activator.CreateInstance(tipo)
        pCol.SetValue(fila, valor(n), Nothing)
        ' Insert is called with the connection and Nothing as its second argument. The id read
        ' right after depends on Insert writing the generated key back into fila.
        Metodo(tipo, "Insert", 2).Invoke(fila, New Object() {cn, Nothing})
        Dim nuevoId = CInt(pId.GetValue(fila, Nothing))
        ' A positive id is the only sign that Insert stored its key on the object.
        Assert.True(nuevoId > 0, tipo.Name & ": the new id")
        Assert.Equal(valor(n), pCol.GetValue(leer(nuevoId), Nothing))

        pCol.SetValue(fila, valor(n + 1), Nothing)
        Metodo(tipo, "Update", 2).Invoke(fila, New Object() {cn, Nothing})
        Assert.Equal(valor(n + 1), pCol.GetValue(leer(nuevoId), Nothing))

        ' InsertUpdate and FillList are looked up as optional; a class without them skips these
        ' checks instead of failing.
        Dim upsert = Metodo(tipo, "InsertUpdate", 2)
        If upsert IsNot Nothing Then
            pCol.SetValue(fila, valor(n + 2), Nothing)
            upsert.Invoke(fila, New Object() {cn, Nothing})
            ' The upsert must change the existing row rather than add a new one, so fila's id has
            ' to stay nuevoId.
            Assert.Equal(nuevoId, CInt(pId.GetValue(fila, Nothing)))
            Assert.Equal(valor(n + 2), pCol.GetValue(leer(nuevoId), Nothing))
        End If

        Dim listar = Metodo(tipo, "FillList", 1)
        If listar IsNot Nothing Then
            ' FillList is shared, so it is invoked with Nothing as its target and only the
            ' connection. Its result is walked as a plain IEnumerable because its element type
            ' varies with the class.
            Dim lista = CType(listar.Invoke(Nothing, New Object() {cn}), IEnumerable)
            Assert.Contains(nuevoId, lista.Cast(Of Object).Select(Function(o) CInt(pId.GetValue(o, Nothing))))
        End If

        Metodo(tipo, "Delete", 2).Invoke(fila, New Object() {cn, Nothing})
        ' After Delete the loader finds no row, so the fresh instance keeps its default id of 0;
        ' that 0 is how the row's absence is detected.
        Assert.Equal(0, CInt(pId.GetValue(leer(nuevoId), Nothing)))
    End Sub

    ''' <summary>
    ''' The same round trip for a table keyed by its columns: the row, its keys already set, is
    ''' inserted, found by its loader, changed with Update and with InsertUpdate, and deleted.
    ''' </summary>
    Private Shared Sub PorClave(fila As Object, leer As Func(Of IEnumerable), columna As String, v1 As Object, v2 As Object, v3 As Object)
        ' Runs the round trip on the session connection and rethrows any failure with the class
        ' name in front. The inner exception's message is used when there is one.
        Dim cn = Sesion.Conn()
        Try
            PorClave(cn, fila, leer, columna, v1, v2, v3)
        Catch ex As Exception
            Throw New Exception(fila.GetType.Name & ": " & If(ex.InnerException, ex).Message)
        End Try
    End Sub
    ''' <summary>
    ''' The calls on fila are late-bound because it is typed Object. Each class therefore needs
    ''' Insert, Update, InsertUpdate and Delete methods that accept just the connection.
    ''' </summary>
    Private Shared Sub PorClave(cn As MySqlConnection, fila As Object, leer As Func(Of IEnumerable), columna As String, v1 As Object, v2 As Object, v3 As Object)
        Dim p = fila.GetType.GetProperty(columna)
        ' Single fails both when the loader returns no row and when it returns more than one. That
        ' also checks that the loader filters on the row's keys.
        Dim leido = Function() p.GetValue(leer().Cast(Of Object).Single, Nothing)
        p.SetValue(fila, v1, Nothing)
        fila.Insert(cn)
        Assert.Equal(v1, leido())
        ' With v2 set to Nothing, as for forma_pago_sucursal, only insert, load and delete are
        ' checked.
        If v2 IsNot Nothing Then
            p.SetValue(fila, v2, Nothing)
            fila.Update(cn)
            Assert.Equal(v2, leido())
            p.SetValue(fila, v3, Nothing)
            fila.InsertUpdate(cn)
            Assert.Equal(v3, leido())
        End If
        fila.Delete(cn)
        ' An empty result after Delete means the loader returns no row for those keys.
        Assert.Empty(leer())
    End Sub

    <Fact>
    Public Sub CadaTablaDeVentasInsertaCargaActualizaListaYBorra()
        Dim cn = Sesion.Conn()
        ' Failures are gathered so one broken table does not hide the others; the single assertion
        ' at the end lists them all.
        Dim fallas As New List(Of String)
        ' Each pair is a class and the column the round trip writes. That column must be one
        ' IdaYVuelta can fill with a prefixed string or with a converted whole number.
        For Each t In {
            ({GetType(factura), "observacion"}), ({GetType(factura_linea), "descripcion"}), ({GetType(factura_caracteristica), "observacion_inicio"}),
            ({GetType(remito), "num_remito"}), ({GetType(remito_linea), "descripcion"}),
            ({GetType(orden), "observaciones"}), ({GetType(orden_linea), "nro_comprobante"}), ({GetType(orden_caracteristica), "observacion_inicio"}),
            ({GetType(orden_extraordinaria), "orden_linea_id"}), ({GetType(orden_fornitura), "fornitura_id"}),
            ({GetType(orden_material), "cantidad"}), ({GetType(orden_entrega_retiro), "retira"}),
            ({GetType(orden_pickeo), "nro_orden"}), ({GetType(orden_produccion_linea), "cantidad_solicitada"}),
            ({GetType(orden_pago), "observaciones"}), ({GetType(orden_pago_linea), "descripcion"}),
            ({GetType(ordencompra), "observaciones"}), ({GetType(ordencompra_linea), "descripcion"}),
            ({GetType(nota_pedido), "descripcion"}), ({GetType(nota_pedido_linea), "descripcion"}), ({GetType(nota_contenido), "contenido"}),
            ({GetType(preorden_entrega), "observacion"}), ({GetType(preorden_entrega_linea), "descripcion"}),
            ({GetType(presupuesto_caracteristica), "observacion_inicio"}), ({GetType(recibo_caracteristica), "observacion_inicio"}),
            ({GetType(fiscal), "nombre"}), ({GetType(fiscal_lote), "nro_lote"}), ({GetType(fiscal_lote_linea), "fiscal_lote_id"}),
            ({GetType(contrato_entrega), "importe"}), ({GetType(contrato_excepcion), "cantidad"}), ({GetType(contrato_producto_stk), "observacion"}),
            ({GetType(reserva), "observaciones"})}
            Try
                ' InnerException is read first because a method called through MethodInfo.Invoke
                ' throws a TargetInvocationException that wraps the real error.
                IdaYVuelta(cn, CType(t(0), Type), CStr(t(1)))
            Catch ex As Exception
                fallas.Add(CType(t(0), Type).Name & ": " & If(ex.InnerException, ex).Message)
            End Try
        Next

        ' tables keyed by their columns
        Dim n = Azar.Next(100000, 999999)
        ' Each row sets its key columns to n, or to 1 for a second key where n is not used. Its
        ' loader filters on n, so it returns only this run's row. pto_vta_fiscal uses n Mod 60000,
        ' e.g. 123456 gives 3456.
        Dim claves As New List(Of Action) From {
            Sub() PorClave(New factura_extra With {.factura_id = n, .moneda_id = 1}, Function() factura_extra.FillListByFactura(n, cn), "importe", 1.5D, 2.5D, 3.5D),
            Sub() PorClave(New factura_linea_precio With {.factura_linea_id = n, .moneda_id = 1, .conciliado = True}, Function() factura_linea_precio.FillListByFactura_linea(n, cn), "importe", 1.5D, 2.5D, 3.5D),
            Sub() PorClave(New factura_linea_remito_linea With {.factura_linea_id = n, .remito_linea_id = n}, Function() factura_linea_remito_linea.FillListByFactura_linea(n, cn), "cantidad", 1D, 2D, 3D),
            Sub() PorClave(New factura_pendiente With {.factura_linea_id = n, .pendiente = True}, Function() factura_pendiente.FillListByFactura_linea(n, cn), "producto_id", 1, 2, 3),
            Sub() PorClave(New prefactura_impuesto With {.factura_id = n, .impuesto_id = 1}, Function() prefactura_impuesto.FillListByFactura(n, cn), "importe", 1.5D, 2.5D, 3.5D),
            Sub() PorClave(New orden_costo_material With {.orden_id = n, .costo_material_id = 1}, Function() orden_costo_material.FillListByOrden(n, cn), "importe", 1.5D, 2.5D, 3.5D),
            Sub() PorClave(New orden_entrega_retiro_linea With {.orden_entrega_retiro_id = n, .orden_entrega_linea_id = n}, Function() orden_entrega_retiro_linea.FillListByOrden_entrega_retiro(n, cn), "remito_linea_id", 1, 2, 3),
            Sub() PorClave(New pto_vta_fiscal With {.pto_vta_id = n Mod 60000}, Function() pto_vta_fiscal.FillListByPto_vta(n Mod 60000, cn), "marca", "A", "B", "C"),
            Sub() PorClave(New forma_pago_sucursal With {.forma_pago_id = n}, Function() forma_pago_sucursal.FillListByForma_pago(n, cn), "sucursal_id", 1, Nothing, Nothing),
            Sub() PorClave(New factura_linea_orden With {.factura_linea_id = n}, Function() factura_linea_orden.FillListByFactura_linea(n, cn), "orden_trabajo_id", 1, 2, 3)}
        ' The Actions run one after another. PorClave has already put the class name in front of
        ' its message, so only the inner message is unwrapped here.
        For Each c In claves
            Try
                c()
            Catch ex As Exception
                fallas.Add(If(ex.InnerException, ex).Message)
            End Try
        Next
        ' The test fails only if some table failed, and its message has one line per failure.
        Assert.True(fallas.Count = 0, String.Join(Environment.NewLine, fallas))
    End Sub

    <Fact>
    Public Sub TablasDeDosClaves_UnaFilaSeCargaPorSuPar()
        Dim cn = Sesion.Conn()
        Dim n = Azar.Next(100000, 999999)
        ' For k = 1 and 2, each two-key table gets two rows that share the first key n and differ
        ' in the second key and in the checked column. A loader that matched on the first key
        ' alone could therefore return the wrong row.
        For Each k In {1, 2}
            Dim flrl As New factura_linea_remito_linea With {.factura_linea_id = n, .remito_linea_id = n + k, .cantidad = k}
            flrl.Insert(cn)
            Dim oerl As New orden_entrega_retiro_linea With {.orden_entrega_retiro_id = n, .orden_entrega_linea_id = n + k, .remito_linea_id = k}
            oerl.Insert(cn)
            Dim pi As New prefactura_impuesto With {.factura_id = n, .impuesto_id = k, .importe = k}
            pi.Insert(cn)
        Next
        ' forma_pago_sucursal gets a single row with sucursal_id 2, so the check below shows its
        ' loader fills the row from both keys.
        Dim fps As New forma_pago_sucursal With {.forma_pago_id = n, .sucursal_id = 2}
        fps.Insert(cn)

        Dim a As New factura_linea_remito_linea With {.factura_linea_id = n, .remito_linea_id = n + 2}
        ' The loader is called with id 0 and finds the row through the key pair already set on the
        ' object. The row with second key n + 2 is the k = 2 one, so its cantidad is 2.
        a.FillByfactura_linea_remito_linea(0, cn)
        Assert.Equal(2D, a.cantidad)
        Dim b As New orden_entrega_retiro_linea With {.orden_entrega_retiro_id = n, .orden_entrega_linea_id = n + 2}
        b.FillByorden_entrega_retiro_linea(0, cn)
        Assert.Equal(2, b.remito_linea_id)
        Dim c As New prefactura_impuesto With {.factura_id = n, .impuesto_id = 2}
        c.FillByprefactura_impuesto(0, cn)
        Assert.Equal(2D, c.importe)
        Dim d As New forma_pago_sucursal With {.forma_pago_id = n, .sucursal_id = 2}
        d.FillByforma_pago_sucursal(0, cn)
        Assert.Equal(2, d.sucursal_id)
    End Sub

    <Fact>
    Public Sub OrdenCostoMaterial_BorrarUnCosto_DejaLosOtrosDeLaOrden()
        Dim cn = Sesion.Conn()
        Dim n = Azar.Next(100000, 999999)
        For Each k In {1, 2}
            Dim ocm As New orden_costo_material With {.orden_id = n, .costo_material_id = k}
            ocm.Insert(cn)
        Next
        ' Only the two keys of the first cost are set before Delete. The assertion expects exactly
        ' the second cost to remain for the order.
        Dim borrar As New orden_costo_material With {.orden_id = n, .costo_material_id = 1}
        borrar.Delete(cn)
        Assert.Equal(2, orden_costo_material.FillListByOrden(n, cn).Single.costo_material_id)
    End Sub
End Class
