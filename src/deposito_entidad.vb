Imports MySql.Data.MySqlClient

''' <summary>
''' Depot assigned to an entity (a user, a seller...).
''' </summary>
Public Class deposito_entidad
    ''' <summary>
    ''' The key of this link row, set by whatever loads or creates it.
    ''' </summary>
    Public Property id As Integer
    Public Property deposito_id As Integer
    Public Property entidad_id As Integer

    Private Shared ReadOnly Property tabla As String
        Get
            Return "deposito_entidad"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The first letter of the table name is the alias that each query writes after FROM
            ' and before its WHERE columns, so both places use the same alias.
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
    ''' The depots assigned to entities that are users of the system.
    ''' </summary>
    Public Shared Function FillListUsuarios(ByRef _Conexion As MySqlConnection) As List(Of deposito_entidad)
        ' The subquery keeps only rows whose entidad_id also appears in usuario, so depots linked
        ' to entities that are not users are left out.
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & prefijo & ".entidad_id IN (SELECT entidad_id FROM usuario)", _Conexion)
            ' Returning inside Using disposes the command only after Leer has built the list.
            Return Leer(cmd)
        End Using
    End Function

    Public Shared Function FillListByDeposito(deposito_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of deposito_entidad)
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & prefijo & ".deposito_id=?id", _Conexion)
            ' The depot id is bound as the ?id parameter rather than joined into the SQL text.
            cmd.Parameters.AddWithValue("?id", deposito_id)
            Return Leer(cmd)
        End Using
    End Function

    Private Shared Function Leer(cmd As MySqlCommand) As List(Of deposito_entidad)
        ' Both list methods build their command and then read it through this one call with the
        ' table name.
        Return dbTABLAS.Leer(Of deposito_entidad)(tabla, cmd)
    End Function

End Class
