' Maps rows of the factura_caracteristica table to objects that link an invoice to a
' characteristic, with start and end times, observations and the users who started and finished
' it. The static Fill methods run a SELECT built from CAMPOS into a DataTable. CargarLista then
' turns each row into an object through CargarFila, which puts defaults in place of NULL columns.
' Related caracteristica and usuario objects are found lazily in the lists held by
' ClsEnumerados.Instancia, while Factura is read from the database on first access. Inserts,
' updates and deletes go to dbTABLAS with the table name, and named extra values go through an
' adicional bound to this object.
Imports MySql.Data.MySqlClient
Imports modRecursos
Public Class factura_caracteristica
    ''' <summary>
    ''' The backing fields for related objects stay Nothing until their getter first runs, and after
    ''' that they hold whatever the getter resolved.
    ''' </summary>
    Private _Caracteristica As caracteristica
    Private _UsuarioInicio As usuario
    Private _Factura As factura
    Private _UsuarioFin As usuario
    ''' <summary>
    ''' Built with Me, so the extra values belong to this row. Each getAdicional, setAdicional and
    ''' hasAdicional call is passed on to it.
    ''' </summary>
    Private _adicional As New adicional(Me)

    Public Property id As Integer
    ''' <summary>
    ''' DateTime recibido desde la Base de Datos
    ''' </summary>
    Public Property inicio As DateTime
    ''' <summary>
    ''' DateTime recibido desde la Base de Datos
    ''' </summary>
    Public Property fin As DateTime
    ''' <summary>
    ''' Observacion al comienzo de la caracteristica ==> Vobo de aceptacion del modo
    ''' </summary>
    Public Property observacion_inicio As String
    ''' <summary>
    ''' Observacion al final de la caracteristica ==> Vobo de finalizacion del modo
    ''' </summary>
    Public Property observacion_fin As String
    Public Property baja As Boolean
    Public Property caracteristica_id As Integer
    Public Property factura_id As Integer
    ''' <summary>
    ''' Usuario que inicio la caracteristica ==> Usuario que aceptó el modo en una prueba
    ''' </summary>
    Public Property usuario_inicio_id As Integer
    ''' <summary>
    ''' Usuario que finaliza la caracteristica ==> Usuario que puso la fecha de fin de vigencia en una prueba
    ''' </summary>
    Public Property usuario_fin_id As Integer
    ''' <summary>
    ''' Neither the constructor nor CargarFila sets this, so rows read from the database keep the
    ''' default Char. Clone copies it.
    ''' </summary>
    Public Property EstadoFila As Char
    ''' <summary>
    ''' La caracteristica asociada a la factura (de pruebas o costo)
    ''' </summary>
    Public Property Caracteristica() As caracteristica
        Get
            ' When caracteristica_id is 0 or is not in the list, the getter returns and caches an
            ' empty caracteristica instead of Nothing. A later change to caracteristica_id is not
            ' picked up unless the property is first set back to Nothing.
            If _Caracteristica Is Nothing Then
                _Caracteristica = New caracteristica
                If caracteristica_id > 0 Then
                    Dim dbc = ClsEnumerados.Instancia.lstCaracteristica.Find(Function(x) x.id = caracteristica_id)
                    If dbc IsNot Nothing Then _Caracteristica = dbc
                End If
            End If
            Return _Caracteristica
        End Get
        Set(ByVal value As caracteristica)
            _Caracteristica = value
        End Set
    End Property
    Public Property UsuarioInicio() As usuario
        Get
            ' Same lazy pattern as Caracteristica. With usuario_inicio_id = 0 the getter returns a
            ' blank usuario and does no lookup.
            If _UsuarioInicio Is Nothing Then
                _UsuarioInicio = New usuario
                If usuario_inicio_id > 0 Then
                    Dim dbu = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_inicio_id)
                    If dbu IsNot Nothing Then _UsuarioInicio = dbu
                End If
            End If
            Return _UsuarioInicio
        End Get
        Set(ByVal value As usuario)
            _UsuarioInicio = value
        End Set
    End Property

    Public Property Factura() As factura
        Get
            ' _factura_id is the backing field of the factura_id auto-property. With factura_id =
            ' 0 a blank factura is returned without a query. With factura_id = 5, FillByfactura
            ' runs once on the session connection, and the result is cached.
            If _Factura Is Nothing Then
                _Factura = New factura
                If Not _factura_id <= 0 Then _Factura.FillByfactura(_factura_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Factura
        End Get
        Set(ByVal value As factura)
            _Factura = value
        End Set
    End Property
    Public Property UsuarioFin() As usuario
        Get
            ' Same lazy pattern as UsuarioInicio, but resolved from usuario_fin_id.
            If _UsuarioFin Is Nothing Then
                _UsuarioFin = New usuario
                If usuario_fin_id > 0 Then
                    Dim dbu = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_fin_id)
                    If dbu IsNot Nothing Then _UsuarioFin = dbu
                End If
            End If
            Return _UsuarioFin
        End Get
        Set(ByVal value As usuario)
            _UsuarioFin = value
        End Set
    End Property


#Region "Constructores"

    ''' <summary>
    ''' This name is passed to every dbTABLAS call. prefijo takes its first character, "f", which is
    ''' the same as the alias in the SELECT statements.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "factura_caracteristica"
        End Get
    End Property

    Private Shared ReadOnly Property prefijo As String
        Get
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    ''' <summary>
    ''' The column list comes from dbTABLAS and is placed in every SELECT. It must include each
    ''' column that CargarFila reads, because DataRow.Item throws for an unknown column name.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' The 1900-01-01 value marks a date that is not set, the same value CargarFila stores for a
    ''' NULL inicio or fin. The string becomes a DateTime through VB implicit conversion.
    ''' </summary>
    Public Sub New()
        id = 0
        inicio = "1900-01-01 00:00:00"
        fin = "1900-01-01 00:00:00"
        observacion_inicio = ""
        observacion_fin = ""
        baja = False
        caracteristica_id = 0
        factura_id = 0

        usuario_inicio_id = 0
        usuario_fin_id = 0

    End Sub
    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila. The clone gets its own new adicional, and it
    ''' resolves Caracteristica, Factura and the users again on first access.
    ''' </summary>
    Public Function Clone() As factura_caracteristica
        Dim nuevo = New factura_caracteristica
        nuevo.id = id
        nuevo.inicio = inicio
        nuevo.fin = fin
        nuevo.observacion_inicio = observacion_inicio
        nuevo.observacion_fin = observacion_fin
        nuevo.baja = baja
        nuevo.caracteristica_id = caracteristica_id
        nuevo.factura_id = factura_id
        nuevo.usuario_inicio_id = usuario_inicio_id
        nuevo.usuario_fin_id = usuario_fin_id
        nuevo.EstadoFila = EstadoFila
        Return nuevo
    End Function

#End Region

#Region "Select"

    ''' <summary>
    ''' Reads every row with no filter. If the table is empty, the result is an empty list, not
    ''' Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of factura_caracteristica)
        Using MyCmd As New MySqlCommand
            Dim Lista As New List(Of factura_caracteristica)
            MyCmd.CommandText = "SELECT " & CAMPOS & " FROM factura_caracteristica f"
            MyCmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(MyCmd)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Finds the rows whose end was recorded by the given user. The id is passed as a parameter,
    ''' not concatenated into the SQL.
    ''' </summary>
    Public Shared Function FillListByUsuarioFin(ByVal usuario_fin_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_caracteristica)
        Using MyCmd As New MySqlCommand
            Dim Lista As New List(Of factura_caracteristica)
            MyCmd.CommandText = "SELECT " & CAMPOS & " FROM factura_caracteristica f" & vbCrLf
            MyCmd.CommandText &= "WHERE usuario_fin_id = ?usuario_fin_id"
            MyCmd.Parameters.AddWithValue("?usuario_fin_id", usuario_fin_id)
            MyCmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(MyCmd)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Finds every characteristic row for one invoice, using the same load path as the other Fill
    ''' methods.
    ''' </summary>
    Public Shared Function fillListFactura(factura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_caracteristica)
        Using MyCmd As New MySqlCommand
            Dim Lista As New List(Of factura_caracteristica)
            MyCmd.CommandText = "SELECT " & CAMPOS & " FROM factura_caracteristica f" & vbCrLf
            MyCmd.CommandText &= "WHERE factura_id = ?factura_id"
            MyCmd.Parameters.AddWithValue("?factura_id", factura_id)
            MyCmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(MyCmd)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Finds the rows started by the given user, with the same parameterized pattern.
    ''' </summary>
    Public Shared Function FillListByUsuarioInicio(ByVal usuario_inicio_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_caracteristica)
        Using MyCmd As New MySqlCommand
            Dim Lista As New List(Of factura_caracteristica)
            MyCmd.CommandText = "SELECT " & CAMPOS & " FROM factura_caracteristica f" & vbCrLf
            MyCmd.CommandText &= "WHERE usuario_inicio_id = ?usuario_inicio_id"
            MyCmd.Parameters.AddWithValue("?usuario_inicio_id", usuario_inicio_id)
            MyCmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(MyCmd)
            Dim dt As New DataTable
            da.Fill(dt)
            CargarLista(dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given, so any items already in it are kept. An empty table leaves
    ''' the list as it was.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of factura_caracteristica))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New factura_caracteristica
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Any NULL column gets the same default the constructor uses, so loaded and new objects agree.
    ''' Dates go through text and Date.Parse in the current culture.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As factura_caracteristica)
        If Not Fila.Item("id") Is DBNull.Value Then O.id = Fila.Item("id") Else O.id = 0
        If Not Fila.Item("inicio") Is DBNull.Value Then O.inicio = Date.Parse(Fila.Item("inicio").ToString) Else O.inicio = "1900-01-01 00:00:00"
        If Not Fila.Item("fin") Is DBNull.Value Then O.fin = Date.Parse(Fila.Item("fin").ToString) Else O.fin = "1900-01-01 00:00:00"
        If Not Fila.Item("observacion_inicio") Is DBNull.Value Then O.observacion_inicio = Fila.Item("observacion_inicio") Else O.observacion_inicio = ""
        If Not Fila.Item("observacion_fin") Is DBNull.Value Then O.observacion_fin = Fila.Item("observacion_fin") Else O.observacion_fin = ""
        ' The stored value is converted to Boolean through VB implicit conversion.
        If Not Fila.Item("baja") Is DBNull.Value Then O.baja = Fila.Item("baja") Else O.baja = False
        If Not Fila.Item("caracteristica_id") Is DBNull.Value Then O.caracteristica_id = Fila.Item("caracteristica_id") Else O.caracteristica_id = 0
        If Not Fila.Item("factura_id") Is DBNull.Value Then O.factura_id = Fila.Item("factura_id") Else O.factura_id = 0
        If Not Fila.Item("usuario_inicio_id") Is DBNull.Value Then O.usuario_inicio_id = Fila.Item("usuario_inicio_id") Else O.usuario_inicio_id = 0
        If Not Fila.Item("usuario_fin_id") Is DBNull.Value Then O.usuario_fin_id = Fila.Item("usuario_fin_id") Else O.usuario_fin_id = 0
    End Sub

    ''' <summary>
    ''' Loads into this instance instead of creating a new one. If no row matches, every field keeps
    ''' its previous value.
    ''' </summary>
    Public Sub FillByfactura_caracteristica(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using MyCmd As New MySqlCommand
            MyCmd.CommandText = "SELECT " & CAMPOS & " FROM factura_caracteristica f WHERE id=?id"
            MyCmd.Connection = _Conexion
            MyCmd.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(MyCmd)
            Dim dt As New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then CargarFila(dt.Rows(0), Me)
        End Using
    End Sub
#End Region

#Region "Insert"
    ''' <summary>
    ''' The new key returned by dbTABLAS.Insert is stored in id before it is returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

#End Region

#Region "Update"

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' id is overwritten only by a positive result. For example, a result of 0 leaves an existing
    ''' id of 12 in place, and 12 is returned.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim returnValue = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If returnValue > 0 Then id = returnValue
        Return id
    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Passes the row to dbTABLAS.Delete and returns its result.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

#End Region

    ''' <summary>
    ''' Each of these members passes straight through to the adicional bound to this row.
    ''' </summary>
    Public Function getAdicional(nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
    Public Sub setAdicional(nombreAdicional As String, valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Sub setAdicional(nombreAdicional As String, valores As String())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Sub setAdicional(nombreAdicional As String, valor As Decimal)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Function hasAdicional(nombreAdicional As String, unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function
    ''' <summary>
    ''' A row counts as finished once a finishing user is set, whatever the fin date says. For
    ''' example, usuario_fin_id = 0 gives False even if fin was filled in.
    ''' </summary>
    Public ReadOnly Property vFinalizada() As Boolean
        Get
            Return usuario_fin_id > 0
        End Get
    End Property

    ''' <summary>
    ''' An empty id list returns an empty list with no query. Otherwise the ids are joined into an
    ''' IN clause.
    ''' </summary>
    Public Shared Function FillListByfacturaIds(factFCIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of factura_caracteristica)
        Using MyCmd As New MySqlCommand
            Dim Lista As New List(Of factura_caracteristica)
            If factFCIds.Count > 0 Then
                With MyCmd
                    Dim vIds As String
                    For Each fact_id In factFCIds
                        ' vIds starts as Nothing, and string concatenation treats Nothing as empty
                        ' text. For example, ids 3 and 7 give "3,7," here. The values are
                        ' Integers, so only digits and commas go into the SQL.
                        vIds += fact_id & ","
                    Next
                    ' Removes the trailing comma, so "3,7," becomes "3,7". Because the list is
                    ' known to be non-empty, Length - 1 is never negative.
                    vIds = vIds.Remove(vIds.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM factura_caracteristica f" & vbCrLf & " WHERE factura_id IN (" & vIds & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(MyCmd)
                    Dim dt As New DataTable
                    da.Fill(dt)
                    CargarLista(dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function
End Class
