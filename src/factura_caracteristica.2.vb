' Maps rows of the factura_caracteristica table to objects that link a factura to a
' caracteristica, with start and end dates, observations and the users who opened and closed the
' link. The shared Fill methods run a SELECT on a caller-supplied MySqlConnection, then pass the
' resulting DataTable through CargarLista and CargarFila, which turn each row into an object.
' Writes and deletes go through the generic dbTABLAS helpers, keyed on the table name from tabla.
' The related Caracteristica, usuario and Factura objects load lazily on first read. Users and
' caracteristicas come from the ClsEnumerados lists, and the factura comes from the session
' connection.
Imports modFunciones
Imports MySql.Data.MySqlClient
Public Class factura_caracteristica

#Region "Propiedades"
    Public Property id As Integer
    Public Property inicio As DateTime
    Public Property fin As DateTime
    Public Property observacion_inicio As String
    Public Property observacion_fin As String
    Public Property baja As Boolean
    Public Property caracteristica_id As Integer
    Public Property factura_id As Integer
    Public Property usuario_inicio_id As Integer
    Public Property usuario_fin_id As Integer
    ''' <summary>
    ''' Row-state marker that the constructor does not set, so it starts as the default Char; Clone
    ''' copies it and CargarFila leaves it untouched.
    ''' </summary>
    Public Property EstadoFila As Char

#End Region

#Region "Propiedades asociadas"
    Private _Caracteristica As caracteristica
    ''' <summary>
    ''' Looks up the caracteristica in the cached ClsEnumerados list on first read and keeps the
    ''' result. With an id of 0 or no match, it caches and returns an empty caracteristica. Once
    ''' cached, later changes to caracteristica_id are not reflected unless the property is set to
    ''' Nothing first.
    ''' </summary>
    Public Property Caracteristica() As caracteristica
        Get
            If _Caracteristica Is Nothing Then
                _Caracteristica = New caracteristica
                If Me.caracteristica_id > 0 Then
                    Dim buscado As caracteristica = ClsEnumerados.Instancia.lstCaracteristica.Find(Function(x) x.id = Me.caracteristica_id)
                    If buscado IsNot Nothing Then
                        _Caracteristica = buscado
                    End If
                End If
            End If
            Return _Caracteristica
        End Get
        Set(value As caracteristica)
            _Caracteristica = value
        End Set
    End Property
    Private _UsuarioInicio As usuario
    ''' <summary>
    ''' Resolves usuario_inicio_id against the cached user list once; an unknown or zero id yields a
    ''' blank usuario that stays cached.
    ''' </summary>
    Public Property UsuarioInicio() As usuario
        Get
            If _UsuarioInicio Is Nothing Then
                _UsuarioInicio = New usuario
                If Me.usuario_inicio_id > 0 Then
                    Dim buscado As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = Me.usuario_inicio_id)
                    If buscado IsNot Nothing Then
                        _UsuarioInicio = buscado
                    End If
                End If
            End If
            Return _UsuarioInicio
        End Get
        Set(value As usuario)
            _UsuarioInicio = value
        End Set
    End Property
    Private _Factura As factura
    ''' <summary>
    ''' Unlike the other associated properties, this one queries the database through the session
    ''' connection on first read. It goes through the factura_id backing field and falls back to a
    ''' blank factura when the id is 0.
    ''' </summary>
    Public Property Factura() As factura
        Get
            If _Factura Is Nothing Then
                _Factura = New factura
                If Me._factura_id > 0 Then
                    _Factura.FillByfactura(Me._factura_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Factura
        End Get
        Set(value As factura)
            _Factura = value
        End Set
    End Property
    Private _UsuarioFin As usuario
    ''' <summary>
    ''' Same lazy, cache-once lookup as UsuarioInicio, but driven by usuario_fin_id.
    ''' </summary>
    Public Property UsuarioFin() As usuario
        Get
            If _UsuarioFin Is Nothing Then
                _UsuarioFin = New usuario
                If Me.usuario_fin_id > 0 Then
                    Dim buscado As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = Me.usuario_fin_id)
                    If buscado IsNot Nothing Then
                        _UsuarioFin = buscado
                    End If
                End If
            End If
            Return _UsuarioFin
        End Get
        Set(value As usuario)
            _UsuarioFin = value
        End Set
    End Property
#End Region
    Private Shared ReadOnly Property tabla() As String
        Get
            Return "factura_caracteristica"
        End Get
    End Property
    ''' <summary>
    ''' The first letter of the table name, "f", which matches the alias used in every SELECT below.
    ''' </summary>
    Private Shared ReadOnly Property prefijo() As String
        Get
            Return factura_caracteristica.tabla.Substring(0, 1)
        End Get
    End Property
    Private Shared ReadOnly Property lstColumnas As List(Of ModFunciones.dbCOLUMNS)
        Get
            Return modFunciones.dbTABLAS.lstColumnas(factura_caracteristica.tabla)
        End Get
    End Property
    ''' <summary>
    ''' Nothing for either filter is forwarded unchanged to dbTABLAS.misColumnas, together with a
    ''' fixed True.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return modFunciones.dbTABLAS.misColumnas(factura_caracteristica.tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    ''' <summary>
    ''' Column list placed into every SELECT, so the columns returned must include all the names
    ''' CargarFila reads.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.CAMPOS(factura_caracteristica.tabla)
        End Get
    End Property

#Region "Constructores"
    ''' <summary>
    ''' Sets the same defaults that CargarFila uses for NULL columns. 1900-01-01 stands for "no
    ''' date", and the string is converted to DateTime implicitly.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.inicio = "1900-01-01 00:00:00"
        Me.fin = "1900-01-01 00:00:00"
        Me.observacion_inicio = ""
        Me.observacion_fin = ""
        Me.baja = False
        Me.caracteristica_id = 0
        Me.factura_id = 0
        Me.usuario_inicio_id = 0
        Me.usuario_fin_id = 0
    End Sub

    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila. The clone gets its own adicional store and
    ''' resolves its associated objects again when they are first read.
    ''' </summary>
    Public Function Clone() As factura_caracteristica
        Dim nvalor As New factura_caracteristica
        With nvalor
            .id = id
            .inicio = inicio
            .fin = fin
            .observacion_inicio = observacion_inicio
            .observacion_fin = observacion_fin
            .baja = baja
            .caracteristica_id = caracteristica_id
            .factura_id = factura_id
            .usuario_inicio_id = usuario_inicio_id
            .usuario_fin_id = usuario_fin_id
            .EstadoFila = Me.EstadoFila
        End With
        Return nvalor
    End Function
#End Region

#Region "Select"
    ''' <summary>
    ''' Loads every row in the table. MySqlDataAdapter.Fill opens the connection if it is closed and
    ''' closes it again afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of factura_caracteristica)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of factura_caracteristica)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM factura_caracteristica f"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function
    ''' <summary>
    ''' Returns the links closed by a given user; an id of 0 matches rows stored with usuario_fin_id
    ''' = 0.
    ''' </summary>
    Public Shared Function FillListByUsuarioFin(ByVal usuario_fin_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_caracteristica)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of factura_caracteristica)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM factura_caracteristica f" & vbCrLf
                .CommandText &= "WHERE usuario_fin_id = ?usuario_fin_id"
                .Parameters.AddWithValue("?usuario_fin_id", usuario_fin_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function
    ''' <summary>
    ''' Lists all caracteristicas of one factura, or an empty list when it has none.
    ''' </summary>
    Public Shared Function fillListFactura(ByVal factura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_caracteristica)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of factura_caracteristica)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM factura_caracteristica f" & vbCrLf
                .CommandText &= "WHERE factura_id = ?factura_id"
                .Parameters.AddWithValue("?factura_id", factura_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function
    Public Shared Function FillListByUsuarioInicio(ByVal usuario_inicio_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of factura_caracteristica)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of factura_caracteristica)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM factura_caracteristica f" & vbCrLf
                .CommandText &= "WHERE usuario_inicio_id = ?usuario_inicio_id"
                .Parameters.AddWithValue("?usuario_inicio_id", usuario_inicio_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function
    ''' <summary>
    ''' Appends to Lista without clearing it, so the caller's list may already contain items.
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
    ''' Column by column, a DBNull falls back to the constructor's default (0, "", False or
    ''' 1900-01-01). Other values are converted implicitly, except the dates, which go through their
    ''' string form and DateTime.Parse.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As factura_caracteristica)
        If Not Fila("id") Is DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Not Fila("inicio") Is DBNull.Value Then
            O.inicio = DateTime.Parse(Fila("inicio").ToString)
        Else
            O.inicio = "1900-01-01 00:00:00"
        End If
        If Not Fila("fin") Is DBNull.Value Then
            O.fin = DateTime.Parse(Fila("fin").ToString)
        Else
            O.fin = "1900-01-01 00:00:00"
        End If
        If Not Fila("observacion_inicio") Is DBNull.Value Then
            O.observacion_inicio = Fila("observacion_inicio")
        Else
            O.observacion_inicio = ""
        End If
        If Not Fila("observacion_fin") Is DBNull.Value Then
            O.observacion_fin = Fila("observacion_fin")
        Else
            O.observacion_fin = ""
        End If
        If Not Fila("baja") Is DBNull.Value Then
            O.baja = Fila("baja")
        Else
            ' The integer 0 converts implicitly to False.
            O.baja = 0
        End If
        If Not Fila("caracteristica_id") Is DBNull.Value Then
            O.caracteristica_id = Fila("caracteristica_id")
        Else
            O.caracteristica_id = 0
        End If
        If Not Fila("factura_id") Is DBNull.Value Then
            O.factura_id = Fila("factura_id")
        Else
            O.factura_id = 0
        End If
        If Not Fila("usuario_inicio_id") Is DBNull.Value Then
            O.usuario_inicio_id = Fila("usuario_inicio_id")
        Else
            O.usuario_inicio_id = 0
        End If
        If Not Fila("usuario_fin_id") Is DBNull.Value Then
            O.usuario_fin_id = Fila("usuario_fin_id")
        Else
            O.usuario_fin_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Fills this instance in place from the first matching row. When no row matches, every field
    ''' keeps its current value, so the caller should check id afterwards.
    ''' </summary>
    Public Sub FillByfactura_caracteristica(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM factura_caracteristica f WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub

#End Region

#Region "INSERT - UPDATE"

    ''' <summary>
    ''' Stores whatever id dbTABLAS.Insert returns and passes it back to the caller.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, factura_caracteristica.tabla, _Conexion, _tran)
        Return id
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, factura_caracteristica.tabla, _Conexion, _tran)
    End Function
    ''' <summary>
    ''' Only a positive result replaces id. For example, with id 17 and a helper result of 0, id
    ''' stays 17 and 17 is returned.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim valor As Integer = dbTABLAS.InsertUpdate(Me, factura_caracteristica.tabla, _Conexion, _tran)
        If valor > 0 Then
            Me.id = valor
        End If
        Return id
    End Function
#End Region
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, factura_caracteristica.tabla, _Conexion, _tran)
    End Function
#Region "Adicionales"
    ''' <summary>
    ''' Each instance builds its own adicional bound to itself when the field initializer runs, and
    ''' the methods below delegate to it.
    ''' </summary>
    Private _adicional As New adicional(Me)
    Function getAdicional(nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
    Sub setAdicional(nombreAdicional As String, valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Sub setAdicional(nombreAdicional As String, valores As String())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Sub setAdicional(nombreAdicional As String, valor As Decimal)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Function hasAdicional(ByVal nombreAdicional As String, ByVal unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function
#End Region

    ''' <summary>
    ''' A link counts as finished as soon as a closing user is recorded, whatever the value of fin.
    ''' </summary>
    ReadOnly Property vFinalizada As Boolean
        Get
            Return usuario_fin_id > 0
        End Get
    End Property
    ''' <summary>
    ''' Builds an IN list from the ids, and an empty list returns without querying. factFCIds must
    ''' not be Nothing, because Count is read first.
    ''' </summary>
    Public Shared Function FillListByfacturaIds(ByVal factFCIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of factura_caracteristica)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of factura_caracteristica)
            If factFCIds.Count > 0 Then
                With cmd
                    Dim vIds As String
                    For Each Id As Integer In factFCIds
                        ' vIds starts as Nothing, and VB string concatenation treats it as empty;
                        ' for ids 3 and 7 this produces "3,7,".
                        vIds &= Id & ","
                    Next
                    ' Drops the trailing comma, so "3,7," becomes "3,7". The Count check above
                    ' guarantees there is at least one character to remove.
                    vIds = vIds.Remove(vIds.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM factura_caracteristica f" & vbCrLf
                    .CommandText &= " WHERE factura_id IN (" & vIds & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, lst)
                End With
            End If
            Return lst
        End Using
    End Function

End Class
