Imports MySql.Data.MySqlClient

''' <summary>
''' A form that a role may open.
''' </summary>
Public Class formulario_rol
    Public Property id As Integer
    Public Property formulario_id As Integer
    Public Property rol_id As Integer

    Private Shared ReadOnly Property tabla As String
        Get
            Return "formulario_rol"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The alias is the table name's first letter, so "formulario_rol" gives "f", which
            ' FillList writes after the table name in its SELECT.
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

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of formulario_rol)
        ' Reads every row with no filter. Returning inside Using still disposes the command once
        ' Leer has returned its list.
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo, _Conexion)
            Return Leer(cmd)
        End Using
    End Function

    ''' <summary>
    ''' Every list this class returns passes through here, paired with its own table name.
    ''' </summary>
    Private Shared Function Leer(cmd As MySqlCommand) As List(Of formulario_rol)
        Return dbTABLAS.Leer(Of formulario_rol)(tabla, cmd)
    End Function

End Class
