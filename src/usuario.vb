Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json

''' <summary>
''' An ERP user: an entity (its row of entidad) that signs in; keyed by entidad_id, which is also its id.
''' </summary>
Public Class usuario

    Public Property entidad_id As Integer
    Public Property activo As Boolean
    Public Property usuario As String
    Public Property json As String

    Private Shared ReadOnly Property tabla As String
        Get
            Return "usuario"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Every row of the table, or the rows that the WHERE clause (with its parameters) selects.
    ''' </summary>
    Private Shared Function Listar(ByRef _Conexion As MySqlConnection, donde As String, ParamArray parametros() As MySqlParameter) As List(Of usuario)
        Return dbTABLAS.Listar(Of usuario)(tabla, donde, _Conexion, parametros)
    End Function

    ''' <summary>Every user; filtro is not applied.</summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection, Optional filtro As String = "") As List(Of usuario)
        Return Listar(_Conexion, "")
    End Function

    ''' <summary>Loads the row with this key; with no such row the object keeps its values.</summary>
    Public Sub FillByusuario(Id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = Listar(_Conexion, prefijo & ".entidad_id=?id", New MySqlParameter("?id", Id))
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.entidad_id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    Private _Entidad As entidad
    ''' <summary>Loaded on first read through the session connection; an empty entidad while entidad_id is 0.</summary>
    Public Property Entidad As entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New entidad
                If entidad_id > 0 Then _Entidad.FillByEntidad(entidad_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Entidad
        End Get
        Set(value As entidad)
            _Entidad = value
        End Set
    End Property

    Public Property id As Integer
        Get
            Return entidad_id
        End Get
        Set(value As Integer)
            entidad_id = value
        End Set
    End Property
    ''' <summary>"Surname, Name" of its entity.</summary>
    Public ReadOnly Property vAyN As String
        Get
            Return Entidad.vAyN
        End Get
    End Property
    Public ReadOnly Property ApeyNom As String
        Get
            Return Entidad.ApeyNom
        End Get
    End Property
    ''' <summary>
    ''' True while the user has a cash register open: an operation of it with no closing time.
    ''' mostrarMensaje is not used; nothing is shown.
    ''' </summary>
    Public Function CajaValida(Optional mostrarMensaje As Boolean = True) As Boolean
        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM caja_operacion WHERE usuario_id=?id AND cierre IS NULL", ClsVariablesSesion.Instancia.getConn)
            cmd.Parameters.AddWithValue("?id", id)
            Return CInt(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    Private _lst_UsuarioRol As List(Of usuario_rol)
    ''' <summary>The user's roles, loaded on first read through the session connection.</summary>
    Public Property lst_UsuarioRol As List(Of usuario_rol)
        Get
            If _lst_UsuarioRol Is Nothing Then _lst_UsuarioRol = usuario_rol.FillList(ClsVariablesSesion.Instancia.getConn).FindAll(Function(ur) ur.usuario_id = id)
            Return _lst_UsuarioRol
        End Get
        Set(value As List(Of usuario_rol))
            _lst_UsuarioRol = value
        End Set
    End Property
    ''' <summary>The ids of the user's roles joined by commas ("" with none), for an IN list.</summary>
    Public ReadOnly Property StringIdsRoles As String
        Get
            Return String.Join(",", lst_UsuarioRol.Select(Function(ur) ur.rol_id))
        End Get
    End Property
    ''' <summary>The names of the user's roles joined by ", ".</summary>
    Public ReadOnly Property vRoles As String
        Get
            Dim ids = lst_UsuarioRol.Select(Function(ur) ur.rol_id).ToList
            Return String.Join(", ", rol.FillList(ClsVariablesSesion.Instancia.getConn).Where(Function(r) ids.Contains(r.id)).Select(Function(r) r.nombre))
        End Get
    End Property

    Private _lst_Zona As List(Of zona)
    ''' <summary>The zones assigned to the user (table usuario_zona), loaded on first read.</summary>
    Public Property lst_Zona As List(Of zona)
        Get
            If _lst_Zona Is Nothing Then
                Dim ids As New List(Of Integer)
                Using cmd As New MySqlCommand("SELECT zona_id FROM usuario_zona WHERE usuario_id=?id", ClsVariablesSesion.Instancia.getConn)
                    cmd.Parameters.AddWithValue("?id", id)
                    Using rd = cmd.ExecuteReader()
                        While rd.Read()
                            ids.Add(rd.GetInt32(0))
                        End While
                    End Using
                End Using
                _lst_Zona = ClsEnumerados.Instancia.lstZonaTodas.FindAll(Function(z) ids.Contains(z.id))
            End If
            Return _lst_Zona
        End Get
        Set(value As List(Of zona))
            _lst_Zona = value
        End Set
    End Property

    ''' <summary>What the user keeps as JSON in its json column.</summary>
    Public Class json_usuario
        Public Property lstFrmSettings As List(Of frm_settings_json)
    End Class
    ''' <summary>The place and width of a column of a grid of a form, as the user left them.</summary>
    Public Class frm_settings_json
        Public Property FrmName As String
        Public Property GridName As String
        Public Property ColumnName As String
        Public Property ColumnDisplayIndex As Integer
        Public Property ColumnWidth As Integer
    End Class
    ''' <summary>The json column read; an empty json_usuario when it is blank.</summary>
    Public ReadOnly Property JsonUsuario As json_usuario
        Get
            If String.IsNullOrWhiteSpace(json) Then Return New json_usuario
            Return JsonConvert.DeserializeObject(Of json_usuario)(json)
        End Get
    End Property
    ''' <summary>Puts the user's id in the MySQL session of the shared connection (@usuario_id).</summary>
    Public Sub setUsuarioIdMysqlSession()
        Using cmd As New MySqlCommand("SET @usuario_id=?id", ClsVariablesSesion.Instancia.getConn)
            cmd.Parameters.AddWithValue("?id", id)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Class
