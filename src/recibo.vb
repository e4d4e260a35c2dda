Imports MySql.Data.MySqlClient

''' <summary>
''' A receipt: the customer's payment (entidad_id) that a user took, with its number; conciliado
''' marks it reconciled.
''' </summary>
Public Class recibo
    ''' <summary>
    ''' Plain backing fields: each property only reads or writes its field, with no checks.
    ''' </summary>
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _nro_recibo As String
    Public Property nro_recibo() As String
        Get
            Return Me._nro_recibo
        End Get
        Set(ByVal Value As String)
            Me._nro_recibo = Value
        End Set
    End Property

    Private _tipo As String
    Public Property tipo() As String
        Get
            Return Me._tipo
        End Get
        Set(ByVal Value As String)
            Me._tipo = Value
        End Set
    End Property

    Private _entidad_id As Integer
    Public Property entidad_id() As Integer
        Get
            Return Me._entidad_id
        End Get
        Set(ByVal Value As Integer)
            Me._entidad_id = Value
        End Set
    End Property

    Private _usuario_id As Integer
    Public Property usuario_id() As Integer
        Get
            Return Me._usuario_id
        End Get
        Set(ByVal Value As Integer)
            Me._usuario_id = Value
        End Set
    End Property

    Private _conciliado As Boolean
    Public Property conciliado() As Boolean
        Get
            Return Me._conciliado
        End Get
        Set(ByVal Value As Boolean)
            Me._conciliado = Value
        End Set
    End Property

    Private _Cliente As cliente
    ''' <summary>The customer who paid, by entidad_id.</summary>
    Public ReadOnly Property Cliente() As cliente
        Get
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                If entidad_id > 0 Then _Cliente.FillBycliente(entidad_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Cliente
        End Get
    End Property
    Private _Usuario As usuario
    ''' <summary>
    ''' Taken only from the cached ClsEnumerados.Instancia.lst_Usuario, never from the database. A
    ''' usuario_id missing there gives an empty usuario, which is kept just like a found one.
    ''' </summary>
    Public ReadOnly Property Usuario() As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_id)
                If _Usuario Is Nothing Then _Usuario = New usuario
            End If
            Return _Usuario
        End Get
    End Property

    ''' <summary>The kind of document and its number, as factura's: "Re 0001-00000012".</summary>
    Public ReadOnly Property v_PrefijoTipoNro() As String
        Get
            ' A nro_recibo of Nothing gives just "Re ", since & treats Nothing as an empty string.
            Return "Re " & nro_recibo
        End Get
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "recibo"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo() As String
        Get
            ' Here the alias is the table name's first letter, "r", rather than dbTABLAS.prefijo.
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
    ''' Both callers write their condition with the placeholder ?valor and pass its value separately
    ''' to dbTABLAS.ListarDonde.
    ''' </summary>
    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of recibo)
        Return dbTABLAS.ListarDonde(Of recibo)(tabla, where, valor, _Conexion)
    End Function

    ''' <summary>
    ''' Only the first row found is cloned into this instance through dbTABLAS.Clone; with no row
    ''' the instance keeps its values.
    ''' </summary>
    Public Sub FillByrecibo(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = FillListWhere("id = ?valor", id, _Conexion)
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub
    ''' <summary>
    ''' Works like FillByrecibo but is keyed by comunicacion_linea_id. When several receipts share
    ''' that id, only the first one returned is loaded.
    ''' </summary>
    Public Sub FillBycomunicacion_linea(ByVal comunicacion_linea_id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = FillListWhere("comunicacion_linea_id = ?valor", comunicacion_linea_id, _Conexion)
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub
End Class
