' Builds and runs MySQL queries that return products matching many optional filters, plus a
' smaller query that lists description fragments. The two narrower FillListByFilter overloads turn
' their id lists into comma-separated strings and forward to the wide overload. The wide overload
' assembles one SELECT in a fixed order: joins, then WHERE 1=1 with appended AND clauses, then
' GROUP BY and ORDER BY, adding named parameters as it goes. The aliases pc, tpc and pcult exist
' only when their joins were appended, and later clauses that use them depend on that earlier
' choice. The company id comes from ClsVariablesSesion, and the filled DataTable goes to
' CargarLista together with the list that is returned.
Imports MySql.Data.MySqlClient

Partial Public Class producto

    <Obsolete("Que es esto? se borra?")>
    Public Function getDescripcion() As List(Of String)

        ' Runs on the shared session connection and returns one string per distinct row, with NULL
        ' turned into an empty string; no rows gives an empty list, never Nothing.
        Using _Comm As New MySqlCommand
            Dim listRetorno As List(Of String) = New List(Of String)

            With _Comm
                .Connection = ClsVariablesSesion.Instancia.getConn
                .CommandText = "SELECT DISTINCT SUBSTRING(p.descripcion from 15) as descripcion FROM producto p limit 17"

                Dim da As New MySqlDataAdapter(_Comm)
                Dim dt As New Data.DataTable
                da.Fill(dt)
                Dim str As String

                If dt.Rows.Count > 0 Then

                    For Each dr As DataRow In dt.Rows

                        If Not dr.Item("descripcion") Is DBNull.Value Then
                            str = dr.Item("descripcion")
                        Else
                            str = ""
                        End If
                        listRetorno.Add(str)
                    Next

                End If
                Return listRetorno
            End With
        End Using

    End Function
    ''' <summary>
    ''' Converts the list arguments to the string form the wide overload expects and forwards
    ''' everything else. rubroId, idProveedorCatalogo, codigoExacto and enCatalogoProv are fixed at
    ''' 0/False. lstPropiedadValor is passed both as lstPropiedadValor and as
    ''' lst_FiltroPropiedadValor, so each pair becomes a required property filter.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, ByVal lstRubrosIds As List(Of Integer), lstProductosNoBuscar As List(Of Integer), Optional descmarca As String = "", Optional cod As String = "", Optional codProv As String = "", Optional lstPropiedadValor As List(Of propiedad_valor) = Nothing, Optional baja As Integer = 0, Optional marcaID As Integer = 0, Optional productosHijos As Boolean = False, Optional Detalle As String = "", Optional externo As Boolean? = False, Optional Modelo As modelo = Nothing, Optional ProveedorID As Integer = 0) As List(Of producto)

        Dim rubros As String = ""
        If lstRubrosIds IsNot Nothing AndAlso lstRubrosIds.Count > 0 Then
            ' An empty or Nothing list leaves rubros as "", which the wide overload treats as no
            ' rubro filter. For example, {3, 8} becomes "3,8".
            rubros = String.Join(",", lstRubrosIds.Select(Function(x) x.ToString()))
        End If

        Dim ProductosNoBuscar As String = ""
        If lstProductosNoBuscar IsNot Nothing AndAlso lstProductosNoBuscar.Count > 0 Then
            For Each idProductoNO In lstProductosNoBuscar
                ProductosNoBuscar &= idProductoNO & ","
            Next
            ' Drops the trailing comma left by the loop, so {4, 9} gives "4,9" and not "4,9,".
            ProductosNoBuscar = ProductosNoBuscar.Remove(ProductosNoBuscar.Length - 1)
        Else
            ProductosNoBuscar = ""
        End If

        Return FillListByFilter(_Conexion, descmarca, cod, codProv, 0, ProductosNoBuscar, lstPropiedadValor, rubros, baja, marcaID, productosHijos, 0, False, False, lstPropiedadValor,, externo, Modelo,,, ProveedorID)

    End Function
    ''' <summary>
    ''' Filters by rubros only. Every other filter is off, except that baja 0 keeps only products
    ''' without baja and externo False keeps only rows where p.externo is false.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByVal lstRubrosIds As List(Of Integer) = Nothing) As List(Of producto)

        Dim rubros As String = ""
        If lstRubrosIds IsNot Nothing AndAlso lstRubrosIds.Count > 0 Then
            rubros = String.Join(",", lstRubrosIds.Select(Function(x) x.ToString()))
        End If

        Return FillListByFilter(_Conexion, "", "", "", 0, "", Nothing, rubros, 0, 0, False, 0, False, False, Nothing, , False,,,, ProveedorID:=0, EsProductoStk:=Nothing)

    End Function

    Public Shared Function FillListByFilter(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByVal descCodMarcaProp As String = "", Optional ByVal cod As String = "", Optional ByVal codProv As String = "", Optional ByVal rubroId As Integer = 0, Optional IdsProductosNoBuscar As String = "", Optional lstPropiedadValor As List(Of propiedad_valor) = Nothing, Optional rubrosIds As String = "", Optional baja As Integer = 0, Optional marcaID As Integer = 0, Optional productosHijos As Boolean = False, Optional idProveedorCatalogo As Integer = 0, Optional codigoExacto As Boolean = False, Optional enCatalogoProv As Boolean = False, Optional lst_FiltroPropiedadValor As List(Of propiedad_valor) = Nothing, Optional actualizadosAntesDe As DateTime = Nothing, Optional externo As Boolean? = False, Optional Modelo As modelo = Nothing, Optional actualizadosDespuesDe As DateTime = Nothing, Optional strTiposProductoCalculo As String = "", Optional ProveedorID As Integer = 0, Optional productoPertenece As String = "", Optional soloReceta As Boolean = False, Optional esProductoStk As Boolean? = Nothing, Optional buscarSoloPC As Boolean? = Nothing,
                                              Optional productoId As Integer = 0) As List(Of producto)
        Using _Comm As New MySqlCommand
            Dim listRetorno As List(Of producto) = New List(Of producto)

            With _Comm
                ' CAMPOS supplies the column list, and the marca join is always present because
                ' the word search matches m.descripcion.
                _Comm.CommandText = "SELECT " & CAMPOS & " FROM producto p" & vbCrLf &
                        " JOIN marca m on m.id=p.marca_id" & vbCrLf

                If soloReceta Then
                    _Comm.CommandText &= " JOIN receta r ON r.producto_id=p.id" & vbCrLf
                End If

                Dim agregarJoinProductoCalculo As Boolean = False

                ' When the session's calculation types include one named CODIGO, the
                ' producto_calculo join is added even without a supplier, so code searches also
                ' match calculation texts.
                Dim bTipoCalculoCodigo As Boolean = ClsEnumerados.Instancia.lstTipoProductoCalculo.Exists(Function(x) x.tipo.ToUpper = "CODIGO")

                If idProveedorCatalogo > 0 Then
                    agregarJoinProductoCalculo = True
                    ' With enCatalogoProv the join is inner, so only products that have a
                    ' calculation row for that supplier and company come back. Otherwise it is a
                    ' LEFT join and all products are kept.
                    _Comm.CommandText &= IIf(enCatalogoProv, "", " LEFT") & " JOIN producto_calculo pc ON pc.producto_id=p.id AND pc.proveedor_id=?idProveedorCatalogo AND pc.empresa_id=?empresa_id" & vbCrLf &
                                        " LEFT JOIN tipo_producto_calculo tpc on tpc.id=pc.tipo_producto_calculo_id" & vbCrLf
                    .Parameters.AddWithValue("?idProveedorCatalogo", idProveedorCatalogo)
                ElseIf idProveedorCatalogo = 0 AndAlso codProv <> "" OrElse bTipoCalculoCodigo Then
                    agregarJoinProductoCalculo = True
                    _Comm.CommandText &= IIf(enCatalogoProv, "", " LEFT") & " JOIN producto_calculo pc ON pc.producto_id=p.id AND NOT ISNULL(pc.proveedor_id) AND pc.empresa_id=?empresa_id" & vbCrLf &
                                        " LEFT JOIN tipo_producto_calculo tpc on tpc.id=pc.tipo_producto_calculo_id" & vbCrLf
                End If

                ' A DateTime argument left at its default equals Nothing (DateTime.MinValue), so
                ' the pcult join is only added when at least one date bound was given.
                If actualizadosAntesDe <> Nothing Or actualizadosDespuesDe <> Nothing Then
                    ' pcult is limited to the single newest producto_calculo row of the product by
                    ' fechahora, filtered by company, by supplier (or no supplier) and optionally
                    ' by type.
                    _Comm.CommandText &= " LEFT JOIN producto_calculo pcult ON pcult.producto_id=p.id AND pcult.id = (" &
                        "SELECT c.id FROM producto_calculo c JOIN tipo_producto_calculo tpc ON tpc.id=c.tipo_producto_calculo_id " & vbCrLf &
                        " WHERE c.producto_id=p.id AND c.empresa_id=?empresa_id " & IIf(idProveedorCatalogo > 0, " AND c.proveedor_id=?proveedor_id", " AND ISNULL(proveedor_id)") &
                        IIf(Not String.IsNullOrWhiteSpace(strTiposProductoCalculo), " AND tpc.tipo IN (" & String.Join(",", strTiposProductoCalculo.Split(","c).Select(Function(x, n) "?tipo_calculo" & n)) & ")", "") &
                        " ORDER BY c.fechahora DESC LIMIT 1)" & vbCrLf

                    If Not String.IsNullOrWhiteSpace(strTiposProductoCalculo) Then
                        Dim nTipo As Integer = 0
                        For Each tipoCalculo In strTiposProductoCalculo.Split(","c)
                            _Comm.Parameters.AddWithValue("?tipo_calculo" & nTipo, tipoCalculo)
                            nTipo += 1
                        Next
                    End If

                    If idProveedorCatalogo > 0 Then
                        _Comm.Parameters.AddWithValue("?proveedor_id", idProveedorCatalogo)
                    End If
                End If

                ' Added unconditionally because the pc join and the pcult subquery both refer to
                ' ?empresa_id.
                _Comm.Parameters.AddWithValue("?empresa_id", ClsVariablesSesion.Instancia.Empresa.id)

                If Modelo IsNot Nothing AndAlso Modelo.id > 0 Then
                    _Comm.CommandText &= " JOIN producto_modelo pm ON pm.producto_id = p.id AND pm.modelo_id=?modelo_id" & vbCrLf
                    _Comm.Parameters.AddWithValue("?modelo_id", Modelo.id)
                End If

                ' The always-true condition lets every later filter start with AND, whichever ones
                ' are active.
                _Comm.CommandText &= " WHERE 1=1"

                ' Each space-separated word must match at least one of the columns below (OR
                ' inside the word, AND across words). "foo bar" gives ?palabra1 = "%foo%" and
                ' ?palabra2 = "%bar%". Two spaces in a row produce an empty word whose pattern
                ' "%%" matches any non-null value.
                If descCodMarcaProp.Length > 0 Then

                    Dim ip As Integer = 1
                    Dim lstPalabras() As String = descCodMarcaProp.Split(CChar(" "))
                    Dim i As Integer = 0
                    Dim palabra As String

                    While i < lstPalabras.Length

                        palabra = lstPalabras(i)

                        _Comm.CommandText &= " AND (p.descripcion Like ?palabra" & CStr(ip).Trim() & " Or m.descripcion Like ?palabra" & ip.ToString().Trim() & " Or cod_bar Like ?palabra" & ip.ToString().Trim() & " Or cod_bar_proveedor Like ?palabra" & ip.ToString().Trim()

                        'BUSCAR POR CODIGO EN TABLA PRODUCTO CALCULO
                        If agregarJoinProductoCalculo Then
                            ' Added only when the pc and tpc aliases were joined above, otherwise
                            ' the reference would not resolve.
                            _Comm.CommandText &= " Or (tpc.tipo='CODIGO' AND TRIM(pc.texto) LIKE ?palabra" & ip.ToString().Trim() & ")"
                        End If

                        ' Matches products that have any property value containing the word, with
                        ' the trimmed value compared.
                        _Comm.CommandText &= " Or p.id In (Select pr.id FROM producto " & vbCrLf &
                            " pr JOIN propiedad_producto prpr On prpr.producto_id = pr.id " & vbCrLf &
                            String.Format(" WHERE TRIM(prpr.valor) Like ?palabra{0})", ip)
                        If cfg_Configuracion.Param_ACTIVA_BUSQUEDA_POR_DETALLE_PROD Then
                            _Comm.CommandText &= String.Format(" OR (p.detalles LIKE ?palabra{0}) ", ip)
                        End If
                        ' Closes the parenthesised OR group opened for this word.
                        _Comm.CommandText &= ") "

                        _Comm.Parameters.AddWithValue(String.Format("?palabra{0}", ip), "%" & palabra.Trim & "%")
                        i += 1
                        ip += 1
                    End While

                End If

                ' When both codes are given, a single ?cod_bar value is matched against the
                ' barcode, the supplier barcode or a CODIGO calculation text. With codigoExacto
                ' the value is used as given, otherwise it is wrapped in %.
                If cod.Length > 0 And codProv.Length > 0 Then
                    _Comm.CommandText &= " AND (cod_bar Like ?cod_bar Or cod_bar_proveedor Like ?cod_bar OR (tpc.tipo='CODIGO' AND pc.texto LIKE ?cod_bar))"
                    _Comm.Parameters.AddWithValue("cod_bar", IIf(codigoExacto, cod, "%" & cod & "%"))
                Else
                    If codProv.Length > 0 Then
                        _Comm.CommandText &= " AND (cod_bar_proveedor Like ?codProv OR (tpc.tipo='CODIGO' AND pc.texto LIKE ?codProv))"
                        _Comm.Parameters.AddWithValue("codProv", IIf(codigoExacto, codProv, "%" & codProv & "%"))
                    End If
                    If cod.Length > 0 Then
                        _Comm.CommandText &= " AND cod_bar Like ?cod_bar"
                        _Comm.Parameters.AddWithValue("cod_bar", IIf(codigoExacto, cod, "%" & cod & "%"))
                    End If
                End If

                If rubroId > 0 Then
                    _Comm.CommandText &= " AND p.rubro_id = ?rubroId"
                    _Comm.Parameters.AddWithValue("rubroId", rubroId)
                End If

                If IdsProductosNoBuscar.Length > 0 Then
                    ' Val reads each comma piece as a number and unreadable pieces become 0, so
                    ' "5, 7,x" turns into "NOT IN (5,7,0)".
                    _Comm.CommandText &= " AND p.id Not In (" & String.Join(",", IdsProductosNoBuscar.Split(","c).Select(Function(x) CLng(Val(x)))) & ")"
                End If

                If rubrosIds.Trim() <> "" Then
                    _Comm.CommandText &= " AND p.rubro_id In (" & String.Join(",", rubrosIds.Split(","c).Select(Function(x) CLng(Val(x)))) & ")"
                End If

                If marcaID > 0 Then
                    _Comm.CommandText &= " AND p.marca_id = ?marca_id"
                    _Comm.Parameters.AddWithValue("marca_id", marcaID)
                End If

                ' A baja of 2 means no filter. Otherwise the integer is converted to Boolean, so
                ' any nonzero value keeps rows with baja set and 0 keeps rows where baja is NULL.
                If baja <> 2 Then
                    If baja Then
                        _Comm.CommandText &= " AND Not ISNULL(p.baja) "
                    Else
                        _Comm.CommandText &= " AND ISNULL(p.baja) "
                    End If
                End If

                If productosHijos Then
                    _Comm.CommandText &= " AND Not ISNULL(p.padre_producto_id)"
                End If


                ' Each pair adds its own IN subquery, so a product must have every listed property
                ' name/value pair. Parameter numbering starts at 1.
                If lst_FiltroPropiedadValor IsNot Nothing AndAlso lst_FiltroPropiedadValor.Count > 0 Then
                    Dim i As Integer = 0
                    For Each psr In lst_FiltroPropiedadValor
                        'sumo 1 por q la primera vez es cero
                        i = i + 1
                        _Comm.CommandText &= vbCrLf
                        _Comm.CommandText &= " AND p.id IN (SELECT pp.producto_id FROM propiedad_producto pp" & vbCrLf &
                            " JOIN propiedad pr ON pr.id=pp.propiedad_id " & vbCrLf &
                            " WHERE TRIM(pr.nombre) LIKE ?propiedad_nombre" & CStr(i) & " AND TRIM(pp.valor) LIKE ?propiedad_valor" & CStr(i) & ")"
                        _Comm.Parameters.AddWithValue("?propiedad_nombre" & CStr(i), psr.Propiedad.nombre.Trim)
                        _Comm.Parameters.AddWithValue("?propiedad_valor" & CStr(i), psr.nombre.Trim)
                        _Comm.CommandText &= vbCrLf
                    Next
                End If


                ' Both date bounds compare only the date part of the newest pcult row. That row is
                ' present because the join above is added whenever either bound is set.
                If actualizadosDespuesDe <> Nothing Then
                    _Comm.CommandText &= " AND DATE(pcult.fechahora)>=?actualizadosDespuesDe"
                    _Comm.Parameters.AddWithValue("?actualizadosDespuesDe", actualizadosDespuesDe.Date)
                End If

                If actualizadosAntesDe <> Nothing Then
                    _Comm.CommandText &= " AND DATE(pcult.fechahora)<=?actualizadosAntesDe"
                    _Comm.Parameters.AddWithValue("?actualizadosAntesDe", actualizadosAntesDe.Date)
                End If

                ' Only Nothing skips this filter. The default False restricts results to rows
                ' where p.externo is false.
                If externo IsNot Nothing Then
                    _Comm.CommandText &= " AND p.externo=?externo"
                    _Comm.Parameters.AddWithValue("?externo", externo)
                End If

                If ProveedorID > 0 Then
                    ' Matches a supplier on any producto_calculo row, without the company
                    ' condition used by the pc join.
                    _Comm.CommandText &= " AND p.id IN (SELECT DISTINCT producto_id FROM producto_calculo WHERE proveedor_id=?ProveedorID)"
                    _Comm.Parameters.AddWithValue("?ProveedorID", ProveedorID)
                End If

                If Not String.IsNullOrWhiteSpace(productoPertenece) Then
                    Dim nI As Integer = 0
                    ' Every comma-separated term must appear in the 'pertenece' value that
                    ' sfGetAdicional returns. For example, "a,b" adds two ANDed LIKE clauses with
                    ' ?pertenece0 = "%a%" and ?pertenece1 = "%b%".
                    For Each pp In productoPertenece.Split(","c)
                        _Comm.CommandText &= String.Format(" AND sfGetAdicional(p.adicionales, 'pertenece') LIKE ?pertenece{0}", nI)
                        _Comm.Parameters.AddWithValue(String.Format("?pertenece{0}", nI), "%" & pp.Trim & "%")
                        nI = nI + 1
                    Next
                End If

                If esProductoStk IsNot Nothing Then
                    If esProductoStk Then
                        _Comm.CommandText &= " AND p.es_producto_stk"
                    Else
                        _Comm.CommandText &= " AND NOT p.es_producto_stk"
                    End If
                End If

                If buscarSoloPC IsNot Nothing Then
                    ' Only True narrows the results; False behaves like Nothing and adds no
                    ' condition.
                    If buscarSoloPC Then
                        _Comm.CommandText &= " AND (NOT p.es_producto_stk)"
                    End If
                End If

                If productoId > 0 Then
                    _Comm.CommandText &= " AND p.id=?productoId"
                    _Comm.Parameters.AddWithValue("?productoId", productoId)
                End If

                If agregarJoinProductoCalculo Then
                    ' Needed because the producto_calculo join can return several rows per
                    ' product, and grouping collapses them to one per p.id.
                    _Comm.CommandText &= vbCrLf & " GROUP BY p.id"
                End If

                _Comm.CommandText &= vbCrLf & " ORDER BY p.descripcion "

                ' The connection is attached only after the text and parameters are complete. It
                ' comes from the caller, not from the session as in getDescripcion.
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(_Comm)

                Dim dtRet As New Data.DataTable
                da.Fill(dtRet)
                CargarLista(dtRet, listRetorno)

                ' Assigning to the function name sets the return value, which is the list
                ' CargarLista filled from dtRet.
                FillListByFilter = listRetorno

            End With
        End Using

    End Function

End Class
