Imports MySql.Data.MySqlClient

''' <summary>
''' A setting: a named value, for every branch (sucursal_id 0) or for one.
''' </summary>
Public Class parametro

    Public Property id As Integer
    Public Property nombre As String
    Public Property valor As String
    Public Property descripcion As String
    Public Property acceso As String
    Public Property modulo As String
    Public Property sucursal_id As Integer

    Private Shared ReadOnly Property tabla As String
        Get
            Return "parametro"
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
    Private Shared Function Listar(ByRef _Conexion As MySqlConnection, donde As String, ParamArray parametros() As MySqlParameter) As List(Of parametro)
        Return dbTABLAS.Listar(Of parametro)(tabla, donde, _Conexion, parametros)
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of parametro)
        Return Listar(_Conexion, "")
    End Function

    ''' <summary>The key that the table generates is stored in id.</summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Resultado = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If Resultado > 0 Then Me.id = Resultado
        Return Me.id
    End Function

    ''' <summary>
    ''' The stored value of the setting. A setting not stored yet is stored with the default, its
    ''' description, access level and module (so that it can be set later), and the default is given.
    ''' </summary>
    Public Shared Function GetValor(nombre As String, valorDefecto As String, descripcion As String, Optional acceso As ClsEnumerados.Acceso = ClsEnumerados.Acceso.MEDIO, Optional modulo As String = "") As String
        Return LeerValor(nombre, valorDefecto, descripcion, acceso.ToString, modulo, 0)
    End Function
    ''' <summary>The same, for one branch (0: for every branch).</summary>
    Public Shared Function GetValor(nombre As String, valorDefecto As String, descripcion As String, sucursal_id As Integer, Optional acceso As ClsEnumerados.Acceso = ClsEnumerados.Acceso.MEDIO, Optional modulo As String = "") As String
        Return LeerValor(nombre, valorDefecto, descripcion, acceso.ToString, modulo, sucursal_id)
    End Function
    ''' <summary>Stores the value of the setting (for every branch), making it if it is not there.</summary>
    Public Shared Sub SetValor(nombre As String, valor As String)
        Dim lst = Listar(ClsVariablesSesion.Instancia.getConn, prefijo & ".nombre=?nombre AND IFNULL(" & prefijo & ".sucursal_id,0)=0", New MySqlParameter("?nombre", nombre))
        Dim p = If(lst.Count > 0, lst(0), New parametro With {.nombre = nombre})
        p.valor = valor
        p.InsertUpdate(ClsVariablesSesion.Instancia.getConn, ClsVariablesSesion.Instancia.getTrn)
    End Sub
    Private Shared Function LeerValor(nombre As String, valorDefecto As String, descripcion As String, acceso As String, modulo As String, sucursal_id As Integer) As String
        Dim lst = Listar(ClsVariablesSesion.Instancia.getConn, prefijo & ".nombre=?nombre AND IFNULL(" & prefijo & ".sucursal_id,0)=?sucursal_id",
                         New MySqlParameter("?nombre", nombre), New MySqlParameter("?sucursal_id", sucursal_id))
        If lst.Count > 0 Then Return lst(0).valor
        Dim p As New parametro With {.nombre = nombre, .valor = valorDefecto, .descripcion = descripcion, .acceso = acceso, .modulo = modulo, .sucursal_id = sucursal_id}
        p.Insert(ClsVariablesSesion.Instancia.getConn, ClsVariablesSesion.Instancia.getTrn)
        Return valorDefecto
    End Function

    Public Shared Function GetIdListaPrecioDefecto() As Integer
        Dim v = GetValor("LISTA PRECIO DEFECTO", "0", "Id de la lista de precios que se usa por defecto.")
        Return If(IsNumeric(v), CInt(v), 0)
    End Function
    Public Shared Function GetIdClienteConsumidorFinal() As Integer
        Dim v = GetValor("ID_CLIENTE_CONSUMIDOR_FINAL", "0", "ID identificador del cliente CONSUMIDOR FINAL. Consúltelo al proveedor del servicio", 0, ClsEnumerados.Acceso.ALTO, "CONFIGURACION_INICIAL")
        Return If(IsNumeric(v), CInt(v), 0)
    End Function

End Class
