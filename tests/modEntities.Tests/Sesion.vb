<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Opens the session the way the example does: the server and database come from the settings,
''' the station's saved credential is applied, and a station that is not activated yet (or whose
''' credential no longer connects) is activated with the test user that .ci/run seeds
''' (tests/seed.sql).
''' </summary>
Public Module Sesion
    Public Const UsuarioPrueba As String = "prueba"
    Public Const ClavePrueba As String = "Clave-Prueba"

    Public Function Conn() As MySqlConnection
        Dim err As String = ""
        If Not ClsCredencialBd.Aplicar() OrElse Not ClsVariablesSesion.ProbarConexion(ClsVariablesSesion.DbDomain, err) Then
            If Not ClsCredencialBd.Activar(ClsVariablesSesion.DbDomain, ClsVariablesSesion.Db, UsuarioPrueba, ClavePrueba, err) Then
                Throw New InvalidOperationException("Station activation failed: " & err)
            End If
            ClsVariablesSesion.Instancia = Nothing
        End If
        Return ClsVariablesSesion.Instancia.getConn
    End Function

    ''' <summary>Pumps the window messages until the condition holds (at most 30 s).</summary>
    Public Sub Esperar(ByVal condicion As Func(Of Boolean))
        Dim hasta = Now.AddSeconds(30)
        While Not condicion() AndAlso Now < hasta
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>Answers the modal dialog that opens next, as the given action does.</summary>
    Public Sub ResponderDialogo(ByVal respuesta As Action(Of Form))
        Dim reloj As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler reloj.Tick,
            Sub()
                Dim dialogo = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Modal)
                If dialogo Is Nothing Then Return
                reloj.Stop()
                respuesta(dialogo)
            End Sub
        reloj.Start()
    End Sub
End Module
