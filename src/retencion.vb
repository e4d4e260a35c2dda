Imports MySql.Data.MySqlClient

''' <summary>
''' Withholding regime: rates and minimum amounts for registered and unregistered subjects. tipo
''' REALIZADA marks the ones the company applies; empresa_id 0 means every company.
''' </summary>
Public Class retencion

#Region "Propiedades"
    Private Shared ReadOnly Property tabla As String
        Get
            Return "retencion"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            ' The alias comes from dbTABLAS.prefijo. The same value follows the table name after
            ' FROM and qualifies .id in FillByretencion, so the two stay in step.
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property
#End Region

#Region "Campos"
    Public Property id As Integer
    Public Property nombre As String
    Public Property tipo As String
    Public Property tributo As String
    Public Property porc_inscripto As Decimal
    Public Property porc_noinscripto As Decimal
    Public Property minimo_inscripto As Decimal
    Public Property minimo_noinscripto As Decimal
    Public Property provincia_id As Integer
    Public Property empresa_id As Integer
    Public Property EstadoFila As Char
#End Region

#Region "Relaciones"
    ''' <summary>
    ''' Cache for Provincia. It is filled on the first read, or directly by the setter.
    ''' </summary>
    Private _Provincia As provincia
    Public Property Provincia As provincia
        Get
            If _Provincia Is Nothing Then
                _Provincia = New provincia
                If provincia_id > 0 Then
                    ' The province is looked up in the shared list held by ClsEnumerados, so the
                    ' getter needs no connection and runs no query.
                    Dim o = ClsEnumerados.Instancia.Provincias.Find(Function(x) x.id = provincia_id)
                    ' When no province matches, the empty provincia created above is kept and
                    ' cached, so later reads do not search again.
                    If o IsNot Nothing Then _Provincia = o
                End If
            End If
            Return _Provincia
        End Get
        Set(value As provincia)
            ' Assigning Nothing clears the cache. The next read then looks the province up again
            ' from provincia_id.
            _Provincia = value
        End Set
    End Property
#End Region

#Region "Metodos"
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of retencion)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of retencion)
            ' There is no WHERE clause, so every row comes back whatever its tipo or empresa_id.
            ' Any filtering by company or by REALIZADA is up to the caller.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            ' Objects are added in the order of the DataTable's rows.
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of retencion))
        For Each Fila As DataRow In Dt.Rows
            ' Each row gets its own newly constructed retencion, so no two items in the list share
            ' an instance.
            Dim O As New retencion
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As retencion)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillByretencion(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            ' When no row matches, this object keeps its current values.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & prefijo & ".id=?id"
            ' The key is bound as the ?id parameter instead of being joined into the SQL text.
            cmd.Parameters.AddWithValue("?id", Id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            ' Only the first row returned is copied into this object.
            If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
        End Using
    End Sub
#End Region
End Class
