Imports MySql.Data.MySqlClient

''' <summary>
''' The price list entry of a job (trabajo): its number, variation and currency.
''' </summary>
Public Class trabajo_precio
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _nro_trabajo As String
    Public Property nro_trabajo() As String
        Get
            Return Me._nro_trabajo
        End Get
        Set(ByVal Value As String)
            Me._nro_trabajo = Value
        End Set
    End Property

    Private _variacion As String
    Public Property variacion() As String
        Get
            Return Me._variacion
        End Get
        Set(ByVal Value As String)
            Me._variacion = Value
        End Set
    End Property

    Private _trabajo_id As Integer
    Public Property trabajo_id() As Integer
        Get
            Return Me._trabajo_id
        End Get
        Set(ByVal Value As Integer)
            Me._trabajo_id = Value
        End Set
    End Property

    Private _moneda_id As Integer
    Public Property moneda_id() As Integer
        Get
            Return Me._moneda_id
        End Get
        Set(ByVal Value As Integer)
            Me._moneda_id = Value
        End Set
    End Property

    Private _Trabajo As trabajo
    Public Property Trabajo() As trabajo
        Get
            ' The first read builds an empty trabajo and loads it through the session connection
            ' only when trabajo_id is above 0. The result is cached, so a later change to
            ' trabajo_id does not reload it.
            If _Trabajo Is Nothing Then
                _Trabajo = New trabajo
                If trabajo_id > 0 Then _Trabajo.FillBytrabajo(trabajo_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Trabajo
        End Get
        Set(ByVal value As trabajo)
            _Trabajo = value
        End Set
    End Property
    Private _Moneda As moneda
    Public ReadOnly Property Moneda() As moneda
        Get
            If _Moneda Is Nothing Then
                ' The currency is looked up in the list ClsEnumerados keeps, not in the database.
                ' With no match, an empty moneda is cached, so this never returns Nothing.
                _Moneda = ClsEnumerados.Instancia.lst_Moneda.Find(Function(x) x.id = moneda_id)
                If _Moneda Is Nothing Then _Moneda = New moneda
            End If
            Return _Moneda
        End Get
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "trabajo_precio"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo() As String
        Get
            ' The alias is the table name's first letter, so "trabajo_precio" gives "t".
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
    ''' The rows under the condition, its ?valor bound to the value; a list of ids stands for
    ''' "IN (?valor)" one parameter each, and an empty list gives no rows.
    ''' </summary>
    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of trabajo_precio)
        ' The condition and its value pass to dbTABLAS.ListarDonde, which, per the summary above,
        ' binds ?valor or expands a list of ids into one parameter per id.
        Return dbTABLAS.ListarDonde(Of trabajo_precio)(tabla, where, valor, _Conexion)
    End Function

    Public Sub FillBytrabajo_precio(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        ' The id is bound to ?valor. The first row found is copied into this instance through
        ' dbTABLAS.Clone; with no row, the object keeps its current values.
        Dim lst = FillListWhere("id = ?valor", id, _Conexion)
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub
    Public Shared Function FillListByIds(ByVal Ids As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of trabajo_precio)
        ' The whole list is passed as the value. For example, Ids {4, 8} stands for two parameters
        ' inside IN, and an empty list returns no rows.
        Return FillListWhere("id IN (?valor)", Ids, _Conexion)
    End Function
    ''' <summary>The variations in use, each once and in order, without the empty one.</summary>
    Public Shared Function FillListStringVariacion(ByRef _Conexion As MySqlConnection) As List(Of String)
        ' IFNULL(variacion, '') <> '' drops both NULL and empty variations. Every row that remains
        ' has text, so r(0).ToString returns that text.
        Using cmd As New MySqlCommand("SELECT DISTINCT variacion FROM " & tabla & " WHERE IFNULL(variacion, '') <> '' ORDER BY variacion", _Conexion)
            Dim Dt As New DataTable
            Dim da As New MySqlDataAdapter(cmd)
            da.Fill(Dt)
            Return Dt.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToList
        End Using
    End Function
    ''' <summary>Gives the prices of the list their jobs, each job read once.</summary>
    Public Shared Sub CargarRelaciones(ByVal lst As List(Of trabajo_precio))
        ' Prices are grouped by trabajo_id after dropping ids of 0 or less. Ids 3, 3 and 7 give
        ' two reads, and both prices with 3 share one trabajo object. Skipped prices keep an unset
        ' Trabajo, which their getter fills with an empty one.
        For Each grupo In lst.Where(Function(x) x.trabajo_id > 0).GroupBy(Function(x) x.trabajo_id)
            Dim t As New trabajo
            t.FillBytrabajo(grupo.Key, ClsVariablesSesion.Instancia.getConn)
            For Each tp In grupo
                ' Setting the job through the property fills the cache, so later reads of Trabajo
                ' on this price do not query again.
                tp.Trabajo = t
            Next
        Next
    End Sub
End Class
