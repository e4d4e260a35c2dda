Imports MySql.Data.MySqlClient

''' <summary>
''' Plastic (card brand issue) of a credit card; baja takes it out of use.
''' </summary>
Public Class tarjeta_plastico
    ''' <summary>
    ''' Identity and owning card; they are filled from the row by dbTABLAS, keyed by the table name
    ''' below.
    ''' </summary>
    Public Property id As Integer
    Public Property nombre As String
    Public Property tarjeta_id As Integer
    Public Property baja As Boolean

    Private Shared ReadOnly Property tabla As String
        Get
            Return "tarjeta_plastico"
        End Get
    End Property
    ''' <summary>
    ''' The alias is the table name's first letter, so "tarjeta_plastico" gives "t". FillList writes
    ''' it after the table name in FROM.
    ''' </summary>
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
        ' The new object and its table name go to dbTABLAS.Nuevo before any caller sets a
        ' property.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_plastico)
        ' There is no WHERE, so every row comes back, including those with baja set. The command
        ' is disposed once Leer has built the list.
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo, _Conexion)
            Return Leer(cmd)
        End Using
    End Function

    Public ReadOnly Property vVigente As Boolean
        Get
            ' This is the plain negation of baja, so a plastic is current exactly while baja is
            ' False.
            Return Not baja
        End Get
    End Property

    Private Shared Function Leer(cmd As MySqlCommand) As List(Of tarjeta_plastico)
        Return dbTABLAS.Leer(Of tarjeta_plastico)(tabla, cmd)
    End Function

End Class
