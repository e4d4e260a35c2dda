Imports System.ComponentModel
Imports System.Windows.Forms
Imports MySql.Data.MySqlClient
Imports modRecursos
''' <summary>
''' Recuerda por grilla, por usuario y por formulario qué columnas están OCULTAS,
''' y restaura las que el usuario había ocultado cuando vuelve a abrir el formulario.
'''
''' Funciona para CUALQUIER grilla sin importar cómo se cargan sus columnas:
''' columnas declaradas en el diseñador, columnas generadas en código (AutoGenerateColumns)
''' o columnas que agregan los Formateador* compartidos. Además se engancha al propio
''' DataGridView.ColumnAdded, así que las columnas que se sumen después al formulario
''' (por ejemplo al cargar datos dinámicos) vuelven a quedar registradas y recuerdan su
''' visibilidad desde ese momento, sin necesidad de volver a "activar" la grilla por código.
''' </summary>
Public Class ClsColumnasUsuario

    Private ReadOnly grilla As DataGridView
    Private ReadOnly nombreForm As String
    Private ReadOnly clave As String
    Private ReadOnly recordarOrdenYAncho As Boolean
    Private ReadOnly recordarOrdenFilas As Boolean

    Private ordenFilas As String = ""
    Private ordenFilasPendiente As Boolean
    Private ordenAncho As String = ""

    Private ReadOnly ocultas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly visibleSegunCodigo As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly menu As New ContextMenuStrip()
    Private aplicando As Boolean

    Public Shared Function Activar(grilla As DataGridView, nombreForm As String, Optional recordarOrdenYAncho As Boolean = False, Optional recordarOrdenFilas As Boolean = False) As ClsColumnasUsuario
        Try
            ' Returns Nothing if setup fails for any reason, so callers must check before using
            ' the result.
            Return New ClsColumnasUsuario(grilla, nombreForm, recordarOrdenYAncho, recordarOrdenFilas)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Sub New(grilla As DataGridView, nombreForm As String, recordarOrdenYAncho As Boolean, recordarOrdenFilas As Boolean)
        Me.grilla = grilla
        Me.nombreForm = nombreForm
        ' Keys are built from the grid's Name, so two grids on one form need distinct names to
        ' keep separate settings.
        clave = grilla.Name & "_ocultas"
        Me.recordarOrdenYAncho = recordarOrdenYAncho
        Me.recordarOrdenFilas = recordarOrdenFilas

        'Tomo la visibilidad "de código" de cada columna (la del diseñador o la
        'que haya cargado el formateador) antes de aplicar lo guardado, para
        'poder mostrarla en el menú de columnas sin perderla.
        For Each c As DataGridViewColumn In grilla.Columns
            ' Code visibility is captured before the saved state is applied, so the menu can still
            ' offer columns that code shows but the user hid.
            visibleSegunCodigo(c.Name) = c.Visible
            c.HeaderCell.ContextMenuStrip = menu
        Next

        AddHandler menu.Opening, AddressOf Menu_Opening
        AddHandler menu.Closing, AddressOf Menu_Closing
        AddHandler grilla.ColumnStateChanged, AddressOf Grilla_ColumnStateChanged
        AddHandler grilla.ColumnAdded, AddressOf Grilla_ColumnAdded

        Cargar()

        For Each col As DataGridViewColumn In grilla.Columns
            AplicarColumna(col)
        Next

        'Orden de filas propio
        If recordarOrdenFilas Then
            AddHandler grilla.Sorted, AddressOf Grilla_Sorted
            AddHandler grilla.DataSourceChanged, AddressOf Grilla_DataSourceChanged
            AddHandler grilla.DataBindingComplete, AddressOf Grilla_DataBindingComplete
            AplicarOrdenFilas()
        End If

        If recordarOrdenYAncho OrElse recordarOrdenFilas Then
            Dim frm = grilla.FindForm()
            If frm IsNot Nothing Then
                ' The handler is attached only if the grid is already on a form when this object
                ' is built. Otherwise order, widths and row order are never saved.
                AddHandler frm.FormClosing, AddressOf Form_FormClosing
            End If
        End If

    End Sub

    Private ReadOnly Property vUsuarioId As Integer
        Get
            Return ClsVariablesSesion.Instancia.Usuario.id
        End Get
    End Property

    'Carga lo guardado del usuario actual para este formulario y restaura
    '  * visibilidad ocultas
    '  * orden y ancho
    '  * orden de filas
    Private Sub Cargar()
        ocultas.Clear()
        ' Any failure while loading leaves no column hidden and the grid's own order and widths.
        Try
            Dim settings As usuario_configuracion = usuario_configuracion.GetPorUsuarioForm(vUsuarioId, nombreForm, ClsVariablesSesion.Instancia.getConn)

            'columnas ocultas por el usuario
            Dim valor As String = settings.GetValor(clave)
            ' Empty parts are skipped and names are trimmed. Matching is case-insensitive, as set
            ' on ocultas.
            For Each parte As String In valor.Split("|"c)
                If Not String.IsNullOrWhiteSpace(parte) Then ocultas.Add(parte.Trim)
            Next

            'orden y ancho
            If recordarOrdenYAncho Then
                Dim Lstorden = settings.GetValor(claveOrden).Split("|"c).Where(Function(x) x.Trim() <> "").Select(Function(x) x.Trim()).ToList()
                Dim anchos = LeerAnchos(settings.GetValor(claveAnchos))
                ' The older per-user settings are read only when neither an order nor any widths
                ' are stored under the new keys.
                If Lstorden.Count = 0 AndAlso anchos.Count = 0 Then
                    LeerConfiguracionAnterior(Lstorden, anchos)
                End If
                AplicarOrdenYAncho(Lstorden, anchos)

            End If

            'orden de filas propio
            If recordarOrdenFilas Then
                ordenFilas = settings.GetValor(claveOrdenFilas).Trim()
            End If

        Catch ex As Exception
        End Try

        ' The snapshot is taken after the saved state has been restored, so restoring alone never
        ' counts as a change at closing. It is also taken when loading fails.
        ordenAncho = ArmarEstado()

    End Sub

    Private ReadOnly Property claveOrdenFilas As String
        Get
            Return grilla.Name & "_ordenFilas"
        End Get
    End Property

    Private ReadOnly Property claveOrden As String
        Get
            Return grilla.Name & "_orden"
        End Get
    End Property

    Private ReadOnly Property claveAnchos As String
        Get
            Return grilla.Name & "_anchos"
        End Get
    End Property

    Private Shared Function LeerAnchos(valor As String) As Dictionary(Of String, Integer)

        Dim rta As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For Each parte As String In valor.Split("|"c)
            Dim sep As Integer = parte.IndexOf(":"c)
            Dim ancho As Integer
            ' sep > 0 requires a non-empty name. Non-numeric, zero or negative widths are dropped,
            ' so "Nombre:120|Total:x|Id:0" gives {Nombre: 120}.
            If sep > 0 AndAlso Integer.TryParse(parte.Substring(sep + 1), ancho) AndAlso ancho > 0 Then
                rta(parte.Substring(0, sep).Trim) = ancho
            End If
        Next
        Return rta

    End Function

    'Si el usuario no tiene la configuración guardada en "usuario_configuracion",
    'mira la configuración anterior guardada en "usuario.JsonUsuario.lstFrmSettings",
    'usando la clase declarada usuario.frm_settings_json.
    Private Sub LeerConfiguracionAnterior(orden As List(Of String), anchos As Dictionary(Of String, Integer))
        Try
            Dim lstFrmSettings As List(Of usuario.frm_settings_json) = ClsVariablesSesion.Instancia.Usuario.JsonUsuario.lstFrmSettings
            If lstFrmSettings Is Nothing Then
                Exit Sub
            End If

            ' Legacy entries are matched by form and grid name and taken in their saved display
            ' order.
            For Each c As usuario.frm_settings_json In (From x In lstFrmSettings
                                                        Where x.FrmName = nombreForm AndAlso
                                                          x.GridName = grilla.Name
                                                        Order By x.ColumnDisplayIndex)
                orden.Add(c.ColumnName)
                If c.ColumnWidth > 0 Then anchos(c.ColumnName) = c.ColumnWidth
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Aplica al grid la lista de nombres y el ancho a la columna.</summary>
    Private Sub AplicarOrdenYAncho(orden As List(Of String), anchos As Dictionary(Of String, Integer))

        'Primero las reubico según el orden guardado (las que no tengan orden guardado quedan al final).
        Dim idx As Integer = 0
        For Each nombre As String In orden
            If grilla.Columns.Contains(nombre) Then
                ' Clamped so DisplayIndex stays within 0..Count-1. Saved names that no longer
                ' exist are skipped and take no index.
                grilla.Columns(nombre).DisplayIndex = Math.Min(idx, grilla.Columns.Count - 1)
                idx += 1
            End If
        Next

        'Después aplico los anchos fijos por píxel, solo a las columnas con ancho
        'fijo (si la columna se ajusta sola, el ancho guardado no se aplica).
        For Each d As KeyValuePair(Of String, Integer) In anchos
            If grilla.Columns.Contains(d.Key) Then
                Dim c As DataGridViewColumn = grilla.Columns(d.Key)
                ' A column set to NotSet follows the grid's AutoSizeColumnsMode, whose values map
                ' onto the per-column enum. A saved width is applied only when the resulting mode
                ' is None or NotSet.
                Dim modo As DataGridViewAutoSizeColumnMode = If(c.AutoSizeMode = DataGridViewAutoSizeColumnMode.NotSet, CType(grilla.AutoSizeColumnsMode, DataGridViewAutoSizeColumnMode), c.AutoSizeMode)
                If modo = DataGridViewAutoSizeColumnMode.None OrElse modo = DataGridViewAutoSizeColumnMode.NotSet Then
                    c.Width = Math.Max(c.MinimumWidth, d.Value)
                End If
            End If
        Next

    End Sub

    Private Function ArmarOrden() As String
        Return String.Join("|", From c As DataGridViewColumn In grilla.Columns Order By c.DisplayIndex Select c.Name)
    End Function

    Private Function ArmarAnchos() As String
        Return String.Join("|", grilla.Columns.Cast(Of DataGridViewColumn)().Select(Function(x) x.Name & ":" & x.Width))
    End Function

    'Arma el string a chequear al cerrar el formulario con
    '  * esquema "orden#anchos"
    '    El "orden de filas propio" se pone al final porque es de carácter aparte de las columnas.
    Private Function ArmarEstado() As String
        Dim rta As String = ""
        If recordarOrdenYAncho Then
            rta = ArmarOrden() & "#" & ArmarAnchos()
        End If
        If recordarOrdenFilas Then
            ' Row order is appended after a "#". When only row order is remembered, the state
            ' string starts with "#".
            rta &= "#" & ordenFilas
        End If
        Return rta
    End Function

    'Al cerrar el formulario toma el estado actual de las columnas y lo compara
    'con el estado guardado en memoria. Si cambió, lo persiste en usuario_configuracion.
    Private Sub Form_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs)

        Dim estado As String = ArmarEstado()

        ' Only order, widths and row order are checked here, and they are saved only if they
        ' differ from the snapshot. Hidden columns are already saved on each toggle. Errors at
        ' closing are not shown.
        If estado <> ordenAncho Then
            Guardar(False)
            ordenAncho = estado
        End If

    End Sub

    Private Sub Guardar(Optional avisarError As Boolean = True)
        Try
            Dim conn As MySqlConnection = ClsVariablesSesion.Instancia.getConn
            Dim settings As usuario_configuracion = usuario_configuracion.GetPorUsuarioForm(vUsuarioId, nombreForm, conn)

            ' Sorted so the same set of hidden columns always produces the same stored string.
            settings.SetValor(clave, String.Join("|", ocultas.OrderBy(Function(x) x)))
            'Se guarda el ORDEN y también el ancho de las columnas.
            If recordarOrdenYAncho Then
                settings.SetValor(claveOrden, ArmarOrden())
                settings.SetValor(claveAnchos, ArmarAnchos())
            End If
            'Se guarda el ORDEN de las filas
            If recordarOrdenFilas Then
                settings.SetValor(claveOrdenFilas, ordenFilas)
            End If

            If settings.id = 0 Then
                settings.Insert(conn, Nothing)
            Else
                settings.Update(conn, Nothing)
            End If

        Catch ex As Exception
            If avisarError Then
                MessageBox.Show($"No se pudo guardar la configuración de columnas: {ex.Message}", "Atención", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Try
    End Sub

    'Se dispara cada vez que cambia el orden de las filas (click en la cabecera de una columna).
    Private Sub Grilla_Sorted(sender As Object, e As EventArgs)
        ' Restored sorts are ignored. When SortedColumn is Nothing, the previous saved order is
        ' kept.
        If aplicando OrElse grilla.SortedColumn Is Nothing Then Exit Sub
        ordenFilas = grilla.SortedColumn.Name & ":" & If(grilla.SortOrder = System.Windows.Forms.SortOrder.Descending, "D", "A")
    End Sub

    'Si el grid se recarga DataSource=ds vuelve a aplicar el orden de las filas.
    Private Sub Grilla_DataSourceChanged(sender As Object, e As EventArgs)
        AplicarOrdenFilas()
    End Sub

    'Termina de aplicar el orden de las filas cuando se dispara el DataBindingComplete.
    Private Sub Grilla_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        If ordenFilasPendiente Then
            ordenFilasPendiente = False
            AplicarOrdenFilas()
        End If
    End Sub

    ''' <summary>Aplica la configuración del orden de filas "columna:A" o "columna:D" al Grid.</summary>
    Public Sub AplicarOrdenFilas()
        ' With no data source or no saved order there is nothing to sort. DataSourceChanged calls
        ' this again when data arrives.
        If grilla.DataSource Is Nothing OrElse String.IsNullOrWhiteSpace(ordenFilas) Then Exit Sub

        'El ultimo ":" separa el nombre de la columna de estilo "A"(ascendente) o "D"(descendente).
        Dim sep As Integer = ordenFilas.LastIndexOf(":"c)
        If sep <= 0 Then
            Exit Sub
        End If

        'Toma el nombre de la columna y verifica tambien que exista para ordernarla por ella.
        Dim nombre As String = ordenFilas.Substring(0, sep).Trim
        If Not grilla.Columns.Contains(nombre) Then Exit Sub

        ' Any suffix other than "D", including an empty one, means ascending.
        Dim direccion As ListSortDirection = If(ordenFilas.Substring(sep + 1).Trim.ToUpper = "D", ListSortDirection.Descending, ListSortDirection.Ascending)
        aplicando = True
        Try
            grilla.Sort(grilla.Columns(nombre), direccion)
        Catch ex As Exception
            ' If sorting fails now, it is retried once when the next DataBindingComplete fires.
            ordenFilasPendiente = True
        Finally
            aplicando = False
        End Try
    End Sub

    ''' <summary>Aplica al grid la visibilidad a la columna añadiendo las que fueron asignadas como visibles en los formateadores.</summary>
    Private Sub AplicarColumna(c As DataGridViewColumn)
        aplicando = True
        Try
            If ocultas.Contains(c.Name) Then
                c.Visible = False
            ElseIf visibleSegunCodigo.ContainsKey(c.Name) Then
                c.Visible = visibleSegunCodigo(c.Name)
            End If
        Finally
            aplicando = False
        End Try
    End Sub

    'Se dispara cuando el propio form pasa la columna a visible o invisible.
    Private Sub Grilla_ColumnStateChanged(sender As Object, e As DataGridViewColumnStateChangedEventArgs)
        ' The aplicando guard keeps this class's own visibility changes from being recorded as the
        ' code's choice. Only changes to the Visible state matter here.
        If aplicando OrElse e.StateChanged <> DataGridViewElementStates.Visible Then Exit Sub
        visibleSegunCodigo(e.Column.Name) = e.Column.Visible
        ' If code shows a column the user had hidden, the column is recorded as code-visible and
        ' then hidden again. The user's choice wins.
        If e.Column.Visible AndAlso ocultas.Contains(e.Column.Name) Then
            AplicarColumna(e.Column)
        End If
    End Sub

    'Se dispara cuando el formateador agrega una columna al Grid.
    Private Sub Grilla_ColumnAdded(sender As Object, e As DataGridViewColumnEventArgs)
        ' Columns added later get the header menu and the user's saved hidden state, the same as
        ' the ones present at start.
        visibleSegunCodigo(e.Column.Name) = e.Column.Visible
        e.Column.HeaderCell.ContextMenuStrip = menu
        AplicarColumna(e.Column)
    End Sub

    Private Sub Menu_Opening(sender As Object, e As CancelEventArgs)
        ' Items are rebuilt on every opening so they match the current columns and order.
        menu.Items.Clear()

        Dim titulo As New ToolStripMenuItem("Columnas visibles") With {.Enabled = False}
        menu.Items.Add(titulo)
        menu.Items.Add(New ToolStripSeparator())

        For Each c As DataGridViewColumn In grilla.Columns.Cast(Of DataGridViewColumn)().OrderBy(Function(x) x.DisplayIndex)
            ' A column is listed only if the user hid it or code left it visible. Columns hidden
            ' by code alone, and columns with a blank header, never appear in the menu.
            If (ocultas.Contains(c.Name) OrElse (visibleSegunCodigo.ContainsKey(c.Name) AndAlso visibleSegunCodigo(c.Name))) AndAlso Not String.IsNullOrWhiteSpace(c.HeaderText) Then
                Dim item As New ToolStripMenuItem(c.HeaderText.Replace(vbCrLf, " ").Replace(vbLf, " ")) With {.Checked = Not ocultas.Contains(c.Name), .CheckOnClick = True, .Tag = c}
                AddHandler item.CheckedChanged, AddressOf Item_CheckedChanged
                menu.Items.Add(item)
            End If
        Next

        menu.Items.Add(New ToolStripSeparator())
        Dim mostrarTodas As New ToolStripMenuItem("Mostrar todas") With {.Enabled = ocultas.Count > 0}
        AddHandler mostrarTodas.Click, AddressOf MostrarTodas_Click
        menu.Items.Add(mostrarTodas)

        e.Cancel = False
    End Sub

    'Con CheckOnClick, al hacer click sobre un item se cierra la lista
    'desplegable. Este handler cancela el cierre si se cerró por haber hecho
    'click sobre un item, para poder marcar varias columnas seguidas.
    Private Sub Menu_Closing(sender As Object, e As ToolStripDropDownClosingEventArgs)
        ' With CheckOnClick, each click would close the menu. Cancelling only item-click closes
        ' lets several columns be toggled in a row.
        If e.CloseReason = ToolStripDropDownCloseReason.ItemClicked Then
            e.Cancel = True
        End If
    End Sub

    Private Sub Item_CheckedChanged(sender As Object, e As EventArgs)
        Dim item As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        Dim c As DataGridViewColumn = DirectCast(item.Tag, DataGridViewColumn)

        If item.Checked Then
            ocultas.Remove(c.Name)
            'Si todas las columnas quedan invisibles, la grilla se ve sin nada, no permito ocultar todas.
        ElseIf grilla.Columns.Cast(Of DataGridViewColumn)().Count(Function(x) x.Visible) <= 1 Then
            RemoveHandler item.CheckedChanged, AddressOf Item_CheckedChanged
            item.Checked = True
            AddHandler item.CheckedChanged, AddressOf Item_CheckedChanged
            Exit Sub
        Else
            ocultas.Add(c.Name)
        End If

        AplicarColumna(c)
        ' Each toggle is saved at once, and any error is shown to the user.
        Guardar(True)
    End Sub

    Private Sub MostrarTodas_Click(sender As Object, e As EventArgs)
        ocultas.Clear()
        For Each c As DataGridViewColumn In grilla.Columns
            AplicarColumna(c)
        Next

        Guardar(True)

        ' This is needed because Menu_Closing cancels item-click closes. A direct Close call is
        ' not cancelled there.
        menu.Close()
    End Sub

End Class
