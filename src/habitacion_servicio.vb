Imports MySql.Data.MySqlClient

''' <summary>
''' Service that a room (habitacion) offers.
''' </summary>
Public Class habitacion_servicio
    Public Property id As Integer
    Public Property habitacion_id As Integer
    Public Property servicio_id As Integer

    Private Shared ReadOnly Property tabla As String
        Get
            Return "habitacion_servicio"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The alias is the first letter of the table name, "h" here, and FillList writes it
            ' after the table name.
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
    ''' Reads every row with no filter. The command is disposed once Leer has returned its list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of habitacion_servicio)
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo, _Conexion)
            Return Leer(cmd)
        End Using
    End Function

    ''' <summary>
    ''' dbTABLAS.Leer builds the list of habitacion_servicio for this table from the command it is
    ''' given.
    ''' </summary>
    Private Shared Function Leer(cmd As MySqlCommand) As List(Of habitacion_servicio)
        Return dbTABLAS.Leer(Of habitacion_servicio)(tabla, cmd)
    End Function

End Class
