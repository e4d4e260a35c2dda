Imports MySql.Data.MySqlClient

''' <summary>
''' Code that the user sets for a product category (rubro), for products whose code is
''' configured (parameter CODIGO HUMANO CONFIGURADO).
''' </summary>
Public Class rubro_codigo
    Public Property id As Integer
    Public Property rubro_id As Integer
    Public Property codigo As String

    Private Shared ReadOnly Property tabla As String
        Get
            Return "rubro_codigo"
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

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of rubro_codigo)
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo, _Conexion)
            Return Leer(cmd)
        End Using
    End Function

    Public Shared Function get_vCodigo(prod As producto) As String
        Return vCodigo(prod, Nothing)
    End Function

    ''' <summary>
    ''' The codes of the product's category and of its parents, the parents first; lst Nothing
    ''' takes ClsEnumerados' list.
    ''' </summary>
    Public Shared Function vCodigo(prod As producto, lst As List(Of rubro_codigo)) As String
        If lst Is Nothing Then lst = ClsEnumerados.Instancia.lstRubroCodigo
        Dim rubros = prod.Rubro.RubrosPadres.ToList
        rubros.Add(prod.Rubro)
        Dim cod As String = ""
        For Each rub In rubros
            Dim rc = lst.Find(Function(x) x.rubro_id = rub.id)
            If rc IsNot Nothing Then cod &= rc.codigo
        Next
        Return cod
    End Function

    Private Shared Function Leer(cmd As MySqlCommand) As List(Of rubro_codigo)
        Return dbTABLAS.Leer(Of rubro_codigo)(tabla, cmd)
    End Function

End Class
