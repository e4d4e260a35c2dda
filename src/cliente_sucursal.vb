Imports MySql.Data.MySqlClient

''' <summary>
''' A branch (delivery address) of a customer, or of a supplier: cliente_id or proveedor_id names
''' its owner.
''' </summary>
Public Class cliente_sucursal
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    ''' <summary>
    ''' cliente_id and proveedor_id each name a possible owner, and a value above 0 is what Cliente,
    ''' Proveedor and vClienteProveedorApeyNom treat as set.
    ''' </summary>
    Private _cliente_id As Integer
    Public Property cliente_id() As Integer
        Get
            Return Me._cliente_id
        End Get
        Set(ByVal Value As Integer)
            Me._cliente_id = Value
        End Set
    End Property

    Private _proveedor_id As Integer
    Public Property proveedor_id() As Integer
        Get
            Return Me._proveedor_id
        End Get
        Set(ByVal Value As Integer)
            Me._proveedor_id = Value
        End Set
    End Property

    Private _nombre As String
    Public Property nombre() As String
        Get
            Return Me._nombre
        End Get
        Set(ByVal Value As String)
            Me._nombre = Value
        End Set
    End Property

    Private _direccion As String
    Public Property direccion() As String
        Get
            Return Me._direccion
        End Get
        Set(ByVal Value As String)
            Me._direccion = Value
        End Set
    End Property

    Private _observacion As String
    Public Property observacion() As String
        Get
            Return Me._observacion
        End Get
        Set(ByVal Value As String)
            Me._observacion = Value
        End Set
    End Property

    Private _zona_id As Integer
    Public Property zona_id() As Integer
        Get
            Return Me._zona_id
        End Get
        Set(ByVal Value As Integer)
            Me._zona_id = Value
        End Set
    End Property

    Private _latitud As Decimal
    Public Property latitud() As Decimal
        Get
            Return Me._latitud
        End Get
        Set(ByVal Value As Decimal)
            Me._latitud = Value
        End Set
    End Property

    Private _longitud As Decimal
    Public Property longitud() As Decimal
        Get
            Return Me._longitud
        End Get
        Set(ByVal Value As Decimal)
            Me._longitud = Value
        End Set
    End Property

    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(ByVal Value As Char)
            Me._EstadoFila = Value
        End Set
    End Property

    Private _Cliente As cliente
    ''' <summary>
    ''' Built on first read and cached. The customer is loaded through the session connection only
    ''' when cliente_id is above 0; otherwise an empty cliente is returned. The cache is never
    ''' cleared, so a later change of cliente_id is not reflected.
    ''' </summary>
    Public ReadOnly Property Cliente() As cliente
        Get
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                If cliente_id > 0 Then _Cliente.FillBycliente(cliente_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Cliente
        End Get
    End Property
    Private _Proveedor As proveedor
    ''' <summary>
    ''' Same lazy pattern as Cliente, keyed by proveedor_id and loaded through FillByproveedor.
    ''' </summary>
    Public ReadOnly Property Proveedor() As proveedor
        Get
            If _Proveedor Is Nothing Then
                _Proveedor = New proveedor
                If proveedor_id > 0 Then _Proveedor.FillByproveedor(proveedor_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Proveedor
        End Get
    End Property

    ''' <summary>The place of the branch on the map.</summary>
    Public ReadOnly Property punto() As punto
        Get
            Return New punto(latitud, longitud)
        End Get
    End Property
    ''' <summary>The name of the customer, or of the supplier, that the branch belongs to.</summary>
    Public ReadOnly Property vClienteProveedorApeyNom() As String
        Get
            ' When both ids are set, the customer wins; with neither set the result is "".
            If cliente_id > 0 Then Return Cliente.ApeyNom
            If proveedor_id > 0 Then Return Proveedor.razon_social
            Return ""
        End Get
    End Property
    ''' <summary>The branch's own name, or "" when it only repeats its owner's name (apeyNom).</summary>
    Public ReadOnly Property vNombreFantasia(ByVal apeyNom As String) As String
        Get
            ' Both sides are trimmed and compared ignoring case, and Trim turns Nothing into "".
            ' So nombre " Norte " with apeyNom "NORTE" gives "", while nombre "Depósito Sur" gives
            ' "Depósito Sur".
            If String.Equals(Trim(nombre), Trim(apeyNom), StringComparison.OrdinalIgnoreCase) Then Return ""
            Return Trim(nombre)
        End Get
    End Property
    Public ReadOnly Property vDireccion() As String
        Get
            Return direccion
        End Get
    End Property
    ''' <summary>"name - address"; an empty part is left out.</summary>
    Public ReadOnly Property v_NombreDireccion() As String
        Get
            ' Null, empty and whitespace-only parts are dropped before joining: nombre "Central"
            ' with direccion "" gives "Central", and with direccion "Av. 1" gives "Central - Av.
            ' 1".
            Return String.Join(" - ", {nombre, direccion}.Where(Function(x) Not String.IsNullOrWhiteSpace(x)))
        End Get
    End Property
    ''' <summary>The address followed by its remark in brackets, when there is one.</summary>
    Public ReadOnly Property v_DireccionObservacion() As String
        Get
            ' A remark made only of spaces counts as none, so no empty brackets appear; direccion
            ' itself is returned unchanged, even when it is Nothing.
            If String.IsNullOrWhiteSpace(observacion) Then Return direccion
            Return direccion & " (" & observacion & ")"
        End Get
    End Property
    Public ReadOnly Property vZonaNombre() As String
        Get
            ' The zone is looked up in the cached zone list, not the database; a zona_id that
            ' matches no zone gives "".
            Dim z = ClsEnumerados.Instancia.lstZona.Find(Function(x) x.id = zona_id)
            Return If(z Is Nothing, "", z.nombre)
        End Get
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "cliente_sucursal"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo() As String
        Get
            ' "c", the first letter of the table name.
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return get_CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' The where fragment must refer to its value as ?valor; callers pass only the column test and
    ''' the value, and the table and connection are added here.
    ''' </summary>
    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of cliente_sucursal)
        Return dbTABLAS.ListarDonde(Of cliente_sucursal)(tabla, where, valor, _Conexion)
    End Function

    Public Sub FillBycliente_sucursal(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        ' The id column is written without the alias. With no matching row, Clone is skipped and
        ' the object keeps its current values.
        Dim lst = FillListWhere("id = ?valor", id, _Conexion)
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub
    Public Shared Function FillListByProveedor(ByVal proveedor_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cliente_sucursal)
        ' Returns every branch whose proveedor_id equals the argument, using the same ?valor
        ' placeholder as FillBycliente_sucursal.
        Return FillListWhere("proveedor_id = ?valor", proveedor_id, _Conexion)
    End Function
End Class
