' Lists the processed bank files stored for one bank key within a date range, and lets the user
' open a detail window for a file's process or save the file's stored content to disk. The list
' loads once when the control first becomes visible, and again on each click of "Ver"; both paths
' run CargarArchivos, which binds a fresh DataTable to the master grid. The context menu and a
' double-click act on the grid's current row through FilaActual, so a right-click first moves the
' current cell to the clicked row. All queries use the shared connection from
' ClsVariablesSesion.Instancia.getConn.
Imports MySql.Data.MySqlClient
Imports System.Windows.Forms
Imports System.Drawing

Public Class ucHistorialArchivos
    Inherits UserControl

    ''' <summary>
    ''' Set once in the constructor and used as the banco_key filter of the master query.
    ''' </summary>
    Private ReadOnly _bancoKey As String
    ''' <summary>
    ''' Set on the first visible change so the automatic load runs only once; later reloads come
    ''' only from the button.
    ''' </summary>
    Private _cargado As Boolean = False

    ' toolbar
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Width = 100}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Width = 100}
    Private ReadOnly btnActualizar As New Button() With {.Text = "Ver", .AutoSize = True}

    ' grilla maestro
    Private ReadOnly dgvArchivos As New DataGridView()
    Private ReadOnly cmsArchivos As New ContextMenuStrip()

    Public Sub New(bancoKey As String)
        _bancoKey = bancoKey
        Me.Dock = DockStyle.Fill

        ' The default range runs from three months before today through today inclusive.
        dtpHasta.Value = Date.Today
        dtpDesde.Value = Date.Today.AddMonths(-3)

        Dim barra As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .WrapContents = True, .Padding = New Padding(3)}
        barra.Controls.Add(Etiqueta("Desde:"))
        barra.Controls.Add(dtpDesde)
        barra.Controls.Add(Etiqueta("Hasta:"))
        barra.Controls.Add(dtpHasta)
        barra.Controls.Add(btnActualizar)

        ConfigurarGrilla(dgvArchivos)
        ' AutoGenerateColumns is off, so each DataPropertyName must match an alias returned by the
        ' SELECT in CargarArchivos; a mismatched field leaves its column empty.
        AgregarColumna(dgvArchivos, "fecha_proceso", "Procesado", "dd/MM/yyyy HH:mm")
        AgregarColumna(dgvArchivos, "fecha_imputacion", "Imputado", "dd/MM/yyyy")
        AgregarColumna(dgvArchivos, "formato", "Tipo")
        AgregarColumna(dgvArchivos, "nombre_archivo", "Archivo", llenar:=True)
        AgregarColumna(dgvArchivos, "cant_aceptadas", "Aceptados")
        AgregarColumna(dgvArchivos, "cant_rechazadas", "Rechazados")
        AgregarColumna(dgvArchivos, "total_cobrado", "Total", "c2")
        AgregarColumna(dgvArchivos, "usuario", "Usuario")
        AgregarColumna(dgvArchivos, "proceso_id", "Proceso")
        AgregarColumna(dgvArchivos, "estado", "Estado")

        ' Both items act on the current row, not on the row under the mouse, which is why
        ' CellMouseDown below moves the current cell.
        cmsArchivos.Items.Add("Ver detalle", Nothing, AddressOf VerDetalle)
        cmsArchivos.Items.Add("Descargar archivo", Nothing, AddressOf Descargar)
        dgvArchivos.ContextMenuStrip = cmsArchivos

        Me.Controls.Add(dgvArchivos)
        ' The Fill grid is added before the Top toolbar so that docking places the toolbar at the
        ' top and the grid takes the remaining space.
        Me.Controls.Add(barra)

        AddHandler dgvArchivos.CellMouseDown,
            Sub(s, e)
                ' A right-click on a data row makes it current before the menu opens; Math.Max
                ' turns a row-header column index of -1 into 0.
                If e.Button = MouseButtons.Right AndAlso e.RowIndex >= 0 Then
                    dgvArchivos.CurrentCell = dgvArchivos.Rows(e.RowIndex).Cells(Math.Max(e.ColumnIndex, 0))
                End If
            End Sub
        AddHandler dgvArchivos.CellDoubleClick,
            Sub(s, e)
                ' RowIndex -1 is the header row, so double-clicking a column header does not open
                ' the detail.
                If e.RowIndex >= 0 Then VerDetalle()
            End Sub
        AddHandler btnActualizar.Click, AddressOf CargarArchivos
    End Sub

    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        ' The DesignMode check keeps the query from running inside the designer.
        If Me.Visible AndAlso Not _cargado AndAlso Not DesignMode Then
            _cargado = True
            CargarArchivos()
        End If
    End Sub

    Private Sub CargarArchivos()
        Try
            Dim Dt As New DataTable
            ' The LEFT JOINs keep files whose convenio, proceso or usuario row is missing, with
            ' those columns returned as null. estado is empty when baja is null, otherwise
            ' "Revertido" followed by the baja date.
            Using Cmd As New MySqlCommand("SELECT a.id, a.fecha_proceso, p.fecha_operacion AS fecha_imputacion, cb.formato, a.nombre_archivo," & vbCrLf &
                                          "       a.cant_aceptadas, a.cant_rechazadas, a.total_cobrado, u.usuario, a.proceso_id," & vbCrLf &
                                          "       IF(a.baja IS NULL, '', CONCAT('Revertido ', DATE_FORMAT(a.baja,'%d/%m/%Y'))) AS estado" & vbCrLf &
                                          " FROM convenio_archivo_procesado a" & vbCrLf &
                                          " LEFT JOIN convenio_banco_config cb ON cb.id=a.convenio_id" & vbCrLf &
                                          " LEFT JOIN proceso p ON p.id=a.proceso_id" & vbCrLf &
                                          " LEFT JOIN usuario u ON u.entidad_id=a.usuario_id" & vbCrLf &
                                          " WHERE a.banco_key=?banco AND a.fecha_proceso >= ?desde AND a.fecha_proceso < ?hasta" & vbCrLf &
                                          " ORDER BY a.fecha_proceso DESC", ClsVariablesSesion.Instancia.getConn)
                Cmd.Parameters.AddWithValue("?banco", _bancoKey)
                Cmd.Parameters.AddWithValue("?desde", dtpDesde.Value.Date)
                ' The upper bound is exclusive, so one day is added to include the whole Hasta
                ' day: a Hasta day D yields fecha_proceso < D+1 at 00:00.
                Cmd.Parameters.AddWithValue("?hasta", dtpHasta.Value.Date.AddDays(1))
                Using Da As New MySqlDataAdapter(Cmd)
                    Da.Fill(Dt)
                End Using
            End Using
            ' Only a successful fill replaces the DataSource; on failure the previous rows stay
            ' and a warning is shown.
            dgvArchivos.DataSource = Dt
        Catch ex As Exception
            MessageBox.Show("No se pudo cargar el historial: " & ex.Message, "Procesados", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no current row or its bound item is not a DataRowView, so
    ''' callers simply return.
    ''' </summary>
    Private Function FilaActual() As DataRowView
        If dgvArchivos.CurrentRow Is Nothing Then Return Nothing
        Return TryCast(dgvArchivos.CurrentRow.DataBoundItem, DataRowView)
    End Function

    Private Sub VerDetalle()
        Dim Fila As DataRowView = FilaActual()
        If Fila Is Nothing Then Return
        Try
            ' CInt throws on a null proceso_id; the Catch turns that into a warning instead of
            ' opening the detail.
            Dim Dt As DataTable = LeerDetalle(CInt(Fila("proceso_id")))
            Dim Titulo As String = Fila("nombre_archivo").ToString() & " - procesado el " & CDate(Fila("fecha_proceso")).ToString("dd/MM/yyyy HH:mm")
            MostrarDetalle(Titulo, Dt)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Procesados", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Function LeerDetalle(proceso_id As Integer) As DataTable
        Dim Dt As New DataTable
        Using Cmd As New MySqlCommand
            Cmd.Connection = ClsVariablesSesion.Instancia.getConn
            ' One row per rendicion_proceso entry of the process. importe and confirmado are cut
            ' from the adicionales text: the inner SUBSTRING_INDEX keeps what follows the last
            ' key=, and the outer one keeps it up to the next comma. For example,
            ' 'importe=150.00,confirmado=SI' gives 150.00 and SI. busqueda joins legajo, names and
            ' document with CONCAT_WS, which skips nulls, for the filter box in MostrarDetalle.
            Cmd.CommandText = "SELECT a.fecha_proceso, p.fecha_operacion AS fecha_imputacion, c.legajo," & vbCrLf &
                              "       TRIM(CONCAT(IFNULL(e.apellido,''),' ',IFNULL(e.nombre,''))) AS asociado, e.nro_documento," & vbCrLf &
                              "       CAST(SUBSTRING_INDEX(SUBSTRING_INDEX(r.adicionales,'importe=',-1),',',1) AS DECIMAL(18,2)) AS importe," & vbCrLf &
                              "       SUBSTRING_INDEX(SUBSTRING_INDEX(r.adicionales,'confirmado=',-1),',',1) AS confirmado," & vbCrLf &
                              "       r.respuesta, a.nombre_archivo," & vbCrLf &
                              "       CONCAT_WS(' ', c.legajo, e.apellido, e.nombre, e.nro_documento) AS busqueda" & vbCrLf &
                              " FROM rendicion_proceso r" & vbCrLf &
                              " JOIN convenio_archivo_procesado a ON a.proceso_id=r.proceso_id" & vbCrLf &
                              " LEFT JOIN proceso p ON p.id=a.proceso_id" & vbCrLf &
                              " LEFT JOIN entidad e ON e.id=r.entidad_id" & vbCrLf &
                              " LEFT JOIN cliente c ON c.entidad_id=r.entidad_id" & vbCrLf
            Cmd.CommandText &= " WHERE r.proceso_id=?proceso_id" & vbCrLf
            Cmd.Parameters.AddWithValue("?proceso_id", proceso_id)
            Cmd.CommandText &= " ORDER BY asociado"
            Using Da As New MySqlDataAdapter(Cmd)
                Da.Fill(Dt)
            End Using
        End Using
        Return Dt
    End Function

    Private Sub MostrarDetalle(titulo As String, Dt As DataTable)
        ' The grid is bound to the DefaultView, so a RowFilter set from the filter box changes
        ' both the visible rows and what the summary loop iterates.
        Dim Dv As DataView = Dt.DefaultView
        Dim Detalle As New Form() With {.Text = titulo, .Size = New Size(950, 560), .StartPosition = FormStartPosition.CenterParent, .ShowIcon = False, .MinimizeBox = False}
        Dim Grilla As New DataGridView()
        ConfigurarGrilla(Grilla)
        AgregarColumna(Grilla, "fecha_proceso", "Procesado", "dd/MM/yyyy")
        AgregarColumna(Grilla, "fecha_imputacion", "Imputado", "dd/MM/yyyy")
        AgregarColumna(Grilla, "legajo", "Legajo")
        AgregarColumna(Grilla, "asociado", "Asociado", llenar:=True)
        AgregarColumna(Grilla, "nro_documento", "DNI")
        AgregarColumna(Grilla, "importe", "Importe", "c2")
        AgregarColumna(Grilla, "confirmado", "Confirmado")
        AgregarColumna(Grilla, "respuesta", "Motivo", llenar:=True)
        AgregarColumna(Grilla, "nombre_archivo", "Archivo")
        Grilla.DataSource = Dv

        Dim txtFiltro As New TextBox() With {.Width = 220}
        Dim Resumen As New Label() With {.Dock = DockStyle.Bottom, .Height = 22, .TextAlign = ContentAlignment.MiddleLeft}
        Dim Barra As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .Padding = New Padding(3)}
        Barra.Controls.Add(Etiqueta("Filtrar (legajo, apellido, nombre o DNI):"))
        Barra.Controls.Add(txtFiltro)

        ' Sums importe only over rows that pass the current filter and whose confirmado is exactly
        ' "SI", skipping null amounts. For example, rows SI 100, NO 50 and SI 25 give 125.
        Dim actualizarResumen As New Action(Sub()
                                                Dim ok As Decimal = 0
                                                For Each row As DataRowView In Dv
                                                    If row("confirmado").ToString() = "SI" AndAlso Not IsDBNull(row("importe")) Then ok += CDec(row("importe"))
                                                Next
                                                Resumen.Text = String.Format("  {0} registros - Total confirmado: {1:c2}", Dv.Count, ok)
                                            End Sub)
        AddHandler txtFiltro.TextChanged,
            Sub()
                Dim filtro As String = ""
                ' Each space-separated term must appear somewhere in busqueda, joined with AND, so
                ' "perez 123" keeps only rows containing both. Quotes are doubled, and [, * and %
                ' are wrapped in brackets so they match literally in the DataView LIKE. Blank text
                ' leaves the filter empty, which shows all rows.
                Dim terminos = txtFiltro.Text.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                For Each termino In terminos
                    Dim safe = termino.Replace("'", "''").Replace("[", "[[]").Replace("*", "[*]").Replace("%", "[%]")
                    filtro &= If(filtro = "", "", " AND ") & "busqueda LIKE '%" & safe & "%'"
                Next
                Dv.RowFilter = filtro
                actualizarResumen.Invoke()
            End Sub

        Detalle.Controls.Add(Grilla)
        Detalle.Controls.Add(Barra)
        Detalle.Controls.Add(Resumen)
        actualizarResumen.Invoke()
        ' This replaces the summary set on the line above when the process has no rows.
        If Dt.Rows.Count = 0 Then Resumen.Text = "  No se encontraron registros."
        ' Shown modeless with the control's form as owner, so several detail windows can stay open
        ' while the list remains usable.
        Detalle.Show(Me.FindForm())
        ' Focus is set after Show so the user can start typing a filter right away.
        txtFiltro.Focus()
    End Sub

    ''' <summary>
    ''' The stored content is fetched by id only here; the master query does not select it.
    ''' </summary>
    Private Sub Descargar()
        Dim Fila As DataRowView = FilaActual()
        If Fila Is Nothing Then Return
        Try
            Dim contenido As Object
            Using Cmd As New MySqlCommand("SELECT contenido FROM convenio_archivo_procesado WHERE id=?id", ClsVariablesSesion.Instancia.getConn)
                Cmd.Parameters.AddWithValue("?id", Fila("id"))
                contenido = Cmd.ExecuteScalar()
            End Using
            ' ExecuteScalar returns Nothing when no row matches and DBNull when the column is
            ' null; both mean there is nothing to save.
            If contenido Is Nothing OrElse IsDBNull(contenido) Then
                MessageBox.Show("Este proceso no tiene el archivo guardado.", "Procesados", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Using Dlg As New SaveFileDialog() With {.FileName = Fila("nombre_archivo").ToString, .Filter = "Todos los archivos|*.*"}
                If Dlg.ShowDialog() = DialogResult.OK Then
                    ' CType expects the column to come back as a Byte array; any other type throws
                    ' and ends in the warning below.
                    IO.File.WriteAllBytes(Dlg.FileName, CType(contenido, Byte()))
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Procesados", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Shared Function Etiqueta(texto As String) As Label
        Return New Label() With {.Text = texto, .AutoSize = True, .Margin = New Padding(3, 7, 3, 3)}
    End Function

    ''' <summary>
    ''' Shared by the master grid and the detail grids: read-only, single full-row selection, and
    ''' only the columns that AgregarColumna adds.
    ''' </summary>
    Private Shared Sub ConfigurarGrilla(dgv As DataGridView)
        dgv.Dock = DockStyle.Fill
        dgv.AutoGenerateColumns = False
        dgv.ReadOnly = True
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.MultiSelect = False
        dgv.RowHeadersVisible = False
    End Sub

    ''' <summary>
    ''' A non-empty formato sets the cell format, and "c2" also right-aligns the column. Fill
    ''' columns share the leftover width with a minimum of 120, while the others size to the content
    ''' of every cell.
    ''' </summary>
    Private Shared Sub AgregarColumna(dgv As DataGridView, campo As String, titulo As String, Optional formato As String = "", Optional llenar As Boolean = False)
        Dim Col As New DataGridViewTextBoxColumn() With {.DataPropertyName = campo, .HeaderText = titulo, .Name = "col_" & campo}
        If formato <> "" Then Col.DefaultCellStyle.Format = formato
        If formato = "c2" Then Col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        If llenar Then
            Col.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            Col.MinimumWidth = 120
        Else
            Col.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        End If
        dgv.Columns.Add(Col)
    End Sub

End Class
