Imports MySql.Data.MySqlClient

''' <summary>
''' Sector of a branch; the depots stand in sectors.
''' </summary>
Public Class sector
    Public Property id As Integer
    Public Property nombre As String
    Public Property sucursal_id As Integer

    Private Shared ReadOnly Property tabla As String
        Get
            Return "sector"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' This gives "s", the alias that FillList's query places after the table name.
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

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of sector)
        ' There is no WHERE clause, so every sector row is read.
        Using cmd As New MySqlCommand("SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo, _Conexion)
            Return Leer(cmd)
        End Using
    End Function

    Private _Sucursal As sucursal
    Public Property Sucursal As sucursal
        Get
            If _Sucursal Is Nothing Then
                ' The branch is looked up once by sucursal_id in the shared branch list and
                ' cached. No match leaves an empty sucursal, so Sucursal never returns Nothing.
                ' Changing sucursal_id later does not refresh it, but setting the property to
                ' Nothing makes the next read look it up again.
                _Sucursal = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = sucursal_id)
                If _Sucursal Is Nothing Then _Sucursal = New sucursal
            End If
            Return _Sucursal
        End Get
        Set(value As sucursal)
            _Sucursal = value
        End Set
    End Property

    Public ReadOnly Property v_EmpresaSucursal As String
        Get
            ' sucursal builds this from its company's name, " - ", and its own name. Reading its
            ' Empresa may load that company through the session connection on first use.
            Return Sucursal.v_EmpresaSucursal
        End Get
    End Property

    Private Shared Function Leer(cmd As MySqlCommand) As List(Of sector)
        Return dbTABLAS.Leer(Of sector)(tabla, cmd)
    End Function

End Class
