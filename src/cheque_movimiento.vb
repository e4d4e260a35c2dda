' Reads and writes cheque_movimiento rows in MySQL, passing column mapping and the generic insert,
' update, delete and clone work to dbTABLAS, keyed by the table name. Each query method builds a
' SELECT from CAMPOS with the table aliased as c and fills a DataTable through a MySqlDataAdapter.
' It then either loads the first row into the current instance through CargarFila, or turns every
' row into a new instance through CargarLista. Insert and InsertUpdate stamp the time and the
' session's open caja operation before saving, then reload the row by id so the instance matches
' the stored values.
Partial Public Class cheque_movimiento
#Region "PROPIEDADES"
    ''' <summary>
    ''' Table name passed to every dbTABLAS call and used to look up this class's columns.
    ''' </summary>
    Private Shared ReadOnly property tabla As String
        Get
            Return "cheque_movimiento"
        End Get
    End Property

    ''' <summary>
    ''' First letter of tabla, which gives "c", the same letter the queries below use as the table
    ''' alias.
    ''' </summary>
    Private Shared ReadOnly property prefijo As String
        Get
            Return tabla.Substring(0,1)
        End Get
    End Property

    ''' <summary>
    ''' Column metadata for this table, as held by dbTABLAS.
    ''' </summary>
    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Column names obtained from dbTABLAS with the optional primary-key and auto-increment flags,
    ''' both of which default to Nothing.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property

    ''' <summary>
    ''' Select-list text spliced into every query in this class. The getter caches nothing, so it
    ''' asks dbTABLAS again on each read.
    ''' </summary>
    Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property


#End Region

#Region "CONSTRUCTOR"
    ''' <summary>
    ''' Every instance goes through dbTABLAS.Nuevo with the table name, including those created by
    ''' CargarLista and Clone.
    ''' </summary>
    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

#End Region

    ''' <summary>
    ''' Loads every row of the table with no WHERE clause. A table with no rows gives an empty list,
    ''' not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of cheque_movimiento)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lista As New List(Of cheque_movimiento)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c"
            cmd.Connection = _Conexion
            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Loads only the first matching row into this instance. When nothing matches, the current
    ''' values stay as they were, so a fresh instance still has id 0 after a miss.
    ''' </summary>
    Public Sub FillByTarjeta_liquidacion(tarjeta_liquidacion_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf
            With cmd
                .CommandText += "WHERE tarjeta_liquidacion_id = ?tarjeta_liquidacion_id"

                .Parameters.AddWithValue("?tarjeta_liquidacion_id", tarjeta_liquidacion_id)

                .Connection = _Conexion
            End With

            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)

            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Returns every movement of one cheque in the order the server gives, because there is no
    ''' ORDER BY.
    ''' </summary>
    Public Shared Function FillListByCheque(cheque_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of cheque_movimiento)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lista As New List(Of cheque_movimiento)

            cmd.CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf
            With cmd
                .CommandText += "WHERE cheque_id = ?cheque_id"

                .Parameters.AddWithValue("?cheque_id", cheque_id)

                .Connection = _Conexion
            End With

            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)

            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Filters on a column named cheque_movimiento_id. The lookup by this table's own id is
    ''' FillBycheque_movimiento.
    ''' </summary>
    Public Shared Function FillListByChequeMovimiento(cheque_movimiento_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of cheque_movimiento)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lista As New List(Of cheque_movimiento)

            cmd.CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf
            With cmd
                .CommandText += "WHERE cheque_movimiento_id = ?cheque_movimiento_id"

                .Parameters.AddWithValue("?cheque_movimiento_id", cheque_movimiento_id)

                .Connection = _Conexion
            End With

            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)

            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Matches on prestamo_linea_id alone. FillByPrestamoLinea also requires prestamo_id and loads
    ''' a single row.
    ''' </summary>
    Public Shared Function FillListByPrestamoLinea(prestamo_linea_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of cheque_movimiento)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lista As New List(Of cheque_movimiento)

            cmd.CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf
            With cmd
                .CommandText += "WHERE prestamo_linea_id = ?prestamo_linea_id"

                .Parameters.AddWithValue("?prestamo_linea_id", prestamo_linea_id)

                .Connection = _Conexion
            End With

            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)

            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Returns all movements for one entidad, or an empty list when there are none.
    ''' </summary>
    Public Shared Function FillListByEntidad(entidad_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of cheque_movimiento)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lista As New List(Of cheque_movimiento)

            cmd.CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf
            With cmd
                .CommandText += "WHERE entidad_id = ?entidad_id"

                .Parameters.AddWithValue("?entidad_id", entidad_id)

                .Connection = _Conexion
            End With

            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)

            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function


    ''' <summary>
    ''' Compares the state id directly in SQL. The state object for each row is resolved later by
    ''' the Movimiento_estado property from ClsEnumerados.
    ''' </summary>
    Public Shared Function FillListByMovimiento_estado(movimiento_estado_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of cheque_movimiento)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lista As New List(Of cheque_movimiento)

            cmd.CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf
            With cmd
                .CommandText += "WHERE movimiento_estado_id = ?movimiento_estado_id"

                .Parameters.AddWithValue("?movimiento_estado_id", movimiento_estado_id)

                .Connection = _Conexion
            End With

            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)

            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Single-row load: if several movements share the pago_id, only the first row returned is
    ''' loaded here. FillListByPagoIds returns all of them.
    ''' </summary>
    Public Sub FillByPago(pago_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf
            With cmd
                .CommandText += "WHERE pago_id = ?pago_id"

                .Parameters.AddWithValue("?pago_id", pago_id)

                .Connection = _Conexion
            End With

            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)

            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Same single-row behaviour, keyed on libro_diario_id. The multi-id version is
    ''' FillListByLibroDiarioIds.
    ''' </summary>
    Public Sub FillByLibroDiario(libro_diario_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf
            With cmd
                .CommandText += "WHERE libro_diario_id = ?libro_diario_id"

                .Parameters.AddWithValue("?libro_diario_id", libro_diario_id)

                .Connection = _Conexion
            End With

            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)

            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' List form of the transferencia lookup. Unlike FillByTransferenciaLinea, it keeps every
    ''' matching row.
    ''' </summary>
    Public Shared Function FillByListByTransferenciaLinea(transferencia_linea_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of cheque_movimiento)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lista As New List(Of cheque_movimiento)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf
            With cmd
                .CommandText += "WHERE c.transferencia_linea_id = ?transferencia_linea_id"

                .Parameters.AddWithValue("?transferencia_linea_id", transferencia_linea_id)

                .Connection = _Conexion
            End With

            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)

            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Marked Obsolete for callers that expect a single movement. It loads only the first matching
    ''' row into this instance.
    ''' </summary>
    <Obsolete("Esto deberia ser una lista, utilizar la lista")>
    Public Sub FillByTransferenciaLinea(transferencia_linea_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf
            With cmd
                .CommandText += "WHERE transferencia_linea_id = ?transferencia_linea_id"

                .Parameters.AddWithValue("?transferencia_linea_id", transferencia_linea_id)

                .Connection = _Conexion
            End With

            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)

            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    Public Sub FillByFacturaLinea(factura_linea_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf
            With cmd
                .CommandText += "WHERE factura_linea_id = ?factura_linea_id"

                .Parameters.AddWithValue("?factura_linea_id", factura_linea_id)

                .Connection = _Conexion
            End With

            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)

            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' A row matches only when both the cheque and the bank operation agree. A 0 in either argument
    ''' matches only rows that store 0 in that column.
    ''' </summary>
    Public Sub FillByChequeOperacion(cheque_id As Integer, banco_operacion_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf
            With cmd
                .CommandText += "WHERE cheque_id=?cheque_id AND banco_operacion_id=?banco_operacion_id"

                .Parameters.AddWithValue("?cheque_id", cheque_id)
                .Parameters.AddWithValue("?banco_operacion_id", banco_operacion_id)

                .Connection = _Conexion
            End With

            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)

            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    Public Sub FillByPago_prov(pago_prov_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf
            With cmd
                .CommandText += "WHERE pago_prov_id = ?pago_prov_id"

                .Parameters.AddWithValue("?pago_prov_id", pago_prov_id)

                .Connection = _Conexion
            End With

            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)

            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Both keys must match. Loads the first such row into this instance, which is the query behind
    ''' the related lookup by line and loan.
    ''' </summary>
    Public Sub FillByPrestamoLinea(prestamo_linea_id As Integer, prestamo_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf
            With cmd
                .CommandText += "WHERE prestamo_linea_id = ?prestamo_linea_id AND prestamo_id=?prestamo_id"

                .Parameters.AddWithValue("?prestamo_linea_id", prestamo_linea_id)
                .Parameters.AddWithValue("?prestamo_id", prestamo_id)

                .Connection = _Conexion
            End With

            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)

            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub


    ''' <summary>
    ''' Uses only the sucursal passed in, unlike FillListByFilter, which applies the company's
    ''' sucursal list from the session.
    ''' </summary>
    Public Shared Function FillListBySucursal(sucursal_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of cheque_movimiento)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lista As New List(Of cheque_movimiento)

            cmd.CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c" & vbCrLf
            With cmd
                .CommandText += "WHERE sucursal_id = ?sucursal_id"

                .Parameters.AddWithValue("?sucursal_id", sucursal_id)

                .Connection = _Conexion
            End With

            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)

            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function


    ''' <summary>
    ''' Appends one new instance per row to the list the caller passed. Items already in that list
    ''' are kept, and a table with no rows adds nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cheque_movimiento))
        If Dt.Rows.Count > 0 Then
            For Each Fila As System.Data.DataRow In Dt.Rows()
                Dim Objeto As cheque_movimiento
                Objeto = New cheque_movimiento
                CargarFila(Fila, Objeto)
                Lista.Add(Objeto)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copying columns onto properties is done by dbTABLAS for this table, and every load path in
    ''' the class ends here.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As System.Data.DataRow, ByRef O As cheque_movimiento)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Primary-key lookup. Insert and InsertUpdate call it after saving to refresh this instance
    ''' from the stored row.
    ''' </summary>
    Public Sub [FillBycheque_movimiento](Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c WHERE id=?id"
            Cmd.Connection = _Conexion
            Cmd.Parameters.AddWithValue("id", Id)


            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)

            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The copy starts as a freshly constructed instance, so it goes through dbTABLAS.Nuevo before
    ''' dbTABLAS.Clone copies the values of this one into it.
    ''' </summary>
    Public Function Clone() As cheque_movimiento
        Dim Nuevo As New cheque_movimiento

        dbTABLAS.Clone(Me, tabla, Nuevo)
        Return Nuevo
    End Function


    ''' <summary>
    ''' Returns the id produced by dbTABLAS.Insert and also stores it in Me.id before the row is
    ''' read back.
    ''' </summary>
    Public Function [Insert](ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        ' The creation time always comes from ClsMain.FechaHora, and any fechahora set by the
        ' caller is replaced.
        fechahora = ClsMain.FechaHora
        ' Links the movement to the session's caja operation only when none was given, the session
        ' has one with id above 0, and it is not closed. For example, caja_operacion_id 0 with an
        ' open session operation 15 becomes 15, while a closed one leaves it at 0.
        If caja_operacion_id = 0 AndAlso ClsVariablesSesion.Instancia.CajaOperacion.id > 0 AndAlso Not ClsVariablesSesion.Instancia.CajaOperacion.vCerrada Then
            caja_operacion_id = ClsVariablesSesion.Instancia.CajaOperacion.id
        End If

        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)

        ' Reloading replaces the in-memory values with the stored row, including anything the
        ' database filled in. The reload is given the connection only.
        FillBycheque_movimiento(Me.id, _Conexion)

        Return Me.id
    End Function

    ''' <summary>
    ''' Returns whatever dbTABLAS.Update reports. Unlike the insert paths, it leaves fechahora and
    ''' caja_operacion_id untouched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' An id of 0 marks a new row, and only then are fechahora and the caja operation filled in as
    ''' Insert does.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        If Me.id = 0 Then
            fechahora = ClsMain.FechaHora
            If caja_operacion_id = 0 AndAlso ClsVariablesSesion.Instancia.CajaOperacion.id > 0 AndAlso Not ClsVariablesSesion.Instancia.CajaOperacion.vCerrada Then
                caja_operacion_id = ClsVariablesSesion.Instancia.CajaOperacion.id
            End If
        End If

        Dim ID As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' The row is reloaded only when dbTABLAS returns a positive id. Otherwise the previous
        ' Me.id is returned unchanged, for example 0 for a new row.
        If ID > 0 Then
            Me.id = ID
            FillBycheque_movimiento(Me.id, _Conexion)
        End If
        Return Me.id
    End Function

    ''' <summary>
    ''' Returns dbTABLAS's result and leaves the instance's values in memory as they were.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Loads the movements for many libro diario ids in a single query. An empty list returns at
    ''' once without querying, which also avoids sending MySQL an empty IN ().
    ''' </summary>
    Public Shared Function FillListByLibroDiarioIds(LibroDiarioIDs As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of cheque_movimiento)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of cheque_movimiento)

            If LibroDiarioIDs.Count > 0 Then
                With Cmd
                    Dim StrIDs As String
                    ' StrIDs starts as Nothing, which the & operator treats as an empty string.
                    ' For ids 4 and 7 the loop builds "4,7," and Remove drops the trailing comma,
                    ' giving "4,7".
                    For Each x In LibroDiarioIDs
                        StrIDs &= x & ","
                    Next
                    StrIDs = StrIDs.Remove(StrIDs.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c " & vbCrLf &
                    " WHERE libro_diario_id IN (" & StrIDs & ")"
                    .Connection = _Conexion


                    Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)

                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByFilter(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, desde As Date, hasta As Date) As List(Of cheque_movimiento)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of cheque_movimiento)

            With Cmd
                ' Also restricted to the sucursales in the session company's StringIdsSucursales,
                ' whose text is inserted straight into the IN list.
                .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c " & vbCrLf &
                " WHERE fechahora >= ?desde AND fechahora < ?hasta AND sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                ' .Date drops the time of day; the range starts at midnight of desde and ends
                ' before midnight after hasta, so the whole end day is included.
                .Parameters.AddWithValue("?desde", desde.Date)
                .Parameters.AddWithValue("?hasta", hasta.Date.AddDays(1))

                .Connection = _Conexion

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)

                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Same steps as FillListByLibroDiarioIds, over cheque_id. The Count check skips the query for
    ''' an empty list, and the loop with Remove builds the comma-separated ids.
    ''' </summary>
    Public Shared Function FillListByChequeIds(ChequeIds As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of cheque_movimiento)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of cheque_movimiento)

            If ChequeIds.Count > 0 Then
                With Cmd
                    Dim StrIDs As String
                    For Each x In ChequeIds
                        StrIDs &= x & ","
                    Next
                    StrIDs = StrIDs.Remove(StrIDs.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c " & vbCrLf &
                    " WHERE cheque_id IN (" & StrIDs & ")"
                    .Connection = _Conexion


                    Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)

                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' String.Join builds the same comma list as the loops above in one step, so 3 and 8 become
    ''' "3,8". The Count check still prevents an empty IN ().
    ''' </summary>
    Public Shared Function FillListByPagoIds(PagoIds As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of cheque_movimiento)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of cheque_movimiento)

            If PagoIds.Count > 0 Then
                With Cmd
                    Dim StrIDs = String.Join(",", PagoIds)
                    .CommandText = "SELECT " & CAMPOS & " FROM cheque_movimiento c " & vbCrLf &
                    " WHERE pago_id IN (" & StrIDs & ")"
                    .Connection = _Conexion


                    Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)

                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

End Class
