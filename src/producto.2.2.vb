' Looks up producto rows in MySQL through finders that all follow one pattern. Each builds a
' SELECT over the CAMPOS column list from producto aliased p, appends optional filters to a WHERE
' that is already in place, and fills a DataTable with a MySqlDataAdapter. The shared functions
' then pass the table to CargarLista and return the new list. The instance Subs instead pass the
' first row to CargarFila with Me, loading the current object. Text inputs are bound as named
' ?parameters, while integer id lists are written into IN lists as literals. Most finders exclude
' rows whose baja is set, and those taking a nullable baja let the caller choose. The connection
' comes from the caller or from ClsVariablesSesion.Instancia.getConn, and any GROUP BY or LIMIT is
' appended after the last filter.
Imports MySql.Data.MySqlClient
Imports modFunciones
Partial Public Class producto

    ''' <summary>
    ''' Returns up to 1000 non-baja products that have a propiedad_producto row whose valor equals
    ''' modelo exactly, narrowed by optional substring filters. None of the three text arguments may
    ''' be Nothing, since each is read through .Length. An empty string simply skips its filter.
    ''' </summary>
    Public Shared Function FillListByModelo(ByRef _Conexion As MySqlConnection, ByVal modelo As String, ByVal desc As String, ByVal cod As String, ByVal codProv As String) As List(Of producto)

        Using cmd As New MySqlCommand
            Dim lst As New List(Of producto)
            With cmd
                ' The WHERE already exists here, so every later filter can be appended starting
                ' with And. The property name is not checked, so a match on any property's valor
                ' counts.
                .CommandText = "Select " & CAMPOS & " FROM producto p
 JOIN propiedad_producto pp On pp.producto_id=p.id
 WHERE pp.valor = ?modelo"
                .Parameters.AddWithValue("modelo", modelo)

                ' Each filter wraps the input in % wildcards: desc "tor" binds "%tor%" and matches
                ' "Motor 12V" as well as "Tornillo".
                If desc.Length > 0 Then
                    .CommandText += " And descripcion Like ?descripcion"
                    .Parameters.AddWithValue("descripcion", "%" & desc & "%")
                End If

                If cod.Length > 0 Then
                    .CommandText += " And cod_bar Like ?cod_bar"
                    .Parameters.AddWithValue("cod_bar", "%" & cod & "%")
                End If

                If codProv.Length > 0 Then
                    .CommandText += " And cod_bar_proveedor Like ?cod_bar_proveedor"
                    .Parameters.AddWithValue("cod_bar_proveedor", "%" & codProv & "%")
                End If

                ' This suffix must come after all optional filters because LIMIT has to close the
                ' statement. There is no ORDER BY, so when more than 1000 rows match, the server
                ' decides which ones come back.
                .CommandText += " And ISNULL(baja) LIMIT 1000"

                .Connection = _Conexion

                Dim adapter As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable()

                ' Fill opens the connection if it is closed and returns it to that state
                ' afterwards, so callers may pass an open or a closed connection.
                adapter.Fill(dt)

                ' The list handed to CargarLista is the same one returned, and it is created
                ' before the query runs.
                CargarLista(dt, lst)
            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Loads into this instance the first non-baja product whose cod_bar or cod_bar_proveedor
    ''' equals the trimmed code. When nothing matches, the instance is left untouched, so callers
    ''' must judge the outcome from its state. CodBar must not be Nothing, because Trim is called on
    ''' it.
    ''' </summary>
    Public Sub FillproductoByCod(ByVal CodBar As String, ByRef _Conexion As MySqlConnection)

        Using cmd As New MySqlCommand()

            With cmd
                ' The same trimmed value is bound twice, once per column. If one product matches
                ' by its own code and another by supplier code, LIMIT 1 without ORDER BY may pick
                ' either.
                .CommandText = "Select " & CAMPOS & " FROM producto p WHERE (cod_bar=?cod_bar Or cod_bar_proveedor=?cod_bar_proveedor) And ISNULL(baja) LIMIT 1"
                .Connection = _Conexion
                .Parameters.AddWithValue("cod_bar", CodBar.Trim())
                .Parameters.AddWithValue("cod_bar_proveedor", CodBar.Trim())

                Dim adapter As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable()

                adapter.Fill(dt)

                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Works like FillproductoByCod but compares cod_bar only, so a supplier code passed here finds
    ''' nothing.
    ''' </summary>
    Public Sub FillproductoByCodBar(ByVal CodBar As String, ByRef _Conexion As MySqlConnection)

        Using cmd As New MySqlCommand()

            With cmd
                .CommandText = "Select " & CAMPOS & " FROM producto p WHERE cod_bar=?cod_bar And ISNULL(baja) LIMIT 1"
                .Connection = _Conexion
                .Parameters.AddWithValue("cod_bar", CodBar.Trim())

                Dim adapter As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable()

                adapter.Fill(dt)

                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Fetches every non-baja product whose cod_bar exactly equals one of the given codes, with no
    ''' LIMIT and no trimming. An empty list returns an empty result without touching the database.
    ''' </summary>
    Public Shared Function FillProductoByCodigos(ByVal lstCodigos As List(Of String), ByRef _Conexion As MySqlConnection) As List(Of producto)
        Dim lstProductos As New List(Of producto)

        Using cmd As New MySqlCommand

            If lstCodigos.Any Then
                Dim strCodigos As String = ""
                Dim nroCodigo As Integer = 0
                ' One numbered placeholder per code keeps each value bound as a parameter: for
                ' ["A1","B2","C3"] the text becomes "?cod0,?cod1,?cod2," with parameters cod0 to
                ' cod2 holding the codes. Duplicate codes only add repeated placeholders, since IN
                ' matches each product row once.
                For Each Codigos As String In lstCodigos
                    strCodigos &= $"?cod{nroCodigo},"
                    cmd.Parameters.AddWithValue($"cod{nroCodigo}", Codigos)
                    nroCodigo += 1
                Next

                ' Drops the trailing comma. Inside the Any branch the string holds at least one
                ' placeholder, so this guard is always true here.
                If strCodigos.Length > 0 Then strCodigos = strCodigos.Remove(strCodigos.Length - 1)
                With cmd
                    .CommandText = $"SELECT {CAMPOS} FROM producto p WHERE cod_bar IN ({strCodigos}) AND ISNULL(baja)"
                    .Connection = _Conexion
                    Dim adapter As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable
                    adapter.Fill(dt)
                    CargarLista(dt, lstProductos)
                End With
            End If
        End Using
        Return lstProductos
    End Function
    ''' <summary>
    ''' Supplier-code counterpart of FillproductoByCodBar: only cod_bar_proveedor is compared, after
    ''' trimming, and the first non-baja match is loaded into this instance.
    ''' </summary>
    Public Sub FillproductoByCodProveedor(ByVal CodProveedor As String, ByRef _Conexion As MySqlConnection)

        Using cmd As New MySqlCommand()

            With cmd
                .CommandText = "Select " & CAMPOS & " FROM producto p WHERE cod_bar_proveedor=?cod_bar_proveedor And ISNULL(baja) LIMIT 1"
                .Connection = _Conexion
                .Parameters.AddWithValue("cod_bar_proveedor", CodProveedor.Trim())

                Dim adapter As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable()

                adapter.Fill(dt)

                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Lists non-baja products joined to a producto_calculo row with tipo_producto_calculo_id 2 and
    ''' importe exactly 1, always over the session connection. A rubroID of zero or less and an
    ''' empty mark skip their filters, and mark must not be Nothing.
    ''' </summary>
    Public Shared Function FillListByUtilidadUno(ByVal rubroID As Integer, ByVal mark As String) As List(Of producto)

        Using cmd As New MySqlCommand
            Dim lst As New List(Of producto)
            With cmd
                ' There is no GROUP BY, so a product with several matching producto_calculo rows
                ' appears once per row.
                .CommandText = "Select " & CAMPOS & " FROM producto p
 JOIN producto_calculo pc On pc.producto_id = p.id 
 WHERE pc.tipo_producto_calculo_id=2 And pc.importe=1"
                If rubroID > 0 Then
                    .CommandText += " And rubro_id = ?rubroID"
                    .Parameters.AddWithValue("rubroID", rubroID)
                End If
                If mark.Length > 0 Then
                    .CommandText += " And marca Like ?mark"
                    .Parameters.AddWithValue("mark", "%" & mark & "%")
                End If
                .CommandText += " And ISNULL(baja)"

                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim adapter As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable()

                adapter.Fill(dt)

                CargarLista(dt, lst)
            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Loads products by primary key, and baja selects one of three cases: Nothing leaves baja
    ''' unfiltered, True keeps only products with baja set, and False keeps only those without it.
    ''' An empty id list returns an empty list without querying.
    ''' </summary>
    Public Shared Function FillListByIds(ByVal ProductoIds As List(Of Integer), ByRef _Conexion As MySqlConnection, Optional baja As Boolean? = Nothing) As List(Of producto)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of producto)
            If ProductoIds.Count > 0 Then
                Dim strIds As String = ""
                ' Integers are written straight into the text: [5, 9, 12] becomes "5,9,12", so the
                ' clause reads "p.id In (5,9,12)".
                For Each Id As Integer In ProductoIds
                    strIds &= Id & ","
                Next
                If strIds.Length > 0 Then strIds = strIds.Remove(strIds.Length - 1)
                With cmd
                    .CommandText = "Select " & CAMPOS & " FROM producto p
"
                    .CommandText += "WHERE p.id In (" & strIds & ")  "
                    If baja IsNot Nothing Then
                        If CType(baja, Boolean) Then
                            .CommandText += " And Not ISNULL(baja)"
                        Else
                            .CommandText += " And ISNULL(baja)"
                        End If
                    End If
                    .Connection = _Conexion

                    Dim adapter As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable()

                    adapter.Fill(dt)

                    CargarLista(dt, lst)
                End With
            End If
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Same rules as FillListByIds, but the ids are matched against p.id_web instead of p.id.
    ''' </summary>
    Public Shared Function FillListByWebIds(ByVal WebIds As List(Of Integer), ByRef _Conexion As MySqlConnection, Optional baja As Boolean? = Nothing) As List(Of producto)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of producto)
            If WebIds.Count > 0 Then
                ' strIds holds the separator, not ids; String.Join turns [3, 7] into "3,7".
                Dim strIds As String = ","
                Dim strWebIds = String.Join(strIds, WebIds.Select(Function(x) x))
                With cmd
                    .CommandText = "Select " & CAMPOS & " FROM producto p
"
                    .CommandText += "WHERE p.id_web In (" & strWebIds & ")  "
                    If baja IsNot Nothing Then
                        If CType(baja, Boolean) Then
                            .CommandText += " And Not ISNULL(baja)"
                        Else
                            .CommandText += " And ISNULL(baja)"
                        End If
                    End If
                    .Connection = _Conexion

                    Dim adapter As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable()

                    adapter.Fill(dt)

                    CargarLista(dt, lst)
                End With
            End If
            Return lst
        End Using
    End Function
    ''' <summary>
    ''' Single-id variant: the id is placed in an IN list of one. Returning a list lets callers get
    ''' an empty list when the id is absent or excluded by the baja choice.
    ''' </summary>
    Public Shared Function FillListById(ByVal id As Integer, ByRef _Conexion As MySqlConnection, Optional baja As Boolean? = Nothing) As List(Of producto)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of producto)
            With cmd
                .CommandText = "Select " & CAMPOS & " FROM producto p
"
                .CommandText += "WHERE p.id In (" & id & ")  "
                If baja IsNot Nothing Then
                    If CType(baja, Boolean) Then
                        .CommandText += " And Not ISNULL(baja)"
                    Else
                        .CommandText += " And ISNULL(baja)"
                    End If
                End If
                .Connection = _Conexion

                Dim adapter As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable()

                adapter.Fill(dt)

                CargarLista(dt, lst)
            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Lists products that have producto_stk rows, always over the session connection. With
    ''' proveedorId above zero, only that supplier's stock rows count. With zero or less, every
    ''' non-baja product with any stock row is listed.
    ''' </summary>
    Public Shared Function FillListByProveedor(ByVal proveedorId As Integer) As List(Of producto)
        Using cmd As New MySqlCommand()
            Dim lst As New List(Of producto)
            With cmd
                .CommandText = "Select " & CAMPOS & " FROM producto p JOIN producto_stk ps On ps.producto_id=p.id
"
                If proveedorId > 0 Then
                    .CommandText &= " WHERE proveedor_id = ?proveedor_id" & vbCrLf
                    .Parameters.AddWithValue("proveedor_id", proveedorId)
                    .CommandText &= " And ISNULL(baja)"
                Else
                    .CommandText &= " WHERE ISNULL(baja)"
                End If
                ' Grouping by both product and supplier means that, without the supplier filter, a
                ' product stocked from two suppliers comes back twice, once per supplier. With the
                ' filter, each product appears once.
                .CommandText &= " GROUP BY ps.producto_id,ps.proveedor_id"
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim adapter As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable

                adapter.Fill(dt)

                CargarLista(dt, lst)
            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Lists products that appear on at least one COMPRA invoice from the given supplier, reached
    ''' through proveedor.entidad_id, so the invoice's entidad_id must be that supplier's entity.
    ''' GROUP BY p.id collapses the many invoice lines to one row per product. There is no baja
    ''' condition, so products with baja set are included.
    ''' </summary>
    Public Shared Function FillListByCompraProveedor(ByVal proveedorId As Integer) As List(Of producto)
        Using cmd As New MySqlCommand()
            Dim lstProducto As New List(Of producto)
            With cmd
                .CommandText = $"SELECT {CAMPOS} FROM producto p"
                .CommandText &= "
 JOIN factura_linea fl ON fl.producto_id=p.id
 JOIN factura f ON f.id=fl.factura_id
 JOIN proveedor prov ON prov.entidad_id=f.entidad_id
 WHERE f.tipo_factura='COMPRA' AND prov.id=?proveedor_id
 GROUP BY p.id
"
                .Parameters.AddWithValue("proveedor_id", proveedorId)
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim adapter As New MySqlDataAdapter(cmd)
                Dim datatable As New DataTable()
                adapter.Fill(datatable)
                CargarLista(datatable, lstProducto)
            End With
            Return lstProducto
        End Using
    End Function

    ''' <summary>
    ''' Lists products received on remitos whose pertenece is PROVEEDOR and whose entidad_origen_id
    ''' equals proveedorId directly, not through proveedor.entidad_id as in
    ''' FillListByCompraProveedor. Optional filters are comma-separated rubro ids and a marca id
    ''' above zero. When _Conexion is Nothing, the session connection is used.
    ''' </summary>
    Public Shared Function FillListByRemitoProveedor(ByVal proveedorId As Integer,
                                                     Optional ByVal rubrosIds As String = "",
                                                     Optional ByRef _Conexion As MySqlConnection = Nothing,
                                                     Optional marcaId As Integer = 0) As List(Of producto)
        Using cmd As New MySqlCommand()
            Dim lstProducto As New List(Of producto)
            With cmd
                .CommandText = $"SELECT {CAMPOS} FROM producto p"
                .CommandText &= "
 JOIN remito_linea rl ON rl.producto_id=p.id
 JOIN remito r ON r.id=rl.remito_id
 WHERE r.pertenece='PROVEEDOR' AND r.entidad_origen_id=?proveedor_id AND ISNULL(p.baja) 
"
                .Parameters.AddWithValue("proveedor_id", proveedorId)
                If Not String.IsNullOrWhiteSpace(rubrosIds) Then
                    Dim strRubros As String = ""
                    Dim nroRubro As Integer = 0
                    ' "3, 8" becomes "?rubro0,?rubro1" bound to "3" and "8". Each part is trimmed
                    ' but not checked, so "3,,8" binds an empty string as the middle value.
                    For Each rubroId As String In rubrosIds.Split(","c)
                        strRubros &= $"?rubro{nroRubro},"
                        .Parameters.AddWithValue($"rubro{nroRubro}", rubroId.Trim())
                        nroRubro += 1
                    Next
                    ' The IsNullOrWhiteSpace guard ensures Split returns at least one part, so
                    ' there is always a trailing comma to remove.
                    strRubros = strRubros.Remove(strRubros.Length - 1)
                    .CommandText &= " AND p.rubro_id In (" & strRubros & ")"
                End If
                If marcaId > 0 Then
                    .CommandText &= " AND p.marca_id = ?marca_id"
                    .Parameters.AddWithValue("marca_id", marcaId)
                End If
                ' GROUP BY is appended only after every AND filter, because WHERE conditions
                ' cannot follow it.
                .CommandText &= " GROUP BY p.id
"
                If _Conexion IsNot Nothing Then
                    .Connection = _Conexion
                Else
                    .Connection = ClsVariablesSesion.Instancia.getConn
                End If
                Dim adapter As New MySqlDataAdapter(cmd)
                Dim datatable As New DataTable()
                adapter.Fill(datatable)
                CargarLista(datatable, lstProducto)
            End With
            Return lstProducto
        End Using
    End Function

    ''' <summary>
    ''' Searches non-baja products by description and brand, capped at 5000 rows. busquedaExacta
    ''' only switches the description test from a %substring% LIKE to equality, and the brand is
    ''' always matched as a substring. With both strings empty, every non-baja product up to the cap
    ''' is returned. Neither string may be Nothing.
    ''' </summary>
    Public Shared Function FillListByDescripcionMarca(ByVal Descripcion As String, ByVal Marca As String, ByRef _Conexion As MySqlConnection, Optional ByVal busquedaExacta As Boolean = False) As List(Of producto)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of producto)
            With cmd
                ' The "1=1" condition gives a WHERE that every optional clause can extend with
                ' And, whichever filters are present.
                .CommandText = "Select " & CAMPOS & " FROM producto p
 WHERE 1=1 "
                If Descripcion.Length > 0 Then
                    If busquedaExacta Then
                        .CommandText += " And descripcion = ?descripcion"
                        .Parameters.AddWithValue("descripcion", Descripcion)
                    Else
                        .CommandText += " And descripcion Like ?descripcion"
                        .Parameters.AddWithValue("descripcion", "%" & Descripcion & "%")
                    End If

                End If
                If Marca.Length > 0 Then
                    .CommandText += " And marca Like ?marca"
                    .Parameters.AddWithValue("marca", "%" & Marca & "%")
                End If
                .CommandText += " And ISNULL(baja)"
                .CommandText += " LIMIT 5000"
                .Connection = _Conexion

                Dim adapter As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable()

                adapter.Fill(dt)

                CargarLista(dt, lst)
            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Loads into this instance the first non-baja product whose cod_bar equals cod exactly,
    ''' without trimming, optionally limited to a comma-separated list of rubro ids. No match leaves
    ''' the instance as it was. rubrosIds must not be Nothing, because Trim is called on it.
    ''' </summary>
    Public Sub FillByProductoVenta(ByVal cod As String, ByVal rubrosIds As String, ByRef _Conexion As MySqlConnection)

        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "Select " & CAMPOS & " FROM producto p WHERE cod_bar =?cod_bar "
                .Connection = _Conexion
                .Parameters.AddWithValue("cod_bar", cod)
                If rubrosIds.Trim <> "" Then
                    Dim strRubros As String = ""
                    Dim nroRubro As Integer = 0
                    ' Uses the same numbering as FillListByRemitoProveedor: "4,6" yields
                    ' "?rubro0,?rubro1".
                    For Each rubroId As String In rubrosIds.Split(","c)
                        strRubros &= $"?rubro{nroRubro},"
                        .Parameters.AddWithValue($"rubro{nroRubro}", rubroId.Trim())
                        nroRubro += 1
                    Next
                    strRubros = strRubros.Remove(strRubros.Length - 1)
                    .CommandText += " And rubro_id In (" & strRubros & ")"
                End If
                .CommandText += " And ISNULL(baja)"

                Dim adapter As New MySqlDataAdapter(cmd)
                Dim datatable As New DataTable

                adapter.Fill(datatable)
                If datatable.Rows.Count > 0 Then
                    CargarFila(datatable.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Lists non-baja products counted as in stock, using two UNIONed queries that share the same
    ''' optional filters: currency ids, the calculation type's formacalculo and an exact barcode.
    ''' </summary>
    Public Shared Function FillListConStock(ByRef _Conexion As MySqlConnection, Optional ByVal lstMonedaIds As List(Of Integer) = Nothing, Optional ByVal formaCalculoPC As String = "", Optional ByVal codBar As String = "") As List(Of producto)
        Using cmd As New MySqlCommand()
            Dim lstProductos As New List(Of producto)
            With cmd
                Dim filtroMoneda As String = ""
                Dim filtroTipoProductoCalculo As String = ""
                Dim filtroCodBar As String = ""

                ' Currency ids are joined as literals: [1, 2] gives " AND pc.moneda_id IN (1,2)".
                ' Nothing or an empty list adds no condition.
                If lstMonedaIds IsNot Nothing AndAlso lstMonedaIds.Any Then
                    filtroMoneda = " AND pc.moneda_id IN (" & String.Join(",", lstMonedaIds) & ")"
                End If
                If Not String.IsNullOrWhiteSpace(formaCalculoPC) Then
                    filtroTipoProductoCalculo = " AND tpc.formacalculo=?formaCalculoPC "
                    ' Each parameter is added once, but its placeholder appears in both halves of
                    ' the UNION, and both occurrences bind to the same value.
                    .Parameters.AddWithValue("?formaCalculoPC", formaCalculoPC)
                End If
                If codBar <> "" Then
                    filtroCodBar = " AND p.cod_bar=?codBar "
                    .Parameters.AddWithValue("?codBar", codBar)
                End If

                ' In the first half, products not tracked by producto_stk count as in stock when a
                ' producto_cantidad row has cantidad above 0. In the second half, tracked products
                ' count when their latest movimiento, picked by the subquery ordering by fechahora
                ' descending with LIMIT 1, has an estado whose efecto is INGRESO. The joins use
                ' alias p, which this text relies on prefijo to supply. UNION also drops rows
                ' repeated between the halves.
                .CommandText = $"SELECT {CAMPOS} FROM producto {prefijo} 
                    JOIN producto_cantidad pcant ON pcant.producto_id=p.id
                    JOIN producto_calculo pc ON pc.producto_id=p.id 
                    JOIN tipo_producto_calculo tpc ON tpc.id=pc.tipo_producto_calculo_id
                    WHERE NOT p.es_producto_stk AND ISNULL(p.baja) AND pcant.cantidad>0 {filtroMoneda} {filtroTipoProductoCalculo} {filtroCodBar}
                    GROUP BY p.id
                    UNION
                    SELECT {CAMPOS} FROM producto {prefijo}
                    JOIN producto_stk ps ON ps.producto_id=p.id
                    JOIN movimiento m ON m.producto_stk_id=ps.id AND m.id=(select id from movimiento where producto_stk_id=ps.id ORDER BY fechahora desc LIMIT 1)
                    JOIN movimiento_estado me ON me.id=m.movimiento_estado_id
                    JOIN producto_calculo pc ON pc.producto_id=p.id 
                    JOIN tipo_producto_calculo tpc ON tpc.id=pc.tipo_producto_calculo_id
                    WHERE p.es_producto_stk AND ISNULL(p.baja) AND me.efecto='INGRESO' {filtroMoneda} {filtroTipoProductoCalculo} {filtroCodBar}
                    GROUP BY p.id "
                .Connection = _Conexion
                Dim adapter As New MySqlDataAdapter(cmd)
                Dim datatable As New DataTable()
                adapter.Fill(datatable)
                CargarLista(datatable, lstProductos)
            End With
            Return lstProductos
        End Using
    End Function

    ''' <summary>
    ''' Lists products having a property with exactly this name and value, sorted by description,
    ''' over the session connection and with no baja filter.
    ''' </summary>
    Public Shared Function FillListProductoPropiedadValor(ByVal NombrePropiedad As String, ByVal ValorPropiedad As String) As List(Of producto)

        Using cmd As New MySqlCommand
            Dim lst As New List(Of producto)
            With cmd
                .CommandText = "Select " & CAMPOS & " FROM producto p
 JOIN propiedad_producto prpr On prpr.producto_id = p.id 
 JOIN propiedad pr On pr.id=prpr.propiedad_id 
 WHERE  pr.nombre = ?NombrePropiedad And prpr.valor = ?ValorPropiedad"
                .Parameters.AddWithValue("NombrePropiedad", NombrePropiedad)
                .Parameters.AddWithValue("ValorPropiedad", ValorPropiedad)
                .CommandText += " ORDER BY p.descripcion "
                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim adapter As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable()
                adapter.Fill(dt)
                CargarLista(dt, lst)
            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Searches properties without regard to case, comparing stored and given names and values in
    ''' upper case. The two lists act as independent sets, not pairs, so names ["color","talle"]
    ''' with values ["rojo","XL"] also match a color of XL. If either list is empty, the result is
    ''' empty and no query runs.
    ''' </summary>
    Public Shared Function FillListProductoPropiedadesValor(ByVal lstNombrePropiedad As List(Of String), ByVal lstValorPropiedad As List(Of String)) As List(Of producto)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of producto)
            If lstNombrePropiedad.Count > 0 AndAlso lstValorPropiedad.Count > 0 Then
                Dim strNombres As String = ""
                Dim strValores As String = ""
                Dim nroNombre As Integer = 0
                Dim nroValor As Integer = 0

                For Each propNombre As String In lstNombrePropiedad
                    ' Wrapping each placeholder in UPPER makes the parameter side match the UPPER
                    ' applied to the columns.
                    strNombres &= $"UPPER (?nombre{nroNombre}),"
                    cmd.Parameters.AddWithValue($"nombre{nroNombre}", propNombre)
                    nroNombre += 1
                Next
                If strNombres.Length > 0 Then strNombres = strNombres.Remove(strNombres.Length - 1)

                For Each propValor As String In lstValorPropiedad
                    strValores &= $"UPPER (?valor{nroValor}),"
                    cmd.Parameters.AddWithValue($"valor{nroValor}", propValor)
                    nroValor += 1
                Next
                If strValores.Length > 0 Then strValores = strValores.Remove(strValores.Length - 1)

                With cmd
                    ' There is no GROUP BY, so a product matching on several properties is
                    ' returned once per matching propiedad_producto row.
                    .CommandText = $"SELECT {CAMPOS} FROM producto p
 JOIN propiedad_producto prpr ON prpr.producto_id = p.id 
 JOIN propiedad pr ON pr.id=prpr.propiedad_id 
 WHERE UPPER(pr.nombre) IN ({strNombres}) 
 AND UPPER(prpr.valor) IN ({strValores}) "
                    .Connection = ClsVariablesSesion.Instancia.getConn

                    Dim adapter As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable()
                    adapter.Fill(dt)
                    CargarLista(dt, lst)
                End With
            End If
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Filters products by any mix of brand ids, rubro ids, marca pertenece terms, update date, the
    ''' externo flag, baja and a catalog supplier. Each argument left as Nothing, empty or default
    ''' adds no condition.
    ''' </summary>
    Public Shared Function FillListByMarcaRubro(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, ByVal lstMarcaIds As List(Of Integer), ByVal lstRubroIds As List(Of Integer), ByVal perteneceMarca As String, ByVal propios? As Boolean, Optional ByVal baja? As Boolean = Nothing, Optional UltimaActualizacion As DateTime = Nothing, Optional ByVal ProveedorCatalogo As proveedor = Nothing) As List(Of producto)
        Using _Comm As New MySqlCommand
            Dim listRetorno As List(Of producto) = New List(Of producto)

            With _Comm
                _Comm.CommandText = "SELECT " & CAMPOS & " FROM producto p" & vbCrLf

                ' The marca join is added only when pertenece terms are given, because only those
                ' terms refer to m.pertenece.
                If (Not String.IsNullOrWhiteSpace(perteneceMarca)) Then
                    _Comm.CommandText &= " JOIN marca m ON m.id=p.marca_id"
                End If

                ' A supplier with id above zero keeps only products that have a producto_calculo
                ' row for that supplier and for ClsVariablesSesion.Instancia.Empresa. The
                ' tipo_producto_calculo join adds no filter of its own.
                If ProveedorCatalogo IsNot Nothing AndAlso ProveedorCatalogo.id > 0 Then
                    _Comm.CommandText &= " JOIN producto_calculo pc ON pc.producto_id=p.id AND pc.proveedor_id=?proveedor_id AND pc.empresa_id=?empresa_id" & vbCrLf &
                    " JOIN tipo_producto_calculo tpc on tpc.id=pc.tipo_producto_calculo_id" & vbCrLf
                    _Comm.Parameters.AddWithValue("?proveedor_id", ProveedorCatalogo.id)
                    _Comm.Parameters.AddWithValue("?empresa_id", ClsVariablesSesion.Instancia.Empresa.id)
                End If

                _Comm.CommandText &= " WHERE 1=1"

                If (lstMarcaIds IsNot Nothing AndAlso lstMarcaIds.Any) Then
                    Dim strIds As String = String.Join(",", lstMarcaIds)
                    _Comm.CommandText &= String.Format(" AND marca_id IN ({0})", strIds)
                End If

                If (lstRubroIds IsNot Nothing AndAlso lstRubroIds.Any) Then
                    Dim strIds As String = String.Join(",", lstRubroIds)
                    _Comm.CommandText &= String.Format(" AND rubro_id IN ({0})", strIds)
                End If

                ' Each comma-separated term becomes its own AND LIKE, so all must match: "A,B"
                ' requires m.pertenece to contain both "A" and "B". Terms are not trimmed, so "A,
                ' B" searches for " B" with its leading space.
                If Not String.IsNullOrWhiteSpace(perteneceMarca) Then
                    Dim ip As Integer = 0

                    For Each mp In perteneceMarca.Split(","c)
                        _Comm.CommandText &= String.Format(" AND m.pertenece LIKE ?p{0}", ip)
                        _Comm.Parameters.AddWithValue(String.Format("p{0}", ip), "%" & mp & "%")
                        ip += 1
                    Next
                End If

                ' The default Nothing is DateTime.MinValue, so any other value turns the filter
                ' on. Only the date part is compared: a value at 15:30 still includes everything
                ' updated from the start of that day.
                If UltimaActualizacion <> Nothing Then
                    _Comm.CommandText &= " AND DATE(p.updated_at) >= ?ultimaAct"
                    _Comm.Parameters.AddWithValue("?ultimaAct", UltimaActualizacion.Date)
                End If

                ' propios True keeps products whose externo is false, False keeps external ones,
                ' and Nothing skips the test.
                If propios IsNot Nothing Then
                    If propios Then
                        _Comm.CommandText &= " And Not p.externo"
                    Else
                        _Comm.CommandText &= " And p.externo"
                    End If
                End If

                If baja IsNot Nothing Then
                    If baja Then
                        _Comm.CommandText &= " And Not ISNULL(p.baja) "
                    Else
                        _Comm.CommandText &= " And ISNULL(p.baja) "
                    End If
                End If

                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(_Comm)

                Dim dt As New Data.DataTable
                da.Fill(dt)
                CargarLista(dt, listRetorno)

                ' The result is returned by assigning to the function name. The function ends
                ' right after, so the list filled above is what the caller receives.
                FillListByMarcaRubro = listRetorno

            End With
        End Using
    End Function
End Class
