' Builds and runs MySQL SELECT queries over the producto table for the producto partial class.
' Each method chooses its filters and either returns the matching rows as a list or loads the
' first row into the current instance. Every query selects the CAMPOS column list from alias p,
' fills a DataTable through a MySqlDataAdapter, and passes the rows to CargarLista or CargarFila.
' The shared Fill methods always return a new list, even when it is empty. The instance Fill subs
' overwrite Me only when a row is found and otherwise leave it untouched. Most methods use a
' connection supplied by the caller, while a few take the session connection from
' ClsVariablesSesion.
Partial Public Class producto

    ''' <summary>
    ''' Returns products matching any combination of optional filters. A null or empty id list, a
    ''' blank perteneceMarca, a null propios or baja, and an omitted date each add nothing, so a
    ''' call with no filters returns every product. The brand and rubro ids are integers joined
    ''' straight into IN lists: brands {3,7} become "marca_id IN (3,7)".
    ''' </summary>
    Public Shared Function FillListByMarcaRubro(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, lstMarcaIds As List(Of Integer), lstRubroIds As List(Of Integer), perteneceMarca As String, propios As Boolean?, Optional baja As Boolean? = Nothing, Optional UltimaActualizacion As DateTime = Nothing, Optional ProveedorCatalogo As proveedor = Nothing) As List(Of producto)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of producto)
            Dim q = cmd
            q.CommandText = "SELECT " & CAMPOS & " FROM producto p" & vbNewLine
            ' The marca join is added only when its pertenece column will be filtered below,
            ' because without it the m alias would not exist.
            If Not String.IsNullOrWhiteSpace(perteneceMarca) Then q.CommandText &= " JOIN marca m ON m.id=p.marca_id"
            ' The inner join keeps only products that have a producto_calculo row for this
            ' supplier and for the session company. Products with no such row drop out of the
            ' result.
            If ProveedorCatalogo IsNot Nothing AndAlso ProveedorCatalogo.id > 0 Then
                q.CommandText &= " JOIN producto_calculo pc ON pc.producto_id=p.id AND pc.proveedor_id=?proveedor_id AND pc.empresa_id=?empresa_id" & vbNewLine &
                    " JOIN tipo_producto_calculo tpc on tpc.id=pc.tipo_producto_calculo_id" & vbNewLine

                q.Parameters.AddWithValue("?proveedor_id", ProveedorCatalogo.id)
                q.Parameters.AddWithValue("?empresa_id", ClsVariablesSesion.Instancia.Empresa.id)
            End If
            ' The always-true condition lets each optional filter below start with AND, whichever
            ' of them are present.
            q.CommandText &= " WHERE 1=1"
            If lstMarcaIds IsNot Nothing AndAlso lstMarcaIds.Any Then
                Dim parMarcas = String.Join(",", lstMarcaIds)
                q.CommandText &= String.Format(" AND marca_id IN ({0})", parMarcas)
            End If
            If lstRubroIds IsNot Nothing AndAlso lstRubroIds.Any Then
                Dim parRubros = String.Join(",", lstRubroIds)
                q.CommandText &= String.Format(" AND rubro_id IN ({0})", parRubros)
            End If
            If Not String.IsNullOrWhiteSpace(perteneceMarca) Then
                Dim i = 0
                ' Each comma-separated piece becomes its own LIKE parameter, and the pieces are
                ' ANDed, so the brand must contain every piece. For "A,B", ?p0 is "%A%" and ?p1 is
                ' "%B%". Pieces are not trimmed, so "A, B" searches for "% B%".
                For Each p In perteneceMarca.Split(","c)
                    q.CommandText &= String.Format(" AND m.pertenece LIKE ?p{0}", i)
                    q.Parameters.AddWithValue(String.Format("p{0}", i), "%" & p & "%")
                    i += 1
                Next
            End If
            ' An omitted date stays at DateTime.MinValue and adds no filter. Only the date part is
            ' compared, so any update on that day or later qualifies.
            If UltimaActualizacion <> DateTime.MinValue Then
                q.CommandText &= " AND DATE(p.updated_at) >= ?ultimaAct"
                q.Parameters.AddWithValue("?ultimaAct", UltimaActualizacion.Date)
            End If
            ' True keeps only products that are not external, False keeps only external ones, and
            ' Nothing keeps both.
            If propios IsNot Nothing Then
                If propios = True Then
                    q.CommandText &= " And Not p.externo"
                Else
                    q.CommandText &= " And p.externo"
                End If
            End If
            ' True keeps only products whose baja is set, False keeps only products with a null
            ' baja, and Nothing keeps both.
            If baja IsNot Nothing Then
                If baja = True Then
                    q.CommandText &= " And Not ISNULL(p.baja) "
                Else
                    q.CommandText &= " And ISNULL(p.baja) "
                End If
            End If
            q.Connection = _Conexion
            Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim dt = New DataTable
            da.Fill(dt)
            CargarLista(dt, lst)
            q = Nothing
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Finds active products that have a property row whose value equals modelo exactly. Each
    ''' non-empty text argument then adds a substring match, and an empty string skips that filter.
    ''' All four strings must be non-null because their Length is read. Results are capped at 1000
    ''' rows.
    ''' </summary>
    Public Shared Function FillListByModelo(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, modelo As String, desc As String, cod As String, codProv As String) As List(Of producto)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of producto)
            Dim q = cmd
            q.CommandText = "Select " & CAMPOS & " FROM producto p" & vbNewLine &
                " JOIN propiedad_producto pp On pp.producto_id=p.id" & vbNewLine &
                " WHERE pp.valor = ?modelo"
            q.Parameters.AddWithValue("modelo", modelo)
            If desc.Length > 0 Then
                q.CommandText &= " And descripcion Like ?descripcion"
                q.Parameters.AddWithValue("descripcion", "%" & desc & "%")
            End If
            If cod.Length > 0 Then
                q.CommandText &= " And cod_bar Like ?cod_bar"
                q.Parameters.AddWithValue("cod_bar", "%" & cod & "%")
            End If
            If codProv.Length > 0 Then
                q.CommandText &= " And cod_bar_proveedor Like ?cod_bar_proveedor"
                q.Parameters.AddWithValue("cod_bar_proveedor", "%" & codProv & "%")
            End If
            ' ISNULL(baja) limits the result to active products, and LIMIT caps the number of rows
            ' returned.
            q.CommandText &= " And ISNULL(baja) LIMIT 1000"
            q.Connection = _Conexion
            Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim dt = New DataTable
            da.Fill(dt)
            CargarLista(dt, lst)
            q = Nothing
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Looks up one active product whose own barcode or supplier code equals the trimmed code, and
    ''' loads the first match into this instance. When nothing matches, the instance keeps its
    ''' current values.
    ''' </summary>
    Public Sub FillproductoByCod(CodBar As String, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim q = cmd
            ' The same trimmed value is bound twice so that either column can match. With LIMIT 1,
            ' only one row is read even if both columns match different products.
            q.CommandText = "Select " & CAMPOS & " FROM producto p WHERE (cod_bar=?cod_bar Or cod_bar_proveedor=?cod_bar_proveedor) And ISNULL(baja) LIMIT 1"
            q.Connection = _Conexion
            With q
                .Parameters.AddWithValue("cod_bar", CodBar.Trim)
                .Parameters.AddWithValue("cod_bar_proveedor", CodBar.Trim)
            End With
            Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim dt = New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then CargarFila(dt.Rows(0), Me)
        End Using
    End Sub
    ''' <summary>
    ''' Works like FillproductoByCod but matches only the product's own barcode.
    ''' </summary>
    Public Sub FillproductoByCodBar(CodBar As String, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim q = cmd
            q.CommandText = "Select " & CAMPOS & " FROM producto p WHERE cod_bar=?cod_bar And ISNULL(baja) LIMIT 1"
            q.Connection = _Conexion
            cmd.Parameters.AddWithValue("cod_bar", CodBar.Trim)
            Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim dt = New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then modEntities.producto.CargarFila(dt.Rows(0), Me)
        End Using
    End Sub
    ''' <summary>
    ''' Returns active products whose barcode is in the given list. Each code gets its own
    ''' parameter, so three codes produce "IN (?c0,?c1,?c2)". Codes are bound as given, without
    ''' trimming. An empty list runs no query and returns an empty list.
    ''' </summary>
    Public Shared Function FillProductoByCodigos(lstCodigos As List(Of String), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of producto)
        Dim lst = New List(Of producto)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If lstCodigos.Any Then
                Dim Params = ""
                Dim i = 0
                For Each c In lstCodigos
                    Params &= String.Format("?c{0},", i)
                    cmd.Parameters.AddWithValue(String.Format("c{0}", i), c)
                    i += 1
                Next
                ' Drops the trailing comma left by the loop, turning "?c0,?c1," into "?c0,?c1".
                If Params.Length > 0 Then
                    Params = Params.Remove(Params.Length - 1)
                End If
                cmd.CommandText = String.Format("SELECT {0} FROM producto p WHERE cod_bar IN ({1}) AND ISNULL(baja)", CAMPOS, Params)
                cmd.Connection = _Conexion
                Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt = New DataTable
                da.Fill(dt)
                CargarLista(dt, lst)
            End If
        End Using
        Return lst
    End Function
    ''' <summary>
    ''' Works like FillproductoByCodBar but matches the supplier code column instead of the product
    ''' barcode.
    ''' </summary>
    Public Sub FillproductoByCodProveedor(CodProveedor As String, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim q = cmd
            q.CommandText = "Select " & CAMPOS & " FROM producto p WHERE cod_bar_proveedor=?cod_bar_proveedor And ISNULL(baja) LIMIT 1"
            q.Connection = _Conexion
            cmd.Parameters.AddWithValue("cod_bar_proveedor", CodProveedor.Trim)
            Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim dt = New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then modEntities.producto.CargarFila(dt.Rows(0), Me)
        End Using
    End Sub
    ''' <summary>
    ''' Returns active products that have a producto_calculo row with tipo_producto_calculo_id 2 and
    ''' importe 1. A rubroID of zero or less skips the rubro filter. An empty mark skips the
    ''' substring match on marca, and it must not be null. The query runs on the session connection
    ''' rather than one passed in.
    ''' </summary>
    Public Shared Function FillListByUtilidadUno(rubroID As Integer, mark As String) As List(Of producto)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim List = New List(Of producto)
            Dim q = cmd
            q.CommandText = "Select " & CAMPOS & " FROM producto p" & vbNewLine &
            " JOIN producto_calculo pc On pc.producto_id = p.id " & vbNewLine &
            " WHERE pc.tipo_producto_calculo_id=2 And pc.importe=1"
            If rubroID > 0 Then
                q.CommandText &= " And rubro_id = ?rubroID"
                q.Parameters.AddWithValue("rubroID", rubroID)
            End If
            If mark.Length > 0 Then
                q.CommandText &= " And marca Like ?mark"
                q.Parameters.AddWithValue("mark", "%" & mark & "%")
            End If
            q.CommandText &= " And ISNULL(baja)"
            q.Connection = ClsVariablesSesion.Instancia.getConn
            Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim dt = New DataTable
            da.Fill(dt)
            CargarLista(dt, List)
            q = Nothing
            Return List
        End Using
    End Function
    ''' <summary>
    ''' Returns products whose id is in the list, built as a literal integer list: {5,9} becomes
    ''' "p.id In (5,9)". An empty list returns an empty list without querying. The baja argument
    ''' works as elsewhere: True keeps only products with baja set, False only those without, and
    ''' Nothing keeps both.
    ''' </summary>
    Public Shared Function FillListByIds(ProductoIds As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional baja As Boolean? = Nothing) As List(Of producto)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim List = New List(Of producto)
            If ProductoIds.Count > 0 Then

                Dim Params = ""
                For Each c In ProductoIds
                    ' Each integer is converted to text by string concatenation, and a comma
                    ' follows every id, including the last.
                    Params &= c & ","
                Next
                ' Removes the final comma so the IN list is well formed.
                If Params.Length > 0 Then
                    Params = Params.Remove(Params.Length - 1)
                End If
                With cmd
                    .CommandText = "Select " & CAMPOS & " FROM producto p" & vbNewLine
                    With cmd
                        .CommandText &= "WHERE p.id In (" & Params & ")  "
                        If baja IsNot Nothing Then
                            If baja = True Then
                                .CommandText &= " And Not ISNULL(baja)"
                            Else
                                .CommandText &= " And ISNULL(baja)"
                            End If
                        End If
                        .Connection = _Conexion
                    End With
                    Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                    Dim dt = New DataTable
                    da.Fill(dt)
                    CargarLista(dt, List)
                End With
            End If
            Return List
        End Using
    End Function
    ''' <summary>
    ''' Works like FillListByIds but matches the id_web column, joining the ids with String.Join
    ''' instead of a loop.
    ''' </summary>
    Public Shared Function FillListByWebIds(WebIds As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional baja As Boolean? = Nothing) As List(Of producto)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim List = New List(Of producto)
            If WebIds.Count > 0 Then
                Dim Params = String.Join(",", WebIds.Select(Function(x) x))
                With cmd
                    .CommandText = "Select " & CAMPOS & " FROM producto p" & vbNewLine
                    With cmd
                        .CommandText &= "WHERE p.id_web In (" & Params & ")  "
                        If baja IsNot Nothing Then
                            If baja = True Then
                                .CommandText &= " And Not ISNULL(baja)"
                            Else
                                .CommandText &= " And ISNULL(baja)"
                            End If
                        End If
                        .Connection = _Conexion
                    End With
                    Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                    Dim dt = New DataTable
                    da.Fill(dt)
                    CargarLista(dt, List)
                End With
            End If
            Return List
        End Using
    End Function
    ''' <summary>
    ''' Works like FillListByIds for a single id, still returning a list, which is empty when no row
    ''' matches.
    ''' </summary>
    Public Shared Function FillListById(id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional baja As Boolean? = Nothing) As List(Of producto)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim List = New List(Of producto)
            With cmd
                .CommandText = "Select " & CAMPOS & " FROM producto p" & vbNewLine
                With cmd
                    .CommandText &= "WHERE p.id In (" & id & ")  "
                    If baja IsNot Nothing Then
                        If baja = True Then
                            .CommandText &= " And Not ISNULL(baja)"
                        Else
                            .CommandText &= " And ISNULL(baja)"
                        End If
                    End If
                    .Connection = _Conexion
                End With
                Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt = New DataTable
                da.Fill(dt)
                CargarLista(dt, List)
            End With
            Return List
        End Using
    End Function
    ''' <summary>
    ''' Returns products linked through producto_stk, on the session connection. The supplier filter
    ''' is added only for a positive proveedorId.
    ''' </summary>
    Public Shared Function FillListByProveedor(proveedorId As Integer) As List(Of producto)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim List = New List(Of producto)
            cmd.CommandText = "Select " & CAMPOS & " FROM producto p JOIN producto_stk ps On ps.producto_id=p.id" & vbNewLine
            If proveedorId > 0 Then
                cmd.CommandText &= " WHERE proveedor_id = ?proveedor_id" & vbNewLine
                cmd.Parameters.AddWithValue("proveedor_id", proveedorId)
            End If
            cmd.CommandText &= " And ISNULL(baja)"
            ' Grouping by product and supplier collapses repeated stock rows into one row per
            ' product and supplier pair.
            cmd.CommandText &= " GROUP BY ps.producto_id,ps.proveedor_id"
            cmd.Connection = ClsVariablesSesion.Instancia.getConn
            Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim dt = New DataTable
            da.Fill(dt)
            CargarLista(dt, List)
            Return List
        End Using
    End Function
    ''' <summary>
    ''' Returns each product that appears on at least one COMPRA invoice whose entity belongs to
    ''' this supplier. The join reaches the supplier through the invoice's entidad_id. No baja
    ''' filter is applied, so deregistered products are included.
    ''' </summary>
    Public Shared Function FillListByCompraProveedor(proveedorId As Integer) As List(Of producto)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim List = New List(Of producto)
            cmd.CommandText = String.Format("SELECT {0} FROM producto p", CAMPOS) & vbNewLine &
            " JOIN factura_linea fl ON fl.producto_id=p.id" & vbNewLine &
            " JOIN factura f ON f.id=fl.factura_id" & vbNewLine &
            " JOIN proveedor prov ON prov.entidad_id=f.entidad_id" & vbNewLine &
            " WHERE f.tipo_factura='COMPRA' AND prov.id=?proveedor_id" & vbNewLine &
            " GROUP BY p.id" & vbNewLine
            cmd.Parameters.AddWithValue("proveedor_id", proveedorId)
            cmd.Connection = ClsVariablesSesion.Instancia.getConn
            Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim dt = New DataTable
            da.Fill(dt)
            CargarLista(dt, List)
            Return List
        End Using
    End Function
    ''' <summary>
    ''' Returns active products received on PROVEEDOR delivery notes whose origin entity is
    ''' proveedorId. The result can be narrowed by a comma-separated rubro string and by a positive
    ''' marcaId. When no connection is passed, the session connection is used.
    ''' </summary>
    Public Shared Function FillListByRemitoProveedor(proveedorId As Integer, Optional rubrosIds As String = "", Optional ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection = Nothing, Optional marcaId As Integer = 0) As List(Of producto)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim List = New List(Of producto)
            cmd.CommandText = String.Format("SELECT {0} FROM producto p", CAMPOS) & vbNewLine &
            " JOIN remito_linea rl ON rl.producto_id=p.id" & vbNewLine &
            " JOIN remito r ON r.id=rl.remito_id" & vbNewLine &
            " WHERE r.pertenece='PROVEEDOR' AND r.entidad_origen_id=?proveedor_id AND ISNULL(p.baja) " & vbNewLine
            cmd.Parameters.AddWithValue("proveedor_id", proveedorId)
            If Not String.IsNullOrWhiteSpace(rubrosIds) Then
                ' Each rubro piece is trimmed and bound as its own parameter: "4, 8" gives ?rubro0
                ' = "4" and ?rubro1 = "8" inside the IN list.
                Dim arrRubros = rubrosIds.Split(","c)
                Dim parRubros As New List(Of String)
                For i = 0 To arrRubros.Length - 1
                    parRubros.Add(String.Format("?rubro{0}", i))
                    cmd.Parameters.AddWithValue(String.Format("rubro{0}", i), arrRubros(i).Trim)
                Next
                cmd.CommandText &= " AND p.rubro_id In (" & String.Join(",", parRubros) & ")"
            End If
            If marcaId > 0 Then
                cmd.CommandText &= " AND p.marca_id = ?marca_id"
                cmd.Parameters.AddWithValue("marca_id", marcaId)
            End If
            ' Grouping by product id returns each product once, however many delivery-note lines
            ' mention it.
            cmd.CommandText &= " GROUP BY p.id" & vbNewLine
            ' The optional connection falls back to the session connection when Nothing is passed.
            If _Conexion IsNot Nothing Then
                cmd.Connection = _Conexion
            Else
                cmd.Connection = ClsVariablesSesion.Instancia.getConn
            End If
            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, List)
            Return List
        End Using
    End Function
    ''' <summary>
    ''' Returns up to 5000 active products filtered by description and brand text. With
    ''' busquedaExacta set, the description must match exactly; otherwise it is a substring match.
    ''' An empty string skips its filter, and neither argument may be null.
    ''' </summary>
    Public Shared Function FillListByDescripcionMarca(Descripcion As String, Marca As String, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional busquedaExacta As Boolean = False) As List(Of producto)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim List = New List(Of producto)
            Dim q = cmd
            q.CommandText = "Select " & CAMPOS & " FROM producto p" & vbNewLine &
                " WHERE 1=1 "
            ' Exact mode binds the raw text. Substring mode wraps it in % signs, so "tor" would
            ' match any description containing "tor".
            If Descripcion.Length > 0 Then
                If busquedaExacta Then
                    q.CommandText &= " And descripcion = ?descripcion"
                    q.Parameters.AddWithValue("descripcion", Descripcion)
                Else
                    q.CommandText &= " And descripcion Like ?descripcion"
                    q.Parameters.AddWithValue("descripcion", "%" & Descripcion & "%")
                End If
            End If
            If Marca.Length > 0 Then
                q.CommandText &= " And marca Like ?marca"
                q.Parameters.AddWithValue("marca", "%" & Marca & "%")
            End If
            q.CommandText &= " And ISNULL(baja)"
            q.CommandText &= " LIMIT 5000"
            q.Connection = _Conexion
            Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim dt = New DataTable
            da.Fill(dt)
            CargarLista(dt, List)
            q = Nothing
            Return List
        End Using
    End Function
    ''' <summary>
    ''' Loads into this instance the first active product whose barcode equals cod exactly, without
    ''' trimming. A non-blank rubrosIds restricts the match to those rubros. rubrosIds must not be
    ''' null, and a blank value skips the restriction. When no row matches, the instance is
    ''' unchanged.
    ''' </summary>
    Public Sub FillByProductoVenta(cod As String, rubrosIds As String, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                .CommandText = "Select " & CAMPOS & " FROM producto p WHERE cod_bar =?cod_bar "
                .Connection = _Conexion
                .Parameters.AddWithValue("cod_bar", cod)
                If rubrosIds.Trim <> "" Then
                    ' Each comma-separated rubro id becomes a trimmed ?rubroN parameter inside the
                    ' IN list, the same scheme used in FillListByRemitoProveedor.
                    Dim arrRubros = rubrosIds.Split(","c)
                    Dim parRubros As New List(Of String)
                    For i = 0 To arrRubros.Length - 1
                        parRubros.Add(String.Format("?rubro{0}", i))
                        .Parameters.AddWithValue(String.Format("rubro{0}", i), arrRubros(i).Trim)
                    Next
                    .CommandText &= " And rubro_id In (" & String.Join(",", parRubros) & ")"
                End If
                ' Because the clauses are joined with AND, the active-only condition can be
                ' appended after the optional rubro filter.
                .CommandText &= " And ISNULL(baja)"

                Dim da = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                ' Only the first row is loaded because the query has no LIMIT, and several active
                ' products may share a barcode.
                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

End Class
