Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' The core's jobs (lists, settings, grid columns, bank files, call records, JSON, reports and the
''' setup tables), each from the session of the example on data in MariaDB, then the rules they rest
''' on. Each test makes its own rows and takes them away.
''' </summary>
Public Module CoreDatos
    ''' <summary>
    ''' Runs one SQL statement on the session connection and returns ExecuteScalar's result: the
    ''' first column of the first row, Nothing when the statement yields no rows, and DBNull when
    ''' that value is SQL NULL. Every test uses it for setup, direct checks and cleanup.
    ''' </summary>
    Public Function Ejecutar(sql As String, ParamArray valores() As Object) As Object
        ' Only the command is disposed by Using; the connection returned by Sesion.Conn() is not
        ' closed here, so later calls and the code under test keep using it.
        Using cmd As New MySqlCommand(sql, Sesion.Conn())
            ' Each value is bound as ?p0, ?p1 and so on, in the order given. The SQL must use
            ' those names, and one name may appear more than once for the same value, as the
            ' feriado_linea insert further down does.
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("?p" & i, valores(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function
End Module

''' <summary>
''' Checks the lazily loaded lists held by the ClsEnumerados singleton: when they are read, when
''' they are reloaded, and how branch and active filters derive from them.
''' </summary>
Public Class CoreEnumeradosTests

    <Fact>
    Public Sub LasListasSeLeenUnaVezYElRefreshLasVuelveALeer()
        ' The connection is fetched first and its return value is discarded; the cached lists are
        ' touched only after it.
        Sesion.Conn()
        ' Refreshing before the insert makes the next read load from the database. The row
        ' inserted next therefore shows up at the first read, even though it was added after the
        ' refresh.
        ClsEnumerados.Instancia.lstComunicacionCat_Refresh()
        Ejecutar("INSERT INTO comunicacion_cat (descripcion, pertenece) VALUES ('PRUEBA CORE 1', 'CLIENTE')")
        Try
            With ClsEnumerados.Instancia
                ' This read loads and caches the list. The second insert below comes after it, so
                ' that row stays invisible until the explicit refresh. This is the trace that
                ' shows the list is read once and then kept.
                Assert.Contains(.lst_ComunicacionCat, Function(c) c.descripcion = "PRUEBA CORE 1" AndAlso c.pertenece = "CLIENTE")
                Ejecutar("INSERT INTO comunicacion_cat (descripcion, pertenece) VALUES ('PRUEBA CORE 2', 'INTERNA')")
                Assert.DoesNotContain(.lst_ComunicacionCat, Function(c) c.descripcion = "PRUEBA CORE 2")
                .lstComunicacionCat_Refresh()
                Assert.Contains(.lst_ComunicacionCat, Function(c) c.descripcion = "PRUEBA CORE 2")
                ' The allowed values of pertenece come back in this fixed order. The same order
                ' appears below for the motivo column, read through BuscarEnumeradoEnBD.
                Assert.Equal("CLIENTE|PROVEEDOR|INTERNA", String.Join("|", .lst_Comunicacion_Pertenece))
            End With
        Finally
            ' The test rows are deleted and the list is refreshed again, so no other test sees
            ' them cached.
            Ejecutar("DELETE FROM comunicacion_cat WHERE descripcion LIKE 'PRUEBA CORE %'")
            ClsEnumerados.Instancia.lstComunicacionCat_Refresh()
        End Try
    End Sub

    <Fact>
    Public Sub LasListasDeLaSucursalSiguenALaSesionYLasVigentesDejanAfueraLasDeBaja()
        Sesion.Conn()
        ' The session branch is saved so the Finally block can put it back. Other tests read the
        ' session branch too.
        Dim sucursal = ClsVariablesSesion.Instancia.Sucursal
        Ejecutar("INSERT INTO posnet (descripcion, sucursal_id) VALUES ('PRUEBA CORE 7', 7), ('PRUEBA CORE 8', 8)")
        Ejecutar("INSERT INTO tarjeta_plastico (nombre, baja) VALUES ('PRUEBA CORE VIGENTE', 0), ('PRUEBA CORE BAJA', 1)")
        Try
            With ClsEnumerados.Instancia
                ' Clearing both caches forces a reload that includes the rows just inserted.
                .lst_Posnet = Nothing
                .lstTarjetaPlastico = Nothing
                ' lst_Posnet is cleared only once, yet switching Sucursal between the two reads
                ' changes the result. So the branch filter is applied on each read of
                ' lst_PosnetSucursal. With id 7, only 'PRUEBA CORE 7' matches; with id 8, only
                ' 'PRUEBA CORE 8'.
                For Each id In {7, 8}
                    ClsVariablesSesion.Instancia.Sucursal = New sucursal With {.id = id}
                    Assert.Equal("PRUEBA CORE " & id, Assert.Single(.lst_PosnetSucursal, Function(p) p.descripcion.StartsWith("PRUEBA CORE")).descripcion)
                Next
                ' Of the two test cards, only the one with baja 0 is in the active list, while the
                ' full list below holds both.
                Assert.Equal("PRUEBA CORE VIGENTE", Assert.Single(.lstTarjetaPlasticoActivos, Function(t) t.nombre.StartsWith("PRUEBA CORE")).nombre)
                Assert.Equal(2, .lstTarjetaPlastico.Where(Function(t) t.nombre.StartsWith("PRUEBA CORE")).Count)
            End With
        Finally
            ' The branch is restored before the deletes so the session is back to normal even if a
            ' delete fails.
            ClsVariablesSesion.Instancia.Sucursal = sucursal
            Ejecutar("DELETE FROM posnet WHERE descripcion LIKE 'PRUEBA CORE%'")
            Ejecutar("DELETE FROM tarjeta_plastico WHERE nombre LIKE 'PRUEBA CORE%'")
            ' The caches are set to Nothing so the deleted rows are not served from memory later.
            ClsEnumerados.Instancia.lst_Posnet = Nothing
            ClsEnumerados.Instancia.lstTarjetaPlastico = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub LosValoresDeUnEnumYLasTablasSeLeenDeLaBase()
        Sesion.Conn()
        With ClsEnumerados.Instancia
            Assert.Equal("CLIENTE|PROVEEDOR|INTERNA", String.Join("|", .BuscarEnumeradoEnBD("motivo", "pertenece")))
            Assert.Empty(.BuscarEnumeradoEnBD("motivo", "descripcion"))
            Assert.Empty(.BuscarEnumeradoEnBD("motivo", "no_existe"))
            ' Each sale type is a pair whose id and valor are the same text.
            Assert.Equal("VENTA=VENTA|NOTA DE CREDITO=NOTA DE CREDITO|NOTA DE DEBITO=NOTA DE DEBITO", String.Join("|", .lstFacturaTipoVentaClaveValor.Select(Function(d) d.id & "=" & d.valor)))
            ' lstTables lists tables of the main database. cdr is reached only through
            ' ClsAsterisk's own connection, and it is absent here.
            Assert.Contains(.lstTables, Function(t) t.name = "convenio_archivo_procesado")
            Assert.DoesNotContain(.lstTables, Function(t) t.name = "cdr")
        End With
        ' Sorted on their position, a table's columns keep its order past the ninth.
        Assert.Equal("id|fechahora|estado|producto_stk_id|deposito_id|usuario_id|factura_id|orden_linea_id|prefactura_id|movimiento_estado_id|remito_id|propio",
                     String.Join("|", dbCOLUMNS.FillList(Sesion.Conn()).Where(Function(c) c.TABLE_NAME = "movimiento").OrderBy(Function(c) c.ORDINAL_POSITION).Select(Function(c) c.COLUMN_NAME)))
    End Sub
End Class

''' <summary>
''' Covers the parametro store behind the typed cfg_Configuracion properties, and the per-user,
''' per-form settings kept in usuario_configuracion.
''' </summary>
Public Class CoreParametrosTests

    ''' <summary>
    ''' Sets a parameter's shared value for the length of one assertion, then restores it.
    ''' </summary>
    Private Shared Sub ConParametro(nombre As String, valor As String, prueba As Action)
        Sesion.Conn()
        ' IFNULL(sucursal_id,0)=0 picks the row that applies to every branch. anterior is Nothing
        ' when no such row exists, and DBNull when its valor is NULL.
        Dim anterior = Ejecutar("SELECT valor FROM parametro WHERE nombre=?p0 AND IFNULL(sucursal_id,0)=0", nombre)
        parametro.SetValor(nombre, valor)
        Try
            prueba()
        Finally
            ' When there was no row before, every row with that name is removed, branch rows
            ' included. When there was one, its value is written back; a DBNull turns into an
            ' empty string through ToString.
            If anterior Is Nothing Then
                Ejecutar("DELETE FROM parametro WHERE nombre=?p0", nombre)
            Else
                parametro.SetValor(nombre, anterior.ToString)
            End If
        End Try
    End Sub

    <Fact>
    Public Sub LosParametrosDeLaConfiguracionSeLeenDelAlmacen()
        ' Each property converts the stored text: "15" becomes the integer 15, "1" becomes True,
        ' and "EX" stays as text.
        ConParametro("PRESUPUESTO DIAS VENCIMIENTO", "15", Sub() Assert.Equal(15, cfg_Configuracion.Param_PRESUPUESTO_DIAS_VENCIMIENTO))
        ConParametro("USA CLIENTE SIMPLIFICADO", "1", Sub() Assert.True(cfg_Configuracion.Param_USA_CLIENTE_SIMPLIFICADO))
        ConParametro("IVA VENTA POR DEFECTO", "EX", Sub() Assert.Equal("EX", cfg_Configuracion.Param_IVA_VENTA_POR_DEFECTO))
    End Sub

    <Fact>
    Public Sub UnValorNoNumericoDaCeroYUnIndicadorSoloSeEnciendeConUno()
        ' Conversion does not throw. "siete" reads as 0, and a flag is True only for "1", so "SI"
        ' reads as False.
        ConParametro("PRESUPUESTO DIAS VENCIMIENTO", "siete", Sub() Assert.Equal(0, cfg_Configuracion.Param_PRESUPUESTO_DIAS_VENCIMIENTO))
        ConParametro("USA CLIENTE SIMPLIFICADO", "SI", Sub() Assert.False(cfg_Configuracion.Param_USA_CLIENTE_SIMPLIFICADO))
    End Sub

    <Fact>
    Public Sub UnParametroQueFaltaSeGuardaConSuDefectoYElDeUnaSucursalSoloValeParaElla()
        Sesion.Conn()
        Dim sucursal = ClsVariablesSesion.Instancia.Sucursal
        ' All rows of the name are removed so the first read below finds nothing and takes the
        ' creation path.
        Ejecutar("DELETE FROM parametro WHERE nombre='USA REMITOS INTERNOS'")
        Try
            ClsVariablesSesion.Instancia.Sucursal = New sucursal With {.id = 7}
            Assert.Equal("1", cfg_Configuracion.Param_USA_REMITOS_INTERNOS)
            ' The row created from branch 7 holds valor 1, acceso TOTAL, modulo SISTEMA and
            ' sucursal_id 7.
            Assert.Equal("1|TOTAL|SISTEMA|7", CStr(Ejecutar("SELECT CONCAT(valor,'|',acceso,'|',modulo,'|',sucursal_id) FROM parametro WHERE nombre='USA REMITOS INTERNOS'")))
            ' Only one row exists at this point, so this UPDATE changes just branch 7's value.
            Ejecutar("UPDATE parametro SET valor='0' WHERE nombre='USA REMITOS INTERNOS'")
            Assert.Equal("0", cfg_Configuracion.Param_USA_REMITOS_INTERNOS)
            ' Branch 8 does not see branch 7's 0. It gets the default 1, and a second row is
            ' written for it, which is why the count becomes 2.
            ClsVariablesSesion.Instancia.Sucursal = New sucursal With {.id = 8}
            Assert.Equal("1", cfg_Configuracion.Param_USA_REMITOS_INTERNOS)
            Assert.Equal(2L, CLng(Ejecutar("SELECT COUNT(*) FROM parametro WHERE nombre='USA REMITOS INTERNOS'")))
        Finally
            ClsVariablesSesion.Instancia.Sucursal = sucursal
            Ejecutar("DELETE FROM parametro WHERE nombre='USA REMITOS INTERNOS'")
        End Try
    End Sub

    <Fact>
    Public Sub LaConfiguracionDeUnUsuarioPorFormularioSeGuardaYSeLee()
        Dim cn = Sesion.Conn()
        Try
            ' No row exists for user -5, so a new object comes back with id 0, and any key reads
            ' as an empty string.
            Dim cfg = usuario_configuracion.GetPorUsuarioForm(-5, "FrmPruebaCore", cn)
            Assert.Equal(0, cfg.id)
            Assert.Equal("", cfg.GetValor("color"))
            cfg.SetValor("color", "rojo")
            cfg.SetValor("alto", "20")
            ' Insert assigns the id that the next lookup finds again.
            cfg.Insert(cn)
            Dim leida = usuario_configuracion.GetPorUsuarioForm(-5, "FrmPruebaCore", cn)
            Assert.Equal(cfg.id, leida.id)
            ' Keys match regardless of case: "color" was stored and "COLOR" reads it.
            Assert.Equal("rojo", leida.GetValor("COLOR"))
            ' Another user id finds none of these settings.
            Assert.Equal("", usuario_configuracion.GetPorUsuarioForm(-6, "FrmPruebaCore", cn).GetValor("color"))
        Finally
            Ejecutar("DELETE FROM usuario_configuracion WHERE nombre_form='FrmPruebaCore'")
        End Try
    End Sub

    <Fact>
    Public Sub UnValorVacioBorraLaClaveYUnaClaveRepetidaPasaAlFinal()
        Dim cfg As New usuario_configuracion
        cfg.SetValor("a", "1")
        cfg.SetValor("b", "2")
        ' Setting a key that exists under another case removes the old entry and appends the new
        ' one, with the new spelling, at the end: a=1,b=2 followed by A=3 gives b=2,A=3.
        cfg.SetValor("A", "3")
        Assert.Equal("b=2,A=3", cfg.adicionales)
        ' A value that is blank after trimming removes the key instead of storing it, so only A=3
        ' is left.
        cfg.SetValor("b", " ")
        Assert.Equal("A=3", cfg.adicionales)
        Assert.Equal("3", cfg.GetValor("a"))
    End Sub
End Class

''' <summary>
''' Drives ClsColumnasUsuario on real shown forms: hiding columns from the header menu, and
''' remembering column order, widths and row sort in usuario_configuracion.
''' </summary>
Public Class CoreColumnasUsuarioTests

    ''' <summary>
    ''' Form name under which every test here stores its settings. Each test deletes that name's
    ''' rows before and after it runs.
    ''' </summary>
    Private Const NOMBRE_FORM As String = "FrmPruebaColumnas"

    ''' <summary>
    ''' Builds and shows a form with one grid named dgvPrueba and columns A, B and C, headed
    ''' "Columna A" to "Columna C". The grid's name is the prefix of the stored keys, as in
    ''' dgvPrueba_ocultas.
    ''' </summary>
    Private Shared Function NuevaGrilla(ByRef dgv As DataGridView) As Form
        Dim frm As New Form With {.Size = New Size(500, 300)}
        dgv = New DataGridView With {.Name = "dgvPrueba", .Dock = DockStyle.Fill}
        For Each n In {"A", "B", "C"}
            dgv.Columns.Add(n, "Columna " & n)
        Next
        frm.Controls.Add(dgv)
        frm.Show()
        Return frm
    End Function

    ''' <summary>
    ''' Opens the column's header menu, as a user would, and returns the item whose text is that
    ''' column's header.
    ''' </summary>
    Private Shared Function ItemDelMenu(dgv As DataGridView, frm As Form, columna As String) As ToolStripMenuItem
        Dim menu = dgv.Columns(columna).HeaderCell.ContextMenuStrip
        menu.Show(frm, New Point(5, 5))
        Return menu.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = "Columna " & columna)
    End Function

    <Fact>
    Public Sub LaGrillaRecuerdaLasColumnasQueElUsuarioOcultaSuOrdenYSuAncho()
        Dim cn = Sesion.Conn()
        Ejecutar("DELETE FROM usuario_configuracion WHERE nombre_form=?p0", NOMBRE_FORM)
        Try
            Dim dgv As DataGridView = Nothing
            Using frm = NuevaGrilla(dgv)
                ' Activar returns an object when it attaches to the grid.
                Assert.NotNull(ClsColumnasUsuario.Activar(dgv, NOMBRE_FORM, recordarOrdenYAncho:=True))
                ItemDelMenu(dgv, frm, "C").Checked = False
                ' The menu is closed before the visibility check, leaving the grid as a user would
                ' after the click.
                dgv.Columns("C").HeaderCell.ContextMenuStrip.Close()
                Assert.False(dgv.Columns("C").Visible)
                dgv.Columns("A").Width = 150
                ' The values checked next are read from the database for the session user, not
                ' from the grid.
                frm.Close()
            End Using
            Dim cfg = usuario_configuracion.GetPorUsuarioForm(ClsVariablesSesion.Instancia.Usuario.id, NOMBRE_FORM, cn)
            ' Stored values are |-joined: the hidden columns, the display order, and name:width
            ' pairs, starting with A:150.
            Assert.Equal("C", cfg.GetValor("dgvPrueba_ocultas"))
            Assert.Equal("A|B|C", cfg.GetValor("dgvPrueba_orden"))
            Assert.StartsWith("A:150|", cfg.GetValor("dgvPrueba_anchos"))

            ' A new grid with the same grid and form names is restored from those values when
            ' Activar runs.
            Using frm = NuevaGrilla(dgv)
                ClsColumnasUsuario.Activar(dgv, NOMBRE_FORM, recordarOrdenYAncho:=True)
                Assert.False(dgv.Columns("C").Visible)
                Assert.True(dgv.Columns("B").Visible)
                Assert.Equal(150, dgv.Columns("A").Width)
                frm.Close()
            End Using
        Finally
            Ejecutar("DELETE FROM usuario_configuracion WHERE nombre_form=?p0", NOMBRE_FORM)
        End Try
    End Sub

    <Fact>
    Public Sub LaGrillaRecuerdaElOrdenDeLasFilasAunqueLosDatosLleguenDespues()
        Dim cn = Sesion.Conn()
        Ejecutar("DELETE FROM usuario_configuracion WHERE nombre_form=?p0", NOMBRE_FORM)
        Try
            Dim datos As New DataTable
            datos.Columns.Add("A", GetType(Integer))
            ' The rows go in unsorted as 2, 3, 1, so only a restored descending sort can yield 3,
            ' 2, 1.
            For Each v In {2, 3, 1}
                datos.Rows.Add(v)
            Next
            For vez = 1 To 2
                Using frm As New Form With {.Size = New Size(500, 300)}
                    Dim dgv As New DataGridView With {.Name = "dgvPrueba", .Dock = DockStyle.Fill}
                    frm.Controls.Add(dgv)
                    frm.Show()
                    ClsColumnasUsuario.Activar(dgv, NOMBRE_FORM, recordarOrdenFilas:=True)
                    ' Each pass binds a fresh copy of the table, so the second pass starts from
                    ' the original order.
                    dgv.DataSource = datos.Copy
                    If vez = 1 Then
                        dgv.Sort(dgv.Columns("A"), System.ComponentModel.ListSortDirection.Descending)
                    Else
                        ' The Nothing filter drops the empty new-row line that the grid shows for
                        ' user input.
                        Assert.Equal("3|2|1", String.Join("|", dgv.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells("A").Value).Where(Function(v) v IsNot Nothing)))
                    End If
                    frm.Close()
                End Using
                ' After both passes the stored value is "A:D", the sorted column and D for
                ' descending. The second pass keeps it unchanged.
                Assert.Equal("A:D", usuario_configuracion.GetPorUsuarioForm(ClsVariablesSesion.Instancia.Usuario.id, NOMBRE_FORM, cn).GetValor("dgvPrueba_ordenFilas"))
            Next
        Finally
            Ejecutar("DELETE FROM usuario_configuracion WHERE nombre_form=?p0", NOMBRE_FORM)
        End Try
    End Sub

    <Fact>
    Public Sub SinConfiguracionGuardadaSeTomanLosAnchosAnterioresDelUsuarioYRestaurarlosNoGuardaNada()
        Sesion.Conn()
        Ejecutar("DELETE FROM usuario_configuracion WHERE nombre_form=?p0", NOMBRE_FORM)
        Dim u = ClsVariablesSesion.Instancia.Usuario
        ' The user's current json is kept so the Finally block can put it back.
        Dim json = u.json
        Try
            ' Builds one JSON entry for a column: form, grid, column name, display index and
            ' width.
            Dim columna = Function(form As String, nombre As String, indice As Integer, ancho As Integer) String.Format("{{""FrmName"":""{0}"",""GridName"":""dgvPrueba"",""ColumnName"":""{1}"",""ColumnDisplayIndex"":{2},""ColumnWidth"":{3}}}", form, nombre, indice, ancho)
            ' C gets 140 and A gets 90. B has width 0, and A also appears under OtroForm with 300;
            ' neither of those may take effect.
            u.json = "{""lstFrmSettings"":[" & String.Join(",", columna(NOMBRE_FORM, "C", 0, 140), columna(NOMBRE_FORM, "B", 1, 0), columna(NOMBRE_FORM, "A", 2, 90), columna("OtroForm", "A", 0, 300)) & "]}"
            Dim dgv As DataGridView = Nothing
            Using frm = NuevaGrilla(dgv)
                ' B's default width is recorded before Activar. Its 0 entry must leave it
                ' unchanged.
                Dim anchoB = dgv.Columns("B").Width
                ClsColumnasUsuario.Activar(dgv, NOMBRE_FORM, recordarOrdenYAncho:=True)
                Assert.Equal(140, dgv.Columns("C").Width)
                Assert.Equal(90, dgv.Columns("A").Width)
                Assert.Equal(anchoB, dgv.Columns("B").Width)
                frm.Close()
            End Using
            ' Applying the fallback and closing the form leave no row for this form name.
            Assert.Equal(0L, CLng(Ejecutar("SELECT COUNT(*) FROM usuario_configuracion WHERE nombre_form=?p0", NOMBRE_FORM)))
        Finally
            u.json = json
            Ejecutar("DELETE FROM usuario_configuracion WHERE nombre_form=?p0", NOMBRE_FORM)
        End Try
    End Sub

    <Fact>
    Public Sub NoSeOcultaLaUltimaColumnaNiSeOfreceLaQueElCodigoOculto()
        Sesion.Conn()
        Ejecutar("DELETE FROM usuario_configuracion WHERE nombre_form=?p0", NOMBRE_FORM)
        Try
            Dim dgv As DataGridView = Nothing
            Using frm = NuevaGrilla(dgv)
                ' C is hidden before Activar, so the menu treats it as hidden by code and leaves
                ' it out.
                dgv.Columns("C").Visible = False
                ClsColumnasUsuario.Activar(dgv, NOMBRE_FORM)
                ' With C already hidden, hiding A leaves B as the only visible column.
                ItemDelMenu(dgv, frm, "A").Checked = False
                Assert.DoesNotContain(dgv.Columns("A").HeaderCell.ContextMenuStrip.Items.Cast(Of ToolStripItem)(), Function(i) i.Text = "Columna C")
                Dim b = ItemDelMenu(dgv, frm, "B")
                ' Unchecking B would hide the last visible column, so the item turns checked again
                ' and B stays shown.
                b.Checked = False
                Assert.True(b.Checked)
                Assert.True(dgv.Columns("B").Visible)
                ' The row is checked while the form is still open, so the hide was stored when A
                ' was unchecked. Only A is listed: C, hidden by code, is not. Without
                ' recordarOrdenYAncho, no order or width keys are written.
                Assert.Equal("dgvPrueba_ocultas=A", CStr(Ejecutar("SELECT adicionales FROM usuario_configuracion WHERE nombre_form=?p0", NOMBRE_FORM)))
                frm.Close()
            End Using
        Finally
            Ejecutar("DELETE FROM usuario_configuracion WHERE nombre_form=?p0", NOMBRE_FORM)
        End Try
    End Sub
End Class

''' <summary>
''' Registers bank files as processed, recognizes them when they come again, and shows them in the
''' ucHistorialArchivos history control.
''' </summary>
Public Class CoreArchivoProcesadoTests

    ''' <summary>
    ''' Always writes to the same temp path, so each call replaces the previous file. The name
    ''' banco-prueba-core.txt is what the messages and the history show.
    ''' </summary>
    Private Shared Function Archivo(texto As String) As String
        Dim ruta = IO.Path.Combine(IO.Path.GetTempPath(), "banco-prueba-core.txt")
        IO.File.WriteAllText(ruta, texto)
        Return ruta
    End Function

    ''' <summary>
    ''' Child rows go first: the rendicion_proceso rows of PRUEBA files, then the processed files
    ''' themselves, then the bank config. The LIKE 'PRUEBA%' also removes PRUEBA2 rows.
    ''' </summary>
    Private Shared Sub Limpiar()
        Ejecutar("DELETE FROM rendicion_proceso WHERE proceso_id IN (SELECT proceso_id FROM convenio_archivo_procesado WHERE banco_key='PRUEBA')")
        Ejecutar("DELETE FROM convenio_archivo_procesado WHERE banco_key LIKE 'PRUEBA%'")
        Ejecutar("DELETE FROM convenio_banco_config WHERE banco_key='PRUEBA'")
    End Sub

    ''' <summary>
    ''' Runs Registrar inside the session transaction. On success it commits; on any exception it
    ''' rolls back and rethrows, so a failed registration leaves no rows, as the 9103 count checks.
    ''' </summary>
    Private Shared Function Registrar(af As ClsArchivoProcesado, proceso_id As Integer) As Boolean
        With ClsVariablesSesion.Instancia
            .IniciarTrn()
            Try
                af.Registrar(proceso_id, .getConn, .getTrn)
                .getTrn.Commit()
                Return True
            Catch ex As Exception
                .getTrn.Rollback()
                Throw
            End Try
        End With
    End Function

    ''' <summary>Answers the save dialog that opens next as a user does: types the path and presses Save.</summary>
    Private Shared Sub GuardarComo(ruta As String)
        ' The handler is set up before the click that opens the dialog. It finds the name box by
        ' the proposed file name, so the download has to suggest the processed file's own name.
        Sesion.ResponderDialogo(
            Sub(dialogo)
                dialogo.Controls.OfType(Of ComboBox)().First(Function(c) c.Text = "banco-prueba-core.txt").Text = ruta
                dialogo.Controls.OfType(Of Button)().First(Function(b) b.Text = "Save").PerformClick()
            End Sub)
    End Sub

    <Fact>
    Public Sub UnArchivoDelBancoSeRegistraSeReconoceYSeListaEnElHistorial()
        Sesion.Conn()
        Limpiar()
        ' cuentas_cta_cte '12, 15' is the config that the three rendicion_proceso rows draw their
        ' cuenta_id from.
        Ejecutar("INSERT INTO convenio_banco_config (banco_key, formato, cuentas_cta_cte) VALUES ('PRUEBA', 'DD', '12, 15')")
        Try
            Dim af = ClsArchivoProcesado.Leer("PRUEBA", ClsArchivoProcesado.FORMATO_DD, Archivo("0001;100.50" & vbCrLf & "0002;30"))
            af.AgregarLinea(11, True, 100.5D)
            af.AgregarLinea(12, True, 30D, fechaRendicion:=#2030-05-10#)
            af.AgregarLinea(13, False, 7D, "SIN FONDOS")
            ' A file that has never been registered gives an empty message.
            Assert.Equal("", af.YaProcesado())
            Registrar(af, 9101)

            ' Same content under the same name, read again, is recognized as the file already
            ' registered. The message names the file and its bank.
            Dim otra = ClsArchivoProcesado.Leer("PRUEBA", ClsArchivoProcesado.FORMATO_DD, Archivo("0001;100.50" & vbCrLf & "0002;30"))
            Assert.Contains("banco-prueba-core.txt (PRUEBA)", otra.YaProcesado())
            ' All three rows carry cuenta_id 12 from the config list, not the 11, 12 and 13 passed
            ' to AgregarLinea.
            Assert.Equal(3L, CLng(Ejecutar("SELECT COUNT(*) FROM rendicion_proceso WHERE proceso_id=9101 AND cuenta_id=12")))

            Using frm As New Form With {.Size = New Size(800, 400)}
                Dim uc As New ucHistorialArchivos("PRUEBA")
                frm.Controls.Add(uc)
                frm.Show()
                Dim dgv = uc.Controls.OfType(Of DataGridView)().First()
                ' Rows arrive after the control is shown, so the test waits for them before
                ' reading.
                Esperar(Function() dgv.Rows.Count > 0)
                Dim fila = DirectCast(dgv.Rows(0).DataBoundItem, DataRowView)
                Assert.Equal("banco-prueba-core.txt", CStr(fila("nombre_archivo")))
                ' Two lines were accepted and one rejected. total_cobrado is 100.5 + 30 = 130.5;
                ' the rejected 7 is not counted.
                Assert.Equal(2, CInt(fila("cant_aceptadas")))
                Assert.Equal(1, CInt(fila("cant_rechazadas")))
                Assert.Equal(130.5D, CDec(fila("total_cobrado")))
                Assert.Equal("DD", CStr(fila("formato")))

                ' The current cell selects the row that the context menu acts on.
                dgv.CurrentCell = dgv.Rows(0).Cells(0)
                dgv.ContextMenuStrip.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Ver detalle").PerformClick()
                Dim detalle = Application.OpenForms.Cast(Of Form)().First(Function(f) f.Text.StartsWith("banco-prueba-core.txt - procesado el"))
                ' The detail lists all three lines, the rejected one included.
                Assert.Equal(3, detalle.Controls.OfType(Of DataGridView)().First().Rows.Count)
                Assert.Contains("3 registros", detalle.Controls.OfType(Of Label)().First().Text)
                detalle.Close()

                Dim copia = IO.Path.Combine(IO.Path.GetTempPath(), "banco-prueba-core-copia.txt")
                ' The target is removed first, so the text read below can only come from the
                ' download.
                IO.File.Delete(copia)
                GuardarComo(copia)
                dgv.ContextMenuStrip.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Descargar archivo").PerformClick()
                Assert.Equal("0001;100.50" & vbCrLf & "0002;30", IO.File.ReadAllText(copia))
                frm.Close()
            End Using
        Finally
            Limpiar()
        End Try
    End Sub

    <Fact>
    Public Sub ElHistorialMuestraSoloSuBancoYLosDiasPedidosConElUltimoEntero()
        Sesion.Conn()
        Limpiar()
        Try
            ' viejo.txt is four months old. hasta.txt is at 23:59 of the day ten days back (1439
            ' minutes past midnight). otro.txt belongs to PRUEBA2.
            Ejecutar("INSERT INTO convenio_archivo_procesado (banco_key, nombre_archivo, fecha_proceso, hash) VALUES ('PRUEBA', 'viejo.txt', ?p0, 'a'), ('PRUEBA', 'hasta.txt', ?p1, 'b'), ('PRUEBA2', 'otro.txt', NOW(), 'c')", Today.AddMonths(-4), Today.AddDays(-10).AddMinutes(1439))
            Using frm As New Form With {.Size = New Size(800, 400)}
                Dim uc As New ucHistorialArchivos("PRUEBA")
                frm.Controls.Add(uc)
                frm.Show()
                Dim dgv = uc.Controls.OfType(Of DataGridView)().First()
                Dim archivos = Function() String.Join("|", dgv.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(DirectCast(r.DataBoundItem, DataRowView)("nombre_archivo"))))
                Esperar(Function() dgv.DataSource IsNot Nothing)
                ' With the starting range, only hasta.txt is listed. viejo.txt is older than the
                ' range, and otro.txt is another bank's.
                Assert.Equal("hasta.txt", archivos())

                Dim barra = uc.Controls.OfType(Of FlowLayoutPanel)().First()
                Dim fechas = barra.Controls.OfType(Of DateTimePicker)().ToList()
                fechas(0).Value = Today.AddMonths(-5)
                ' The end date is the day at midnight, yet hasta.txt at 23:59 of that day is still
                ' listed after Ver.
                fechas(1).Value = Today.AddDays(-10)
                barra.Controls.OfType(Of Button)().First(Function(b) b.Text = "Ver").PerformClick()
                ' Files are listed newest first.
                Assert.Equal("hasta.txt|viejo.txt", archivos())
                frm.Close()
            End Using
        Finally
            Limpiar()
        End Try
    End Sub

    <Fact>
    Public Sub UnArchivoRepetidoOSinConvenioNoRegistraNada()
        Sesion.Conn()
        Limpiar()
        Try
            Dim af = ClsArchivoProcesado.Leer("PRUEBA", ClsArchivoProcesado.FORMATO_DA, Archivo("repetido"))
            af.AgregarLinea(21, True, 5D)
            ' Registrar checks the convenio itself, with no prior YaProcesado call.
            Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Registrar(af, 9102))
            Assert.Contains("No hay un convenio PRUEBA DA", ex.Message)

            Ejecutar("INSERT INTO convenio_banco_config (banco_key, formato) VALUES ('PRUEBA', 'DA')")
            Registrar(af, 9102)
            Dim igual = ClsArchivoProcesado.Leer("PRUEBA", ClsArchivoProcesado.FORMATO_DA, Archivo("repetido"))
            igual.AgregarLinea(21, True, 5D)
            ' The second registration is stopped by the repeat check, and the rollback leaves no
            ' lines for 9103 and still just one file row.
            ex = Assert.ThrowsAny(Of Exception)(Sub() Registrar(igual, 9103))
            Assert.Contains("Este archivo ya fue procesado", ex.Message)
            Assert.Equal(0L, CLng(Ejecutar("SELECT COUNT(*) FROM rendicion_proceso WHERE proceso_id=9103")))
            Assert.Equal(1L, CLng(Ejecutar("SELECT COUNT(*) FROM convenio_archivo_procesado WHERE banco_key='PRUEBA'")))
            ' With no cuentas_cta_cte in the config, the lines get a NULL cuenta_id.
            Assert.True(IsDBNull(Ejecutar("SELECT cuenta_id FROM rendicion_proceso WHERE proceso_id=9102")))
        Finally
            Limpiar()
        End Try
    End Sub
End Class

''' <summary>
''' Reads and writes call records in the separate cdr database through ClsAsterisk. All rows are
''' tagged with uniqueid prueba-core so they can be removed.
''' </summary>
Public Class CoreAsteriskTests

    ''' <summary>
    ''' The credentials are shared fields and are set before getConn, so every test calls this
    ''' first. The connection it returns is used for direct inserts and deletes.
    ''' </summary>
    Private Shared Function Cdr() As MySqlConnection
        ClsAsterisk.cdr_user = "cdr_erp"
        ClsAsterisk.cdr_pass = "cdr-erp"
        Return ClsAsterisk.Instancia.getConn
    End Function

    Private Shared Sub Llamada(cn As MySqlConnection, src As String, duracion As Integer, disposicion As String)
        ' Fixed time 2031-03-04 10:00. duration and billsec both take the same value.
        Using cmd As New MySqlCommand("INSERT INTO cdr (calldate, src, dst, duration, billsec, disposition, uniqueid) VALUES ('2031-03-04 10:00:00', ?src, '100', ?d, ?d, ?disp, 'prueba-core')", cn)
            cmd.Parameters.AddWithValue("?src", src)
            cmd.Parameters.AddWithValue("?d", duracion)
            cmd.Parameters.AddWithValue("?disp", disposicion)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Sub Limpiar(cn As MySqlConnection)
        Using cmd As New MySqlCommand("DELETE FROM cdr WHERE uniqueid='prueba-core'", cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    <Fact>
    Public Sub LasLlamadasDeUnInternoSeListanConSuDuracion()
        Dim cn = Cdr()
        Assert.Equal(Global.modEntities.My.MySettings.Default.CdrDb, ClsAsterisk.Instancia.getDbName)
        Limpiar(cn)
        Try
            Llamada(cn, "201", 125, "ANSWERED")
            Llamada(cn, "202", 30, "BUSY")
            ' The same start and end date still finds the 10:00 call, so the range covers the
            ' whole day.
            Dim lst = asterisk_cdr.FillListByFilter(#2031-03-04#, #2031-03-04#, New List(Of String) From {"201"}, Nothing)
            Dim una = Assert.Single(lst)
            ' 125 seconds is 2 × 60 + 5, shown as "2 min. 5 seg."; ANSWERED is shown as
            ' CONTESTADA.
            Assert.Equal("2 min. 5 seg.", una.v_duracion)
            Assert.Equal("CONTESTADA", una.vDispositionEsp)
            ' Lookup by a single extension finds each call, one for 202 and one for 201.
            Assert.Equal(2, asterisk_cdr.FillListByExtension("202").Concat(asterisk_cdr.FillListByExtension("201")).Count(Function(x) x.calldate = #2031-03-04 10:00:00#))
        Finally
            Limpiar(cn)
        End Try
    End Sub

    <Fact>
    Public Sub SinInternosNoSeConsultaYElResultadoFiltraLasLlamadas()
        Dim cn = Cdr()
        Limpiar(cn)
        Try
            Llamada(cn, "203", 45, "NO ANSWER")
            Dim internos As New List(Of String) From {""}
            Assert.Empty(asterisk_cdr.FillListByFilter(#2031-03-04#, #2031-03-04#, internos, Nothing))
            ' The list passed in is changed in place: {""} comes back empty.
            Assert.Empty(internos)
            ' A disposition list filters the calls; an empty list or Nothing does not.
            Assert.Empty(asterisk_cdr.FillListByFilter(#2031-03-04#, #2031-03-04#, New List(Of String) From {"203"}, New List(Of String) From {"ANSWERED"}))
            Assert.Single(asterisk_cdr.FillListByFilter(#2031-03-04#, #2031-03-04#, New List(Of String) From {"203"}, New List(Of String)))
            Dim una = Assert.Single(asterisk_cdr.FillListByFilter(#2031-03-04#, #2031-03-04#, New List(Of String) From {"203"}, Nothing))
            ' Under a minute, only seconds are shown.
            Assert.Equal("45 seg.", una.v_duracion)
            Assert.Equal("NO CONTESTADA", una.vDispositionEsp)
        Finally
            Limpiar(cn)
        End Try
    End Sub

    <Fact>
    Public Sub UnaLlamadaSeGuardaConSusCamposEnLaBaseDeLasLlamadas()
        Dim cn = Cdr()
        Limpiar(cn)
        Try
            Dim nueva As New asterisk_cdr With {.calldate = #2031-03-04 10:00:00#, .src = "204", .dst = "100", .duration = 61, .disposition = "BUSY", .uniqueid = "prueba-core"}
            nueva.Insert(cn)
            Dim una = Assert.Single(asterisk_cdr.FillListByFilter(#2031-03-04#, #2031-03-04#, New List(Of String) From {"204"}, Nothing))
            Assert.Equal("1 min. 1 seg.", una.v_duracion)
            Assert.Equal("OCUPADO", una.vDispositionEsp)
        Finally
            Limpiar(cn)
        End Try
    End Sub
End Class

''' <summary>
''' Builds objects from JSON text and writes them back with getJson. A round trip keeps the values.
''' </summary>
Public Class CoreJsonTests

    <Fact>
    Public Sub LasListasJsonSeLeenYSeEscriben()
        Dim equipo As New npJsonEquipoAire("{""nroSerie"":""X1"",""presionInicial"":2.5,""estadoEquipo"":""OK""}")
        Assert.Equal("X1", equipo.nroSerie)
        Assert.Equal(2.5D, equipo.presionInicial)
        Assert.Equal("OK", New npJsonEquipoAire(equipo.getJson).estadoEquipo)

        Dim frecuencia As New npJsonFrecuenciaVisita
        frecuencia.lstFrecuenciaVisitas.Add(New npJsonFrecuenciaVisita.FrecuenciaVisitas With {.tipo = npJsonFrecuenciaVisita.TIPO_REPARTIDOR, .martes = True, .usuario_id = 4})
        Dim leida = New npJsonFrecuenciaVisita(frecuencia.getJson).lstFrecuenciaVisitas.Single
        Assert.True(leida.martes)
        Assert.Equal(4, leida.usuario_id)

        ' Empty objects still count as list items: 2 in lstRango and 1 in lstEstadoGeneralEquipo.
        Dim listas As New npJsonListasEquiposAire("{""lstRango"":[{},{}],""lstEstadoGeneralEquipo"":[{}]}")
        Assert.Equal(2, listas.lstRango.Count)
        Assert.Single(listas.lstEstadoGeneralEquipo)
    End Sub

    <Fact>
    Public Sub UnJsonMalFormadoDejaLosValoresQueHabia()
        Dim equipo As New npJsonEquipoAire("{""nroSerie"":""X1""}")
        equipo.FromJson("{nroSerie: ")
        Assert.Equal("X1", equipo.nroSerie)
        Dim listas As New npJsonListasEquiposAire("{""lstRango"":[{}]}")
        listas.FromJson("no es json")
        Assert.Single(listas.lstRango)
        Assert.Empty(New npJsonFrecuenciaVisita("").lstFrecuenciaVisitas)
    End Sub
End Class

''' <summary>
''' Runs stored queries with parameters and conditions, and computes business days from holidays.
''' </summary>
Public Class CoreListadosTests

    ''' <summary>
    ''' Each spec is either a bare name or name|condition. A numeric parameter is stored per spec,
    ''' and a condition is stored under getIdentificador of that name. The cached parameter and
    ''' condition lists are cleared so the new rows are read.
    ''' </summary>
    Private Shared Function NuevoListado(sentencia As String, ParamArray parametros() As String) As listado
        Dim cn = Sesion.Conn()
        Dim l As New listado With {.nombre = "PRUEBA CORE", .sentencia = sentencia}
        l.Insert(cn)
        For Each p In parametros
            Dim partes = p.Split("|"c)
            Dim lp As New listado_parametro With {.listado_id = l.id, .nombre = partes(0), .tipo = listado_parametro.TIPO_NUMERO}
            lp.Insert(cn)
            If partes.Length > 1 Then Ejecutar("INSERT INTO listado_condicion (listado_parametro_id, identificador, condicion) VALUES (?p0, ?p1, ?p2)", lp.id, listado_condicion.getIdentificador(lp.nombre), partes(1))
        Next
        With ClsEnumerados.Instancia
            .lstListadoParametro = Nothing
            .lstListadoCondicion = Nothing
        End With
        Return l
    End Function

    ''' <summary>
    ''' Conditions, then parameters, then the listado are removed, children first. The test holidays
    ''' go last.
    ''' </summary>
    Private Shared Sub Limpiar()
        Ejecutar("DELETE c FROM listado_condicion c JOIN listado_parametro p ON p.id=c.listado_parametro_id JOIN listado l ON l.id=p.listado_id WHERE l.nombre='PRUEBA CORE'")
        Ejecutar("DELETE p FROM listado_parametro p JOIN listado l ON l.id=p.listado_id WHERE l.nombre='PRUEBA CORE'")
        Ejecutar("DELETE FROM listado WHERE nombre='PRUEBA CORE'")
        Ejecutar("DELETE FROM feriado WHERE nombre LIKE 'PRUEBA CORE%'")
    End Sub

    <Fact>
    Public Sub UnListadoCorreSuConsultaConSusParametros()
        Sesion.Conn()
        Limpiar()
        Try
            Ejecutar("INSERT INTO feriado (nombre, fecha, bancario) VALUES ('PRUEBA CORE A', '2031-01-10', 1), ('PRUEBA CORE B', '2031-02-10', 0)")
            Dim l = NuevoListado("SELECT nombre FROM feriado WHERE nombre LIKE 'PRUEBA CORE%' " & listado_condicion.getIdentificador("bancario") & " ORDER BY nombre", "bancario|AND bancario = ?bancario")
            ' With no value, the condition is not applied, and both holidays come back.
            Dim dt = listado.EjecutarConsulta(l, ClsVariablesSesion.Instancia.getConn)
            Assert.Equal(2, dt.Rows.Count)

            ' With value 1, "AND bancario = ?bancario" applies, and only the bank holiday A
            ' remains.
            l.lstListadoParametro.Single.vValor = 1
            dt = listado.EjecutarConsulta(l, ClsVariablesSesion.Instancia.getConn)
            Assert.Equal("PRUEBA CORE A", CStr(Assert.Single(dt.Rows.Cast(Of DataRow)).Item("nombre")))
        Finally
            Limpiar()
        End Try
    End Sub

    <Fact>
    Public Sub UnParametroSinValorNiCondicionesNoDejaCorrerElListadoYLasListasSeInsertanEnLaConsulta()
        Sesion.Conn()
        Limpiar()
        Try
            Ejecutar("INSERT INTO feriado (nombre, fecha, bancario) VALUES ('PRUEBA CORE A', '2031-01-10', 1), ('PRUEBA CORE B', '2031-02-10', 0), ('PRUEBA CORE C', '2031-03-10', 0)")
            Dim l = NuevoListado("SELECT nombre FROM feriado WHERE nombre LIKE 'PRUEBA CORE%' AND MONTH(fecha) IN (meses) ORDER BY nombre", "meses")
            Dim ex = Assert.ThrowsAny(Of Exception)(Sub() listado.EjecutarConsulta(l, ClsVariablesSesion.Instancia.getConn))
            Assert.Contains("No se indicó el valor del parámetro meses", ex.Message)
            ' Months {1, 3} take the place of meses, so A (January) and C (March) match, and B
            ' (February) does not.
            l.lstListadoParametro.Single.vValor = New List(Of Integer) From {1, 3}
            Dim dt = listado.EjecutarConsulta(l, ClsVariablesSesion.Instancia.getConn)
            Assert.Equal("PRUEBA CORE A|PRUEBA CORE C", String.Join("|", dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("nombre")))))

            Dim porNombre = NuevoListado("SELECT nombre FROM feriado WHERE nombre IN (nombres)", "nombres")
            ' The second text, which holds quotes, is matched as one literal value and adds no
            ' rows, so only B comes back.
            porNombre.lstListadoParametro.Single.vValor = New List(Of Object) From {"PRUEBA CORE B", "x') OR ('1'='1"}
            Assert.Equal("PRUEBA CORE B", CStr(Assert.Single(listado.EjecutarConsulta(porNombre, ClsVariablesSesion.Instancia.getConn).Rows.Cast(Of DataRow)).Item("nombre")))
        Finally
            Limpiar()
        End Try
    End Sub

    <Fact>
    Public Sub LosFeriadosBancariosYLosFinesDeSemanaNoSonDiasHabiles()
        Sesion.Conn()
        Limpiar()
        Try
            ' 2031-03-03 is a Monday.
            Dim lunes = #2031-03-03#
            ' The holiday cache is cleared so the baseline is computed without the test rows.
            ClsEnumerados.Instancia.lst_Feriado = Nothing
            ' Monday plus 3 business days is Tuesday, Wednesday, Thursday, giving the 6th.
            Dim sinFeriado = feriado.IncrementarDiasHabiles(lunes, 3)
            Ejecutar("INSERT INTO feriado (nombre, fecha, bancario) VALUES ('PRUEBA CORE BANCARIO', '2031-03-04', 1), ('PRUEBA CORE NO BANCARIO', '2031-03-05', 0)")
            ' Cleared again so the holidays just inserted are read.
            ClsEnumerados.Instancia.lst_Feriado = Nothing
            Assert.False(feriado.isDiaHabil(#2031-03-04#))
            Assert.True(feriado.isDiaHabil(#2031-03-05#))
            Assert.False(feriado.isDiaHabil(#2031-03-08#))
            Dim conFeriado = feriado.IncrementarDiasHabiles(lunes, 3)
            ' The bank holiday on Tuesday the 4th pushes the result to Friday the 7th. The
            ' non-bank holiday on the 5th still counts.
            Assert.Equal(#2031-03-06#, sinFeriado)
            Assert.Equal(#2031-03-07#, conFeriado)
            ' From a Thursday, three business days cross the weekend: Friday, Monday, Tuesday.
            Assert.Equal(#2031-03-11#, feriado.IncrementarDiasHabiles(#2031-03-06#, 3))

            ' A holiday also has per-year dates in feriado_linea. esFeriado matches against them,
            ' and getFeriadoLinea picks a year's line.
            Dim f As New feriado
            f.FillByferiado(CInt(Ejecutar("SELECT id FROM feriado WHERE nombre='PRUEBA CORE BANCARIO'")), ClsVariablesSesion.Instancia.getConn)
            ' ?p0 appears twice and binds the same id both times.
            Ejecutar("INSERT INTO feriado_linea (feriado_id, fecha) VALUES (?p0, '2031-03-04'), (?p0, '2032-03-04')", f.id)
            Assert.True(f.esFeriado(#2032-03-04#))
            Assert.False(f.esFeriado(#2032-03-05#))
            Assert.Equal(#2031-03-04#, f.getFeriadoLinea(2031).fecha)
        Finally
            ' Lines go before their holidays. The cache is cleared last.
            Ejecutar("DELETE l FROM feriado_linea l JOIN feriado f ON f.id=l.feriado_id WHERE f.nombre LIKE 'PRUEBA CORE%'")
            Limpiar()
            ClsEnumerados.Instancia.lst_Feriado = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub UnaCondicionNuevaNoRepiteElIdentificadorDeOtraViva()
        Sesion.Conn()
        Dim idt = listado_condicion.getIdentificador("zona")
        Dim lp As New listado_parametro With {.nombre = "zona"}
        lp.lstListadoCondicion = New List(Of listado_condicion) From {
            New listado_condicion With {.identificador = idt, .EstadoFila = "D"c},
            New listado_condicion With {.identificador = idt & "1"},
            New listado_condicion With {.identificador = idt & "2"}}
        Assert.Equal(idt & "3", lp.NuevoIdentificadorCondicion())
    End Sub
End Class

''' <summary>
''' Insert and read round trips for several setup tables, including the derived fields they expose.
''' </summary>
Public Class CoreTablasTests

    <Fact>
    Public Sub LosEstilosFormulariosSucursalesPuntosDeVentaCondicionesDeIvaYMotivacionesSeGuardanYSeLeen()
        Dim cn = Sesion.Conn()
        Try
            Dim ec As New estilo_control With {.nombre = "PRUEBA CORE"}
            ec.Insert(cn)
            Dim ecLeido As New estilo_control
            ecLeido.FillByestilo_control(ec.id, cn)
            Assert.Equal("PRUEBA CORE", ecLeido.nombre)
            Dim ep As New estilo_propiedad With {.nombre = "BackColor", .valor = "Red", .estilo_control_id = ec.id}
            ep.Insert(cn)
            Assert.Equal("Red", Assert.Single(estilo_propiedad.FillListByEstilo_control(ec.id, cn)).valor)

            Dim padre As New formulario_grupo With {.nombre = "PRUEBA CORE"}
            padre.Insert(cn)
            Dim grupo As New formulario_grupo With {.nombre = "PRUEBA CORE", .orden = 2, .icono = {1, 2, 3}, .formulario_grupo_id = padre.id}
            grupo.Insert(cn)
            ' The child group's Formulario_grupo gives back the parent's id, and its icono bytes
            ' survive the round trip.
            Dim grupoLeido = Assert.Single(formulario_grupo.FillListByFormulario_grupo(padre.id, cn))
            Assert.Equal(New Byte() {1, 2, 3}, grupoLeido.icono)
            Assert.Equal(padre.id, grupoLeido.Formulario_grupo.id)
            Dim fa As New formulario_argumento With {.argumento = "PRUEBA CORE", .formulario_id = 99001}
            fa.Insert(cn)
            Assert.Equal("PRUEBA CORE", Assert.Single(formulario_argumento.FillListByFormulario(99001, cn)).argumento)

            Dim sg As New sucursal_grupo With {.nombre = "PRUEBA CORE", .sucursal_id = 3}
            sg.Insert(cn)
            Dim sgLeido As New sucursal_grupo
            sgLeido.FillBysucursal_grupo(sg.id, cn)
            Assert.Equal(3, sgLeido.sucursal_id)
            sg.nombre = "PRUEBA CORE 2"
            sg.sucursal_id = 4
            ' Update writes both changed fields, as the second read shows.
            sg.Update(cn)
            sgLeido.FillBysucursal_grupo(sg.id, cn)
            Assert.Equal("PRUEBA CORE 2", sgLeido.nombre)
            Assert.Equal(4, sgLeido.sucursal_id)

            Dim upv As New usuario_pto_vta With {.pto_vta_id = 77, .usuario_id = 99001, .baja = False}
            upv.Insert(cn)
            upv.baja = True
            upv.Update(cn)
            Assert.True(Assert.Single(usuario_pto_vta.FillListByUsuario(99001, cn)).baja)
            Dim upvLeido As New usuario_pto_vta With {.pto_vta_id = 77, .usuario_id = 99001}
            ' Passing 0 with pto_vta_id and usuario_id already set still finds the row inserted
            ' above, with its baja True.
            upvLeido.FillByusuario_pto_vta(0, cn)
            Assert.True(upvLeido.baja)

            Dim ci As New condicion_iva With {.nombre = "PRUEBA CORE", .afip_id = 6}
            ci.Insert(cn)
            ' Clearing the cache lets the lookup find the new condition. CondicionIVAMonotributo
            ' resolves to the one with afip_id 6.
            ClsEnumerados.Instancia.lstCondicionIva = Nothing
            Assert.Equal(ci.id, condicion_iva.CondicionIVAMonotributo)
            Dim ciLeida As New condicion_iva
            ciLeida.FillBycondicion_iva(ci.id, cn)
            Assert.Equal(6, ciLeida.afip_id)
            Assert.Equal("PRUEBA CORE", condicion_iva.GetDescripcionPorAfipId(6, cn))

            Dim m As New motivacion With {.entidad_id = 99001, .fuente_id = 3}
            m.Insert(cn)
            ' fecha_alta is not set by the test. Insert fills it near the current time, and the
            ' stored value reads back equal.
            Assert.True(Math.Abs((m.fecha_alta - Now).TotalMinutes) < 5)
            Assert.Equal(m.fecha_alta, Assert.Single(motivacion.FillListByCliente(99001, cn)).fecha_alta)
        Finally
            Ejecutar("DELETE p FROM estilo_propiedad p JOIN estilo_control c ON c.id=p.estilo_control_id WHERE c.nombre='PRUEBA CORE'")
            Ejecutar("DELETE FROM estilo_control WHERE nombre='PRUEBA CORE'")
            ' Both the parent and the child group share this name, so one delete removes them.
            Ejecutar("DELETE FROM formulario_grupo WHERE nombre='PRUEBA CORE'")
            Ejecutar("DELETE FROM formulario_argumento WHERE formulario_id=99001")
            Ejecutar("DELETE FROM sucursal_grupo WHERE nombre LIKE 'PRUEBA CORE%'")
            Ejecutar("DELETE FROM usuario_pto_vta WHERE usuario_id=99001")
            Ejecutar("DELETE FROM condicion_iva WHERE nombre='PRUEBA CORE'")
            Ejecutar("DELETE FROM motivacion WHERE entidad_id=99001")
            ClsEnumerados.Instancia.lstCondicionIva = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub LasProfesionesOcupacionesFuentesYRelacionesSeGuardanYSeLeen()
        Dim cn = Sesion.Conn()
        Try
            Dim p As New profesion With {.profesion = "PRUEBA CORE"}
            p.Insert(cn)
            ' With no date, vProfesionFecha is just the name.
            Assert.Equal("PRUEBA CORE", profesion.FillList(cn).Single(Function(x) x.id = p.id).vProfesionFecha)
            Dim o As New ocupacion With {.ocupacion = "PRUEBA CORE", .fecha_celebracion = #2031-05-12#}
            o.Insert(cn)
            Dim oLeida As New ocupacion
            oLeida.FillByocupacion(o.id, cn)
            ' A fecha_celebracion adds a space and the date in month-day ("m") format after the
            ' name.
            Assert.Equal("PRUEBA CORE " & #2031-05-12#.ToString("m"), oLeida.vOcupacionFecha)

            Dim f As New fuente With {.nombre = "PRUEBA CORE", .tipo = "OTRO CLIENTE", .entidad_id = 99001}
            f.Insert(cn)
            ' The date is stored as NULL but read back as 1900-01-01.
            Assert.True(IsDBNull(Ejecutar("SELECT fecha FROM fuente WHERE id=?p0", f.id)))
            Dim fLeida = Assert.Single(fuente.FillListByFilterEntiID(99001, cn))
            Assert.Equal("OTRO CLIENTE", fLeida.tipo)
            Assert.Equal(#1900-01-01#, fLeida.fecha)

            ' 99011 and 99012 are related both ways, 99013 only towards 99012: the inverse list of
            ' 99012 holds just the one it has no row of its own for.
            For Each par In {"99011|99012", "99012|99011", "99013|99012"}
                Dim r As New relacion With {.relacion = "PRUEBA CORE", .entidad_id_Origen = CInt(par.Split("|"c)(0)), .entidad_id_Destino = CInt(par.Split("|"c)(1))}
                r.Insert(cn)
            Next
            Assert.Equal(99013, Assert.Single(relacion.FillListRelacionInversa(99012, cn)).entidad_id_Origen)
            ' FillListByEntidadIds counts rows where 99012 is on either side, so all three rows
            ' are found.
            Assert.Equal(3, relacion.FillListByEntidadIds(New List(Of Integer) From {99012}, cn).Count)
        Finally
            Ejecutar("DELETE FROM profesion WHERE profesion='PRUEBA CORE'")
            Ejecutar("DELETE FROM ocupacion WHERE ocupacion='PRUEBA CORE'")
            Ejecutar("DELETE FROM fuente WHERE entidad_id=99001")
            Ejecutar("DELETE FROM relacion WHERE relacion='PRUEBA CORE'")
        End Try
    End Sub
End Class
