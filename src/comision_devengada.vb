' Maps rows of the comision_devengada table to objects and back. Each Fill function runs a SELECT
' built from CAMPOS under the alias cd and fills a DataTable through a MySqlDataAdapter.
' CargarLista then turns each row into a new object through CargarFila. Column mapping,
' construction defaults, cloning and every write are handed to dbTABLAS with the table name, so
' the column definitions held there decide what is read and written. The related proceso, usuario
' and comision objects are resolved lazily on first read and cached in private fields.
Imports MySql.Data.MySqlClient

Public Class comision_devengada

    Public Property id As Integer
    Public Property fecha As Date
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
    ''' _DevengadoProceso and _Proceso cache the loaded proceso objects. Once filled, later changes
    ''' to proceso_id or devengado_proceso_id have no effect until the property is assigned again,
    ''' for example with Nothing.
    ''' </summary>
    Private _DevengadoProceso As proceso
    Private _Proceso As proceso
    Public Property Proceso As proceso
        Get
            ' Queries the database only on the first read, through the session connection from
            ' ClsVariablesSesion. A proceso_id of 0 or less yields an empty proceso without any
            ' query, so the getter never returns Nothing.
            If _Proceso Is Nothing Then
                _Proceso = New proceso
                If proceso_id > 0 Then
                    _Proceso.FillByproceso(proceso_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Proceso
        End Get
        Set(value As proceso)
            _Proceso = value
        End Set
    End Property


    Public Property DevengadoProceso As proceso
        Get
            ' Same lazy pattern as Proceso but keyed by devengado_proceso_id, so one row can point
            ' at two different proceso records.
            If _DevengadoProceso Is Nothing Then
                _DevengadoProceso = New proceso
                If devengado_proceso_id > 0 Then
                    _DevengadoProceso.FillByproceso(devengado_proceso_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _DevengadoProceso
        End Get
        Set(value As proceso)
            _DevengadoProceso = value
        End Set
    End Property

    ''' <summary>
    ''' Cached after the first read, so changing usuario_id later does not change the returned
    ''' usuario unless the property is assigned again.
    ''' </summary>
    Private _Usuario As usuario
    Public Property Usuario As usuario
        Get
            ' Users come from the in-memory list in ClsEnumerados, not the database. An id missing
            ' from that list, or an id of 0 or less, gives an empty usuario.
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If usuario_id > 0 Then
                    ' FirstOrDefault gives Nothing on no match, and If then falls back to the
                    ' empty instance created just above.
                    _Usuario = If(ClsEnumerados.Instancia.lst_Usuario.FirstOrDefault(Function(u) u.id = _usuario_id), _Usuario)
                End If
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property

    ''' <summary>
    ''' Cached like _Usuario, so reassigning comision_id after the first read has no effect on this
    ''' value.
    ''' </summary>
    Private _comision As comision
    Public Property Comision As comision
        Get
            ' Same rule as Usuario: an id missing from lstComision, or an id of 0 or less,
            ' gives an empty comision.
            If _comision Is Nothing Then
                _comision = New comision
                If comision_id > 0 Then
                    _comision = If(ClsEnumerados.Instancia.lstComision.FirstOrDefault(Function(c) c.id = _comision_id), _comision)
                End If
            End If
            Return _comision
        End Get
        Set(value As comision)
            _comision = value
        End Set
    End Property

    ''' <summary>
    ''' Table name passed to every dbTABLAS call. It has to name the same table that the SQL text of
    ''' the Fill functions reads from.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "comision_devengada"
        End Get
    End Property

    ''' <summary>
    ''' Alias used in every query here (FROM comision_devengada cd). CAMPOS rewrites the column
    ''' prefixes to this alias.
    ''' </summary>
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

    ''' <summary>
    ''' Forwards the optional primary-key and auto-increment filters unchanged to
    ''' dbTABLAS.misColumnas for this table.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    Protected Shared ReadOnly Property CAMPOS As String
        Get
            ' Swaps the prefix that dbTABLAS reports for this table for cd, so that each qualified
            ' column in the list matches the alias in the FROM clauses below.
            Return dbTABLAS.CAMPOS(tabla).Replace(dbTABLAS.Prefijo(tabla) & ".", prefijo & ".")
        End Get
    End Property

    Public Sub New()
        ' Hands the new instance to dbTABLAS.Nuevo with the table name, so any initial property
        ' values come from there.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As comision_devengada
        Dim NewObj As New comision_devengada
        ' The copy is a separate instance, filled by dbTABLAS.Clone from this one.
        dbTABLAS.Clone(Me, tabla, NewObj)
        Return NewObj
    End Function

    ''' <summary>
    ''' Reads the whole table with no filter. MySqlDataAdapter.Fill opens a closed connection and
    ''' closes it again afterwards, so the connection may be passed in closed.
    ''' </summary>
    Public Overloads Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of comision_devengada)
        Using Comando As New MySqlCommand
            Dim Lista = New List(Of comision_devengada)
            Comando.CommandText = "SELECT " & CAMPOS &
                                    " FROM comision_devengada cd"
            Comando.Connection = _Conexion
            Dim Adapter As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Adapter.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns every row whose proceso_id equals the argument, sent as a parameter. No match gives
    ''' an empty list.
    ''' </summary>
    Public Overloads Shared Function FillListByProceso(proceso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comision_devengada)
        Using Comando As New MySqlCommand
            Dim Lista = New List(Of comision_devengada)
            Comando.CommandText = "SELECT " & CAMPOS &
                                    " FROM comision_devengada cd" & vbCrLf &
                                    "WHERE proceso_id = ?proceso_id"
            Comando.Parameters.AddWithValue("?proceso_id", proceso_id)

            Comando.Connection = _Conexion
            Dim Adapter As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Adapter.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Same as FillListByProceso but matches devengado_proceso_id, the second proceso reference on
    ''' the row.
    ''' </summary>
    Public Overloads Shared Function FillListByDevengadoProceso(devengado_proceso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comision_devengada)
        Using Comando As New MySqlCommand
            Dim Lista = New List(Of comision_devengada)
            Comando.CommandText = "SELECT " & CAMPOS &
                                    " FROM comision_devengada cd" & vbCrLf &
                                    "WHERE devengado_proceso_id = ?devengado_proceso_id"
            Comando.Parameters.AddWithValue("?devengado_proceso_id", devengado_proceso_id)

            Comando.Connection = _Conexion
            Dim Adapter As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Adapter.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' The argument is matched against the comision_id column, so this returns every accrued row of
    ''' one commission.
    ''' </summary>
    Public Overloads Shared Function FillListByUsuario_id(comision_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comision_devengada)
        Using Comando As New MySqlCommand
            Dim Lista = New List(Of comision_devengada)
            Comando.CommandText = "SELECT " & CAMPOS &
                                    " FROM comision_devengada cd" & vbCrLf &
                                    "WHERE comision_id = ?comision_id"
            Comando.Parameters.AddWithValue("?comision_id", comision_id)

            Comando.Connection = _Conexion
            Dim Adapter As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Adapter.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Public Overloads Shared Function FillListByParameters(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date,
                                                         Optional proceso_id As Integer = 0, Optional usuario_id As Integer = 0) As List(Of comision_devengada)
        Using Comando As New MySqlCommand
            Dim Lista = New List(Of comision_devengada)
            ' DATE() on both sides drops the time of day, and BETWEEN is inclusive. With desde and
            ' hasta on the same day, every row of that day is returned whatever its time.
            Comando.CommandText = "SELECT " & CAMPOS &
                                    " FROM comision_devengada cd" & vbCrLf &
                                    " WHERE (DATE(cd.fecha) BETWEEN DATE(?desde) AND DATE(?hasta)) "
            Comando.Parameters.AddWithValue("?desde", desde)
            Comando.Parameters.AddWithValue("?hasta", hasta)

            ' Optional filters are appended only for positive ids, each with its own parameter.
            ' The defaults of 0 leave the query filtered by date alone.
            If proceso_id > 0 Then
                Comando.CommandText &= " AND cd.proceso_id = ?proceso_id "
                Comando.Parameters.AddWithValue("?proceso_id", proceso_id)
            End If
            If usuario_id > 0 Then
                Comando.CommandText &= " AND cd.usuario_id = ?usuario_id "
                Comando.Parameters.AddWithValue("?usuario_id", usuario_id)
            End If

            Comando.Connection = _Conexion
            Dim Adapter As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Adapter.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Appends to the list passed in rather than replacing it, so any existing items are kept. An
    ''' empty table leaves the list unchanged.
    ''' </summary>
    Public Overloads Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of comision_devengada))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim Obj As New comision_devengada
                ' CargarFila is an instance method, but it fills the object passed as O, which
                ' here is the same new object.
                Obj.CargarFila(Fila, Obj)
                Lista.Add(Obj)
            Next
        End If
    End Sub

    Public Overloads Sub CargarFila(ByRef Fila As DataRow, ByRef O As comision_devengada)
        ' dbTABLAS matches the row's columns to this object's properties using the table name.
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Loads the row with the given id into this instance. When no row matches, the object keeps
    ''' its current values and no error is raised.
    ''' </summary>
    Public Overloads Sub FillBycomision_devengada(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comando As New MySqlCommand
            Comando.CommandText = "SELECT " & CAMPOS &
                                    " FROM comision_devengada cd WHERE id=?id"
            Comando.Connection = _Conexion
            Comando.Parameters.AddWithValue("id", Id)

            Dim Adapter As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            Adapter.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    Public Overloads Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' Stores the value returned by dbTABLAS.Insert in id and returns that same value.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    ''' <summary>
    ''' Like Insert and Delete, passes the optional transaction straight to dbTABLAS, so the caller
    ''' decides whether the write belongs to a larger unit of work.
    ''' </summary>
    Public Overloads Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Overloads Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim LastInsert = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' Only a positive result replaces id. Otherwise the current id is kept and returned, so a
        ' result of 0 from dbTABLAS still returns the object's existing id.
        If LastInsert > 0 Then
            id = LastInsert
        End If
        Return id
    End Function

    Public Overloads Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

#Region "Funciones Adicionales"
    Public ReadOnly Property v_NombreComision As String
        Get
            ' Reads through the lazy Comision property, which never returns Nothing. A missing
            ' comision gives the nombre of an empty comision object.
            Return Comision.nombre
        End Get
    End Property

    Public ReadOnly Property v_Valor As String
        Get
            ' Same path as v_NombreComision: an unknown comision_id yields the v_TipoValor of an
            ' empty comision.
            Return Comision.v_TipoValor
        End Get
    End Property

    Public ReadOnly Property v_Vendedor As String
        Get
            ' Same for Usuario: an unknown usuario_id yields the vAyN of an empty usuario.
            Return Usuario.vAyN
        End Get
    End Property

    Public Overloads Shared Function FillListByProcesoIds(ProcesoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of comision_devengada)
        Using Comando As New MySqlCommand
            Dim Lista = New List(Of comision_devengada)

            ' An empty ID list skips the query and returns an empty list, which also means no
            ' empty IN () clause is ever sent.
            If ProcesoIDs.Count > 0 Then
                With Comando
                    Dim ProcesoIdsstr As String
                    For Each ProcesoID As Integer In ProcesoIDs
                        ' Builds the IN list as text. For the ids 3 and 7 the loop produces
                        ' "3,7,".
                        ProcesoIdsstr &= ProcesoID & ","
                    Next
                    ' Trims the last comma, so "3,7," becomes "3,7". The list is non-empty here,
                    ' so there is always a trailing comma to remove.
                    ProcesoIdsstr = ProcesoIdsstr.Remove(ProcesoIdsstr.Length - 1)   'Quitar coma final

                    .CommandText = "Select " & CAMPOS & vbCrLf &
                            " FROM comision_devengada cd " & vbCrLf &
                            " WHERE proceso_id In (" & ProcesoIdsstr & ")"
                    .Connection = _Conexion
                    Dim Adapter As New MySqlDataAdapter(Comando)
                    Dim Dt As New DataTable
                    Adapter.Fill(Dt)
                    CargarLista(Dt, Lista)

                End With
            End If

            Return Lista
        End Using
    End Function

#End Region

End Class
