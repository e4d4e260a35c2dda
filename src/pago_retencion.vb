' Maps rows of the pago_retencion table to objects, one property per column, and hands column
' metadata, field initialisation, cloning and insert/update/delete to dbTABLAS, keyed by the table
' name. Each query builds a SELECT over CAMPOS with the table aliased as "pr", fills a DataTable
' and turns its rows into objects through CargarLista and CargarFila. The related Retencion and
' Pago are loaded lazily on first read, or for a whole list at once through CargarRelacion, which
' sets them from outside. The read-only v_ properties build display text from that loaded Pago,
' its factura or recibo, and the lazily read Retencion.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class pago_retencion
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Private _fecha As Date
    Public Property fecha() As Date
        Get
            Return _fecha
        End Get
        Set(ByVal value As Date)
            _fecha = value
        End Set
    End Property
    Private _nro_retencion As String
    Public Property nro_retencion() As String
        Get
            Return _nro_retencion
        End Get
        Set(ByVal value As String)
            _nro_retencion = value
        End Set
    End Property
    Private _importe_retenido As Decimal
    Public Property importe_retenido() As Decimal
        Get
            Return _importe_retenido
        End Get
        Set(ByVal value As Decimal)
            _importe_retenido = value
        End Set
    End Property
    Private _importe_neto As Decimal
    Public Property importe_neto() As Decimal
        Get
            Return _importe_neto
        End Get
        Set(ByVal value As Decimal)
            _importe_neto = value
        End Set
    End Property
    Private _adicionales As String
    Public Property adicionales() As String
        Get
            Return _adicionales
        End Get
        Set(ByVal value As String)
            _adicionales = value
        End Set
    End Property
    Private _pago_id As Integer
    Public Property pago_id() As Integer
        Get
            Return _pago_id
        End Get
        Set(ByVal value As Integer)
            _pago_id = value
        End Set
    End Property
    Private _factura_id As Integer
    Public Property retencion_id() As Integer
        Get
            Return _retencion_id
        End Get
        Set(value As Integer)
            _retencion_id = value
        End Set
    End Property
    Private _retencion_id As Integer
    Public Property factura_id() As Integer
        Get
            Return _factura_id
        End Get
        Set(ByVal value As Integer)
            _factura_id = value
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

    Private _Retencion As retencion
    Public Property Retencion() As retencion
        Get
            ' On first read this creates an empty retencion, then swaps in the cached entry from
            ' lstRetencion whose id matches _retencion_id. When the id is 0 or no entry matches,
            ' the empty object is kept, so callers never get Nothing. Because the result is
            ' cached, changing retencion_id afterwards does not refresh it unless Retencion is set
            ' again.
            If _Retencion Is Nothing Then
                _Retencion = New retencion
                If _retencion_id > 0 Then
                    Dim ret = ClsEnumerados.Instancia.lstRetencion.Find(Function(x) x.id = _retencion_id)
                    If Not ret Is Nothing Then
                        _Retencion = ret
                    End If
                End If
            End If
            Return _Retencion
        End Get
        Set(ByVal value As retencion)
            _Retencion = value
        End Set
    End Property
    Private _Pago As pago
    Public Property Pago() As pago
        Get
            ' The pago is read once, on the session connection, only when pago_id is positive.
            ' Otherwise a blank pago is returned with no query. CargarRelacion uses the setter to
            ' put in a preloaded pago, so reading a list does not cost one query per row.
            If _Pago Is Nothing Then
                _Pago = New pago
                If _pago_id > 0 Then
                    _Pago.FillByPago(_pago_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Pago
        End Get
        Set(ByVal value As pago)
            _Pago = value
        End Set
    End Property

    ''' <summary>
    ''' Every dbTABLAS call uses this name as its key, so it must match the database table.
    ''' </summary>
    Private Shared ReadOnly Property tabla() As String
        Get
            Return "pago_retencion"
        End Get
    End Property
    ''' <summary>
    ''' The alias goes after the table name in every FROM clause; FillListByParameters also writes
    ''' "pr." by hand in its JOIN and WHERE text.
    ''' </summary>
    Protected Shared ReadOnly Property prefijo() As String
        Get
            Return "pr"
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            ' The registered column list carries the prefix dbTABLAS holds for the table, and this
            ' swaps it for "pr." so it matches the alias. For example, with a registered prefix
            ' "x", "x.id, x.fecha" becomes "pr.id, pr.fecha".
            Return dbTABLAS.CAMPOS(tabla).Replace(dbTABLAS.prefijo(tabla) & ".", prefijo & ".")
        End Get
    End Property
    '//////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub New()
        ' Field defaults come from dbTABLAS.Nuevo, so a new object that no fill method finds a row
        ' for keeps those values.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    Public Function Clone() As pago_retencion
        Dim dst As New pago_retencion
        dbTABLAS.Clone(Me, tabla, dst)
        Return dst
    End Function
    '//////////////////////////////////////////////////////////////////////////////////////////////
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of pago_retencion))
        ' Rows are appended to the list given, which is not cleared first; an empty table leaves
        ' it unchanged.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim Obj As New pago_retencion
                CargarFila(Fila, Obj)
                Lista.Add(Obj)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Column values are copied into O by dbTABLAS, matched against the metadata held for this
    ''' table.
    ''' </summary>
    Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As pago_retencion)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    '//////////////////////////////////////////////////////////////////////////////////////////////
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of pago_retencion)
        Using Cmd As New MySqlCommand
            Dim dst As New List(Of pago_retencion)
            With Cmd
                ' No WHERE clause, so every row in the table is returned.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion

                Dim Da As New MySqlDataAdapter(Cmd)
                Dim rdo As New DataTable
                Da.Fill(rdo)
                CargarLista(rdo, dst)
            End With
            Return dst
        End Using
    End Function
    Public Shared Function FillListByRetencion(retencion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_retencion)
        Using Cmd As New MySqlCommand
            Dim dst As New List(Of pago_retencion)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                ' The id is bound as a parameter, not written into the SQL text.
                .CommandText += "WHERE retencion_id = ?retencion_id"
                .Parameters.AddWithValue("?retencion_id", retencion_id)
                .Connection = _Conexion

                Dim Da As New MySqlDataAdapter(Cmd)
                Dim rdo As New DataTable
                Da.Fill(rdo)
                CargarLista(rdo, dst)
            End With
            Return dst
        End Using
    End Function
    Public Sub FillByPago(pago_id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += "WHERE pago_id = ?pago_id"
                .Parameters.AddWithValue("?pago_id", pago_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim rdo As New DataTable
                Da.Fill(rdo)
                ' Only the first row is loaded into this object; there is no ORDER BY, so which
                ' row comes first is up to the server when several share a pago_id. With no row,
                ' the current values stay as they are.
                If rdo.Rows.Count > 0 Then
                    CargarFila(rdo.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    Public Sub FillBypago_retencion(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)

                Dim Da As New MySqlDataAdapter(Cmd)
                Dim rdo As New DataTable
                Da.Fill(rdo)
                ' The object fills itself in place and returns nothing, so callers check id or
                ' other fields to see whether a row was found.
                If rdo.Rows.Count > 0 Then
                    CargarFila(rdo.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The value dbTABLAS.Insert returns is stored in id as well as returned.
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim nId As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' id is replaced only by a positive result; if dbTABLAS returns 0, the existing id is kept
        ' and returned.
        If nId > 0 Then
            id = nId
        End If
        Return id
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
    '//////////////////////////////////////////////////////////////////////////////////////////////
    Private _adicional As New adicional(Me)
    Public Function vLstNombresAdicionales() As List(Of String)
        Return _adicional.vLstNombresAdicionales()
    End Function
    Public Function getAdicional(nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
    Sub setAdicional(nombreAdicional As String, valor As Decimal)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Sub setAdicional(nombreAdicional As String, valores() As Decimal)
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Sub setAdicional(nombreAdicional As String, valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Sub setAdicional(nombreAdicional As String, valores() As String)
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Function hasAdicional(nombreAdicional As String, unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function

    Public ReadOnly Property v_Comprobante As String
        Get
            Dim rta As String = ""
            ' Reading Pago here may trigger its lazy load. A factura takes precedence over a
            ' recibo, and when neither id is positive the result is "". For example, tipo_factura
            ' "NC COMPRA", tipo "A" and nro_factura "0001-12" give "NC A 0001-12 / ", while any
            ' type not in the two note lists gets "Fc ".
            If Pago.factura_id > 0 Then
                With Pago.Factura
                    Dim pre As String = ""
                    If .tipo_factura = "NC COMPRA" Or .tipo_factura = "NOTA DE CREDITO" Then
                        pre = "NC "
                    ElseIf .tipo_factura = "ND COMPRA" Or .tipo_factura = "NOTA DE DEBITO" Then
                        pre = "ND "
                    Else
                        pre = "Fc "
                    End If
                    rta = pre & .tipo & " " & .nro_factura & " / "
                End With
            ElseIf Pago.recibo_id > 0 Then
                With Pago.Recibo
                    rta += .tipo & " " & .nro_recibo
                End With
            End If

            Return rta
        End Get
    End Property

    Public ReadOnly Property v_Cliente As String
        Get
            Dim rta As String = ""
            ' Same precedence as v_Comprobante: the client of the factura first, otherwise that of
            ' the recibo, otherwise "".
            If Pago.factura_id > 0 Then
                rta = Pago.Factura.Cliente.ApeyNom
            ElseIf Pago.recibo_id > 0 Then
                rta = Pago.Recibo.Cliente.ApeyNom
            End If
            Return rta
        End Get
    End Property
    Public ReadOnly Property v_Marcado As String
        Get
            ' Exposes the "marcado" extra value as a column-ready property.
            Return getAdicional("marcado")
        End Get
    End Property
    Public ReadOnly Property v_RetencionNombre As String
        Get
            Dim rta As String = ""
            rta = Retencion.nombre

            Return rta
        End Get
    End Property
    Public ReadOnly Property v_RetencionImporte As String
        Get
            ' C2 uses the current culture's currency format with two decimals. For example, 150.5
            ' shows as "name = $150.50" under a culture whose currency sign is "$".
            Return Retencion.nombre & " = " & String.Format("{0:C2}", importe_retenido)
        End Get
    End Property

    Public Shared Function FillListByPagoIds(PagoIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of pago_retencion)
        Using Cmd As New MySqlCommand
            Dim dst As New List(Of pago_retencion)
            With Cmd
                ' With an empty id list, no query is run and an empty list is returned, which also
                ' avoids an "IN ()" clause.
                If PagoIds.Count > 0 Then

                    Dim lstIds As String = ""
                    For Each unId In PagoIds
                        lstIds += unId & ","
                    Next
                    ' Each id is followed by a comma, and the last one is dropped here. For
                    ' example, [3, 7] becomes "3,7,", then "3,7".
                    lstIds = lstIds.Remove(lstIds.Length - 1)

                    .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                    ' The integers are written straight into the SQL text, as bind parameters
                    ' cannot expand into an IN list.
                    .CommandText += "WHERE pago_id IN (" & lstIds & ")"
                    .Connection = _Conexion

                    Dim Da As New MySqlDataAdapter(Cmd)
                    Dim rdo As New DataTable
                    Da.Fill(rdo)
                    CargarLista(rdo, dst)
                End If
            End With
            Return dst
        End Using
    End Function

    Public Shared Function FillListByFactura(factura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_retencion)
        Using Cmd As New MySqlCommand
            Dim dst As New List(Of pago_retencion)
            With Cmd
                .CommandText = String.Format("SELECT {0} FROM {1} {2}", CAMPOS, tabla, prefijo) & vbCrLf
                .CommandText += "WHERE factura_id = ?factura_id"

                .Parameters.AddWithValue("?factura_id", factura_id)
                .Connection = _Conexion

                Dim Da As New MySqlDataAdapter(Cmd)
                Dim rdo As New DataTable
                Da.Fill(rdo)

                ' Every retention row for the factura is returned, in server order.
                CargarLista(rdo, dst)

            End With
            Return dst
        End Using

    End Function
    Public Function ReturnLastNroRetencionesAutomaticas() As Integer
        Dim Param As New MySqlParameter
        Using Cmd As New MySqlCommand
            With Cmd
                .Connection = ClsVariablesSesion.Instancia.getConn
                ' Takes only numbers that start with "RA-", reads the text after the first '-' as
                ' an unsigned integer, and returns the largest plus one. For example, "RA-41" and
                ' "RA-7" give 42, and with no matching rows IFNULL yields 1. The query runs on the
                ' session connection, which must already be open.
                .CommandText =
                    "SELECT IFNULL(MAX(CONVERT(RIGHT(nro_retencion, LENGTH(nro_retencion) - LOCATE('-', nro_retencion)), UNSIGNED INTEGER)) +1, 1) AS nuevo " & vbCrLf &
                    String.Format(" FROM {0} {1}", tabla, prefijo) & vbCrLf
                .CommandText += " WHERE nro_retencion LIKE 'RA-%'"
                Return CInt(.ExecuteScalar)
            End With
        End Using
    End Function
    Public Shared Function FillListByParameters(fdesde As Date, fhasta As Date, sufrida As Boolean?, Optional lstProvId As List(Of Integer) = Nothing) As List(Of pago_retencion)
        Using Cmd As New MySqlCommand
            Dim dst As New List(Of pago_retencion)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += " JOIN retencion r ON r.id = pr.retencion_id" & vbCrLf
                .CommandText += " JOIN pago p ON p.id = pr.pago_id" & vbCrLf
                ' BETWEEN includes both ends, and DATE() drops the time part of the two
                ' parameters, so whole days are compared.
                .CommandText += " WHERE pr.fecha BETWEEN DATE(?fdesde) AND DATE(?fhasta)"
                .Parameters.AddWithValue("?fdesde", fdesde)
                .Parameters.AddWithValue("?fhasta", fhasta)
                ' With sufrida as Nothing, no type filter is added; True keeps 'SUFRIDA'
                ' retentions and False keeps 'REALIZADA' ones, both read from the joined retencion
                ' table.
                If sufrida.HasValue Then
                    If sufrida.GetValueOrDefault() Then
                        .CommandText += " AND r.tipo='SUFRIDA'"
                    Else
                        .CommandText += " AND r.tipo='REALIZADA'"
                    End If
                End If

                ' The province filter applies only to a non-empty list; its ids are joined into
                ' the text the same way as in FillListByPagoIds.
                If Not lstProvId Is Nothing AndAlso lstProvId.Any Then

                    Dim lstIds As String = ""
                    For Each unId In lstProvId
                        lstIds += unId & ","
                    Next
                    lstIds = lstIds.Remove(lstIds.Length - 1)
                    .CommandText += " AND r.provincia_id IN (" & lstIds & ")"
                End If

                ' Unlike the other fill methods, this one takes no connection and uses the session
                ' connection.
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim rdo As New DataTable
                Da.Fill(rdo)

                CargarLista(rdo, dst)

            End With
            Return dst
        End Using

    End Function

    Public Shared Function CargarRelacion(ByRef lstPagoRetencion As List(Of pago_retencion)) As List(Of pago_retencion)
        ' Distinct ids mean each pago is fetched once, however many retentions share it.
        Dim lstPagosIds As List(Of Integer) = lstPagoRetencion.Select(Function(p) p.pago_id).Distinct.ToList
        ' All pagos come back in a single query, and CargarRelaciones loads their related records
        ' before they are handed out.
        Dim lstPagos = pago.FillListByIds(lstPagosIds, ClsVariablesSesion.Instancia.getConn)
        pago.CargarRelaciones(lstPagos)
        For Each unPagoRet In lstPagoRetencion
            ' A retention whose pago was not returned is given Nothing here, so a later read of
            ' Pago falls back to the lazy load. The list is changed in place and the same instance
            ' is returned.
            unPagoRet.Pago = lstPagos.Find(Function(x) x.id = unPagoRet.pago_id)
        Next
        Return lstPagoRetencion
    End Function
End Class
