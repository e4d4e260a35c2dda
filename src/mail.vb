Imports MySql.Data.MySqlClient

''' <summary>
''' A mail address of an entity. Its extra values (adicionales) hold its order ("orden").
''' </summary>
Public Class mail

    Public Property id As Integer
    Public Property entidad_id As Integer
    Public Property direccion As String
    Public Property adicionales As String

    Private Shared ReadOnly Property tabla As String
        Get
            Return "mail"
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
    Private Shared Function Listar(ByRef _Conexion As MySqlConnection, donde As String, ParamArray parametros() As MySqlParameter) As List(Of mail)
        Return dbTABLAS.Listar(Of mail)(tabla, donde, _Conexion, parametros)
    End Function

    Public ReadOnly Property v_email As String
        Get
            Return direccion
        End Get
    End Property

    ''' <summary>The order stored under "orden"; 0 when there is none.</summary>
    Public ReadOnly Property vOrdenAdic As Integer
        Get
            Dim orden = getAdicional("orden")
            Return If(IsNumeric(orden), CInt(orden), 0)
        End Get
    End Property

    Public Shared Function FillListByEntidad(entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of mail)
        Return Listar(_Conexion, prefijo & ".entidad_id=?entidad_id", New MySqlParameter("?entidad_id", entidad_id))
    End Function

#Region "Adicionales"
    Private _adicional As New adicional(Me)
    Public Function getAdicional(nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
    Public Function hasAdicional(nombreAdicional As String, unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function
#End Region

End Class
