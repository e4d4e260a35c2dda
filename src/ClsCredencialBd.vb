Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports MySql.Data.MySqlClient

''' <summary>
''' Credencial de acceso a la base por operador, en vez de la credencial global del .ini.
''' </summary>
Public NotInheritable Class ClsCredencialBd

    ' Cuenta única de conexión que sí necesita el cliente para hablar con el servidor.
    ' No da acceso a ningún dato: sólo puede llamar a los procedimientos de activación.
    Private Const LOGIN_USUARIO As String = "erp_login"
    Private Const LOGIN_CLAVE As String = "<LOGIN_PASSWORD>"

    ' Entropía fija de DPAPI: evita que la credencial cifrada sea trivial de reutilizar.
    Private Shared ReadOnly Entropia As Byte() = Encoding.UTF8.GetBytes("Zentanix.ERP.CredencialBd.v1")

    Private Sub New()
    End Sub

    Private Shared Function Archivo(ByVal baseDatos As String) As String
        Dim carpeta = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Zentanix")
        Dim limpia = New String(baseDatos.Where(Function(c) Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "-"c).ToArray())
        Return Path.Combine(carpeta, "credbd_" & limpia.ToLowerInvariant() & ".dat")
    End Function

    ''' <summary>
    ''' Carga las credenciales en la sesión. Devuelve False si aún no hay activación local.
    ''' </summary>
    Public Shared Function Aplicar() As Boolean
        Dim usuario As String = Nothing
        Dim clave As String = Nothing

        If Leer(ClsVariablesSesion.Db, usuario, clave) Then
            ClsVariablesSesion.DbUser = usuario
            ClsVariablesSesion.DbPass = clave
            Return True
        End If

        ClsVariablesSesion.DbUser = ""
        ClsVariablesSesion.DbPass = ""
        Return False
    End Function

    Public Shared Function Leer(ByVal baseDatos As String, ByRef usuario As String, ByRef clave As String) As Boolean
        Try
            Dim ruta = Archivo(baseDatos)
            If Not File.Exists(ruta) Then Return False

            Dim claro = Encoding.UTF8.GetString(ProtectedData.Unprotect(
                File.ReadAllBytes(ruta), Entropia, DataProtectionScope.CurrentUser))
            Dim partes = claro.Split(New Char() {ControlChars.Lf}, 2)
            If partes.Length <> 2 OrElse partes(0).Length = 0 Then Return False

            usuario = partes(0)
            clave = partes(1)
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Shared Sub Guardar(ByVal baseDatos As String, ByVal usuario As String, ByVal clave As String)
        Dim ruta = Archivo(baseDatos)
        Directory.CreateDirectory(Path.GetDirectoryName(ruta))
        Dim cifrado = ProtectedData.Protect(
            Encoding.UTF8.GetBytes(usuario & ControlChars.Lf & clave), Entropia, DataProtectionScope.CurrentUser)
        File.WriteAllBytes(ruta, cifrado)
    End Sub

    Public Shared Sub Borrar(ByVal baseDatos As String)
        Try
            Dim ruta = Archivo(baseDatos)
            If File.Exists(ruta) Then File.Delete(ruta)
        Catch
        End Try
    End Sub

    Private Shared Function Puerto(ByVal servidor As String) As String
        Return If(servidor IsNot Nothing AndAlso servidor.Contains("cloud"), "65060", "3306")
    End Function

    ''' <summary>
    ''' Comprueba que el servidor responde. Devuelve False si da error o es inalcanzable.
    ''' </summary>
    Public Shared Function ProbarServidor(ByVal servidor As String, ByVal baseDatos As String, ByRef mensaje As String) As Boolean
        mensaje = ""
        Try
            Using cnx As New MySqlConnection(CadenaLogin(servidor, baseDatos))
                cnx.Open()
            End Using
            Return True
        Catch ex As Exception
            mensaje = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Devuelve el catálogo de usuarios activos para el combo de la pantalla de activación.
    ''' </summary>
    Public Shared Function ListarUsuarios(ByVal servidor As String, ByVal baseDatos As String) As List(Of String)
        Dim lista As New List(Of String)
        Try
            ' Timeout corto: si el servidor está caído, que no cuelgue el formulario.
            Dim constructor As New MySqlConnectionStringBuilder(CadenaLogin(servidor, baseDatos))
            constructor.ConnectionTimeout = 5

            Using cnx As New MySqlConnection(constructor.ConnectionString)
                cnx.Open()
                Using comando As New MySqlCommand("CALL sp_erp_usuarios_activos()", cnx)
                    Using dr = comando.ExecuteReader()
                        While dr.Read()
                            If Not dr.IsDBNull(0) Then lista.Add(dr.GetString(0))
                        End While
                    End Using
                End Using
            End Using
        Catch
            ' Servidor caído o cuenta sin autorización: el combo se queda vacío.
            lista.Clear()
        End Try
        Return lista
    End Function

    ' Cadena de conexión con la cuenta mínima de login (sólo para llamar a los procedimientos).
    Private Shared Function CadenaLogin(ByVal servidor As String, ByVal baseDatos As String) As String
        Dim constructor As New MySqlConnectionStringBuilder()
        constructor.Server = servidor.Trim()
        constructor.Port = CUInt(Puerto(servidor))
        constructor.Database = baseDatos
        constructor.UserID = LOGIN_USUARIO
        constructor.Password = LOGIN_CLAVE
        constructor.ConnectionTimeout = 5
        constructor.Pooling = False

        If Not String.IsNullOrEmpty(ClsVariablesSesion.SSlMode) Then
            constructor("SslMode") = ClsVariablesSesion.SSlMode
        End If

        Return constructor.ConnectionString
    End Function

    ''' <summary>
    ''' Pide al servidor las credenciales propias de un operador y las guarda localmente.
    ''' </summary>
    Public Shared Function Activar(ByVal servidor As String, ByVal baseDatos As String, _
                                   ByVal usuarioOperador As String, ByVal claveOperador As String, _
                                   ByRef mensaje As String) As Boolean
        mensaje = ""
        Try
            Dim usuario As String = Nothing
            Dim clave As String = Nothing

            Using cnx As New MySqlConnection(CadenaLogin(servidor, baseDatos))
                cnx.Open()
                Using comando As New MySqlCommand("CALL sp_erp_activar_puesto(?p_usuario, ?p_hash, ?p_equipo)", cnx)
                    comando.Parameters.AddWithValue("?p_usuario", usuarioOperador.Trim())
                    comando.Parameters.AddWithValue("?p_hash", modFunciones.FuncUtiles.generarMD5(claveOperador.ToLower()))
                    comando.Parameters.AddWithValue("?p_equipo", Environment.MachineName & "\" & Environment.UserName)

                    Using dr = comando.ExecuteReader()
                        If dr.Read() Then
                            usuario = dr.GetString(0)
                            clave = dr.GetString(1)
                        End If
                    End Using
                End Using
            End Using

            If String.IsNullOrEmpty(usuario) Then
                mensaje = "El servidor no devolvió la credencial."
                Return False
            End If

            Guardar(baseDatos, usuario, clave)
            ClsVariablesSesion.DbUser = usuario
            ClsVariablesSesion.DbPass = clave
            Return True

        Catch ex As MySqlException When ex.Number = 1045
            ' Cuenta erp_login todavía no creada en el servidor: es un despliegue incompleto.
            mensaje = "Este servidor todavía no está preparado para activar puestos (falta la cuenta erp_login). Avise a Zentanix."
            Return False
        Catch ex As MySqlException When ex.Number = 1305 OrElse ex.Number = 1370
            ' sp_erp_activar_puesto no existe aún en el servidor: igual de incompleto.
            mensaje = "Este servidor todavía no está preparado para activar puestos (falta sp_erp_activar_puesto). Avise a Zentanix."
            Return False
        Catch ex As Exception
            mensaje = ex.Message
            Return False
        End Try
    End Function

End Class
