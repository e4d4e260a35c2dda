Imports MySql.Data.MySqlClient

''' <summary>
''' Category of a greeting template; its adicional tipo (vTipoAdic) adds variables to the template.
''' </summary>
Public Class salutacion_categoria
    Public Property id As Integer
    Public Property nombre As String
    Public Property adicionales As String

    Private Shared ReadOnly Property tabla As String
        Get
            Return "salutacion_categoria"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' This gives "s", the alias that FillList's query places after the table name.
            Return tabla.Substring(0, 1)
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

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of salutacion_categoria)
        ' There is no WHERE clause, so every category row is read.
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo, _Conexion)
            Return Leer(cmd)
        End Using
    End Function

    ''' <summary>
    ''' This is built during field initialization with this instance, so getAdicional can be called
    ''' as soon as the object exists.
    ''' </summary>
    Private _adicional As New adicional(Me)
    Public Function getAdicional(nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function

    Public ReadOnly Property vTipoAdic As String
        Get
            ' The value is the adicional named "tipo" for this category. It is read through
            ' _adicional on every access, with no caching in this class.
            Return getAdicional("tipo")
        End Get
    End Property

    Private Shared Function Leer(cmd As MySqlCommand) As List(Of salutacion_categoria)
        Return dbTABLAS.Leer(Of salutacion_categoria)(tabla, cmd)
    End Function

End Class
