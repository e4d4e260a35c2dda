''' <summary>
''' The caller's part of modEntities and no more: the session takes the server and the database from
''' its settings; the station's saved credential is applied, the setup dialog is shown when the
''' station is not activated or the server does not answer, then the session is opened and what it
''' read is shown.
''' </summary>
Module Programa
    Sub Main()
        Application.EnableVisualStyles()
        Dim err As String = ""
        If Not ClsCredencialBd.Aplicar() OrElse Not ClsVariablesSesion.ProbarConexion(ClsVariablesSesion.DbDomain, err) Then
            Using frm As New FrmConfiguracion
                If frm.ShowDialog() <> DialogResult.OK Then Return
            End Using
        End If

        ClsVariablesSesion.Instancia = Nothing
        With ClsVariablesSesion.Instancia
            MessageBox.Show("Servidor: " & ClsVariablesSesion.DbDomain & " / " & ClsVariablesSesion.Db & vbCrLf &
                            "Fecha del servidor: " & .FechaHora.ToString("yyyy-MM-dd HH:mm:ss") & vbCrLf &
                            "Usuario: " & .Usuario.id & vbCrLf &
                            "Sucursal: " & .Sucursal.id,
                            "Sesión abierta")
        End With
    End Sub
End Module
