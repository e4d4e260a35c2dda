''' <summary>
''' Runs the session and station-activation flows against the seeded test database: one test checks
''' the connection, dates, transaction and user variable held by ClsVariablesSesion, and the others
''' drive FrmConfiguracion through its test button to activate a station, reject a wrong password
''' and tell apart three kinds of bad address. The tests share one session instance, so each puts
''' back the user, address or instance it changed.
''' </summary>
Public Class SesionTests

    <Fact>
    Public Sub LaSesionAbreLaConexionLeeElServidorYLlevaElUsuarioAMySql()
        Dim cn = Sesion.Conn()
        Assert.Equal(ConnectionState.Open, cn.State)
        Assert.Same(cn, ClsVariablesSesion.Instancia.getConn)
        With ClsVariablesSesion.Instancia
            Using cmd As New MySqlCommand("SELECT CURRENT_DATE()", cn)
                Assert.Equal(CDate(cmd.ExecuteScalar()), .FechaHoy)
            End Using
            ' FechaHora is compared with the local clock and may be up to two minutes off, which
            ' leaves room for clock skew and a slow run.
            Assert.True(Math.Abs((.FechaHora - Now).TotalMinutes) < 2)

            .IniciarTrn()
            Assert.Same(cn, .getTrn.Connection)
            ' Rolled back at once, so the shared connection is not left inside a transaction for
            ' the next test.
            .getTrn.Rollback()

            .Usuario = New usuario With {.id = 7}
            Using cmd As New MySqlCommand("SELECT @usuario_id", cn)
                ' Setting Usuario makes the user's id readable on this same connection as the
                ' MySQL variable @usuario_id; a new command reads it back as 7.
                Assert.Equal(7, CInt(cmd.ExecuteScalar()))
            End Using
            ' Put back to an empty user, so later tests on the shared session do not run as user
            ' 7.
            .Usuario = New usuario
        End With
    End Sub
End Class

Public Class PuestoTests

    ''' <summary>
    ''' Types the address, clicks the test button, then waits until the button is enabled again and
    ''' the label no longer begins with Probando, and returns the label's final text.
    ''' </summary>
    Private Shared Function Probar(frm As FrmConfiguracion, direccion As String) As String
        frm.ProbarTextBox1.Text = direccion
        frm.TESTButton1.PerformClick()
        Esperar(Function() frm.TESTButton1.Enabled AndAlso Not frm.lblEstadoServidor.Text.StartsWith("Probando"))
        Return frm.lblEstadoServidor.Text
    End Function

    <Fact>
    Public Sub UnPuestoNuevoSeActivaConUsuarioYClaveYLuegoConecta()
        ' Deleting the stored credential and applying again leaves the station unactivated, so the
        ' form has to ask for a user and password.
        ClsCredencialBd.Borrar(ClsVariablesSesion.Db)
        ClsCredencialBd.Aplicar()
        Using frm As New FrmConfiguracion
            frm.Show()
            Assert.StartsWith("El servidor responde", Probar(frm, " 127.0.0.1 "))
            Esperar(Function() frm.cbxUsuarioErp.Items.Count > 0)
            Assert.Contains(UsuarioPrueba, frm.cbxUsuarioErp.Items.Cast(Of String)())
            frm.cbxUsuarioErp.SelectedItem = UsuarioPrueba
            frm.txtClaveErp.Text = ClavePrueba
            frm.AceptButton1.PerformClick()
            Assert.Equal(DialogResult.OK, frm.DialogResult)
            Assert.Equal("", frm.txtClaveErp.Text)
        End Using

        Dim usuario As String = Nothing, clave As String = Nothing
        Assert.True(ClsCredencialBd.Leer(ClsVariablesSesion.Db, usuario, clave))
        Assert.Equal(usuario, ClsVariablesSesion.DbUser)
        Global.modEntities.My.MySettings.Default.Reload()
        ' Reload reads the saved settings again, which shows the address was written to them, not
        ' only held in memory.
        Assert.Equal("127.0.0.1", Global.modEntities.My.MySettings.Default.DbDomain)

        Using frm As New FrmConfiguracion
            frm.Show()
            Assert.StartsWith("Conexión correcta", Probar(frm, "127.0.0.1"))
            Assert.True(frm.AceptButton1.Enabled)
            Assert.False(frm.GroupBox2.Enabled)
        End Using
        Assert.Equal(ConnectionState.Open, ClsVariablesSesion.Instancia.getConn.State)
    End Sub

    <Fact>
    Public Sub UnaClaveErradaMuestraElRechazoDelServidorYNoActiva()
        ClsCredencialBd.Borrar(ClsVariablesSesion.Db)
        Dim mensaje As String = ""
        Assert.False(ClsCredencialBd.Activar(ClsVariablesSesion.DbDomain, ClsVariablesSesion.Db, UsuarioPrueba, "otra", mensaje))
        Assert.Contains("incorrectos", mensaje)
        Assert.False(ClsCredencialBd.Aplicar())
        Assert.Equal("", ClsVariablesSesion.DbUser)
    End Sub

    <Fact>
    Public Sub ElDialogoDistingueBaseCaidaServidorInalcanzableYDireccionMala()
        Sesion.Conn()
        Try
            Using frm As New FrmConfiguracion
                frm.Show()
                Assert.Contains("responde pero la base de datos no", Probar(frm, "127.0.0.2"))
                Assert.StartsWith("No se llega al servidor", Probar(frm, "servidor-inexistente.invalid"))
                Assert.Contains("no es válida", Probar(frm, "10.0.0.0/8"))
                Assert.False(frm.AceptButton1.Enabled)
            End Using
        Finally
            ' Runs even when an assertion fails, so later tests find the seeded address again and
            ' build a fresh session instance.
            ClsVariablesSesion.DbDomain = "127.0.0.1"
            ClsVariablesSesion.Instancia = Nothing
        End Try
    End Sub
End Class
