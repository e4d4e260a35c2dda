Imports MySql.Data.MySqlClient

''' <summary>
''' Category of a communication; pertenece tells whom it concerns (CLIENTE, PROVEEDOR, INTERNA).
''' </summary>
Public Class comunicacion_cat
    Public Property id As Integer
    Public Property descripcion As String
    Public Property pertenece As String
    Public Property baja As Boolean

    Private Shared ReadOnly Property tabla As String
        Get
            Return "comunicacion_cat"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' "c", the first letter of the table name, used as the alias in both queries.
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

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of comunicacion_cat)
        ' Returns every category, including those flagged baja.
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo, _Conexion)
            Return Leer(cmd)
        End Using
    End Function

    Public Shared Function FillListComCatActivas(ByRef _Conexion As MySqlConnection) As List(Of comunicacion_cat)
        ' Returns only rows whose baja column is 0, which the Boolean baja property reads as
        ' False.
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & prefijo & ".baja=0", _Conexion)
            Return Leer(cmd)
        End Using
    End Function

    ''' <summary>
    ''' Both queries pass through here, so rows are turned into objects in one place. The caller's
    ''' Using disposes the command only after this returns the finished list.
    ''' </summary>
    Private Shared Function Leer(cmd As MySqlCommand) As List(Of comunicacion_cat)
        Return dbTABLAS.Leer(Of comunicacion_cat)(tabla, cmd)
    End Function

End Class
