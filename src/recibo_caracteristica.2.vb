' Maps rows of the recibo_caracteristica table to objects and writes them back, using the shared
' dbTABLAS helpers for the column list and for insert, update and delete. The Fill functions all
' follow one path: build a SELECT over CAMPOS, fill a DataTable, then send each row through
' CargarLista and CargarFila, which turn nulls into the same defaults the constructor sets. The
' related caracteristica, recibo and usuario objects are loaded lazily on first read.
' Caracteristica and the two users come from the lists in ClsEnumerados.Instancia. Recibo instead
' queries the database through the session connection. A per-instance adicional object holds the
' extra named values reached through the get/set/has wrappers.
Imports modFunciones
Public Class recibo_caracteristica
    Public Property id As Integer
    Public Property inicio As Date
    Public Property fin As Date
    Public Property observacion_inicio As String
    Public Property observacion_fin As String
    Public Property baja As Boolean
    Public Property caracteristica_id As Integer
    Public Property recibo_id As Integer
    Public Property usuario_inicio_id As Integer
    Public Property usuario_fin_id As Integer

    ''' <summary>
    ''' EstadoFila
    ''' </summary>
    Public Property EstadoFila As Char



    ''' <summary>
    ''' Lazily resolves the caracteristica on first read. It starts with an empty caracteristica and
    ''' swaps in the ClsEnumerados list entry only when caracteristica_id is above zero and a match
    ''' exists. The result is kept in _Caracteristica, so changing caracteristica_id afterwards does
    ''' not refresh it. A failed lookup also leaves the empty object cached, and the lookup is never
    ''' retried.
    ''' </summary>
    Public Property Caracteristica As caracteristica
        Get
            If _Caracteristica Is Nothing Then
                _Caracteristica = New caracteristica
                If caracteristica_id > 0 Then
                    Dim BDlocal As caracteristica = ClsEnumerados.Instancia.lstCaracteristica.Find(Function(x) x.id = caracteristica_id)
                    If BDlocal IsNot Nothing Then
                        _Caracteristica = BDlocal
                    End If
                End If
            End If
            Return _Caracteristica
        End Get
        Set(value As caracteristica)
            _Caracteristica = value
        End Set
    End Property
    Private _Caracteristica As caracteristica
    ''' <summary>
    ''' Same lazy pattern as Caracteristica, keyed on usuario_inicio_id against the cached user
    ''' list. An id of 0 or an id not in the list yields a blank usuario that stays cached.
    ''' </summary>
    Public Property UsuarioInicio As usuario
        Get
            If _UsuarioInicio Is Nothing Then
                _UsuarioInicio = New usuario
                If usuario_inicio_id > 0 Then
                    Dim BDlocal As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_inicio_id)
                    If BDlocal IsNot Nothing Then
                        _UsuarioInicio = BDlocal
                    End If
                End If
            End If
            Return _UsuarioInicio
        End Get
        Set(value As usuario)
            _UsuarioInicio = value
        End Set
    End Property
    Private _UsuarioInicio As usuario
    ''' <summary>
    ''' Unlike the other related objects, this one hits the database. The first read with recibo_id
    ''' above zero runs FillByrecibo on the session connection; later reads reuse the cached
    ''' instance. _recibo_id is the backing field of the recibo_id auto-property.
    ''' </summary>
    Public Property Recibo As recibo
        Get
            If _Recibo Is Nothing Then
                _Recibo = New recibo
                If _recibo_id > 0 Then
                    _Recibo.FillByrecibo(_recibo_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Recibo
        End Get
        Set(value As recibo)
            _Recibo = value
        End Set
    End Property
    Private _Recibo As recibo
    ''' <summary>
    ''' Same lazy lookup as UsuarioInicio, but keyed on usuario_fin_id. It is separate from
    ''' vFinalizada, which only checks the id.
    ''' </summary>
    Public Property UsuarioFin As usuario
        Get
            If _UsuarioFin Is Nothing Then
                _UsuarioFin = New usuario
                If usuario_fin_id > 0 Then
                    Dim BDlocal As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_fin_id)
                    If BDlocal IsNot Nothing Then
                        _UsuarioFin = BDlocal
                    End If
                End If
            End If
            Return _UsuarioFin
        End Get
        Set(value As usuario)
            _UsuarioFin = value
        End Set
    End Property
    Private _UsuarioFin As usuario

    ''' <summary>
    ''' The table name every dbTABLAS call receives; renaming the table means changing only this
    ''' string.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "recibo_caracteristica"
        End Get
    End Property
    ''' <summary>
    ''' The first letter of the table name, here "r".
    ''' </summary>
    Private Shared ReadOnly Property prefijo As String
        Get
            Return tabla.Substring(0, 1)
        End Get
    End Property
    ''' <summary>
    ''' Column metadata for this table, looked up through dbTABLAS each time it is read rather than
    ''' stored here.
    ''' </summary>
    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.get_lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    ''' <summary>
    ''' The select-list text spliced into every SELECT below. CargarFila expects each column it
    ''' reads to appear in this list.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.get_CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Runs before the constructor body and passes this instance to adicional, so each object has
    ''' its own extra-value store from the start.
    ''' </summary>
    Private _adicional As New adicional(Me)

#Region " CONSTRUCTORES"

    ''' <summary>
    ''' The 1900-01-01 value marks "no date" and matches what CargarFila assigns for a null inicio
    ''' or fin. The string converts to Date through implicit conversion.
    ''' </summary>
    Public Sub New()
        id = 0
        inicio = "1900-01-01 00:00:00"
        fin = "1900-01-01 00:00:00"
        observacion_inicio = ""
        observacion_fin = ""
        baja = False
        caracteristica_id = 0
        recibo_id = 0
        usuario_inicio_id = 0
        usuario_fin_id = 0
    End Sub

    ''' <summary>
    ''' Devuelve una copia de este objeto
    ''' </summary>
    ''' <returns></returns>
    Public Function Clone() As recibo_caracteristica
        ' Copies only the stored columns and EstadoFila. The cached Caracteristica, Recibo and
        ' user objects, and the adicional values, are not copied. The clone resolves its related
        ' objects again on first read and starts with an empty adicional.
        Dim o As New recibo_caracteristica
        With o
            .id = Me.id
            .inicio = Me.inicio
            .fin = Me.fin
            .observacion_inicio = Me.observacion_inicio
            .observacion_fin = Me.observacion_fin
            .baja = Me.baja
            .caracteristica_id = Me.caracteristica_id
            .recibo_id = Me.recibo_id
            .usuario_inicio_id = Me.usuario_inicio_id
            .usuario_fin_id = Me.usuario_fin_id
            .EstadoFila = Me.EstadoFila
        End With
        Return o
    End Function


#End Region

#Region "FILLS"

    ''' <summary>
    ''' Carga una lista de objetos 
    ''' </summary>
    ''' <param name="_Conexion"></param>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of recibo_caracteristica)
        ' Loads every row of the table with no filter, including rows whose baja is True.
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of recibo_caracteristica)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM recibo_caracteristica f"
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
                Dim Tabla As New DataTable
                Da.Fill(Tabla)
                CargarLista(Tabla, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Carga la lista buscada por el valor del campo usuario_fin_id
    ''' </summary>
    ''' <param name="usuario_fin_id">Identificador del Usuario que hizo el fin</param>
    ''' <param name="_Conexion">Conexion Activa</param>
    Public Shared Function FillListByUsuarioFin(usuario_fin_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of recibo_caracteristica)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of recibo_caracteristica)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM recibo_caracteristica f" & vbCrLf
                ' MySQL Connector placeholders use the ?name form, so the value travels as a
                ' parameter rather than as text inside the SQL.
                .CommandText += "WHERE usuario_fin_id = ?usuario_fin_id"
                .Parameters.AddWithValue("?usuario_fin_id", usuario_fin_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
                Dim Tabla As New DataTable
                Da.Fill(Tabla)
                CargarLista(Tabla, Lista)
            End With
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Carga la lista buscada por el valor del campo recibo_id
    ''' </summary>
    ''' <param name="recibo_id">Identificador del recibo al cual pertenece la caracteristica</param>
    ''' <param name="_Conexion">Conexion Activa</param>
    Public Shared Function fillListrecibo(recibo_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of recibo_caracteristica)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of recibo_caracteristica)
            With Comm
                ' Same query shape as the other list loaders, filtered by the owning recibo.
                .CommandText = "SELECT " & CAMPOS & " FROM recibo_caracteristica r" & vbCrLf
                .CommandText += "WHERE recibo_id = ?recibo_id"
                .Parameters.AddWithValue("?recibo_id", recibo_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
                Dim Tabla As New DataTable
                Da.Fill(Tabla)
                CargarLista(Tabla, Lista)
            End With
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Carga la lista buscada por el valor del campo usuario_inicio_id
    ''' </summary>
    ''' <param name="usuario_inicio_id">Identificador del Usuario que hizo el inicio</param>
    ''' <param name="_Conexion">Conexion Activa</param>
    Public Shared Function FillListByUsuarioInicio(usuario_inicio_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of recibo_caracteristica)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of recibo_caracteristica)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM recibo_caracteristica f" & vbCrLf
                .CommandText += "WHERE usuario_inicio_id = ?usuario_inicio_id"
                .Parameters.AddWithValue("?usuario_inicio_id", usuario_inicio_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
                Dim Tabla As New DataTable
                Da.Fill(Tabla)
                CargarLista(Tabla, Lista)
            End With
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Appends to the list the caller passes in rather than replacing it. An empty table leaves the
    ''' list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of recibo_caracteristica))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New recibo_caracteristica
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies one row into O column by column. A DBNull becomes the constructor default: 0, "",
    ''' False, or the 1900-01-01 date. A column missing from the row throws instead of defaulting.
    ''' Dates are converted to text and parsed back, so the parse follows the current culture's date
    ''' format.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As recibo_caracteristica)
        If Fila.Item("id") IsNot DBNull.Value Then
            O.id = CInt(Fila.Item("id"))
        Else
            O.id = 0
        End If
        If Fila.Item("inicio") IsNot DBNull.Value Then
            O.inicio = Date.Parse(Fila.Item("inicio").ToString)
        Else
            O.inicio = "1900-01-01 00:00:00"
        End If
        If Fila.Item("fin") IsNot DBNull.Value Then
            O.fin = Date.Parse(Fila.Item("fin").ToString)
        Else
            O.fin = "1900-01-01 00:00:00"
        End If
        If Fila.Item("observacion_inicio") IsNot DBNull.Value Then
            O.observacion_inicio = CStr(Fila.Item("observacion_inicio"))
        Else
            O.observacion_inicio = ""
        End If
        If Fila.Item("observacion_fin") IsNot DBNull.Value Then
            O.observacion_fin = CStr(Fila.Item("observacion_fin"))
        Else
            O.observacion_fin = ""
        End If
        If Fila.Item("baja") IsNot DBNull.Value Then
            O.baja = CBool(Fila.Item("baja"))
        Else
            O.baja = False
        End If
        If Fila.Item("caracteristica_id") IsNot DBNull.Value Then
            O.caracteristica_id = CInt(Fila.Item("caracteristica_id"))
        Else
            O.caracteristica_id = 0
        End If
        If Fila.Item("recibo_id") IsNot DBNull.Value Then
            O.recibo_id = CInt(Fila.Item("recibo_id"))
        Else
            O.recibo_id = 0
        End If
        If Fila.Item("usuario_inicio_id") IsNot DBNull.Value Then
            O.usuario_inicio_id = CInt(Fila.Item("usuario_inicio_id"))
        Else
            O.usuario_inicio_id = 0
        End If
        If Fila.Item("usuario_fin_id") IsNot DBNull.Value Then
            O.usuario_fin_id = CInt(Fila.Item("usuario_fin_id"))
        Else
            O.usuario_fin_id = 0
        End If
    End Sub

#End Region

#Region "DATA"

    ''' <summary>
    ''' Carga un objeto segun su ID
    ''' </summary>
    ''' <param name="Id">Identificador del objeto</param>
    ''' <param name="_Conexion">Conexion activa</param>
    Public Sub FillByrecibo_caracteristica(Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM recibo_caracteristica r WHERE id=?id"
                .Connection = _Conexion
                ' The parameter is added as "id" while the SQL uses ?id.
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
                Dim Tabla As New DataTable
                Da.Fill(Tabla)
                ' When no row matches, the instance keeps its current values, so callers cannot
                ' tell "not found" from success except by checking id.
                If Tabla.Rows.Count > 0 Then
                    CargarFila(Tabla.Rows.Item(0), Me)
                End If
            End With
        End Using
    End Sub

    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        ' Overwrites id with whatever dbTABLAS.Insert returns. The caller and this object then
        ' hold the same new key.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Guarda los datos de la instancia en la base de datos, 
    ''' realiza Insert si la propiedad Id es menor o igual a cero, en caso contrario realiza Update 
    ''' </summary>
    ''' <returns>En caso de realizar Insert (Id=0) se asignara a Id el Identificador del elemento insertado</returns>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        ' Keeps the current id unless the helper returns a positive value. For example, with id =
        ' 15 and an update that returns 0, id stays 15 and 15 is returned; after an insert that
        ' returns 42, id becomes 42.
        Dim rId As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If rId > 0 Then id = rId
        Return id
    End Function

    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

#End Region

#Region "ADICIONALES"

    ''' <summary>
    ''' All extra-value access delegates to the per-instance adicional created at construction.
    ''' </summary>
    Public Function getAdicional(ByVal nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function

    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub

    ''' <summary>
    ''' The overloads differ only in the value type given to adicional: text, an array of text, or a
    ''' Decimal.
    ''' </summary>
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores As String())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub

    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As Decimal)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub

    ''' <summary>
    ''' Tells whether the named extra value contains unValor; the check itself is done by adicional.
    ''' </summary>
    Public Function hasAdicional(ByVal nombreAdicional As String, unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function

#End Region

    ''' <summary>
    ''' A record counts as finished as soon as a closing user is set. The fin date and baja play no
    ''' part.
    ''' </summary>
    Public ReadOnly Property vFinalizada As Boolean
        Get
            Return usuario_fin_id > 0
        End Get
    End Property

    ''' <summary>
    ''' Carga la lista buscada por Id del recibo
    ''' </summary>
    ''' <param name="RecRCIds">Identificadores de los recibos</param>
    ''' <param name="_Conexion">Conexion activa</param>
    Public Shared Function FillListByreciboIds(RecRCIds As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of recibo_caracteristica)
        ' Loads the rows for several recibos in one query. An empty id list returns an empty list
        ' without touching the database, because "IN ()" would be invalid SQL.
        Using Comm As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of recibo_caracteristica)
            If RecRCIds.Count > 0 Then
                With Comm
                    ' Starts as Nothing; VB string concatenation treats Nothing as empty, so the
                    ' first append works. For {3, 7, 9} the loop builds "3,7,9,".
                    Dim Ids As String
                    For Each i As Integer In RecRCIds
                        Ids += i & ","
                    Next
                    ' Drops the trailing comma, turning "3,7,9," into "3,7,9".
                    Ids = Ids.Remove(Ids.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM recibo_caracteristica f" & vbCrLf
                    ' The ids are joined straight into the SQL rather than passed as parameters;
                    ' the list holds only Integers.
                    .CommandText += " WHERE recibo_id IN (" & Ids & ")"
                    .Connection = _Conexion
                    Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comm)
                    Dim Tabla As New DataTable
                    Da.Fill(Tabla)
                    CargarLista(Tabla, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

End Class
