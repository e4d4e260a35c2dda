Imports MySql.Data.MySqlClient

''' <summary>
''' A tax: its group, kind, rate (valor) and the account it is booked to.
''' </summary>
Public Class impuesto

    Public Property id As Integer
    Public Property nombre As String
    Public Property grupo As String
    Public Property tipo As String
    Public Property valor As Decimal
    Public Property cuenta_id As Integer

    Private Shared ReadOnly Property tabla As String
        Get
            Return "impuesto"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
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
    ''' Every row of the table, or the rows that the WHERE clause (with its parameters) selects.
    ''' </summary>
    Private Shared Function Listar(ByRef _Conexion As MySqlConnection, donde As String, ParamArray parametros() As MySqlParameter) As List(Of impuesto)
        Return dbTABLAS.Listar(Of impuesto)(tabla, donde, _Conexion, parametros)
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of impuesto)
        Return Listar(_Conexion, "")
    End Function

    ''' <summary>"nombre valor%".</summary>
    Public ReadOnly Property v_nombre As String
        Get
            Return nombre & " " & valor.ToString("0.##") & "%"
        End Get
    End Property

End Class
