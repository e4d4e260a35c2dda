Imports MySql.Data.MySqlClient

''' <summary>
''' State of a communication; cerrar marks the states that close it.
''' </summary>
Public Class comunicacion_estado
    Public Property id As Integer
    Public Property nombre As String
    Public Property cerrar As Boolean

    Private Shared ReadOnly Property tabla As String
        Get
            Return "comunicacion_estado"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' "c", the first letter of the table name, used as the alias.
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

    ''' <summary>
    ''' Reads every state with no filter, closing and non-closing alike; the Using disposes the
    ''' command once Leer has returned the list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of comunicacion_estado)
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo, _Conexion)
            Return Leer(cmd)
        End Using
    End Function

    ''' <summary>
    ''' Hands the command and this table's name to dbTABLAS.Leer, which returns the list.
    ''' </summary>
    Private Shared Function Leer(cmd As MySqlCommand) As List(Of comunicacion_estado)
        Return dbTABLAS.Leer(Of comunicacion_estado)(tabla, cmd)
    End Function

End Class
