' Maps rows of the contrato_entrega table to objects and back through MySQL commands. Every read
' path runs a SELECT built from the shared CAMPOS column list, fills a DataTable and passes it to
' CargarLista and CargarFila, which turn DBNull columns into zero, empty or fixed-date defaults.
' Insert, Update, InsertUpdate and Delete follow one pattern: open a closed connection, use the
' caller's transaction or start their own, and commit or roll back only a transaction they
' started. The related cliente_sucursal and contrato objects are loaded lazily through the session
' connection, and read-only properties derive the address, the delivery weekdays and a display
' label from the loaded fields.
Imports MySql.Data.MySqlClient

Public Class contrato_entrega
    Public Property id As Integer
    Public Property importe As Decimal
    Public Property modalidad As String
    Public Property horario As DateTime
    Public Property tipo_pago As String
    Public Property contrato_id As Integer
    Public Property cliente_sucursal_id As Integer
    ''' <summary>
    ''' No SELECT, INSERT or UPDATE here reads or writes this field, and New leaves it at its
    ''' default; only Clone copies it.
    ''' </summary>
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Cache for the lazy Cliente_sucursal property; once set, it is returned as is, even if
    ''' cliente_sucursal_id changes later.
    ''' </summary>
    Private _Cliente_sucursal As cliente_sucursal
    Public Property Cliente_sucursal() As cliente_sucursal
        Get
            ' The first Get always creates an object, so callers never receive Nothing. It is
            ' filled from the database only when the id is positive, so an id of 0 yields an empty
            ' cliente_sucursal.
            If _Cliente_sucursal Is Nothing Then
                _Cliente_sucursal = New cliente_sucursal
                ' _cliente_sucursal_id is the backing field of the cliente_sucursal_id auto
                ' property. This reads the id as it stands at the first access.
                If _cliente_sucursal_id > 0 Then
                    _Cliente_sucursal.FillBycliente_sucursal(_cliente_sucursal_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cliente_sucursal
        End Get
        Set(ByVal value As cliente_sucursal)
            _Cliente_sucursal = value
        End Set
    End Property

    ''' <summary>
    ''' Cache for the lazy Contrato property, with the same rules as Cliente_sucursal: an empty
    ''' object when contrato_id is 0, and no reload after the first Get.
    ''' </summary>
    Private _Contrato As contrato
    Public Property Contrato() As contrato
        Get
            If _Contrato Is Nothing Then
                _Contrato = New contrato
                If _contrato_id > 0 Then
                    _Contrato.FillBycontrato(_contrato_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Contrato
        End Get
        Set(ByVal value As contrato)
            _Contrato = value
        End Set
    End Property
    ''' <summary>
    ''' Every SELECT in this class aliases the table as c, so these names must stay in step with the
    ''' columns CargarFila reads.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String = "c.id,c.importe,c.modalidad,c.horario,c.tipo_pago,c.contrato_id,c.cliente_sucursal_id"

    Public Sub New()
        Me.id = 0
        Me.importe = 0.0
        Me.modalidad = ""
        ' The string is implicitly converted to a DateTime. A NULL horario read by CargarFila
        ' becomes midnight of year 1 instead, so new and loaded objects do not share the same
        ' "empty" date.
        Me.horario = "1900-01-01 00:00:00"
        Me.tipo_pago = ""
        Me.contrato_id = 0
        Me.cliente_sucursal_id = 0
    End Sub

    ''' <summary>
    ''' Copies only the column values and EstadoFila. The cached related objects are not copied, so
    ''' the clone loads its own on first access.
    ''' </summary>
    Function Clone() As contrato_entrega
        Dim _contrato_entrega As New contrato_entrega()
        _contrato_entrega.id = id
        _contrato_entrega.importe = importe
        _contrato_entrega.modalidad = modalidad
        _contrato_entrega.horario = horario
        _contrato_entrega.tipo_pago = tipo_pago
        _contrato_entrega.contrato_id = contrato_id
        _contrato_entrega.cliente_sucursal_id = cliente_sucursal_id
        _contrato_entrega.EstadoFila = EstadoFila
        Return _contrato_entrega
    End Function

    ''' <summary>
    ''' Returns every row with no filter. An empty table gives an empty list, never Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of contrato_entrega)
        Using Com As New MySqlCommand
            Dim Lista As New List(Of contrato_entrega)
            Com.CommandText = "SELECT " & CAMPOS & " FROM contrato_entrega c"

            Com.Connection = _Conexion

            Dim da As New MySqlDataAdapter(Com)
            Dim Dt As New DataTable
            ' DataAdapter.Fill opens a closed connection and closes it again when it finishes, so
            ' the read methods also work with a closed connection.
            da.Fill(Dt)

            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByCliente_sucursal(cliente_sucursal_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of contrato_entrega)
        Using Com As New MySqlCommand
            Dim Lista As New List(Of contrato_entrega)
            ' The literal ends with a line break, and that break is the only whitespace separating
            ' the table alias from the WHERE appended below.
            Com.CommandText = "SELECT " & CAMPOS & " FROM contrato_entrega c
"
            With Com
                .CommandText += "WHERE cliente_sucursal_id = ?cliente_sucursal_id"
                .Parameters.AddWithValue("?cliente_sucursal_id", cliente_sucursal_id)
                .Connection = _Conexion
            End With

            Dim da As New MySqlDataAdapter(Com)
            Dim Dt As New DataTable
            da.Fill(Dt)

            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Same shape as FillListByCliente_sucursal, filtered on contrato_id instead. The parameter
    ''' keeps the value out of the SQL text.
    ''' </summary>
    Public Shared Function FillListByContrato(contrato_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of contrato_entrega)
        Using Com As New MySqlCommand
            Dim Lista As New List(Of contrato_entrega)
            Com.CommandText = "SELECT " & CAMPOS & " FROM contrato_entrega c
"
            With Com
                .CommandText += "WHERE contrato_id = ?contrato_id"
                .Parameters.AddWithValue("?contrato_id", contrato_id)
                .Connection = _Conexion
            End With

            Dim da As New MySqlDataAdapter(Com)
            Dim Dt As New DataTable
            da.Fill(Dt)

            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the caller's list without clearing it, so items from earlier calls stay in place.
    ''' The Count check only skips the loop for an empty table.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of contrato_entrega))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New contrato_entrega
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills an existing object column by column, replacing each DBNull with 0, an empty string or
    ''' a fixed time. Numeric and string values rely on implicit conversion from the DataRow's
    ''' Object values.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As contrato_entrega)
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Fila("importe") IsNot DBNull.Value Then
            O.importe = Fila("importe")
        Else
            O.importe = 0.0
        End If
        If Fila("modalidad") IsNot DBNull.Value Then
            O.modalidad = Fila("modalidad")
        Else
            O.modalidad = ""
        End If
        ' The value is round-tripped through ToString and DateTime.Parse, so both the text and its
        ' parsing follow the current culture.
        If Fila("horario") IsNot DBNull.Value Then
            O.horario = DateTime.Parse(Fila("horario").ToString)
        Else
            ' CDate of a time-only string yields midnight on 0001-01-01, not the 1900 date that
            ' New sets.
            O.horario = CDate("00:00:00")
        End If
        If Fila("tipo_pago") IsNot DBNull.Value Then
            O.tipo_pago = Fila("tipo_pago")
        Else
            O.tipo_pago = ""
        End If
        If Fila("contrato_id") IsNot DBNull.Value Then
            O.contrato_id = Fila("contrato_id")
        Else
            O.contrato_id = 0
        End If
        If Fila("cliente_sucursal_id") IsNot DBNull.Value Then
            O.cliente_sucursal_id = Fila("cliente_sucursal_id")
        Else
            O.cliente_sucursal_id = 0
        End If

    End Sub

    ''' <summary>
    ''' Loads into the current instance. When no row matches the id, every field keeps its previous
    ''' value and no error is raised.
    ''' </summary>
    Public Sub FillBycontrato_entrega(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Com As New MySqlCommand
            Com.CommandText = "SELECT " & CAMPOS & " FROM contrato_entrega c WHERE id=?id"
            Com.Connection = _Conexion
            Com.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(Com)
            Dim Dt As New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The id column is left out, so the database assigns it. After a successful execute, that id
    ''' is stored in Me.id and returned, narrowed from the connector's Long to Int32.
    ''' </summary>
    Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim Param As New MySqlParameter
        Using cmd As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            ' With no caller transaction, this method owns the one it starts and must commit or
            ' roll it back itself. With a caller transaction, both decisions are left to the
            ' caller.
            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO contrato_entrega (importe,modalidad,horario,tipo_pago,contrato_id,cliente_sucursal_id) VALUES (?importe,?modalidad,?horario,?tipo_pago,?contrato_id,?cliente_sucursal_id)"

                Param = cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 10)
                Param.Value = importe

                Param = cmd.Parameters.Add("?modalidad", MySqlDbType.Set, 0)
                Param.Value = modalidad

                Param = cmd.Parameters.Add("?horario", MySqlDbType.DateTime, 0)
                Param.Value = horario

                Param = cmd.Parameters.Add("?tipo_pago", MySqlDbType.Enum, 0)
                Param.Value = tipo_pago

                Param = cmd.Parameters.Add("?contrato_id", MySqlDbType.UInt24, 5)
                Param.Value = contrato_id

                Param = cmd.Parameters.Add("?cliente_sucursal_id", MySqlDbType.UInt32, 10)
                ' An id of 0 is written as NULL for cliente_sucursal_id, whereas contrato_id is
                ' always sent as its numeric value.
                If cliente_sucursal_id = 0 Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = cliente_sucursal_id
                End If

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                ' The rethrown exception is a plain Exception carrying only the original message,
                ' so callers cannot catch MySqlException here.
                Throw New Exception(ex.Message)
            End Try
            ' This runs only when no exception was thrown, because the Catch always rethrows.
            Me.id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using

    End Function
    ''' <summary>
    ''' Overwrites every column of the row whose key equals id, using the same parameter types and
    ''' the same NULL rule for cliente_sucursal_id as Insert.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter

        Using cmd As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE contrato_entrega SET importe=?importe,modalidad=?modalidad,horario=?horario,tipo_pago=?tipo_pago,contrato_id=?contrato_id,cliente_sucursal_id=?cliente_sucursal_id WHERE id=?id"

                Param = cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                Param.Value = id

                Param = cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 10)
                Param.Value = importe

                Param = cmd.Parameters.Add("?modalidad", MySqlDbType.Set, 0)
                Param.Value = modalidad

                Param = cmd.Parameters.Add("?horario", MySqlDbType.DateTime, 0)
                Param.Value = horario

                Param = cmd.Parameters.Add("?tipo_pago", MySqlDbType.Enum, 0)
                Param.Value = tipo_pago

                Param = cmd.Parameters.Add("?contrato_id", MySqlDbType.UInt24, 5)
                Param.Value = contrato_id

                Param = cmd.Parameters.Add("?cliente_sucursal_id", MySqlDbType.UInt32, 10)
                If cliente_sucursal_id = 0 Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = cliente_sucursal_id
                End If

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Returns True whenever no exception occurs, including when no row had that id and
            ' nothing changed.
            Return True
        End Using

    End Function

    ''' <summary>
    ''' Upsert: inserts a row, or updates the existing row on a key conflict, in one statement. The
    ''' resulting id is returned and stored in the object.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim Param As New MySqlParameter

        Using cmd As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO contrato_entrega (id,importe,modalidad,horario,tipo_pago,contrato_id,cliente_sucursal_id) VALUES (?id,?importe,?modalidad,?horario,?tipo_pago,?contrato_id,?cliente_sucursal_id)
 ON DUPLICATE KEY UPDATE importe=?importe,modalidad=?modalidad,horario=?horario,tipo_pago=?tipo_pago,contrato_id=?contrato_id,cliente_sucursal_id=?cliente_sucursal_id"
                Param = cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                ' An id of 0 is sent as NULL so the database assigns a new one. For example, a new
                ' object with id 0 inserted as row 57 leaves id at 57 and returns 57.
                If id = 0 Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = id
                End If

                Param = cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 10)
                Param.Value = importe

                Param = cmd.Parameters.Add("?modalidad", MySqlDbType.Set, 0)
                Param.Value = modalidad

                Param = cmd.Parameters.Add("?horario", MySqlDbType.DateTime, 0)
                Param.Value = horario

                Param = cmd.Parameters.Add("?tipo_pago", MySqlDbType.Enum, 0)
                Param.Value = tipo_pago

                Param = cmd.Parameters.Add("?contrato_id", MySqlDbType.UInt24, 5)
                Param.Value = contrato_id

                Param = cmd.Parameters.Add("?cliente_sucursal_id", MySqlDbType.UInt32, 10)
                If cliente_sucursal_id = 0 Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = cliente_sucursal_id
                End If

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            ' The id is replaced only when LastInsertedId is positive. Otherwise, as when the
            ' update branch runs for an existing id such as 12, the current id is kept and
            ' returned.
            If cmd.LastInsertedId > 0 Then
                id = cmd.LastInsertedId
            End If
            Return id
        End Using

    End Function

    ''' <summary>
    ''' Removes the row keyed by id and returns True unless the command throws, even when no row
    ''' matched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Using cmd As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM contrato_entrega WHERE id=?id"

                Param = cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                Param.Value = id

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    tran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Reading this triggers the lazy load of Cliente_sucursal. With cliente_sucursal_id at 0, it
    ''' returns the direccion of an empty object.
    ''' </summary>
    Public ReadOnly Property vDireccion As String
        Get
            Return Cliente_sucursal.direccion
        End Get
    End Property
    ''' <summary>
    ''' Finds weekday names by substring match on the upper-cased modalidad. The SortedSet removes
    ''' duplicates and orders days by enum value, so Sunday comes first.
    ''' </summary>
    Public ReadOnly Property vModalidadDays As SortedSet(Of DayOfWeek)
        Get
            Dim resultado As New SortedSet(Of DayOfWeek)

#Region "Dias de Entrega"

            ' For example, "Lunes,Miércoles,Sabado" upper-cases to "LUNES,MIÉRCOLES,SABADO" and
            ' gives Monday, Wednesday and Saturday. Text with no day names gives an empty set.
            If modalidad.ToUpper.Contains("LUNES") Then
                resultado.Add(DayOfWeek.Monday)
            End If
            If modalidad.ToUpper.Contains("MARTES") Then
                resultado.Add(DayOfWeek.Tuesday)
            End If
            ' Both the accented and the unaccented spelling are accepted. ToUpper follows the
            ' current culture.
            If modalidad.ToUpper.Contains("MIÉRCOLES") Or modalidad.ToUpper.Contains("MIERCOLES") Then
                resultado.Add(DayOfWeek.Wednesday)
            End If
            If modalidad.ToUpper.Contains("JUEVES") Then
                resultado.Add(DayOfWeek.Thursday)
            End If
            If modalidad.ToUpper.Contains("VIERNES") Then
                resultado.Add(DayOfWeek.Friday)
            End If
            If modalidad.ToUpper.Contains("SÁBADO") Or modalidad.ToUpper.Contains("SABADO") Then
                resultado.Add(DayOfWeek.Saturday)
            End If
            If modalidad.ToUpper.Contains("DOMINGO") Then
                resultado.Add(DayOfWeek.Sunday)
            End If
#End Region
            Return resultado
        End Get
    End Property


    ''' <summary>
    ''' The :c format uses the current culture's currency symbol and decimals.
    ''' </summary>
    Public ReadOnly Property v_ImporteModalidad As String
        Get
            Return $"{importe:c} - {modalidad}"
        End Get
    End Property

    ''' <summary>
    ''' recupera las filas de los contratos en una lista pasada como parametro
    ''' </summary>
    ''' <param name="ContratoID">Lista de ids de contratos</param>
    ''' <param name="_Conexion">Conexión que debe estar abierta</param>
    Public Shared Function FillListByContratoIds(ContratoID As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of contrato_entrega)
        ' The ids are integers, so they are joined straight into an IN list rather than passed as
        ' parameters.
        Using Com As New MySqlCommand
            Dim Lista As New List(Of contrato_entrega)
            Dim Ids As String
            ' An empty id list sends no query and returns an empty list.
            If ContratoID.Count > 0 Then
                With Com
                    For Each ID As Integer In ContratoID
                        Ids += CStr(ID) + ","
                    Next
                    ' Ids starts as Nothing, which VB concatenation treats as empty text. For [3,
                    ' 8] the loop builds "3,8,", and this removes the trailing comma to give
                    ' "3,8". Duplicate ids still match each row only once.
                    Ids = Ids.Remove(Ids.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM contrato_entrega c 
 WHERE contrato_id IN (" + Ids + ")"
                    .Connection = _Conexion
                End With

                Dim da As New MySqlDataAdapter(Com)
                Dim Dt As New DataTable
                da.Fill(Dt)

                CargarLista(Dt, Lista)
            End If
            Return Lista
        End Using

    End Function


End Class
