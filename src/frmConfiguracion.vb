''' <summary>
''' Setup dialog: the server address must pass a test before Accept is enabled, and an unactivated
''' station is activated before settings are saved.
''' </summary>
Public Class FrmConfiguracion

    ''' <summary>
    ''' Holds the trimmed address last tested or confirmed.
    ''' </summary>
    Private strConn As String

    '* Colores de retroalimentación.
    Private Shared ReadOnly ColorOk As Color = Color.FromArgb(22, 128, 61)
    Private Shared ReadOnly ColorInfo As Color = Color.FromArgb(31, 58, 95)
    Private Shared ReadOnly ColorError As Color = Color.FromArgb(185, 28, 28)

    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' En la instalación nueva el sistema todavía no está resuelto: se pide la IP,
        ' y al confirmarla se activa el puesto con el usuario del ERP
        HabilitarPasos(False, False)

        ' Si el servidor ya está configurado en esta PC, se muestra precargado y
        ' al abrir (Shown) el foco queda en el botón Probar
        If Not String.IsNullOrEmpty(ClsVariablesSesion.DbDomain) Then
            ProbarTextBox1.Text = ClsVariablesSesion.DbDomain
            MostrarEstado("Servidor configurado: " & ClsVariablesSesion.DbDomain & ". Presione Probar para continuar.", Color.DimGray)
        End If

    End Sub

    '# Al abrir el formulario ubica el foco en el paso que falta.
    Private Sub FrmConfiguracion_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' A preloaded address sends focus to Probar; an empty one sends it to the box.
        If ProbarTextBox1.Text.Trim() = "" Then
            ProbarTextBox1.Focus()
        Else
            TESTButton1.Focus()
        End If
    End Sub

    '# Activa o desactiva los pasos posteriores de la guía (aceptar permanece
    '# deshabilitado hasta pasar cada paso mediante validaciones).
    Private Sub HabilitarPasos(ByVal activar As Boolean, ByVal aceptar As Boolean)
        ' Disabling the group box also disables the user list and password inside it.
        GroupBox2.Enabled = activar
        AceptButton1.Enabled = aceptar
    End Sub

    '# Normaliza un usuario para el cotejo por similitud (ignora espacios, puntos,
    '# guiones y mayúsculas), sin afectar el valor que se guarda en la credencial
    Private Shared Function NormalizarUsuario(ByVal u As String) As String
        If u Is Nothing Then Return ""
        ' Example: " j.Perez_1 " becomes "JPEREZ1"; Nothing becomes "".
        Return u.Trim().Replace(" ", "").Replace(".", "").Replace("-", "").Replace("_", "").ToUpperInvariant()
    End Function

    '# Muestra un mensaje de estado bajo la caja de dirección.
    Private Sub MostrarEstado(ByVal texto As String, Optional ByVal colorTexto As Color = Nothing)
        lblEstadoServidor.Text = texto
        ' Omitting the color passes an empty Color, which shows as DimGray.
        lblEstadoServidor.ForeColor = If(colorTexto.IsEmpty, Color.DimGray, colorTexto)
    End Sub

    '# Resultado de la prueba de conectividad.
    Private Enum ResultadoPrueba
        Conecta        '* "Se puede conectar" a la base configurada
        FaltaActivar   '* El servidor responde pero el puesto todavía no está activado
        SinBaseDeDatos '* El equipo responde pero la base de datos no
        Inalcanzable   '* El equipo no responde (apagado, otra red)
    End Enum

    '# Clasificación de la prueba de conectividad: primero con la credencial del
    '# puesto, luego el servidor sin credencial y por último un ping al equipo.
    Private Shared Function ProbarEnSegundoPlano(ByVal ip As String, ByVal baseDatos As String, ByVal tieneCredencial As Boolean) As ResultadoPrueba
        Try
            Dim err As String = ""
            '* Puesto ya activo: se prueba con la conexión completa habitual.
            If tieneCredencial AndAlso ClsVariablesSesion.ProbarConexion(ip, err) Then
                Return ResultadoPrueba.Conecta
            End If
            '* El servidor responde aunque el puesto no tenga credencial.
            If ClsCredencialBd.ProbarServidor(ip, baseDatos, err) Then
                Return ResultadoPrueba.FaltaActivar
            End If
            If PingSeguro(ip) Then Return ResultadoPrueba.SinBaseDeDatos
        Catch
        End Try
        Return ResultadoPrueba.Inalcanzable
    End Function

    '# Valida que la entrada sea una dirección; evita sondear rangos (subredes, anchos).
    Private Shared Function DireccionValida(ByVal ip As String) As Boolean
        If String.IsNullOrWhiteSpace(ip) OrElse ip.Length > 253 Then Return False
        If ip.StartsWith(".") OrElse ip.EndsWith(".") OrElse ip.Contains("..") Then Return False
        Return ip.All(Function(c) Char.IsLetterOrDigit(c) OrElse c = "."c OrElse c = "-"c)
    End Function

    '# Ping con tiempo de espera explícito: evita la espera larga cuando la IP no existe.
    Private Shared Function PingSeguro(ByVal host As String) As Boolean
        Try
            ' Timeout in milliseconds; an exception, such as an unresolved name, counts as no
            ' reply.
            Return My.Computer.Network.Ping(host, 1000)
        Catch
            Return False
        End Try
    End Function

    '# Si se cambia la dirección, la conexión probada ya no vale: vuelve a pedirla.
    Private Sub ProbarTextBox1_TextChanged(sender As Object, e As EventArgs) Handles ProbarTextBox1.TextChanged
        ' Also fires from the constructor and from the trimmed write-back in TESTButton1_Click.
        ' Text equal to DbDomain, ignoring case, keeps the current steps.
        If Not String.Equals(ProbarTextBox1.Text.Trim(), ClsVariablesSesion.DbDomain, StringComparison.OrdinalIgnoreCase) Then
            MostrarEstado("Presione Probar para verificar el servidor.")
            HabilitarPasos(False, False)
        End If
    End Sub

    '# Guarda la IP confirmada y, si todavía no hay usuario realmente activado, lo activa
    Private Sub AceptButton1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AceptButton1.Click

        Dim ipConfirmada As String = ProbarTextBox1.Text.Trim()

        '* Se valida la dirección antes de aceptar.
        If Not DireccionValida(ipConfirmada) Then
            MostrarEstado("Escriba una IP válida y presione Probar.", ColorError)
            HabilitarPasos(False, False)
            ProbarTextBox1.Focus()
            Exit Sub
        End If

        '* Si cambió el servidor hay que verificarlo: se exige una prueba confirmada
        '* contra la base de datos antes de persistirlo.
        If Not String.Equals(ipConfirmada, ClsVariablesSesion.DbDomain, StringComparison.OrdinalIgnoreCase) Then
            Dim err As String = ""
            ' Accepts either a full connection or a server that answers without credential;
            ' activation below handles the latter.
            If Not ConexionCompleta(ipConfirmada) AndAlso Not ClsCredencialBd.ProbarServidor(ipConfirmada, ClsVariablesSesion.Db, err) Then
                MostrarEstado("No se pudo conectar con " & ipConfirmada & ". Presione Probar antes de aceptar.", ColorError)
                AceptButton1.Enabled = False
                ProbarTextBox1.Focus()
                ProbarTextBox1.SelectAll()
                Exit Sub
            End If
            strConn = ipConfirmada
            ClsVariablesSesion.DbDomain = ipConfirmada
        End If

        '* Si el puesto todavía no está activado (o la credencial salió corrupta) se
        '* activa con el usuario que elige de la lista y su contraseña
        If Not ConexionCompleta(ipConfirmada) Then
            '* Mientras falte el usuario o la contraseña sólo avisa qué debe hacer
            If cbxUsuarioErp.Text.Trim() = "" OrElse txtClaveErp.Text = "" Then
                MessageBox.Show("Para activar este puesto ingrese su usuario y contraseña del sistema.",
                                "Activar puesto", MessageBoxButtons.OK, MessageBoxIcon.Information)
                If cbxUsuarioErp.Text.Trim() = "" Then cbxUsuarioErp.Focus() Else txtClaveErp.Focus()
                Exit Sub
            End If
            Dim err As String = ""
            Me.Cursor = Cursors.WaitCursor
            ' The user text is passed as shown, not normalized.
            Dim activado As Boolean = ClsCredencialBd.Activar(ipConfirmada, ClsVariablesSesion.Db, cbxUsuarioErp.Text, txtClaveErp.Text, err)
            Me.Cursor = Cursors.Default
            '* La contraseña nunca se retiene: se limpia siempre, haya salido bien o mal
            txtClaveErp.Text = ""
            If Not activado Then
                MessageBox.Show(err, "Activar puesto", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtClaveErp.Focus()
                Exit Sub
            End If
            '* El usuario es correcto: se prueba la conexión con la credencial
            '* vinculada. Si no conecta se retira lo que dejó la activación para no
            '* persistir una credencial corrupta
            If Not ProbarConnexion(ipConfirmada) Then
                ClsCredencialBd.Borrar(ClsVariablesSesion.Db)
                MessageBox.Show("El usuario es correcto pero la credencial guardada en el servidor no conecta. Comuníquese con soporte de Zentanix.",
                                "Activar puesto", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        End If

        '* Ok: se guarda la configuración de la base de datos
        My.Settings.Save()

        DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    '# Las teclas Enter de los campos de la guía sustituyen al clic del botón.
    Private Sub ProbarTextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ProbarTextBox1.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.Handled = True
            ' Suppressing the key stops Enter from reaching the text box as input.
            e.SuppressKeyPress = True
            TESTButton1.PerformClick()
        End If
    End Sub

    Private Sub cbxUsuarioErp_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cbxUsuarioErp.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.Handled = True
            e.SuppressKeyPress = True
            ' The list is closed first so Enter does not leave it open over the password box.
            cbxUsuarioErp.DroppedDown = False
            txtClaveErp.Focus()
        End If
    End Sub

    Private Sub txtClaveErp_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtClaveErp.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.Handled = True
            e.SuppressKeyPress = True
            ' With Accept still disabled, Enter repeats the server test instead.
            If AceptButton1.Enabled Then AceptButton1.PerformClick() Else TESTButton1.PerformClick()
        End If
    End Sub

    '# El servidor configurado y este puesto activado (credencial guardada).
    Private Function ConexionCompleta(ByVal ip As String) As Boolean
        Dim err As String = ""
        If String.IsNullOrEmpty(ClsVariablesSesion.DbUser) OrElse Not ClsVariablesSesion.ProbarConexion(ip, err) Then
            ' On every path DbDomain ends equal to ip, as ProbarConnexion also sets it. So this
            ' check also changes which server the TextChanged and Accept comparisons treat as
            ' current.
            ClsVariablesSesion.DbDomain = ip
            Return False
        End If
        Return ProbarConnexion(ip)
    End Function

    '# Reinicia la instancia de conexión contra el servidor indicado y comprueba que quede abierta.
    Private Function ProbarConnexion(ByVal strPrueba As String) As Boolean
        Try
            ClsVariablesSesion.Instancia = Nothing
            ClsVariablesSesion.DbDomain = strPrueba
            ' Instancia is cleared and DbDomain set before the state is read, so the check is for
            ' strPrueba. Any exception counts as not connected and leaves Instancia cleared.
            Dim res As Boolean = ClsVariablesSesion.Instancia.getConn.State = ConnectionState.Open

            Return res
        Catch ex As Exception
            ClsVariablesSesion.Instancia = Nothing
            Return False
        End Try

    End Function

    '# Carga, en segundo plano, los usuarios activos del sistema desde la base de datos
    '# y preselecciona el que coincida con lo ya escrito en la lista.
    Private Async Sub CargarUsuarios(ByVal ip As String)
        If String.IsNullOrEmpty(ip) Then Exit Sub

        Dim baseDatos As String = ClsVariablesSesion.Db
        Dim usuarios As List(Of String) = Await Task.Run(
            Function() ClsCredencialBd.ListarUsuarios(ip, baseDatos))

        ' The form can be closed with the window button during the await, since only Cancel is
        ' disabled; stop before touching disposed controls.
        If IsDisposed Then Exit Sub

        ' An empty result from the server leaves typed text alone. Only a box already in list mode
        ' is switched back to free typing.
        If usuarios.Count = 0 Then
            '* Sin lista válida se vuelve a permitir escribir el usuario
            If cbxUsuarioErp.DropDownStyle = ComboBoxStyle.DropDownList Then
                cbxUsuarioErp.Items.Clear()
                cbxUsuarioErp.DropDownStyle = ComboBoxStyle.DropDown
            End If
            Exit Sub
        End If

        ' Captured before the list is rebuilt below, which replaces what the box shows.
        Dim usuarioEscrito As String = NormalizarUsuario(cbxUsuarioErp.Text)
        cbxUsuarioErp.BeginUpdate()
        cbxUsuarioErp.DropDownStyle = ComboBoxStyle.DropDownList
        cbxUsuarioErp.Items.Clear()
        cbxUsuarioErp.Items.AddRange(usuarios.ToArray())
        cbxUsuarioErp.EndUpdate()
        '* Si no hay coincidencia y sólo hay un usuario, se elige ese
        Dim idx As Integer = If(usuarioEscrito = "", -1, usuarios.FindIndex(Function(u) NormalizarUsuario(u) = usuarioEscrito))
        If idx < 0 AndAlso usuarios.Count = 1 Then idx = 0
        cbxUsuarioErp.SelectedIndex = idx

    End Sub

    '# Prueba la conexión con el servidor; si responde habilita los pasos del usuario
    '# y de la contraseña, y salta al que falte. Si el puesto ya está activado sólo resta Aceptar.
    '# La prueba (red + servidor) corre fuera del hilo de la interfaz.
    Private Async Sub TESTButton1_Click(sender As Object, e As EventArgs) Handles TESTButton1.Click

        ' The trimmed text is written back so the box shows exactly what is tested. The steps stay
        ' closed until the result is known.
        strConn = ProbarTextBox1.Text.Trim()
        ProbarTextBox1.Text = strConn
        HabilitarPasos(False, False)

        '* Antes de intentar la conexión se valida el formato de la dirección
        If Not DireccionValida(strConn) Then
            MostrarEstado(If(strConn = "", "Escriba la IP del servidor. Ejemplo: 10.0.0.1", "La dirección """ & strConn & """ no es válida. Ejemplo: 10.0.0.1"), ColorError)
            ProbarTextBox1.Focus()
            ProbarTextBox1.SelectAll()
            Exit Sub
        End If

        MostrarEstado("Probando conexión con " & strConn & "...", ColorInfo)
        ' Inputs and Cancel are locked so the address cannot be edited or the dialog cancelled
        ' mid-test.
        TESTButton1.Enabled = False
        ProbarTextBox1.Enabled = False
        btnCancelar.Enabled = False
        UseWaitCursor = True

        '* Se captura el dominio y la base de datos en variables locales, para evitar
        '* que un cambio en la interfaz o en la variable compartida pise la prueba
        '* mientras corre en segundo plano; los resultados se aplican al terminar
        Dim probado As String = strConn
        Dim baseProbada As String = ClsVariablesSesion.Db
        Dim conCredencial As Boolean = Not String.IsNullOrEmpty(ClsVariablesSesion.DbUser)
        Dim resultado As ResultadoPrueba = Await Task.Run(
            Function() ProbarEnSegundoPlano(probado, baseProbada, conCredencial))

        If IsDisposed Then Exit Sub

        UseWaitCursor = False
        TESTButton1.Enabled = True
        ProbarTextBox1.Enabled = True
        btnCancelar.Enabled = True

        '* Con la credencial se confirma además que la instancia de conexión abre
        If resultado = ResultadoPrueba.Conecta AndAlso Not ProbarConnexion(probado) Then
            resultado = ResultadoPrueba.SinBaseDeDatos
        End If

        '* Se setea el servidor configurado para las pruebas
        ClsVariablesSesion.DbDomain = probado

        Select Case resultado
            Case ResultadoPrueba.Conecta
                '* Validación correcta
                MostrarEstado("Conexión correcta. Este puesto ya está activado: no hace falta completar usuario y contraseña, presione Aceptar.", ColorOk)
                HabilitarPasos(False, True)
                AceptButton1.Focus()
            Case ResultadoPrueba.FaltaActivar
                MostrarEstado("El servidor responde. Elija su usuario, escriba su contraseña y presione Aceptar.", ColorOk)
                HabilitarPasos(True, True)
                ' CargarUsuarios is not awaited, so the focus choice below uses the text present
                ' before the list arrives.
                CargarUsuarios(probado)
                If cbxUsuarioErp.Text.Trim() = "" Then
                    cbxUsuarioErp.Focus()
                Else
                    txtClaveErp.Focus()
                End If
            Case ResultadoPrueba.SinBaseDeDatos
                '* El equipo responde pero la base no está arriba: nada que ingrese
                '* cambia el resultado, el servidor se debe reparar o verificar
                MostrarEstado("El equipo " & probado & " responde pero la base de datos no. Revise la IP o comuníquese con soporte de Zentanix.", ColorError)
                ProbarTextBox1.Focus()
                ProbarTextBox1.SelectAll()
            Case Else
                MostrarEstado("No se llega al servidor " & probado & ". Revise la IP, que el servidor esté encendido y la red (módem / router).", ColorError)
                ProbarTextBox1.Focus()
                ProbarTextBox1.SelectAll()
        End Select

    End Sub

End Class
