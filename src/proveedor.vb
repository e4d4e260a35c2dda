''' <summary>
''' Models a supplier row of the proveedor table, linked through entidad_id to an entidad record
''' that supplies names, address, phones, mails, tax status and location. The Fill methods build a
''' SELECT from the dbTABLAS column list, optionally filtered, and pass each DataRow to CargarFila,
''' which copies it into a proveedor. Insert, Update and InsertUpdate save the Entidad first, so the
''' supplier row is written with that entity's id. Related data such as the entity, categories,
''' currencies, client branches and the commission is read on first access through the session
''' connection and then kept on the instance, so it does not change until a setter replaces it.
''' Named extra values are read and written through an adicional helper bound to this instance.
''' </summary>
Public Class proveedor
    ''' <summary>
    ''' Each supplier gets its own adicional helper, built with a back reference to this instance.
    ''' Every getAdicional, setAdicional, hasAdicional and name-list call below delegates to it.
    ''' </summary>
    Private _adicional As adicional = New adicional(Me)

    Public Function getAdicional(nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function

    Public Function getAdicionales(nombreAdicional As String) As List(Of String)
        Return _adicional.getAdicionales(nombreAdicional)
    End Function

    Public Sub setAdicional(nombreAdicional As String, valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub

    Public Sub setAdicional(nombreAdicional As String, valores() As String)
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub

    Public Function hasAdicional(nombreAdicional As String, unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function

    Public Function vLstNombresAdicionales() As List(Of String)
        Return _adicional.vLstNombresAdicionales()
    End Function

    ''' <summary>
    ''' Key under which the agile-service branch ids are stored among the extra values. The SQL in
    ''' FillListConRestricciones repeats this same literal, so renaming the key means changing that
    ''' query as well.
    ''' </summary>
    Public Shared Property vSucursalesServAgilNombreAdic As String = "sucursales_servicio_agil"
    Public ReadOnly Property vLstSucursalesServicoAgil As List(Of sucursal)
        Get
            ' The stored ids are mapped to branches in the cached ClsEnumerados branch list, and
            ' the result keeps their stored order. An id that appears twice is added twice.
            Dim ret As New List(Of sucursal)

            For Each idSucursalStr As String In getAdicionales(vSucursalesServAgilNombreAdic)
                ' Entries that are not numeric, are zero, or have no matching branch are skipped.
                ' For stored values "4", "x", "0" and "9", only branches 4 and 9 are looked up.
                If IsNumeric(idSucursalStr) AndAlso CInt(idSucursalStr) <> 0 Then
                    Dim sucSA = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = CInt(idSucursalStr))

                    If sucSA IsNot Nothing Then
                        ret.Add(sucSA)
                    End If
                End If
            Next

            Return ret
        End Get
    End Property

    Public ReadOnly Property NombreProv() As String
        Get
            Dim NombreAux As String
            ' Reading Entidad may load the entity from the database on first access. A missing
            ' name becomes an empty string, so callers can compare with "" and never see Nothing.
            If Me.Entidad.nombre IsNot Nothing Then
                NombreAux = Me.Entidad.nombre.Trim
            Else
                NombreAux = ""
            End If

            Return NombreAux
        End Get
    End Property

    Public ReadOnly Property ApellidoProv() As String
        Get
            Dim ApellidoAux As String

            ' Same null-to-empty rule as NombreProv, written with the If coalescing operator.
            ApellidoAux = If(Me.Entidad.apellido, "").Trim

            Return ApellidoAux
        End Get
    End Property

    Public ReadOnly Property v_ProveedorAyN As String
        Get
            Dim ProveedorAyN As String
            ' Picks the display name from whichever parts exist. "Pérez" and "Juan" give "Pérez,
            ' Juan", only "Juan" gives "Juan", and when both are blank the company name
            ' razon_social is used.
            If ApellidoProv <> "" And NombreProv <> "" Then
                ProveedorAyN = (ApellidoProv & ", " & NombreProv)
            ElseIf ApellidoProv = "" And NombreProv <> "" Then
                ProveedorAyN = NombreProv
            ElseIf ApellidoProv <> "" And NombreProv = "" Then
                ProveedorAyN = ApellidoProv
            Else
                ProveedorAyN = razon_social
            End If
            Return ProveedorAyN
        End Get
    End Property

    Public ReadOnly Property v_domicilio As String
        Get
            ' The company address wins when it has any non-blank text and is returned untrimmed.
            ' Otherwise the entity's own address is returned.
            If direccion_empresa.Trim.Length > 0 Then
                Return direccion_empresa
            Else
                Return Entidad.domicilio
            End If
        End Get
    End Property

    Public ReadOnly Property v_emails As String
        Get
            Dim ret As String = ""
            ' Each address is followed by a space, so "a@x b@y " keeps its trailing space.
            For Each unMail As mail In Entidad.lstMail
                ret += unMail.v_email & " "
            Next

            Return ret
        End Get
    End Property


    Public ReadOnly Property v_telefonos As String
        Get
            Dim ret As String = ""
            For Each telef As telefono In Entidad.lstTelefono
                ' Each phone is written as "(area) number/", and the final slash is cut off
                ' afterwards. Two phones give "(11) 4444/(351) 5555", and no phones give an empty
                ' string.
                ret += "(" & telef.cod_area & ") " & telef.numero & "/"
            Next
            If ret.Length > 0 Then
                ret = ret.Substring(0, ret.Length - 1)
            End If

            Return ret
        End Get
    End Property


    Public ReadOnly Property v_ciudad As String
        Get
            Dim ciudad As String = ""
            ' Builds "City, Province (Country)". The country is appended only inside the province
            ' branch, so a blank province also hides the country. With no Localidad the result is
            ' an empty string.
            If Entidad.Localidad IsNot Nothing Then
                ciudad += Entidad.Localidad.nombre

                If Not Entidad.Localidad.Provincia.nombre = "" Then
                    ciudad += ", " & Entidad.Localidad.Provincia.nombre
                    If Not Entidad.Localidad.Provincia.Pais.nombre = "" Then
                        ciudad += " (" & Entidad.Localidad.Provincia.Pais.nombre & ")"
                    End If
                End If
            End If


            Return ciudad
        End Get
    End Property

    Public ReadOnly Property vProvincia() As String
        Get
            Return Entidad.Localidad.vLocalidadProvincia
        End Get
    End Property

    Public ReadOnly Property vBaja As Boolean
        Get
            ' baja is a Date, not a flag. The supplier counts as deactivated whenever baja differs
            ' from the default value dbCOLUMNS reports for the Date type.
            Return baja <> dbCOLUMNS.getDefaultValue(baja.GetType)
        End Get
    End Property

    Public ReadOnly Property vIva() As String
        Get

            Return Entidad.iva
        End Get
    End Property

    Public ReadOnly Property v_EsUsuario() As String
        Get
            ' The property is typed String, so the Boolean results reach callers as the text
            ' "True" or "False". A linked user with id above zero counts as a user.
            If Entidad.Usuario.id > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    <Obsolete("Método redundante. Utilizar Entidad.Deleteable")>
    Public ReadOnly Property isCanDelete As Boolean
        Get
            ' Runs on the session connection, not on a caller-supplied one. It returns True only
            ' when no libro_diario row references this supplier's entity. The scalar query is
            ' executed once for the null check and again for the count.
            Using comm As New MySql.Data.MySqlClient.MySqlCommand
                With comm
                    .Connection = ClsVariablesSesion.Instancia.getConn
                    .CommandText = "SELECT COUNT(*) FROM libro_diario l
 WHERE entidad_id=?entidad_id"
                    .Parameters.AddWithValue("?entidad_id", entidad_id)
                    If .ExecuteScalar IsNot Nothing AndAlso CInt(.ExecuteScalar) > 0 Then
                        Return False
                    Else
                        Return True
                    End If
                End With

            End Using
        End Get
    End Property


    Public ReadOnly Property tieneProductosStk() As Boolean
        Get
            ' Counts producto_stk rows whose proveedor_id is this supplier's id, using the session
            ' connection. Zero rows or a Nothing scalar give False.
            Using comm As New MySql.Data.MySqlClient.MySqlCommand
                With comm
                    .Connection = ClsVariablesSesion.Instancia.getConn
                    .CommandText = "SELECT COUNT(*) FROM producto_stk s
 WHERE proveedor_id=?id"
                    .Parameters.AddWithValue("?id", id)
                    If .ExecuteScalar IsNot Nothing AndAlso CInt(.ExecuteScalar) > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End With
            End Using
        End Get
    End Property

    Public Function RetencionesAsignadas() As List(Of retencion)
        ' Collects the withholdings of type "REALIZADA" linked to this supplier's entity. A link
        ' is used only when it points to a withholding id other than zero and is not deactivated.
        Dim ret As New List(Of retencion)

        For Each erp As entidad_retencion_percepcion In Entidad.lstEntidadRetencionPercepcion
            If erp.retencion_id <> 0 AndAlso Not erp.vDadoDeBaja Then
                Dim retencion = erp.Retencion

                If retencion IsNot Nothing AndAlso retencion.id <> 0 AndAlso retencion.tipo = "REALIZADA" Then
                    ' A withholding is accepted when its empresa_id is zero or equals the session
                    ' company's id. The Exists check keeps one entry per withholding id even if
                    ' several links point to it.
                    If retencion.empresa_id = 0 OrElse retencion.empresa_id = ClsVariablesSesion.Instancia.Empresa.id Then
                        If Not ret.Exists(Function(x) x.id = retencion.id) Then
                            ret.Add(retencion)
                        End If
                    End If
                End If
            End If
        Next

        Return ret
    End Function


    ''' <summary>
    ''' A Nullable field acts as the "already loaded" marker for the commission property below.
    ''' </summary>
    Dim _vCaracteristicaProveedorComision As Decimal?
    Public ReadOnly Property vCaracteristicaProveedorComision As Decimal
        Get
            ' The field is set to 0 before the lookup, so a supplier without a commission
            ' characteristic is not queried again on later reads.
            If Not _vCaracteristicaProveedorComision.HasValue Then
                _vCaracteristicaProveedorComision = 0

                Dim lstEntidadCaracteristicas = entidad_caracteristica.FillListByEntidad(entidad_id, ClsVariablesSesion.Instancia.getConn)
                If lstEntidadCaracteristicas.Any Then
                    ' Takes the first characteristic of type "PROVEEDOR.COMISION". Its description
                    ' is parsed as a Decimal only when IsNumeric accepts it, so a value such as
                    ' "2.5" becomes 2.5, while a non-numeric text leaves 0.
                    Dim entidadCaracteristica = lstEntidadCaracteristicas.Find(Function(x) x.Caracteristica.tipo = "PROVEEDOR.COMISION")

                    If entidadCaracteristica IsNot Nothing AndAlso IsNumeric(entidadCaracteristica.Caracteristica.descripcion) Then
                        _vCaracteristicaProveedorComision = CDec(entidadCaracteristica.Caracteristica.descripcion)
                    End If
                End If
            End If

            Return _vCaracteristicaProveedorComision
        End Get
    End Property

    'Retorna el último nro que se utilizó para registrar un gasto
    Public Function getLastNroGasto(NroSucursal As Integer) As Integer
        ' Computes the next expense number for this supplier and branch. For each comprobante
        ' whose first four characters equal the branch number, the text after the first '-' is
        ' taken, for example "0001-00000042" gives 42. The maximum plus one is returned, here 43,
        ' or 1 when no expense matches. MySQL compares the four-character prefix with the integer
        ' parameter numerically.
        Dim param As New MySql.Data.MySqlClient.MySqlParameter
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            comm.Connection = ClsVariablesSesion.Instancia.getConn

            comm.CommandText = "SELECT IFNULL(MAX(CONVERT(RIGHT(comprobante, LENGTH(comprobante) - LOCATE('-', comprobante)), UNSIGNED INTEGER)) +1, 1) AS nuevo 
 FROM gasto 
 WHERE proveedor_id=?proveedor_id AND left(comprobante,4)=?nro_sucursal"
            With comm
                .Parameters.AddWithValue("?nro_sucursal", NroSucursal)
                .Parameters.AddWithValue("?proveedor_id", id)


                ' ExecuteScalar returns Object, which is converted to the Integer return type on
                ' the way out.
                Return .ExecuteScalar


            End With
        End Using

    End Function


    Public Shadows Function FillListByVarios(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional texto As String = "", Optional legajo As String = "", Optional baja As Boolean = False, Optional buscarPorTextoOLegajo As Boolean = False) As List(Of proveedor)
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            ' Text filters are wrapped in % for substring matches, while legajo is passed as
            ' given, so it matches exactly unless the caller includes wildcards. At most 1000 rows
            ' are read.
            Dim lst As New List(Of proveedor)

            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM proveedor p 
 JOIN entidad e ON p.entidad_id=e.id
 WHERE e.baja=?baja 
"

                .Parameters.AddWithValue("baja", baja)

                If texto.Length > 0 Then
                    .CommandText &= " AND (apellido LIKE ?texto OR nombre LIKE ?texto OR razon_social LIKE ?texto OR fnombre LIKE ?texto)"
                    .Parameters.AddWithValue("?texto", "%" & texto & "%")
                End If

                If legajo.Length > 0 Then
                    ' In either-or mode the legajo condition is appended with OR, and it repeats
                    ' e.baja=?baja so that branch also respects the deactivation filter.
                    If buscarPorTextoOLegajo Then
                        .CommandText &= " OR (e.baja=?baja AND legajo LIKE ?legajo)"
                    Else
                        .CommandText &= " AND legajo LIKE ?legajo"
                    End If
                    .Parameters.AddWithValue("legajo", legajo)
                End If

                .CommandText &= " LIMIT 1000
"

                .Connection = _Conexion
                Dim DA As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                DA.Fill(Dt)
                proveedor.CargarLista(Dt, lst)
            End With
            Return lst

        End Using

    End Function

    ''' <summary>
    ''' Filters are appended in sequence to a query that always starts with WHERE, so every later
    ''' clause can begin with AND. Unlike the other list methods, there is no row limit here, and
    ''' GROUP BY p.id returns each supplier once.
    ''' </summary>
    Public Shared Function FillListConRestricciones(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional palabras As String = "", Optional legajo As String = "",
                                                    Optional baja As Boolean? = False, Optional solositieneCatalogo As Boolean = False,
                                                    Optional sucursalServAgId As Integer = 0, Optional lstCatProvIds As List(Of Integer) = Nothing) As List(Of proveedor)

        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of proveedor)

            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM proveedor p 
 JOIN entidad e ON p.entidad_id=e.id
"
                ' When the user has roles, suppliers with any category restricted for any of those
                ' roles are excluded, and suppliers with no category always pass.
                If ClsVariablesSesion.Instancia.Usuario.StringIdsRoles.Trim.Length > 0 Then
                    ' The role ids are inserted into the SQL as text, not as a parameter. A
                    ' supplier is excluded when any of its categories appears in a restriction
                    ' line of any of the user's roles, and suppliers without categories always
                    ' pass.
                    .CommandText &= " WHERE NOT EXISTS (SELECT 1 FROM proveedor_proveedor_categoria ppc WHERE ppc.proveedor_id=p.id
 AND ppc.proveedor_categoria_id IN (SELECT rrl.proveedor_categoria_id FROM rol_restriccion rr JOIN rol_restriccion_linea rrl on rrl.rol_restriccion_id=rr.id WHERE rr.rol_id IN (" & ClsVariablesSesion.Instancia.Usuario.StringIdsRoles & ") AND NOT ISNULL(rrl.proveedor_categoria_id))) 
"
                Else
                    ' "1=1" is the placeholder WHERE used when the user has no roles.
                    .CommandText &= " WHERE 1=1"
                End If


                If solositieneCatalogo Then
                    .CommandText &= " AND p.id IN (SELECT DISTINCT proveedor_id FROM producto_calculo WHERE NOT ISNULL(proveedor_id))"
                End If

                If lstCatProvIds IsNot Nothing AndAlso lstCatProvIds.Any Then
                    ' The category ids are integers, so the joined text contains only digits and
                    ' commas, for example "3,8". A supplier passes when it has at least one of
                    ' those categories.
                    Dim joinedListCatProvIds As String = String.Join(",", lstCatProvIds)

                    .CommandText &= String.Format(" AND p.id IN (SELECT ppc2.proveedor_id FROM proveedor_proveedor_categoria ppc2 WHERE ppc2.proveedor_categoria_id IN ({0}))", joinedListCatProvIds)
                End If


                'baja = false: no se tienen que traer los dados de baja
                'baja = null: Se tienen que traer los dados de baja y los que no
                If baja IsNot Nothing Then
                    ' Here deactivation is read from p.baja through ISNULL, while FillListByVarios
                    ' and FillListByFilter test e.baja against a Boolean.
                    If baja Then
                        .CommandText &= " AND NOT ISNULL(p.baja)"
                    Else
                        .CommandText &= " AND ISNULL(p.baja)"
                    End If
                End If

                If palabras.Length > 0 Then
                    Dim contador As Integer = 1
                    ' Each space-separated word adds its own AND group with a numbered parameter,
                    ' so every word must match at least one field. "juan 20-123" creates ?palabra1
                    ' and ?palabra2. The cuil comparison strips dashes on both sides, so "20123"
                    ' also matches "20-123…". Two spaces in a row produce an empty word whose
                    ' pattern is "%%", which matches any non-null field.
                    For Each palabra As String In palabras.Split(" ")
                        .CommandText &= " AND (apellido LIKE ?palabra" & contador.ToString.Trim & " OR nombre LIKE ?palabra" & contador.ToString.Trim & " OR razon_social LIKE ?palabra" & contador.ToString.Trim & " OR fnombre LIKE ?palabra" & contador.ToString.Trim & " OR REPLACE(cuil, ""-"", """") LIKE REPLACE(?palabra" & contador.ToString.Trim & ", ""-"", """"))"
                        .Parameters.AddWithValue("?palabra" & contador.ToString.Trim, "%" & palabra.Trim & "%")

                        contador += 1
                    Next
                End If

                If legajo.Length > 0 Then
                    .CommandText &= " AND legajo LIKE ?legajo"
                    .Parameters.AddWithValue("legajo", legajo)
                End If

                If sucursalServAgId > 0 Then
                    Dim idSucAgilStr = CStr(sucursalServAgId)
                    ' The stored branch list is '|'-separated, and it is turned into a comma list
                    ' for find_in_set. A value of "3|7" becomes "3,7", where find_in_set of 7
                    ' returns 2, so the supplier is kept.
                    .CommandText &= " AND find_in_set(?idSucAgil,REPLACE(sfGetAdicional(p.adicionales, 'sucursales_servicio_agil'),'|',','))>0"
                    .Parameters.AddWithValue("idSucAgil", sucursalServAgId)
                End If

                '*GROUP BY
                .CommandText &= " GROUP BY p.id"

                .Connection = _Conexion
                Dim DA As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                DA.Fill(Dt)
                proveedor.CargarLista(Dt, lst)
            End With
            Return lst

        End Using


    End Function

    Public Shared Function FillListByFilter(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional apellido As String = "", Optional nombre As String = "", Optional razon As String = "", Optional legajo As Integer = 0, Optional cuit As String = "", Optional baja As Boolean = False,
                                            Optional lstCatProvIds As List(Of Integer) = Nothing) As List(Of proveedor)
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of proveedor)

            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM proveedor p 
 JOIN entidad e ON p.entidad_id=e.id
"
                ' Grouping is needed only when the category join is added, because that join
                ' repeats a supplier once per matching category.
                Dim hayFiltrosGroupBy = False

                'Ver si algún placeholder tiene un contenido válido
                If lstCatProvIds IsNot Nothing AndAlso lstCatProvIds.Any Then
                    hayFiltrosGroupBy = True
                    Dim joinedListCatProvIds As String = String.Join(",", lstCatProvIds)

                    ' An inner join, not an IN subquery, so suppliers without any of the listed
                    ' categories drop out entirely.
                    .CommandText &= String.Format(" JOIN proveedor_proveedor_categoria ppc ON ppc.proveedor_id=p.id AND ppc.proveedor_categoria_id IN ({0})", joinedListCatProvIds) & vbCrLf
                End If

                .CommandText &= "  WHERE e.baja=?baja"

                .Parameters.AddWithValue("baja", baja)


                If apellido.Length > 0 Then
                    .CommandText &= " AND apellido LIKE ?apellido"
                    .Parameters.AddWithValue("apellido", "%" & apellido & "%")
                End If

                If nombre.Length > 0 Then
                    .CommandText &= " AND nombre LIKE ?nombre"
                    .Parameters.AddWithValue("nombre", "%" & nombre & "%")
                End If

                If razon.Length > 0 Then
                    .CommandText &= " AND razon_social LIKE ?razon_social"
                    .Parameters.AddWithValue("razon_social", "%" & razon & "%")
                End If

                ' A legajo of 0 means no filter, and any positive value must match exactly. The
                ' name, company name and CUIT filters are substring matches instead.
                If legajo > 0 Then
                    .CommandText &= " AND legajo = ?legajo"
                    .Parameters.AddWithValue("legajo", legajo)
                End If

                If cuit.Length > 0 Then
                    .CommandText &= " AND e.cuit LIKE ?cuit"
                    .Parameters.AddWithValue("cuit", "%" & cuit & "%")
                End If

                If hayFiltrosGroupBy Then
                    .CommandText &= " GROUP BY p.id 
"
                End If

                .CommandText &= " LIMIT 1000
"

                .Connection = _Conexion
                Dim DA As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                DA.Fill(Dt)
                proveedor.CargarLista(Dt, lst)
            End With
            Return lst

        End Using

    End Function


    Public Shared Function FillListByEntidadIDS(EntidadIds As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of proveedor)
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim sWhere As String
            Dim lst As New List(Of proveedor)

            ' An empty id list skips the query and returns an empty list. Otherwise the ids are
            ' joined as "4,9," and the trailing comma is removed to give "4,9" for the IN clause.
            If EntidadIds.Count > 0 Then
                For Each tipocomp In EntidadIds
                    sWhere += CStr(tipocomp) & ","
                Next
                sWhere = sWhere.Remove(sWhere.Length - 1)
                With comm
                    .CommandText = "SELECT " & CAMPOS & " FROM proveedor p
 where entidad_id IN (" & sWhere & ")"
                    .Connection = _Conexion
                    Dim DA As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                    Dim Dt As New DataTable
                    DA.Fill(Dt)
                    proveedor.CargarLista(Dt, lst)
                End With
            End If

            Return lst

        End Using

    End Function

    Public Shared Function FillListByIDS(ProveedorIds As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of proveedor)
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim sWhere As String
            Dim lst As New List(Of proveedor)

            ' Same construction as FillListByEntidadIDS, but the list is matched against the
            ' supplier id instead of the entity id.
            If ProveedorIds.Count > 0 Then
                For Each tipocomp In ProveedorIds
                    sWhere += CStr(tipocomp) & ","
                Next
                sWhere = sWhere.Remove(sWhere.Length - 1)
                With comm
                    .CommandText = "SELECT " & CAMPOS & " FROM proveedor p
 where id IN (" & sWhere & ")"
                    .Connection = _Conexion
                    Dim DA As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                    Dim Dt As New DataTable
                    DA.Fill(Dt)
                    proveedor.CargarLista(Dt, lst)
                End With
            End If

            Return lst

        End Using

    End Function

    Public Sub FillProveedorByCodigo(ByVal Codigo As String, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            With comm
                ' The code is matched as a substring. When several suppliers match, the first row
                ' the database returns is copied into this instance, and with no match the
                ' instance is left unchanged.
                .CommandText = "SELECT " & CAMPOS & " FROM proveedor p WHERE codigo LIKE ?codigo"
                .Connection = _Conexion
                .Parameters.AddWithValue("codigo", "%" & Codigo & "%")
                Dim DA As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                DA.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Me.CargarFila(Dt.Rows(0), Me)
                End If
            End With

        End Using
    End Sub

    Public Sub FillProveedorByLegajo(ByVal Legajo As String, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            With comm
                ' The legajo is passed without added wildcards, so it matches exactly unless the
                ' argument contains % or _. Only the first row returned is loaded.
                .CommandText = "SELECT " & CAMPOS & " FROM proveedor p WHERE legajo LIKE ?legajo"
                .Connection = _Conexion
                .Parameters.AddWithValue("legajo", Legajo)
                Dim DA As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                DA.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Me.CargarFila(Dt.Rows(0), Me)
                End If
            End With

        End Using
    End Sub


    Public Function Saldo() As Decimal
        ' Date.MaxValue as the cutoff means every entry counts, which makes this the full current
        ' balance.
        Return CuentaCte(Date.MaxValue)
    End Function

    Public Function CuentaCte(ByVal Fecha As Date) As Decimal
        ' A supplier without an entity has no ledger entries, so it returns 0 without querying.
        If entidad_id > 0 Then
            Dim Cls As New ClsMain
            Dim lstLibroDiarios As New List(Of libro_diario)
            ' The parent account number comes from a stored parameter, with "21100000" as the
            ' default, and must be convertible to an Integer.
            Dim cta_aCobrar As String = parametro.GetValor("CTA_CUENTAS_A_PAGAR", "21100000", "Valor de la cuenta madre para la cta cte de proveedores")

            ' Only the entries due before Fecha count toward the balance.
            Dim lstlibro_diario = libro_diario.FillListSaldoAnterior(Fecha, CInt(cta_aCobrar), entidad_id, Nothing, True, Nothing, True)


            ' Each entry adds haber minus debe, each side rounded to 2 decimals. Entries (haber
            ' 150, debe 0) and (haber 0, debe 40) give 110, so a positive result means credits
            ' exceed debits on the supplier account.
            Return lstlibro_diario.Sum(Function(x) Math.Round(x.haber, 2) - Math.Round(x.debe, 2))

        Else
            Return 0
        End If
    End Function

    'Retorna el último legajo que se utilizó para registrar un proveedor
    Public Function ReturnLastNro() As Integer
        Dim param As New MySql.Data.MySqlClient.MySqlParameter
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            comm.Connection = ClsVariablesSesion.Instancia.getConn

            ' RIGHT with the full length returns the whole legajo, so the query takes the highest
            ' legajo as an unsigned number and adds one. If the highest legajo is 57 the result is
            ' 58, and an empty table gives 1.
            comm.CommandText = "SELECT IFNULL(MAX(CONVERT(RIGHT(legajo, LENGTH(legajo)), UNSIGNED INTEGER)) +1, 1) AS nuevo 
 FROM proveedor p
"

            Return comm.ExecuteScalar
        End Using

    End Function

    Public Property id As Integer
    Public Property razon_social As String
    Public Property fnombre As String
    Public Property condimpgan As String
    Public Property condicioniva As String
    Public Property legajo As Integer
    Public Property direccion_empresa As String
    Public Property cupo As Decimal
    Public Property codigo As String
    ''' <summary>
    ''' A Date, not a flag. vBaja turns it into a Boolean by comparing it with the type's default
    ''' value.
    ''' </summary>
    Public Property baja As Date
    Public Property entidad_id As Integer
    Public Property EstadoFila As Char
    ''' <summary>
    ''' Raw storage for the extra values. The database function sfGetAdicional reads this column by
    ''' key in FillListConRestricciones.
    ''' </summary>
    Public Property adicionales As String

    Private _Entidad As entidad
    Public Property Entidad As entidad
        Get
            ' The entity is created once and cached even when entidad_id is still 0. Setting
            ' entidad_id after the first read does not reload it, so only the setter replaces the
            ' cached entity.
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                If entidad_id > 0 Then
                    _Entidad.FillByEntidad(entidad_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Entidad
        End Get
        Set(value As entidad)
            _Entidad = value
        End Set
    End Property

    Private _lst_Gasto As List(Of gasto)
    Public Property lst_Gasto As List(Of gasto)
        Get
            ' Created empty on first read and never loaded from the database here. It holds data
            ' only when a caller assigns it. The next four lists follow the same pattern.
            If _lst_Gasto Is Nothing Then
                _lst_Gasto = New List(Of gasto)
            End If
            Return _lst_Gasto
        End Get
        Set(value As List(Of gasto))
            _lst_Gasto = value
        End Set
    End Property

    Private _lst_NotaPedido As List(Of nota_pedido)
    Public Property lst_NotaPedido As List(Of nota_pedido)
        Get
            If _lst_NotaPedido Is Nothing Then
                _lst_NotaPedido = New List(Of nota_pedido)
            End If
            Return _lst_NotaPedido
        End Get
        Set(value As List(Of nota_pedido))
            _lst_NotaPedido = value
        End Set
    End Property

    Private _lst_Orden As List(Of orden)
    Public Property lst_Orden As List(Of orden)
        Get
            If _lst_Orden Is Nothing Then
                _lst_Orden = New List(Of orden)
            End If
            Return _lst_Orden
        End Get
        Set(value As List(Of orden))
            _lst_Orden = value
        End Set
    End Property

    Private _lst_OrdenPago As List(Of orden_pago)
    Public Property lst_OrdenPago As List(Of orden_pago)
        Get
            If _lst_OrdenPago Is Nothing Then
                _lst_OrdenPago = New List(Of orden_pago)
            End If
            Return _lst_OrdenPago
        End Get
        Set(value As List(Of orden_pago))
            _lst_OrdenPago = value
        End Set
    End Property

    Private _lst_Presupuesto As List(Of presupuesto)
    Public Property lst_Presupuesto As List(Of presupuesto)
        Get
            If _lst_Presupuesto Is Nothing Then
                _lst_Presupuesto = New List(Of presupuesto)
            End If
            Return _lst_Presupuesto
        End Get
        Set(value As List(Of presupuesto))
            _lst_Presupuesto = value
        End Set
    End Property

    Private _lst_Producto_stk As List(Of producto_stk)
    Public Property lst_Producto_stk As List(Of producto_stk)
        Get
            If _lst_Producto_stk Is Nothing Then
                _lst_Producto_stk = New List(Of producto_stk)
            End If
            Return _lst_Producto_stk
        End Get
        Set(value As List(Of producto_stk))
            _lst_Producto_stk = value
        End Set
    End Property

    Private _lst_ProveedorProveedorCategoria As List(Of proveedor_proveedor_categoria)
    Public Property lst_ProveedorProveedorCategoria As List(Of proveedor_proveedor_categoria)
        Get
            If _lst_ProveedorProveedorCategoria Is Nothing Then
                ' Unlike the plain lists above, this one is loaded from the database by id on
                ' first read, even when id is still 0.
                _lst_ProveedorProveedorCategoria = proveedor_proveedor_categoria.FillListByProveedor(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_ProveedorProveedorCategoria
        End Get
        Set(value As List(Of proveedor_proveedor_categoria))
            _lst_ProveedorProveedorCategoria = value
        End Set
    End Property

    Private _lstProductoCalculo As List(Of producto_calculo)

    Private _lstProveedorMoneda As List(Of proveedor_moneda)
    Public Property lstProveedorMoneda As List(Of proveedor_moneda)
        Get
            If _lstProveedorMoneda Is Nothing Then
                ' Starts as an empty list and queries the database only for a saved supplier (id
                ' above zero). The result is cached either way.
                _lstProveedorMoneda = New List(Of proveedor_moneda)
                If id > 0 Then
                    _lstProveedorMoneda = proveedor_moneda.FillListByProveedor(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstProveedorMoneda
        End Get
        Set(value As List(Of proveedor_moneda))
            _lstProveedorMoneda = value
        End Set
    End Property

    Private _lst_Cliente_Sucursal As List(Of cliente_sucursal)
    Public Property lst_Cliente_Sucursal As List(Of cliente_sucursal)
        Get
            If _lst_Cliente_Sucursal Is Nothing Then
                ' Loaded by supplier id on first read through the session connection, then cached.
                _lst_Cliente_Sucursal = cliente_sucursal.FillListByProveedor(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_Cliente_Sucursal
        End Get
        Set(value As List(Of cliente_sucursal))
            _lst_Cliente_Sucursal = value
        End Set
    End Property

    ''' <summary>
    ''' Table name used as the key for every dbTABLAS lookup in this class.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "proveedor"
        End Get
    End Property

    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    ''' <summary>
    ''' Column list placed in every SELECT here. Some queries alias the table as p and join entidad,
    ''' while others use prefijo, so the list has to resolve in both forms.
    ''' </summary>
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' dbTABLAS prepares a new instance from the proveedor table definition.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As proveedor
        Dim ret As New proveedor
        ' The copy is made by dbTABLAS from the table's columns into a separate new instance.
        dbTABLAS.Clone(Me, tabla, ret)
        Return ret
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of proveedor)
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of proveedor)

            With comm
                ' Reads every supplier, with no filter or limit.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .Connection = _Conexion
                Dim DA As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                DA.Fill(Dt)
                proveedor.CargarLista(Dt, lst)
            End With
            Return lst

        End Using
    End Function

    Public Shared Function FillListByEntidad(entidad_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of proveedor)
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of proveedor)

            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " "
                ' One entity can match more than one supplier row, so a list is returned.
                .CommandText &= "WHERE entidad_id = ?entidad_id"
                .Parameters.AddWithValue("?entidad_id", entidad_id)
                .Connection = _Conexion
                Dim DA As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                DA.Fill(Dt)
                proveedor.CargarLista(Dt, lst)
            End With
            Return lst

        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of proveedor))
        ' Each row becomes its own new proveedor, appended to the caller's list in row order.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim Obj As New proveedor
                Obj.CargarFila(Fila, Obj)
                Lista.Add(Obj)
            Next
        End If
    End Sub

    Private Sub CargarFila(ByRef Fila As DataRow, ByRef O As proveedor)
        ' dbTABLAS copies the row's columns into O. The Fill methods pass Me as O to load the
        ' current instance in place.
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillByproveedor(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim DA As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                DA.Fill(Dt)
                ' With no matching row the instance keeps its previous values, so callers should
                ' check id afterwards.
                If Dt.Rows.Count > 0 Then
                    Me.CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' The supplier with this id from the cached list, or an empty proveedor when none has it.
    ''' </summary>
    Public Function getFirstOrDefault(proveedor_id As Integer) As proveedor
        ' The fallback is a fresh instance on each call and is not added to the cached list.
        Return If(ClsEnumerados.Instancia.lst_Proveedor.Find(Function(x) x.id = proveedor_id), New proveedor)
    End Function

    Public Sub FillByEntidad(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using comm As New MySql.Data.MySqlClient.MySqlCommand
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE entidad_id=?Id"
                .Connection = _Conexion
                .Parameters.AddWithValue("Id", Id)
                Dim DA As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                DA.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    ' Only the first supplier for the entity is loaded into this instance.
                    Me.CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        ' The entity is saved first so its id can be written into entidad_id before the supplier
        ' row is inserted. Reading Entidad here creates an empty entity when none is loaded.
        Dim idEntidad As Integer = Entidad.InsertUpdate(_Conexion, _tran)
        If idEntidad > 0 Then
            entidad_id = idEntidad
        End If
        ' The id returned by dbTABLAS.Insert is assigned without a check, unlike InsertUpdate,
        ' which keeps the old id when the result is not positive.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        ' The entity is updated in the same connection and transaction as the supplier, but the
        ' Boolean returned reflects only the supplier row.
        Entidad.Update(_Conexion, _tran)
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim idEntidad As Integer = Entidad.InsertUpdate(_Conexion, _tran)
        If idEntidad > 0 Then
            entidad_id = idEntidad
        End If
        ' Each id is overwritten only when the save returns a positive value, so an existing id
        ' survives a save that reports 0.
        Dim idProveedor As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If idProveedor > 0 Then
            id = idProveedor
        End If
        Return id
    End Function

    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        ' Removes only the supplier row, and the linked entity is not touched by this method.
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

End Class
