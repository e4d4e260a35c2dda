' Maps rows of the comision_devengada table to objects and back, leaving column handling, row
' loading and all writes to dbTABLAS keyed by the table name. The shared FillList methods each
' build a SELECT over the alias cd, fill a DataTable and pass it to CargarLista, which creates one
' object per row through CargarFila. Related proceso, usuario and comision objects are resolved
' lazily on first read. Processes are queried through the session connection, while users and
' commissions come from the in-memory lists in ClsEnumerados. The v_ properties read through those
' lazy properties for display.
Imports MySql.Data.MySqlClient
Imports modFunciones
Public Class comision_devengada
    Public Property id As Integer
    Public Property fecha As DateTime
    Public Property importe As Decimal
    Public Property total_calculo As Decimal
    Public Property comision_id As Integer
    Public Property rubro_id As Integer
    Public Property servicio_id As Integer
    Public Property usuario_id As Integer
    Public Property proceso_id As Integer
    Public Property devengado_proceso_id As Integer
	Public Property EstadoFila As Char
    ''' <summary>
    ''' Backing field for DevengadoProceso; it stays Nothing until the first read, then holds the
    ''' loaded or empty proceso for the life of the object.
    ''' </summary>
    Private _DevengadoProceso As proceso
    Private _Proceso As proceso
    ''' <summary>
    ''' Loaded once on first read with the session connection and then cached, so a later change to
    ''' proceso_id doesn't reload it. When proceso_id is zero or below, no query runs and an empty
    ''' proceso is returned. Assigning a value replaces the cache without changing proceso_id.
    ''' </summary>
    Public Property Proceso As proceso
        Get
            If _Proceso Is Nothing Then
                _Proceso = New proceso
                If _proceso_id > 0 Then _Proceso.FillByproceso(_proceso_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Proceso
        End Get
        Set(value As proceso)
            _Proceso = value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy pattern as Proceso but keyed by devengado_proceso_id, so one record can point to
    ''' two different processes.
    ''' </summary>
    Public Property DevengadoProceso As proceso
        Get
            If _DevengadoProceso Is Nothing Then
                _DevengadoProceso = New proceso
                If _devengado_proceso_id > 0 Then _DevengadoProceso.FillByproceso(_devengado_proceso_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _DevengadoProceso
        End Get
        Set(value As proceso)
            _DevengadoProceso = value
        End Set
    End Property
    Private _Usuario As usuario
    ''' <summary>
    ''' Taken from the in-memory user list, not from the database. If no user in that list has
    ''' usuario_id, the empty usuario is kept.
    ''' </summary>
    Public Property Usuario() As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                ' The two-argument If returns the LINQ match when there is one, and otherwise
                ' falls back to the empty usuario created just above; either result is cached, so
                ' later reads don't search the list again.
                If _usuario_id > 0 Then _Usuario = If((From u As usuario In ClsEnumerados.Instancia.lst_Usuario Where u.id = Me._usuario_id).FirstOrDefault, _Usuario)
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property

    Private _comision As comision
    ''' <summary>
    ''' Same as Usuario but from the cached commission list. A comision_id missing from lstComision
    ''' keeps the empty comision.
    ''' </summary>
    Public Property Comision() As comision
        Get
            If _comision Is Nothing Then
                _comision = New comision
                If _comision_id > 0 Then _comision = If((From c In ClsEnumerados.Instancia.lstComision Where c.id = Me._comision_id).FirstOrDefault, _comision)
            End If
            Return _comision
        End Get
        Set(value As comision)
            _comision = value
        End Set
    End Property


    Private Shared ReadOnly Property tabla As String
        Get
            Return "comision_devengada"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return "cd"
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    ''' <summary>
    ''' Requalifies every column from the table's registered prefix to cd, since every query in this
    ''' class aliases the table as cd; for example, a column given as prefix.importe comes out as
    ''' cd.importe. Without this the SELECT list would name an alias that isn't in the FROM clause.
    ''' </summary>
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla).Replace($"{dbTABLAS.prefijo(tabla)}.", $"{prefijo}.")
        End Get
    End Property
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    Public Function Clone() As comision_devengada
        Dim duplicado As New comision_devengada
        dbTABLAS.Clone(Me, tabla, duplicado)
        Return duplicado
    End Function
    ''' <summary>
    ''' Returns every row with no filter; an empty table yields an empty list, never Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of comision_devengada)
        Using comm As New MySqlCommand
            Dim lista As New List(Of comision_devengada)
            With comm
                .CommandText = $"SELECT {CAMPOS} FROM comision_devengada cd"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function
    Public Shared Function FillListByProceso(ByVal proceso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comision_devengada)
        Using comm As New MySqlCommand
            Dim lista As New List(Of comision_devengada)
            With comm
                ' The literal ends in a line break so the WHERE appended next stays separated from
                ' the alias cd.
                .CommandText = $"SELECT {CAMPOS} FROM comision_devengada cd
"
                .CommandText &= $"WHERE proceso_id = ?proceso_id"
                .Parameters.AddWithValue("?proceso_id", proceso_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function
    Public Shared Function FillListByDevengadoProceso(ByVal devengado_proceso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comision_devengada)
        Using comm As New MySqlCommand
            Dim lista As New List(Of comision_devengada)
            With comm
                ' Same line-break separation as in FillListByProceso.
                .CommandText = $"SELECT {CAMPOS} FROM comision_devengada cd
"
                .CommandText &= $"WHERE devengado_proceso_id = ?devengado_proceso_id"
                .Parameters.AddWithValue("?devengado_proceso_id", devengado_proceso_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function
    ''' <summary>
    ''' The argument is bound to ?comision_id and matched against the comision_id column, whatever
    ''' the method name says.
    ''' </summary>
    Public Shared Function FillListByUsuario_id(ByVal comision_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comision_devengada)
        Using comm As New MySqlCommand
            Dim lista As New List(Of comision_devengada)
            With comm
                .CommandText = $"SELECT {CAMPOS} FROM comision_devengada cd
"
                .CommandText &= $"WHERE comision_id = ?comision_id"
                .Parameters.AddWithValue("?comision_id", comision_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function
    ''' <summary>
    ''' Both ends of the range are inclusive and are compared by calendar day only, because DATE()
    ''' drops the time on both sides: a row stamped late in the evening of the hasta day still
    ''' matches. A proceso_id or usuario_id of zero or below adds no condition, so passing only the
    ''' dates returns every record in the range.
    ''' </summary>
    Public Shared Function FillListByParameters(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, Optional proceso_id As Integer = 0, Optional usuario_id As Integer = 0) As List(Of comision_devengada)
        Using comm As New MySqlCommand
            Dim lista As New List(Of comision_devengada)
            With comm
                .CommandText = $"SELECT {CAMPOS} FROM comision_devengada cd
"
                .CommandText &= $" WHERE (DATE(cd.fecha) BETWEEN DATE(?desde) AND DATE(?hasta)) "
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)
                If proceso_id > 0 Then
                    ' Each optional condition starts with a space so it never fuses with the text
                    ' already in CommandText.
                    .CommandText &= $" AND cd.proceso_id = ?proceso_id "
                    .Parameters.AddWithValue("?proceso_id", proceso_id)
                End If
                If usuario_id > 0 Then
                    .CommandText &= $" AND cd.usuario_id = ?usuario_id "
                    .Parameters.AddWithValue("?usuario_id", usuario_id)
                End If
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list it is given without clearing it, so two calls with the same list
    ''' accumulate rows; an empty DataTable leaves the list unchanged.
    ''' </summary>
    Public Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of comision_devengada))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim o As New comision_devengada
                o.CargarFila(Fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Fills the object passed as O, which need not be Me; CargarLista passes the fresh object as
    ''' both receiver and target.
    ''' </summary>
    Public Sub CargarFila(ByRef Fila As DataRow, ByRef O As comision_devengada)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    ''' <summary>
    ''' When no row has this id, the object is left as it was and no error is raised.
    ''' </summary>
    Public Sub FillBycomision_devengada(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using comm As New MySqlCommand
            With comm
                .CommandText = $"SELECT {CAMPOS} FROM comision_devengada cd WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)

                Dim da As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub
    ''' <summary>
    ''' The id returned by dbTABLAS is stored in the object before being returned, so the object
    ''' carries its new key afterwards.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    ''' <summary>
    ''' The object's id is overwritten only when dbTABLAS reports a positive value; otherwise the
    ''' current id is kept and returned.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim insertId = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If insertId > 0 Then id = insertId
        Return id
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
    ''' <summary>
    ''' These display properties go through the lazy Comision and Usuario properties, so the first
    ''' read may search the cached lists, and a missing id yields the values of an empty object.
    ''' </summary>
    Public ReadOnly Property v_NombreComision() As String
        Get
            Return Comision.nombre
        End Get
    End Property
    Public ReadOnly Property v_Valor() As String
        Get
            Return Comision.v_TipoValor
        End Get
    End Property
    Public ReadOnly Property v_Vendedor() As String
        Get
            Return Usuario.vAyN
        End Get
    End Property
    ''' <summary>
    ''' The IDs are joined into the IN list as plain integers: for 4, 7 and 9 the loop builds
    ''' "4,7,9," and Remove drops the trailing comma. The Count check avoids Remove(-1) on an empty
    ''' string and an empty IN (), and returns an empty list instead.
    ''' </summary>
    Public Shared Function FillListByProcesoIds(ProcesoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of comision_devengada)
        Using comm As New MySqlCommand
            Dim lista As New List(Of comision_devengada)
            If ProcesoIDs.Count > 0 Then
                With comm
                    Dim SProcesoIDs As String = ""
                    For Each ProcesoID In ProcesoIDs
                        SProcesoIDs &= ProcesoID & ","
                    Next
                    SProcesoIDs = SProcesoIDs.Remove(SProcesoIDs.Length - 1)
                    .CommandText = "Select " & CAMPOS & vbCrLf &
                        " FROM comision_devengada cd " & vbCrLf &
                        " WHERE proceso_id In (" & SProcesoIDs & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(comm)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, lista)
                End With
            End If
            Return lista
        End Using
    End Function
End Class
