Imports MySql.Data.MySqlClient

''' <summary>
''' A delivery zone, with the point (latitud, longitud) it is centred on. A zone with a baja date
''' is no longer in use.
''' </summary>
Public Class zona
    Public Property id As Integer
    Public Property nombre As String
    Public Property descripcion As String
    Public Property latitud As Decimal
    Public Property longitud As Decimal
    Public Property baja As Date
    Public Property EstadoFila As Char

    Private Shared ReadOnly Property tabla As String
        Get
            Return "zona"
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

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of zona)
        Return FillListBy("", Nothing, _Conexion)
    End Function

    ''' <summary>
    ''' Every row, or the rows whose column equals valor when a column is named.
    ''' </summary>
    Private Shared Function FillListBy(columna As String, valor As Object, ByRef _Conexion As MySqlConnection) As List(Of zona)
        Return dbTABLAS.Listar(Of zona)(tabla, If(columna = "", "", prefijo & "." & columna & "=?valor"), _Conexion, New MySqlParameter("?valor", valor))
    End Function

    Public ReadOnly Property vEsBaja As Boolean
        Get
            Return baja.Year > 1900
        End Get
    End Property

    ''' <summary>
    ''' The zone in use whose centre is nearest to the point; an empty zona when there is none.
    ''' </summary>
    Public Shared Function getZona(latitud As Decimal, longitud As Decimal) As zona
        Dim cercana As New zona
        Dim menor As Decimal = Decimal.MaxValue
        For Each z As zona In ClsEnumerados.Instancia.lstZona
            Dim d As Decimal = (z.latitud - latitud) * (z.latitud - latitud) + (z.longitud - longitud) * (z.longitud - longitud)
            If d < menor Then
                menor = d
                cercana = z
            End If
        Next
        Return cercana
    End Function

End Class
