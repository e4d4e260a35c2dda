Imports MySql.Data.MySqlClient

''' <summary>
''' A town or city, with its postcode and province.
''' </summary>
Public Class localidad

    Public Property id As Integer
    Public Property nombre As String
    Public Property cp As String
    Public Property provincia_id As Integer

    Private Shared ReadOnly Property tabla As String
        Get
            Return "localidad"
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
    Private Shared Function Listar(ByRef _Conexion As MySqlConnection, donde As String, ParamArray parametros() As MySqlParameter) As List(Of localidad)
        Return dbTABLAS.Listar(Of localidad)(tabla, donde, _Conexion, parametros)
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of localidad)
        Return Listar(_Conexion, "")
    End Function

    ''' <summary>Loads the row with this key; with no such row the object keeps its values.</summary>
    Public Sub FillBylocalidad(Id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = Listar(_Conexion, prefijo & ".id=?id", New MySqlParameter("?id", Id))
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub

    Private _Provincia As provincia
    ''' <summary>Loaded on first read through the session connection; an empty provincia while provincia_id is 0.</summary>
    Public Property Provincia As provincia
        Get
            If _Provincia Is Nothing Then
                _Provincia = New provincia
                If provincia_id > 0 Then _Provincia.FillByprovincia(provincia_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Provincia
        End Get
        Set(value As provincia)
            _Provincia = value
        End Set
    End Property

    Public ReadOnly Property v_provincia As String
        Get
            Return Provincia.nombre
        End Get
    End Property

    ''' <summary>"Town (Province)".</summary>
    Public ReadOnly Property vLocalidadProvincia As String
        Get
            Return nombre & " (" & v_provincia & ")"
        End Get
    End Property

    ''' <summary>The localities that some entity lives in.</summary>
    Public Shared Function FillListLocUsadas(ByRef _Conexion As MySqlConnection) As List(Of localidad)
        Return Listar(_Conexion, prefijo & ".id IN (SELECT e.localidad_id FROM entidad e)")
    End Function

End Class
