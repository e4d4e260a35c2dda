Imports MySql.Data.MySqlClient

''' <summary>
''' A branch of a company: its number, its entity (address, phones, mails) and locality.
''' </summary>
Public Class sucursal

    Public Property id As Integer
    Public Property nro As Integer
    Public Property nombre As String
    Public Property descripcion As String
    Public Property empresa_id As Integer
    Public Property entidad_id As Integer
    Public Property localidad_id As Integer
    Public Property sucursal_grupo_id As Integer
    Public Property direccion As String
    Public Property telefono As String
    Public Property latitud As Decimal
    Public Property longitud As Decimal
    Public Property activa As Boolean
    Public Property conciliado As Boolean
    Public Property adicionales As String

    Private Shared ReadOnly Property tabla As String
        Get
            Return "sucursal"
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
    Private Shared Function Listar(ByRef _Conexion As MySqlConnection, donde As String, ParamArray parametros() As MySqlParameter) As List(Of sucursal)
        Return dbTABLAS.Listar(Of sucursal)(tabla, donde, _Conexion, parametros)
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of sucursal)
        Return Listar(_Conexion, "")
    End Function

    ''' <summary>Loads the row with this key; with no such row the object keeps its values.</summary>
    Public Sub FillBysucursal(Id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = Listar(_Conexion, prefijo & ".id=?id", New MySqlParameter("?id", Id))
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub

    ''' <summary>The key that the table generates is stored in id.</summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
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

    Private _Localidad As localidad
    ''' <summary>Loaded on first read through the session connection; an empty localidad while localidad_id is 0.</summary>
    Public Property Localidad As localidad
        Get
            If _Localidad Is Nothing Then
                _Localidad = New localidad
                If localidad_id > 0 Then _Localidad.FillBylocalidad(localidad_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Localidad
        End Get
        Set(value As localidad)
            _Localidad = value
        End Set
    End Property

    Private _Empresa As empresa
    ''' <summary>Loaded on first read through the session connection; an empty empresa while empresa_id is 0.</summary>
    Public Property Empresa As empresa
        Get
            If _Empresa Is Nothing Then
                _Empresa = New empresa
                If empresa_id > 0 Then _Empresa.FillByempresa(empresa_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Empresa
        End Get
        Set(value As empresa)
            _Empresa = value
        End Set
    End Property

    Private _Sucursal_Grupo As sucursal_grupo
    ''' <summary>Loaded on first read through the session connection; an empty sucursal_grupo while sucursal_grupo_id is 0.</summary>
    Public Property Sucursal_Grupo As sucursal_grupo
        Get
            If _Sucursal_Grupo Is Nothing Then
                _Sucursal_Grupo = New sucursal_grupo
                If sucursal_grupo_id > 0 Then _Sucursal_Grupo.FillBysucursal_grupo(sucursal_grupo_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Sucursal_Grupo
        End Get
        Set(value As sucursal_grupo)
            _Sucursal_Grupo = value
        End Set
    End Property

    ''' <summary>"Company - Branch".</summary>
    Public ReadOnly Property v_EmpresaSucursal As String
        Get
            Return Empresa.nombre & " - " & nombre
        End Get
    End Property
    ''' <summary>"Branch - Company".</summary>
    Public ReadOnly Property v_SucursalEmpresa As String
        Get
            Return nombre & " - " & Empresa.nombre
        End Get
    End Property
    ''' <summary>The ids of the warehouses of the branch's sectors joined by commas ("0" when there are none).</summary>
    Public ReadOnly Property StringIdsDeposito As String
        Get
            Using cmd As New MySqlCommand("SELECT GROUP_CONCAT(d.id) FROM deposito d JOIN sector se ON se.id=d.sector_id WHERE se.sucursal_id=?id", ClsVariablesSesion.Instancia.getConn)
                cmd.Parameters.AddWithValue("?id", id)
                Dim r = cmd.ExecuteScalar()
                Return If(r Is Nothing OrElse r Is DBNull.Value, "0", r.ToString)
            End Using
        End Get
    End Property

    Public Shared Function FillListByEmpresa(empresa_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of sucursal)
        Return Listar(_Conexion, prefijo & ".empresa_id=?empresa_id", New MySqlParameter("?empresa_id", empresa_id))
    End Function

#Region "Adicionales"
    Private _adicional As New adicional(Me)
    Public Function hasAdicional(nombreAdicional As String, unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function
#End Region

End Class
