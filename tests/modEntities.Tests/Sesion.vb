''' <summary>
''' Opens the session the way the example does: the server and database come from the settings,
''' the station's saved credential is applied, and a station that is not activated yet is
''' activated once with the test user that .ci/run seeds (tests/seed.sql).
''' </summary>
Public Module Sesion
    Public Const UsuarioPrueba As String = "prueba"
    Public Const ClavePrueba As String = "Clave-Prueba"

    Private _abierta As Boolean

    Public Function Conn() As MySqlConnection
        If Not _abierta Then
            If Not ClsCredencialBd.Aplicar() Then
                Dim mensaje As String = ""
                If Not ClsCredencialBd.Activar(ClsVariablesSesion.DbDomain, ClsVariablesSesion.Db, UsuarioPrueba, ClavePrueba, mensaje) Then
                    Throw New InvalidOperationException("Station activation failed: " & mensaje)
                End If
            End If
            ClsVariablesSesion.Instancia = Nothing
            _abierta = True
        End If
        Return ClsVariablesSesion.Instancia.getConn
    End Function
End Module
