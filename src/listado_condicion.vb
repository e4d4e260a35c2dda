Imports MySql.Data.MySqlClient

''' <summary>
''' Condition of a listing parameter: the identificador in the listing's query is replaced by
''' condicion when the parameter has a value, and removed when it has none.
''' </summary>
Public Class listado_condicion
    Public Property id As Integer
    Public Property listado_parametro_id As Integer
    Public Property identificador As String
    Public Property condicion As String
    Public Property EstadoFila As Char

    Private Shared ReadOnly Property tabla As String
        Get
            Return "listado_condicion"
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

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of listado_condicion)
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo, _Conexion)
            Return Leer(cmd)
        End Using
    End Function

    ''' <summary>
    ''' Placeholder of a parameter's conditions in the query text; a SQL comment, so a query
    ''' that still holds it runs.
    ''' </summary>
    Public Shared Function getIdentificador(nombre As String) As String
        Return "/*" & nombre & "*/"
    End Function

    Private Shared Function Leer(cmd As MySqlCommand) As List(Of listado_condicion)
        Return dbTABLAS.Leer(Of listado_condicion)(tabla, cmd)
    End Function

End Class
