Imports MySql.Data.MySqlClient
Imports modFunciones

''' <summary>
''' One of the values a SELECCION property can take. The key is (propiedad_id, id): propiedad numbers
''' its own values (propiedad.LastIDPropiedadValor).
''' </summary>
Public Class propiedad_valor
    Public Property propiedad_id As Integer
    Public Property id As Integer
    Public Property nombre As String
    Public Property codigo As String
    Public Property orden As Integer
    Public Property EstadoFila As Char
    Private _Propiedad As propiedad
    ''' <summary>
    ''' Resolved once and kept in _Propiedad: first from the cached list
    ''' ClsEnumerados.Instancia.lst_Propiedad by propiedad_id, then from the database. With
    ''' propiedad_id 0 or less and no cached match, the result is an empty propiedad and no query
    ''' runs. Because the result is kept, changing propiedad_id later does not reload it. Assigning
    ''' Nothing through the setter makes the next read resolve again.
    ''' </summary>
    Public Property Propiedad As propiedad
        Get
            If _Propiedad Is Nothing Then
                _Propiedad = ClsEnumerados.Instancia.lst_Propiedad.Find(Function(p) p.id = propiedad_id)
                If _Propiedad Is Nothing Then
                    ' A property added after the list was loaded is read from the database.
                    _Propiedad = New propiedad
                    If propiedad_id > 0 Then _Propiedad.FillBypropiedad(propiedad_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Propiedad
        End Get
        Set(value As propiedad)
            _Propiedad = value
        End Set
    End Property

    Private Shared ReadOnly Property tabla As String
        Get
            Return "propiedad_valor"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Every instance goes through dbTABLAS.Nuevo with this table name, including each one
    ''' CargarLista builds before it loads a row into it.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' An empty filter adds no WHERE, so this returns every value of every property.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of propiedad_valor)
        Dim Lista As New List(Of propiedad_valor)
        CargarLista(Consultar("", _Conexion), Lista)
        Return Lista
    End Function
    Public Shared Function FillListByPropiedad(ByVal propiedad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of propiedad_valor)
        Dim Lista As New List(Of propiedad_valor)
        CargarLista(Consultar("propiedad_id=?propiedad_id", _Conexion, New MySqlParameter("?propiedad_id", propiedad_id)), Lista)
        Return Lista
    End Function
    Public Shared Function FillListByPropiedadIds(ByVal lstIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of propiedad_valor)
        Dim Lista As New List(Of propiedad_valor)
        ' The ids are joined into one comma-separated parameter, and FIND_IN_SET matches
        ' propiedad_id against each element. For example, {3, 7} binds "3,7" and returns the
        ' values of properties 3 and 7. A Nothing or empty list returns an empty list without
        ' querying.
        If lstIds IsNot Nothing AndAlso lstIds.Any Then CargarLista(Consultar("FIND_IN_SET(propiedad_id,?ids)", _Conexion, New MySqlParameter("?ids", String.Join(",", lstIds))), Lista)
        Return Lista
    End Function
    ''' <summary>
    ''' The filter goes after WHERE (none when empty); its values come as parameters.
    ''' </summary>
    Private Shared Function Consultar(ByVal filtro As String, ByRef _Conexion As MySqlConnection, ParamArray parametros() As MySqlParameter) As DataTable
        Return dbTABLAS.Consultar(tabla, filtro, _Conexion, parametros)
    End Function
    ''' <summary>
    ''' Appends one new instance per row, in the table's row order, to the list it is given; the
    ''' list is not cleared first.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of propiedad_valor))
        For Each Fila As DataRow In Dt.Rows
            Dim O As New propiedad_valor
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As propiedad_valor)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Returns whatever dbTABLAS.Delete reports; the optional transaction is passed on as given.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
End Class
