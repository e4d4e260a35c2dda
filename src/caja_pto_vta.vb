Imports MySql.Data.MySqlClient

''' <summary>
''' Link between a cash box and a point of sale.
''' </summary>
Public Class caja_pto_vta
    Public Property id As Integer
    Public Property caja_id As Integer
    Public Property pto_vta_id As Integer

    Private Shared ReadOnly Property tabla As String
        Get
            Return "caja_pto_vta"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' This alias is the table name's first letter, taken here rather than from
            ' dbTABLAS.prefijo; for example, "caja_pto_vta" gives "c".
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
    ''' The text and connection go into the command's constructor. The Using disposes the command
    ''' after Leer has returned the list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of caja_pto_vta)
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo, _Conexion)
            Return Leer(cmd)
        End Using
    End Function

    Private Shared Function Leer(cmd As MySqlCommand) As List(Of caja_pto_vta)
        ' Reading and mapping the rows is left to dbTABLAS.Leer, keyed by the table name.
        Return dbTABLAS.Leer(Of caja_pto_vta)(tabla, cmd)
    End Function

End Class
