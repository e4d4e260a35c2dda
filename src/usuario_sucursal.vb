Imports MySql.Data.MySqlClient

''' <summary>
''' Branch where a user works.
''' </summary>
Public Class usuario_sucursal
    Public Property id As Integer
    Public Property usuario_id As Integer
    Public Property sucursal_id As Integer

    Private Shared ReadOnly Property tabla As String
        Get
            Return "usuario_sucursal"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The alias is the table name's first letter, so "usuario_sucursal" gives "u".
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

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of usuario_sucursal)
        ' There is no WHERE, so every user's branches are returned together.
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo, _Conexion)
            Return Leer(cmd)
        End Using
    End Function

    Private _Usuario As usuario
    Public Property Usuario As usuario
        Get
            If _Usuario Is Nothing Then
                ' The user is matched on usuario.id, which returns entidad_id, in the list
                ' ClsEnumerados keeps. With no match, an empty usuario is cached, so this never
                ' returns Nothing.
                _Usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_id)
                If _Usuario Is Nothing Then _Usuario = New usuario
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property

    Private Shared Function Leer(cmd As MySqlCommand) As List(Of usuario_sucursal)
        ' dbTABLAS.Leer runs the command and builds the typed list.
        Return dbTABLAS.Leer(Of usuario_sucursal)(tabla, cmd)
    End Function

End Class
