''' <summary>
''' Holds one row of the material table plus values derived from it: named extra attributes kept
''' through an adicional helper, the row's currency, and quantity-based utilidad tiers. Column
''' lists, row mapping, cloning and all writes are delegated to dbTABLAS, keyed by the table name
''' "material"; this class only builds the SELECT text and passes itself along. Moneda and
''' lst_MaterialUtilidad fill themselves on first read, the second from the database over the
''' session connection, so reading some properties can run a query. Those cached values are not
''' refreshed when id or moneda_id change later.
''' </summary>
Public Class material
    Private _adicional As adicional
    Dim _id As Integer
    Private _material As String
    Private _tipo As String
    Private _moneda_id As Integer
    Private _codifica As Boolean
    Private _adicionales As String
    Private _EstadoFila As Char

    '''<summary>
    ''' Constructor
    '''</summary>
    Public Sub New()
        Dim _me As Object = Me
        ' The helper receives this instance typed as Object. The get, set and has methods below
        ' pass straight through to it.
        _adicional = New adicional(_me)
        ' The column fields are not set here; their setup for the material table is left to
        ' dbTABLAS.Nuevo.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
#Region "Adicionales"

    Public Function getAdicional(ByVal nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)

    End Function
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As String)
        _adicional.setAdicional(nombreAdicional, valor)

    End Sub
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores() As String)
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Function hasAdicional(ByVal nombreAdicional As String, ByVal unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function

    Public Shared ReadOnly Property vNombreAdicAplicable() As String
        Get
            Return "aplicable"
        End Get
    End Property
    Public ReadOnly Property vLstAplicables() As List(Of String)
        Get
            ' The aplicable value is upper-cased and split on "|", so "venta|Alquiler" gives VENTA
            ' and ALQUILER. Entries are not trimmed, and an empty value yields one empty entry.
            Return getAdicional(vNombreAdicAplicable).ToUpper.Split("|").ToList

        End Get
    End Property


    Public ReadOnly Property vAplicables() As String
        Get
            Return getAdicional(vNombreAdicAplicable)
        End Get
    End Property
    Public ReadOnly Property vAplicaA(ByVal operacionAplica As String) As Boolean
        Get
            ' Matching ignores case because both sides are upper-cased, and it compares whole
            ' entries. With "venta|Alquiler", vAplicaA("alquiler") is True but vAplicaA("alq") is
            ' False.
            Return vLstAplicables.Contains(operacionAplica.ToUpper)

        End Get
    End Property

    Public ReadOnly Property v_Precio() As Decimal
        Get
            ' Returns the currency's v_cotizacion, the same value as v_cotizacion below. Reading
            ' it may run the first-time Moneda lookup.
            Return Moneda.v_cotizacion
        End Get
    End Property
    Public ReadOnly Property v_moneda() As String
        Get
            Return Moneda.SimbNom
        End Get
    End Property
    Public ReadOnly Property v_cotizacion() As Decimal
        Get
            Return Moneda.v_cotizacion

        End Get
    End Property


    ''' <summary>
    ''' Toma la Utilidad aplicable, tomando como parámetro la cantidad: la primera, ordenadas por cantidad_hasta,
    ''' cuya cantidad_hasta alcanza la cantidad requerida
    ''' </summary>
    Public ReadOnly Property vUtilidadAplicable(cantidad As Decimal) As material_utilidad
        Get
            Dim oUtilidad As material_utilidad
            ' Example: with tiers whose cantidad_hasta is 10, 50 and 100, a cantidad of 30 selects
            ' the 50 tier, 10 selects the 10 tier because the bound is inclusive, and 150 matches
            ' none. Reading lst_MaterialUtilidad here may load it from the database.
            oUtilidad = (From u In lst_MaterialUtilidad Order By u.cantidad_hasta).ToList.Find(Function(x) x.cantidad_hasta >= cantidad)
            ' When no tier covers the quantity, a new default material_utilidad is returned
            ' instead of Nothing, so callers need no null check.
            If oUtilidad Is Nothing Then
                oUtilidad = New material_utilidad
            End If
            Return oUtilidad
        End Get
    End Property


#End Region 'Adicionales

#Region "Columnas"
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Public Property material() As String
        Get
            Return _material
        End Get
        Set(ByVal value As String)
            _material = value
        End Set
    End Property
    Public Property tipo() As String
        Get
            Return _tipo
        End Get
        Set(ByVal value As String)
            _tipo = value
        End Set
    End Property
    Public Property moneda_id() As Integer
        Get
            Return _moneda_id
        End Get
        Set(ByVal value As Integer)
            _moneda_id = value
        End Set
    End Property
    Public Property Codifica() As Boolean
        Get
            Return _codifica
        End Get
        Set(ByVal value As Boolean)
            _codifica = value
        End Set
    End Property
    Public Property adicionales() As String
        Get
            Return _adicionales
        End Get
        Set(ByVal value As String)
            _adicionales = value
        End Set
    End Property
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property
#End Region 'Columnas

#Region "FK Uno a muchos"
    Dim _moneda As moneda
    Public Property Moneda As moneda
        Get
            ' The currency is resolved once: later changes to moneda_id do not replace the cached
            ' value unless Moneda is set directly. With moneda_id 0 or less, the empty moneda is
            ' kept.
            If _moneda Is Nothing Then
                _moneda = New moneda
                If moneda_id > 0 Then
                    ' A moneda_id not in the enumerated currency list leaves the empty moneda.
                    _moneda = If(ClsEnumerados.Instancia.lst_Moneda.FirstOrDefault(Function(m) m.id = moneda_id), _moneda)
                End If

            End If
            Return _moneda
        End Get
        Set(ByVal value As moneda)
            _moneda = value
        End Set
    End Property

    Dim _lst_CostoMaterial As List(Of costo_material)
    Public Property lst_CostoMaterial() As List(Of costo_material)
        Get
            ' Created empty on first read and, unlike lst_MaterialUtilidad, never loaded from the
            ' database here.
            If _lst_CostoMaterial Is Nothing Then _lst_CostoMaterial = New List(Of costo_material)
            Return _lst_CostoMaterial
        End Get
        Set(ByVal value As List(Of costo_material))
            _lst_CostoMaterial = value
        End Set
    End Property
    Dim _lst_Material As List(Of material)
    Public Property lst_Material() As List(Of material)
        Get
            If _lst_Material Is Nothing Then _lst_Material = New List(Of material)
            Return _lst_Material
        End Get
        Set(ByVal value As List(Of material))
            _lst_Material = value
        End Set
    End Property
    Dim _lst_MaterialUtilidad As List(Of material_utilidad)
    Public Property lst_MaterialUtilidad() As List(Of material_utilidad)
        Get
            ' The list is loaded once, on first read. With id above 0 the tiers come from
            ' material_utilidad.FillListByMaterial over the session connection. With id 0 an empty
            ' list is cached, and it stays empty after id is later set unless the setter replaces
            ' it.
            If _lst_MaterialUtilidad Is Nothing Then
                _lst_MaterialUtilidad = New List(Of material_utilidad)
                If Me.id > 0 Then
                    _lst_MaterialUtilidad = material_utilidad.FillListByMaterial(Me.id, ClsVariablesSesion.Instancia.getConn)

                End If
            End If
            Return _lst_MaterialUtilidad
        End Get
        Set(ByVal value As List(Of material_utilidad))
            _lst_MaterialUtilidad = value
        End Set
    End Property
#End Region 'FK Uno a muchos

#Region "metodos de acceso a BD"

    ''' <summary>
    ''' This table name appears in the generated SQL and also serves as the key for every dbTABLAS
    ''' lookup below.
    ''' </summary>
    Private Shared ReadOnly Property tabla() As String
        Get
            Return "material"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo() As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of material)
        Using cms As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As List(Of material) = New List(Of material)()
            With cms
                ' The prefijo text sits right after the table name, where SQL reads it as the
                ' table alias.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cms)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' trae los materiales correspondientes a una moneda
    ''' </summary>
    Public Shared Function FillListByMoneda(ByVal moneda_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of material)

        Using cms As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As List(Of material) = New List(Of material)()
            With cms
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo &
                    vbCrLf
                ' Returns an empty list when no material row has this moneda_id.
                .CommandText &= "WHERE moneda_id = ?moneda_id"

                .Parameters.AddWithValue("?moneda_id", moneda_id)
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cms)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)

            End With
            Return Lista
        End Using

    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of material))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New material
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As material)
        dbTABLAS.CargarFila(O, tabla, Fila)

    End Sub

    ''' <summary>
    ''' Reloads this object from the first row with the given id. When none matches, the object, its
    ''' cached Moneda and its utilidad list stay as they were.
    ''' </summary>
    Public Sub FillBymaterial(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)

        Using cms As New MySql.Data.MySqlClient.MySqlCommand

            With cms
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo &
                    vbCrLf & " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cms)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With

        End Using
    End Sub
    Public Function Clone() As material
        Dim O As New material
        ' The target is built by the constructor first, then dbTABLAS.Clone copies this instance's
        ' values into it.
        dbTABLAS.Clone(Me, tabla, O)
        Return O
    End Function
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        ' id takes whatever dbTABLAS.Insert returns, replacing the previous id even when that
        ' value is 0.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim ID As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' Only a positive result replaces id, so an upsert of an existing row keeps its id. For
        ' example, id 7 with a result of 0 or less still returns 7, while id 0 with a result of 12
        ' becomes 12.
        If ID > 0 Then
            Me.id = ID
        End If
        Return Me.id
    End Function
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

#End Region 'metodos de acceso a BD
End Class
