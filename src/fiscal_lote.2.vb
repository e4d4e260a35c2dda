' Represents one fiscal batch row of the fiscal_lote table and the queries that load, number and
' save batches over MySQL. Static Fill methods build a command, fill a DataTable and pass it
' through CargarLista and CargarFila, which hand each row to dbTABLAS to populate a fresh
' instance. Related records (fiscal device, user, cash operation, batch lines) load lazily on
' first read through the session connection and stay cached afterwards. The v_ properties derive
' display values from those cached relations. Insert and InsertUpdate may take the cash operation
' id from the current session before dbTABLAS writes the row.
Imports MySql.Data.MySqlClient
Imports modFunciones
Public Class fiscal_lote
    Public Property id As Integer
    Public Property fecha_apertura As DateTime
    Public Property fecha_cierre As DateTime
    Public Property nro_lote As Integer
    Public Property usuario_id As Integer
    Public Property fiscal_id As Integer
    Public Property caja_operacion_id As Integer
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Backing caches for the lazy relation properties; Nothing means not yet loaded, and a setter
    ''' can replace them directly.
    ''' </summary>
    Private _Fiscal As fiscal
    Private _Usuario As usuario
    Private _CajaOperacion As caja_operacion
    Private _lst_FiscalLoteLinea As List(Of fiscal_lote_linea)

    Public Property Fiscal As fiscal
        Get
            ' Loads only on the first read. With fiscal_id 0 it returns an empty fiscal instead of
            ' Nothing, so callers such as v_Fiscal need no null check. Changing fiscal_id after
            ' the first read does not reload the cache.
            If _Fiscal Is Nothing Then
                _Fiscal = New fiscal
                If _fiscal_id > 0 Then
                    _Fiscal.FillByfiscal(_fiscal_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Fiscal
        End Get
        Set(value As fiscal)
            _Fiscal = value
        End Set
    End Property

    Public Property Usuario As usuario
        Get
            ' Same lazy pattern as Fiscal: an empty usuario is returned when usuario_id is 0, and
            ' the loaded value is kept for later reads.
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If _usuario_id > 0 Then
                    _Usuario.FillByUsuario(_usuario_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property

    Public Property CajaOperacion As caja_operacion
        Get
            ' Lazy load of the cash operation. An unsaved caja_operacion_id of 0 yields an empty
            ' caja_operacion.
            If _CajaOperacion Is Nothing Then
                _CajaOperacion = New caja_operacion
                If caja_operacion_id > 0 Then
                    _CajaOperacion.FillBycaja_operacion(caja_operacion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _CajaOperacion
        End Get
        Set(value As caja_operacion)
            _CajaOperacion = value
        End Set
    End Property

    ' ''LISTAS
    Public Property lst_FiscalLoteLinea As List(Of fiscal_lote_linea)
        Get
            ' The lines are queried by this batch's id, so a batch that has not been inserted (id
            ' 0) gets an empty list. The fetched list is cached, and lines added in the database
            ' later are not seen until the property is set again.
            If _lst_FiscalLoteLinea Is Nothing Then
                _lst_FiscalLoteLinea = New List(Of fiscal_lote_linea)
                If _id > 0 Then
                    _lst_FiscalLoteLinea = modEntities.fiscal_lote_linea.FillListByFiscalLote(_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_FiscalLoteLinea
        End Get
        Set(value As List(Of fiscal_lote_linea))
            _lst_FiscalLoteLinea = value
        End Set
    End Property

    ''' <summary>
    ''' Single table name shared by every dbTABLAS call in the class.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "fiscal_lote"
        End Get
    End Property

    Private Shared ReadOnly Property prefijo As String
        Get
            ' Yields "f", the same letter used as the table alias in every SELECT below.
            Return tabla.Substring(0, 1)
        End Get
    End Property

    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Forwards the optional key and auto-increment flags unchanged to dbTABLAS, always adding True
    ''' as the last argument.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing,
                                                   Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    ''' <summary>
    ''' Column list placed after SELECT in every query of this class, so a row read here carries the
    ''' columns CargarFila expects.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' The constructor hands the new instance to dbTABLAS with the table name, so even rows
        ' loaded through CargarLista start from that state before CargarFila fills them.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As fiscal_lote
        Dim O As New fiscal_lote
        ' The copy is made by dbTABLAS into a new instance. The lazy caches are private fields and
        ' are not assigned here, so the clone reloads its relations on first read.
        dbTABLAS.Clone(Me, tabla, O)
        Return O
    End Function
    ''' <summary>
    ''' Reads every batch in the table with no filter.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of fiscal_lote)
        Using comm As New MySqlCommand
            Dim Lista = New List(Of fiscal_lote)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM fiscal_lote f"
                .Connection = _Conexion
                Dim Dt As New DataTable
                Dim Da As New MySqlDataAdapter(comm)
                Da.Fill(Dt)

                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Batches for one fiscal device. The id is bound as a parameter, not concatenated into the
    ''' SQL.
    ''' </summary>
    Public Shared Function FillListByFiscal(fiscal_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of fiscal_lote)
        Using comm As New MySqlCommand
            Dim Lista = New List(Of fiscal_lote)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM fiscal_lote f" & vbCrLf
                .CommandText += "WHERE fiscal_id = ?fiscal_id"
                .Parameters.AddWithValue("?fiscal_id", fiscal_id)
                .Connection = _Conexion
                Dim Dt As New DataTable
                Dim Da As New MySqlDataAdapter(comm)
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByUsuario(usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of fiscal_lote)
        Using comm As New MySqlCommand
            Dim Lista = New List(Of fiscal_lote)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM fiscal_lote f" & vbCrLf
                .CommandText += "WHERE usuario_id = ?usuario_id"
                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion
                Dim Dt As New DataTable
                Dim Da As New MySqlDataAdapter(comm)
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Each DataRow becomes a new fiscal_lote in table order. An empty table leaves Lista
    ''' unchanged, so callers get an empty list rather than Nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of fiscal_lote))
        If Dt.Rows.Count > 0 Then
            For Each fila As DataRow In Dt.Rows
                Dim o As New fiscal_lote
                CargarFila(fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As fiscal_lote)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    ''' <summary>
    ''' Loads this same instance from the row with the given id. When no row matches, the object
    ''' keeps its current values, so callers cannot tell a miss from a hit by the return.
    ''' </summary>
    Public Sub FillByfiscal_lote(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using comm As New MySqlCommand
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM fiscal_lote f WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim DT As New DataTable
                Dim Da As New MySqlDataAdapter(comm)
                Da.Fill(DT)
                If DT.Rows.Count > 0 Then
                    CargarFila(DT.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' A new batch with no cash operation is tied to the session's current one, but only when
        ' the session user has a valid cash register. Otherwise it is saved with 0.
        If caja_operacion_id = 0 AndAlso ClsVariablesSesion.Instancia.Usuario.CajaValida Then
            caja_operacion_id = ClsVariablesSesion.Instancia.CajaOperacion.id
        End If
        ' The id returned by dbTABLAS is stored on the object, so later Update, Delete and
        ' lst_FiscalLoteLinea use it.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The id = 0 test limits the session cash-operation default to rows that are about to be
        ' created. Existing rows keep whatever value they had.
        If id = 0 AndAlso caja_operacion_id = 0 AndAlso ClsVariablesSesion.Instancia.Usuario.CajaValida Then
            caja_operacion_id = ClsVariablesSesion.Instancia.CajaOperacion.id
        End If
        Dim resul As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' A result of 0 or less leaves the previous id in place, and that id is what the method
        ' returns.
        If resul > 0 Then
            id = resul
        End If
        Return id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    Public ReadOnly Property v_Fiscal As String
        Get
            Return Fiscal.nombre
        End Get
    End Property
    Public ReadOnly Property v_Total As Decimal
        Get
            ' Reading this loads all lines and, through each line's Factura, its invoice total.
            ' The sum of an empty list is 0.
            Return lst_FiscalLoteLinea.Sum(Function(x) x.Factura.v_TotalFactura)
        End Get
    End Property
    Public ReadOnly Property v_Usuario_AyN As String
        Get
            Return Usuario.vAyN
        End Get
    End Property
    Public ReadOnly Property v_Fecha_cierre As String
        Get
            ' The date 1900-01-01 00:00:00 is treated as "no closing date" and shown as an empty
            ' string. Any other value is formatted as the short date plus the short time.
            If fecha_cierre <> CDate("1900-01-01 00:00:00") Then
                Return fecha_cierre.ToShortDateString & " " & fecha_cierre.ToShortTimeString
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property vDocumentosFiscales As Integer
        Get
            Dim l = lst_FiscalLoteLinea
            ' Counts only lines whose invoice tipo is "A", "B" or "C". For example, invoice types
            ' A, B, X and C give 3.
            Dim cantidad = l.Where(Function(x) {"A", "B", "C"}.Contains(x.Factura.tipo)).Count
            If IsNumeric(cantidad) Then
                Return cantidad
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Next batch number for one fiscal device within one point of sale. If the highest nro_lote is
    ''' 41 it returns 42. With no batches, MAX is NULL and IFNULL yields 1. The query always uses
    ''' the session connection.
    ''' </summary>
    Public Shared Function ReturnLastNro(pto_vta_id As Integer, FiscalID As Integer) As Integer
        Using comm As New MySqlCommand
            With comm
                .Connection = ClsVariablesSesion.Instancia.getConn
                .CommandText = "SELECT IFNULL(MAX(nro_lote)+1,1) AS nuevo" & vbCrLf &
                    " FROM fiscal_lote fl JOIN fiscal f ON f.id=fl.fiscal_id " & vbCrLf &
                    " WHERE f.pto_vta_id=?pto_vta_id AND f.id=?id"
                .Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
                .Parameters.AddWithValue("?id", FiscalID)
                Return .ExecuteScalar
            End With
        End Using
    End Function
    ''' <summary>
    ''' Open batches are those whose fecha_cierre is NULL in the database. A fiscal_id of 0 (the
    ''' default) returns open batches of every device.
    ''' </summary>
    Public Shared Function FillListAbierto(Optional fiscal_id As Integer = 0) As List(Of fiscal_lote)
        Using comm As New MySqlCommand
            Dim Lista = New List(Of fiscal_lote)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM fiscal_lote f " & vbCrLf
                .CommandText += "JOIN fiscal fi ON fi.id=f.fiscal_id " & vbCrLf
                .CommandText += "WHERE ISNULL(f.fecha_cierre)" & vbCrLf
                If fiscal_id > 0 Then
                    .CommandText += " AND f.fiscal_id = ?fiscal_id"
                    .Parameters.AddWithValue("?fiscal_id", fiscal_id)
                End If
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim Dt As New DataTable
                Dim Da As New MySqlDataAdapter(comm)
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarLista(Dt, Lista)
                End If
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByParameters(Optional desde As DateTime = Nothing, Optional hasta As DateTime = Nothing,
                                                Optional caja_id As Integer = 0, Optional filtrarPorHora As Boolean = False) As List(Of fiscal_lote)
        ' Convenience overload: it passes 0 for point of sale and user, which the main overload
        ' treats as no filter, and leaves cerrados as Nothing so both open and closed batches are
        ' returned.
        Return FillListByParameters(0, desde, hasta, 0, caja_id, filtrarPorHora)
    End Function
    Public Shared Function FillListByParameters(PtoVtaId As Integer, Optional desde As DateTime = Nothing, Optional hasta As DateTime = Nothing,
                                                Optional usuario_id As Integer = 0, Optional caja_id As Integer = 0,
                                                Optional filtrarPorHora As Boolean = False,
                                                Optional cerrados As Boolean? = Nothing) As List(Of fiscal_lote)
        Using comm As New MySqlCommand
            Dim Lista = New List(Of fiscal_lote)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM fiscal_lote f " & vbCrLf
                .CommandText += "JOIN fiscal fi ON fi.id=f.fiscal_id " & vbCrLf
                .CommandText += "JOIN pto_vta p ON p.id=fi.pto_vta_id" & vbCrLf
                ' The cash-register filter is applied in the JOIN itself, so batches without a
                ' matching cash operation, or with one from another register, drop out entirely.
                If caja_id > 0 Then
                    .CommandText += " JOIN caja_operacion co ON co.id=f.caja_operacion_id AND co.caja_id=?caja_id" & vbCrLf
                    .Parameters.AddWithValue("caja_id", caja_id)
                End If
                ' Results are always limited to the branch of the current session, whatever other
                ' filters are given.
                .CommandText += "WHERE p.sucursal_id=?sucursal_id " & vbCrLf
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                ' An omitted DateTime argument is Nothing, which is DateTime.MinValue, so this
                ' comparison detects whether a start bound was supplied.
                If desde <> Nothing Then
                    If filtrarPorHora Then
                        .CommandText += " AND f.fecha_apertura >= ?desde"
                        .Parameters.AddWithValue("?desde", desde)
                    Else
                        .CommandText += " AND f.fecha_apertura >= ?desde "
                        .Parameters.AddWithValue("?desde", FuncUtiles.FechaHoraDesdeInicio(desde.Date))
                    End If
                End If
                If hasta <> Nothing Then
                    If filtrarPorHora Then
                        .CommandText += " AND f.fecha_apertura <= ?hasta "
                        .Parameters.AddWithValue("?hasta", hasta)
                    Else
                        .CommandText += " AND f.fecha_apertura <= ?hasta "
                        .Parameters.AddWithValue("?hasta", FuncUtiles.FechaHoraHastaFin(hasta.Date))
                    End If
                End If
                If PtoVtaId > 0 Then
                    .CommandText += " AND p.id=?pto_vta_id"
                    .Parameters.AddWithValue("?pto_vta_id", PtoVtaId)
                End If
                If usuario_id > 0 Then
                    .CommandText += " AND f.usuario_id=?usuario_id"
                    .Parameters.AddWithValue("?usuario_id", usuario_id)
                End If
                ' Three states: True keeps closed batches (fecha_cierre not NULL), False keeps
                ' open ones, and Nothing adds no condition.
                If cerrados IsNot Nothing Then
                    If cerrados Then
                        .CommandText += " AND NOT ISNULL(f.fecha_cierre)"
                    ElseIf Not cerrados Then
                        .CommandText += " AND ISNULL(f.fecha_cierre)"
                    End If
                End If
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim Dt As New DataTable
                Dim Da As New MySqlDataAdapter(comm)
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarLista(Dt, Lista)
                End If
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByIds(FiscalLoteIds As List(Of Integer),
                                         ByRef _Conexion As MySqlConnection) As List(Of fiscal_lote)
        Using comm As New MySqlCommand
            Dim Lista = New List(Of fiscal_lote)
            ' An empty id list returns an empty result without touching the database.
            If FiscalLoteIds.Count > 0 Then
                Dim strIds = ""
                For Each id As Integer In FiscalLoteIds
                    strIds += id & ","
                Next
                ' Drops the trailing comma from the joined ids. For example, ids 3 and 7 build
                ' "3,7," and become "3,7" inside IN ( ).
                strIds = strIds.Remove(strIds.Length - 1)
                With comm
                    .CommandText = "SELECT " & CAMPOS & vbCrLf &
                        " FROM fiscal_lote f" & vbCrLf &
                        " WHERE id IN (" & strIds & ")"
                    .Connection = _Conexion
                    Dim Dt As New DataTable
                    Dim Da As New MySqlDataAdapter(comm)
                    Da.Fill(Dt)

                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function
End Class
