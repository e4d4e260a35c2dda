Imports MySql.Data.MySqlClient

''' <summary>
''' A province (of a country).
''' </summary>
Public Class provincia

    Public Property id As Integer
    Public Property nombre As String
    Public Property pais_id As Integer

    Private Shared ReadOnly Property tabla As String
        Get
            Return "provincia"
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
    Private Shared Function Listar(ByRef _Conexion As MySqlConnection, donde As String, ParamArray parametros() As MySqlParameter) As List(Of provincia)
        Return dbTABLAS.Listar(Of provincia)(tabla, donde, _Conexion, parametros)
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of provincia)
        Return Listar(_Conexion, "")
    End Function

    ''' <summary>Loads the row with this key; with no such row the object keeps its values.</summary>
    Public Sub FillByprovincia(Id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = Listar(_Conexion, prefijo & ".id=?id", New MySqlParameter("?id", Id))
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub

    Private _Pais As pais
    ''' <summary>Taken from the cached countries; an empty pais when pais_id is not among them.</summary>
    Public Property Pais As pais
        Get
            If _Pais Is Nothing Then
                _Pais = ClsEnumerados.Instancia.Paises.Find(Function(x) x.id = pais_id)
                If _Pais Is Nothing Then _Pais = New pais
            End If
            Return _Pais
        End Get
        Set(value As pais)
            _Pais = value
        End Set
    End Property

    ''' <summary>The provinces of the localities that some entity lives in.</summary>
    Public Shared Function FillListLocUsadas(ByRef _Conexion As MySqlConnection) As List(Of provincia)
        Return Listar(_Conexion, prefijo & ".id IN (SELECT l.provincia_id FROM localidad l JOIN entidad e ON e.localidad_id=l.id)")
    End Function

    ''' <summary>The provinces that some customer lives in.</summary>
    Public Shared Function FillListProvClientes(ByRef _Conexion As MySqlConnection) As List(Of provincia)
        Return Listar(_Conexion, prefijo & ".id IN (SELECT l.provincia_id FROM localidad l JOIN entidad e ON e.localidad_id=l.id JOIN cliente c ON c.entidad_id=e.id)")
    End Function

End Class
