' Maps rows of the fiscal_lote table to objects: each instance holds one row's columns, loads its
' related fiscal, user, cash operation and line records on first access, and saves itself through
' the dbTABLAS helpers. Every query builds a SELECT from the CAMPOS column list, fills a DataTable
' and turns each row into an instance through CargarLista and CargarFila. Insert and InsertUpdate
' take the cash operation from the session when none is set. The lazy properties and several
' queries use ClsVariablesSesion.Instancia.getConn instead of a passed connection, so a session
' with an open connection must exist before they run.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class fiscal_lote

#Region "Propiedades"
#Region " Propiedades de la Tabla "

    ''' <summary>
    ''' A value of zero is treated as a row not yet stored: the line list is not loaded from the
    ''' database and InsertUpdate only fills the cash operation in that case.
    ''' </summary>
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property

    Private _fecha_apertura As Date
    Public Property fecha_apertura() As Date
        Get
            Return _fecha_apertura
        End Get
        Set(ByVal value As Date)
            _fecha_apertura = value
        End Set
    End Property

    ''' <summary>
    ''' Two markers for "no closing date" appear in this class: v_Fecha_cierre treats 1900-01-01
    ''' 00:00 as not closed, while the SQL filters test the column with ISNULL.
    ''' </summary>
    Private _fecha_cierre As Date
    Public Property fecha_cierre() As Date
        Get
            Return _fecha_cierre
        End Get
        Set(ByVal value As Date)
            _fecha_cierre = value
        End Set
    End Property

    Private _nro_lote As Integer
    Public Property nro_lote() As Integer
        Get
            Return _nro_lote
        End Get
        Set(ByVal value As Integer)
            _nro_lote = value
        End Set
    End Property

    Private _usuario_id As Integer
    Public Property usuario_id() As Integer
        Get
            Return _usuario_id
        End Get
        Set(ByVal value As Integer)
            _usuario_id = value
        End Set
    End Property

    Private _fiscal_id As Integer
    Public Property fiscal_id() As Integer
        Get
            Return _fiscal_id
        End Get
        Set(ByVal value As Integer)
            _fiscal_id = value
        End Set
    End Property

    Private _caja_operacion_id As Integer
    Public Property caja_operacion_id() As Integer
        Get
            Return _caja_operacion_id
        End Get
        Set(ByVal value As Integer)
            _caja_operacion_id = value
        End Set
    End Property

    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

#End Region

#Region " Propiedades de Extension "

    Private _Fiscal As fiscal
    Public Property Fiscal() As fiscal
        Get
            ' Created on first read and cached. When fiscal_id is zero or negative, an empty
            ' fiscal is returned instead of Nothing. Changing fiscal_id afterwards does not reload
            ' it unless the property is first set to Nothing.
            If _Fiscal Is Nothing Then
                _Fiscal = New fiscal
                If _fiscal_id > 0 Then _Fiscal.FillByfiscal(_fiscal_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Fiscal
        End Get
        Set(value As fiscal)
            _Fiscal = value
        End Set
    End Property

    Private _Usuario As usuario
    Public Property Usuario() As usuario
        Get
            ' Same lazy pattern as Fiscal: an empty usuario when usuario_id is not positive, and
            ' the cached object is kept even if usuario_id changes later.
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If _usuario_id > 0 Then _Usuario.FillByUsuario(_usuario_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property

    Private _CajaOperacion As caja_operacion
    Public Property CajaOperacion() As caja_operacion
        Get
            ' Same lazy pattern, keyed on caja_operacion_id. Insert may assign that id, but an
            ' object already cached here is not refreshed.
            If _CajaOperacion Is Nothing Then
                _CajaOperacion = New caja_operacion
                If caja_operacion_id > 0 Then _CajaOperacion.FillBycaja_operacion(caja_operacion_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _CajaOperacion
        End Get
        Set(value As caja_operacion)
            _CajaOperacion = value
        End Set
    End Property

    Private _lst_FiscalLoteLinea As List(Of fiscal_lote_linea)
    Public Property lst_FiscalLoteLinea() As List(Of fiscal_lote_linea)
        Get
            ' For an unsaved lot (_id 0) an empty list is kept and returned. Assigning Nothing
            ' forces the next read to query the lines again.
            If _lst_FiscalLoteLinea Is Nothing Then
                _lst_FiscalLoteLinea = New List(Of fiscal_lote_linea)
                If _id > 0 Then _lst_FiscalLoteLinea = fiscal_lote_linea.FillListByFiscalLote(_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_FiscalLoteLinea
        End Get
        Set(value As List(Of fiscal_lote_linea))
            _lst_FiscalLoteLinea = value
        End Set
    End Property

#End Region

#End Region

#Region "Columnas"

    ''' <summary>
    ''' The table name drives every dbTABLAS call here. Its first letter, "f", matches the alias f
    ''' that the SELECT statements give fiscal_lote.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "fiscal_lote"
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

    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing,
                                                   Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    ''' <summary>
    ''' Column list placed right after SELECT in every query of this class, so rows always carry the
    ''' columns that CargarFila expects.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Each instance, including those built per row by CargarLista and the copy in Clone, is first
    ''' initialised through dbTABLAS.Nuevo for this table.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

#End Region

#Region "Clonar"

    ''' <summary>
    ''' The copy is built with the normal constructor and then has its values copied in by
    ''' dbTABLAS.Clone.
    ''' </summary>
    Public Function Clone() As fiscal_lote
        Dim oCopia As New fiscal_lote
        dbTABLAS.Clone(Me, tabla, oCopia)
        Return oCopia
    End Function

#End Region

#Region "SELECT"

    ''' <summary>
    ''' No WHERE clause: every row of the table is returned. An empty table gives an empty list, not
    ''' Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of fiscal_lote)
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of fiscal_lote)
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM fiscal_lote f"
            _Comando.Connection = _Conexion
            Dim Adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable
            Adapter.Fill(Dt)
            CargarLista(Dt, Lista)
            FillList = Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns only the lots of one fiscal, with the id passed as a parameter. A fiscal with no
    ''' lots gives an empty list.
    ''' </summary>
    Public Shared Function FillListByFiscal(ByVal fiscal_id As Integer,
                                            ByRef _Conexion As MySqlConnection) As List(Of fiscal_lote)
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of fiscal_lote)
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM fiscal_lote f" & vbCrLf
            _Comando.CommandText += "WHERE fiscal_id = ?fiscal_id"
            _Comando.Parameters.AddWithValue("?fiscal_id", fiscal_id)
            _Comando.Connection = _Conexion
            Dim Adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable
            Adapter.Fill(Dt)
            CargarLista(Dt, Lista)
            FillListByFiscal = Lista
        End Using
    End Function

    ''' <summary>
    ''' Same as FillListByFiscal, but filtered on the user that owns the lot.
    ''' </summary>
    Public Shared Function FillListByUsuario(ByVal usuario_id As Integer,
                                            ByRef _Conexion As MySqlConnection) As List(Of fiscal_lote)
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of fiscal_lote)
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM fiscal_lote f" & vbCrLf
            _Comando.CommandText += "WHERE usuario_id = ?usuario_id"
            _Comando.Parameters.AddWithValue("?usuario_id", usuario_id)
            _Comando.Connection = _Conexion
            Dim Adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable
            Adapter.Fill(Dt)
            CargarLista(Dt, Lista)
            FillListByUsuario = Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it receives and never clears it, so callers pass a new list. A table
    ''' with no rows leaves the list as it was.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of fiscal_lote))
        If Dt.Rows.Count > 0 Then
            Dim Fila As DataRow
            For Each Fila In Dt.Rows
                Dim O As New fiscal_lote
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As fiscal_lote)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Loads the first matching row into this instance. If no row has that id, the current property
    ''' values stay as they were and no error is raised.
    ''' </summary>
    Public Sub FillByfiscal_lote(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            _Comando.CommandText = "SELECT " & CAMPOS & " FROM fiscal_lote f WHERE id=?id"
            _Comando.Connection = _Conexion
            _Comando.Parameters.AddWithValue("id", Id)
            Dim Adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable
            Adapter.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub

#End Region

#Region "Metodos Generador"

    Public Function Insert(ByRef _Conexion As MySqlConnection,
                        Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' Only when no cash operation is set and the session user has a valid cash register is the
        ' session's current cash operation recorded. After that the id is replaced with the value
        ' dbTABLAS.Insert returns.
        If caja_operacion_id = 0 AndAlso ClsVariablesSesion.Instancia.Usuario.CajaValida(False) Then caja_operacion_id = ClsVariablesSesion.Instancia.CajaOperacion.id
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection,
                        Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Update = dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection,
                              Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The session cash operation is only applied to a new row (id 0). An existing lot keeps
        ' whatever caja_operacion_id it had, even zero.
        If id = 0 AndAlso caja_operacion_id = 0 AndAlso ClsVariablesSesion.Instancia.Usuario.CajaValida(False) Then
            caja_operacion_id = ClsVariablesSesion.Instancia.CajaOperacion.id
        End If
        Dim res As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' A result that is not positive leaves the current id in place. For example, an existing
        ' lot with id 15 still returns 15 when res is 0.
        If res > 0 Then Me.id = res
        Return id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection,
                        Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Delete = dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

#End Region


    Public ReadOnly Property v_Fiscal() As String
        Get
            ' Reading this may query the fiscal table through the lazy Fiscal property.
            Return Me.Fiscal.nombre
        End Get
    End Property
    Public ReadOnly Property v_Total() As Decimal
        Get
            ' Loads the lines if needed and sums v_TotalFactura of each line's Factura. For lines
            ' whose invoices total 100 and 50.5 the result is 150.5, and with no lines the sum is
            ' 0.
            Return Me.lst_FiscalLoteLinea.Sum(Function(x) x.Factura.v_TotalFactura)
        End Get
    End Property
    Public ReadOnly Property v_Usuario_AyN() As String
        Get
            Return Me.Usuario.vAyN
        End Get
    End Property
    Public ReadOnly Property v_Fecha_cierre() As String
        Get
            ' Returns short date and time in the current culture. The empty string is returned
            ' only for the 1900-01-01 00:00 marker.
            If Not Me.fecha_cierre = CDate("1900-01-01 00:00:00") Then
                Return Me.fecha_cierre.ToShortDateString & " " & Me.fecha_cierre.ToShortTimeString
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property vDocumentosFiscales() As Integer
        Get
            ' Counts only lines whose invoice tipo is exactly "A", "B" or "C". The comparison is
            ' case-sensitive, so other types, including lowercase ones, are left out.
            Dim vCantidad As Integer = Me.lst_FiscalLoteLinea.Where(Function(l) {"A", "B", "C"}.Contains(l.Factura.tipo)).Count
            If IsNumeric(vCantidad) Then
                Return vCantidad
            End If
            Return 0
        End Get
    End Property
    ''' <summary>
    ''' Returns the next batch number for one fiscal. The join also requires that fiscal to belong
    ''' to the given point of sale. If the highest existing nro_lote is 41 the result is 42. If no
    ''' lot matches, MAX gives NULL and IFNULL turns the result into 1.
    ''' </summary>
    Public Shared Function ReturnLastNro(
                               ByVal pto_vta_id As Integer,
                               ByVal FiscalID As Integer
                               ) As Integer
        Using _Comando As New MySqlCommand
            _Comando.Connection = ClsVariablesSesion.Instancia.getConn
            _Comando.CommandText = "SELECT IFNULL(MAX(nro_lote)+1,1) AS nuevo" & vbCrLf
            _Comando.CommandText += " FROM fiscal_lote fl JOIN fiscal f ON f.id=fl.fiscal_id " & vbCrLf
            _Comando.CommandText += " WHERE f.pto_vta_id=?pto_vta_id AND f.id=?id"
            With _Comando
                .Parameters.AddWithValue("?pto_vta_id", pto_vta_id)
                .Parameters.AddWithValue("?id", FiscalID)
                ReturnLastNro = CInt(.ExecuteScalar)
            End With
        End Using
    End Function

    ''' <summary>
    ''' A lot counts as open when fecha_cierre is NULL. With fiscal_id 0, open lots of every fiscal
    ''' are returned. The inner join drops lots whose fiscal row does not exist.
    ''' </summary>
    Public Shared Function FillListAbierto(Optional fiscal_id As Integer = 0) As List(Of fiscal_lote)
        Using _Comando As New MySqlCommand
            Dim Lista As New List(Of fiscal_lote)

            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM fiscal_lote f " & vbCrLf
                .CommandText += "JOIN fiscal fi ON fi.id=f.fiscal_id " & vbCrLf
                .CommandText += "WHERE ISNULL(f.fecha_cierre)" & vbCrLf

                If fiscal_id > 0 Then
                    .CommandText += " AND f.fiscal_id = ?fiscal_id"
                    .Parameters.AddWithValue("?fiscal_id", fiscal_id)
                End If

                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim Adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                Adapter.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarLista(Dt, Lista)
                End If
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Convenience overload. It passes zero for point of sale and user, and leaves cerrados as
    ''' Nothing, so those three filters are not applied.
    ''' </summary>
    Public Shared Function FillListByParameters(
                        Optional desde As Date = Nothing,
                        Optional hasta As Date = Nothing,
                        Optional caja_id As Integer = 0,
                        Optional filtrarPorHora As Boolean = False) As List(Of fiscal_lote)

        Return FillListByParameters(0, desde, hasta, 0, caja_id, filtrarPorHora)
    End Function

    ''' <summary>
    ''' Results are always limited to the session's current branch through the point of sale of each
    ''' lot's fiscal. Every other argument only narrows the list further when it is given.
    ''' </summary>
    Public Shared Function FillListByParameters(ByVal PtoVtaId As Integer,
                                                Optional desde As Date = Nothing,
                                                Optional hasta As Date = Nothing,
                                                Optional ByVal usuario_id As Integer = 0,
                                                Optional ByVal caja_id As Integer = 0,
                                                Optional filtrarPorHora As Boolean = False,
                                                Optional cerrados As Boolean? = Nothing) As List(Of fiscal_lote)
        Using _Comando As New MySqlCommand
            Dim Lista As New List(Of fiscal_lote)

            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM fiscal_lote f " & vbCrLf
                .CommandText += "JOIN fiscal fi ON fi.id=f.fiscal_id " & vbCrLf
                .CommandText += "JOIN pto_vta p ON p.id=fi.pto_vta_id" & vbCrLf
                ' The cash register filter sits in the JOIN condition, so lots without a matching
                ' cash operation of that register are dropped. It is added before WHERE because
                ' the join must come before the filters.
                If caja_id > 0 Then
                    .CommandText += " JOIN caja_operacion co ON co.id=f.caja_operacion_id AND co.caja_id=?caja_id" & vbCrLf
                    .Parameters.AddWithValue("caja_id", caja_id)
                End If
                .CommandText += "WHERE p.sucursal_id=?sucursal_id " & vbCrLf
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)

                ' An omitted Date is Nothing, which is the default Date value, so it means no
                ' lower bound. Without filtrarPorHora, the time part is dropped and only the date
                ' is passed to FuncUtiles.FechaHoraDesdeInicio.
                If desde <> Nothing Then
                    If filtrarPorHora Then
                        .CommandText += " AND f.fecha_apertura >= ?desde"
                        .Parameters.AddWithValue("?desde", desde)
                    Else
                        .CommandText += " AND f.fecha_apertura >= ?desde "
                        .Parameters.AddWithValue("?desde", FuncUtiles.FechaHoraDesdeInicio(desde.Date))
                    End If
                End If
                ' Same handling for the upper bound: the exact value is used when filtrarPorHora
                ' is set, otherwise only the date goes through FuncUtiles.FechaHoraHastaFin.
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

                ' True keeps only closed lots, False only open ones, and Nothing applies no filter
                ' on the closing date.
                If cerrados IsNot Nothing Then
                    If cerrados Then
                        .CommandText += " AND NOT ISNULL(f.fecha_cierre)"
                    ElseIf Not cerrados Then
                        .CommandText += " AND ISNULL(f.fecha_cierre)"
                    End If
                End If

                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim Adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                Adapter.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarLista(Dt, Lista)
                End If
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByIds(ByVal FiscalLoteIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of fiscal_lote)
        Using _Comando As New MySqlCommand
            Dim Lista As New List(Of fiscal_lote)

            ' With an empty id list no query is run and an empty list is returned. The ids are
            ' integers joined with commas, for example 3, 7, 9 becoming "3,7,9" once the trailing
            ' comma is removed.
            If FiscalLoteIds.Count > 0 Then
                Dim ids As String = ""
                For Each item In FiscalLoteIds
                    ids += item & ","
                Next
                ids = ids.Remove(ids.Length - 1)

                With _Comando
                    .CommandText = "SELECT " & CAMPOS & vbCrLf
                    .CommandText += " FROM fiscal_lote f" & vbCrLf
                    .CommandText += " WHERE id IN (" & ids & ")"

                    .Connection = _Conexion

                    Dim Adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
                    Dim Dt As New DataTable
                    Adapter.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function
End Class
