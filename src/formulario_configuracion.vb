Imports MySql.Data.MySqlClient

''' <summary>
''' Settings of one form (formulario, by name), kept as adicionales.
''' </summary>
Public Class formulario_configuracion
    Public Property id As Integer
    Public Property formulario As String
    Public Property adicionales As String

    Private Shared ReadOnly Property tabla As String
        Get
            Return "formulario_configuracion"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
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

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of formulario_configuracion)
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo, _Conexion)
            Return Leer(cmd)
        End Using
    End Function

    Private _adicional As New adicional(Me)
    Public Function getAdicional(nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function

    ''' <summary>
    ''' Text for a column that may point at another record: texto when there is one (obj), else
    ''' defecto.
    ''' </summary>
    Public Shared Function GetString(obj As Object, texto As String, defecto As String) As String
        Return If(obj IsNot Nothing, texto, defecto)
    End Function

    Private Shared Function Leer(cmd As MySqlCommand) As List(Of formulario_configuracion)
        Return dbTABLAS.Leer(Of formulario_configuracion)(tabla, cmd)
    End Function

End Class
