' Maps rows of the MySQL table contrato_entrega to objects and writes them back. The shared Fill*
' functions run a SELECT over the CAMPOS column list into a DataTable, and CargarLista and
' CargarFila turn each row into an instance, putting defaults where a column is NULL. The instance
' methods Insert, Update, InsertUpdate and Delete send the current field values. Each opens the
' connection if it is closed, then uses the caller's transaction when one is passed, or else
' begins its own and commits or rolls it back. The related cliente_sucursal and contrato objects
' are loaded lazily through the session connection the first time their properties are read, and
' the v* properties derive display values from the loaded fields.
Imports System.Data.Common
Imports MySql.Data.MySqlClient
Imports modFunciones
Imports modRecursos


Public Class contrato_entrega
     Private _id As Integer
     Private _importe As Decimal
     Private _modalidad As String
     Private _horario As DateTime
     Private _tipo_pago As String
     Private _contrato_id As Integer
     Private _cliente_sucursal_id As Integer
     ''' <summary>
     ''' Neither Sub New nor CargarFila sets this, so it keeps the Char default unless a caller
     ''' assigns it; Clone copies it along with the data fields.
     ''' </summary>
     Private _EstadoFila As Char
     ''' <summary>
     ''' This and _Contrato are caches that stay Nothing until the matching property is first read,
     ''' then hold whatever object was built or assigned.
     ''' </summary>
     Private _Cliente_sucursal As cliente_sucursal
     Private _Contrato As contrato

     Public Property id As Integer
         Get
             Return _id
         End Get
         Set(ByVal value As Integer)
             _id = value
         End Set
     End Property
     Public Property importe As Decimal
         Get
             Return _importe
         End Get
         Set(ByVal value As Decimal)
             _importe = value
         End Set
     End Property
     Public Property modalidad As String
        Get
            Return _modalidad
        End Get
        Set(ByVal value As String)
            _modalidad = value
        End Set
    End Property
     Public Property horario As DateTime
         Get
             Return _horario
         End Get
         Set(ByVal value As DateTime)
             _horario = value
         End Set
     End Property
     Public Property tipo_pago As String
         Get
             Return _tipo_pago
         End Get
         Set(ByVal value As String)
             _tipo_pago = value
         End Set
     End Property
     Public Property contrato_id As Integer
         Get
             Return _contrato_id
         End Get
         Set(ByVal value As Integer)
             _contrato_id = value
         End Set
     End Property
     Public Property cliente_sucursal_id As Integer
         Get
             Return _cliente_sucursal_id
         End Get
         Set(ByVal value As Integer)
             _cliente_sucursal_id = value
         End Set
     End Property
     Public Property EstadoFila As Char
         Get
             Return _EstadoFila
         End Get
         Set(ByVal value As Char)
             _EstadoFila = value
         End Set
     End Property

     Public Property Cliente_sucursal As cliente_sucursal
        Get
            ' On first read this creates an empty cliente_sucursal and queries it only when the id
            ' is positive, so an id of 0 yields a blank object. Because the result is cached,
            ' changing cliente_sucursal_id afterwards does not reload it unless the setter is
            ' first given Nothing.
            If _Cliente_sucursal Is Nothing Then
                _Cliente_sucursal = New cliente_sucursal
                If _cliente_sucursal_id > 0 Then _Cliente_sucursal.FillBycliente_sucursal(_cliente_sucursal_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Cliente_sucursal
        End Get
        Set(ByVal value As cliente_sucursal)
            _Cliente_sucursal = value
        End Set
    End Property

    Public Property Contrato As contrato
        Get
            ' Follows the same lazy pattern as Cliente_sucursal: it is built once, filled through
            ' the session connection only for a positive contrato_id, and cached from then on.
            If _Contrato Is Nothing Then
                _Contrato = New contrato
                If _contrato_id > 0 Then _Contrato.FillBycontrato(_contrato_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Contrato
        End Get
        Set(ByVal value As contrato)
            _Contrato = value
        End Set
    End Property

    ''' <summary>
    ''' Every SELECT here aliases the table as c, which these prefixed columns require; the
    ''' DataTable still exposes the bare column names that CargarFila reads.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.id,c.importe,c.modalidad,c.horario,c.tipo_pago,c.contrato_id,c.cliente_sucursal_id"
        End Get
    End Property

    Sub New()
        _id = 0
        _importe = 0
        _modalidad = ""
        ' A new object starts with 1900-01-01, while a row whose horario is NULL gets
        ' CDate("00:00:00") in CargarFila. The two "empty" states therefore hold different dates.
        _horario = CDate("1900-01-01 00:00:00")
        _tipo_pago = ""
        _contrato_id = 0
        _cliente_sucursal_id = 0
    End Sub

    ''' <summary>
    ''' Copies only the scalar fields; the cached related objects are not carried over, so the clone
    ''' loads its own copies lazily from the same ids when they are read.
    ''' </summary>
    Function Clone() As contrato_entrega
        Dim ret As New contrato_entrega
        With ret
            .id = _id
            .importe = _importe
            .modalidad = _modalidad
            .horario = _horario
            .tipo_pago = _tipo_pago
            .contrato_id = _contrato_id
            .cliente_sucursal_id = _cliente_sucursal_id
            .EstadoFila = _EstadoFila
        End With
        Return ret
    End Function
    'Llenar objetos
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of contrato_entrega)
        Using c As New MySqlCommand
            Dim Lista As New List(Of contrato_entrega)
            With c
                ' Returns every row of the table with no filter and no ordering, so the list
                ' follows whatever order the server returns.
                .CommandText = "SELECT " & CAMPOS & " FROM contrato_entrega c"
                .Connection = _Conexion
                Dim solda As New MySqlDataAdapter(c)
                Dim sdt As New DataTable
                solda.Fill(sdt)
                CargarLista(sdt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByCliente_sucursal(cliente_sucursal_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of contrato_entrega)
        Using c As New MySqlCommand
            Dim Lista As New List(Of contrato_entrega)
            With c
                .CommandText = "SELECT " & CAMPOS & " FROM contrato_entrega c" & vbCrLf
                .CommandText += "WHERE cliente_sucursal_id = ?cliente_sucursal_id"
                ' The id is bound as a parameter rather than concatenated into the SQL, and this
                ' query and FillListByContrato share the same fill path through CargarLista.
                .Parameters.AddWithValue("?cliente_sucursal_id", cliente_sucursal_id)
                .Connection = _Conexion
                Dim solda As New MySqlDataAdapter(c)
                Dim sdt As New DataTable
                solda.Fill(sdt)
                CargarLista(sdt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByContrato(contrato_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of contrato_entrega)
        Using c As New MySqlCommand
            Dim Lista As New List(Of contrato_entrega)
            With c
                .CommandText = "SELECT " & CAMPOS & " FROM contrato_entrega c" & vbCrLf
                .CommandText += "WHERE contrato_id = ?contrato_id"
                .Parameters.AddWithValue("?contrato_id", contrato_id)
                .Connection = _Conexion
                Dim solda As New MySqlDataAdapter(c)
                Dim sdt As New DataTable
                solda.Fill(sdt)
                CargarLista(sdt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given without clearing it. An empty table leaves the list
    ''' unchanged, so callers get an empty list rather than Nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of contrato_entrega))
        If Dt.Rows.Count > 0 Then
            For Each r As DataRow In Dt.Rows
                Dim c As New contrato_entrega
                CargarFila(r, c)
                Lista.Add(c)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As contrato_entrega)
        ' Each column is tested for DBNull before being assigned, because assigning DBNull to an
        ' Integer, Decimal or String field would throw. The assignments rely on implicit
        ' conversion from Object.
        If Fila("id") IsNot DBNull.Value Then O.id = Fila("id") Else O.id = 0
        If Fila("importe") IsNot DBNull.Value Then O.importe = Fila("importe") Else O.importe = 0
        If Fila("modalidad") IsNot DBNull.Value Then O.modalidad = Fila("modalidad") Else O.modalidad = ""
        ' The value goes through its string form and back, so the result depends on the current
        ' culture being able to parse what ToString produced for that culture.
        If Fila("horario") IsNot DBNull.Value Then O.horario = DateTime.Parse(Fila("horario").ToString) Else O.horario = CDate("00:00:00")
        If Fila("tipo_pago") IsNot DBNull.Value Then O.tipo_pago = Fila("tipo_pago") Else O.tipo_pago = ""
        If Fila("contrato_id") IsNot DBNull.Value Then O.contrato_id = Fila("contrato_id") Else O.contrato_id = 0
        If Fila("cliente_sucursal_id") IsNot DBNull.Value Then O.cliente_sucursal_id = Fila("cliente_sucursal_id") Else O.cliente_sucursal_id = 0
    End Sub

    Public Sub FillBycontrato_entrega(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using c As New MySqlCommand
            With c
                .CommandText = "SELECT " & CAMPOS & " FROM contrato_entrega c WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim a As New MySqlDataAdapter(c)
                Dim b As New DataTable
                a.Fill(b)
                ' When no row matches Id, nothing is loaded and the object keeps whatever values
                ' it already had, including its previous id.
                If b.Rows.Count > 0 Then CargarFila(b.Rows(0), Me)
            End With
        End Using
    End Sub
    'Insert
    Public Overloads Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim p As New MySqlParameter
        Using c As New MySqlCommand
            ' The connection is opened here if needed but is never closed by this method, so the
            ' caller keeps ownership of it.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            Dim myTrans As MySqlTransaction
            ' With no transaction passed in, the method begins and owns one, committing or rolling
            ' it back itself. With a caller's transaction, commit and rollback are left to the
            ' caller so several writes can succeed or fail together.
            If _tran Is Nothing Then myTrans = _Conexion.BeginTransaction() Else myTrans = _tran
            c.Transaction = myTrans
            c.Connection = _Conexion
            Try
                c.CommandText = "INSERT INTO contrato_entrega (importe,modalidad,horario,tipo_pago,contrato_id,cliente_sucursal_id) " & _
                                 "VALUES (?importe,?modalidad,?horario,?tipo_pago,?contrato_id,?cliente_sucursal_id)"
                p = c.Parameters.Add("?importe", MySqlDbType.Decimal, 10)
                p.Value = importe
                p = c.Parameters.Add("?modalidad", MySqlDbType.Set, 0)
                p.Value = modalidad
                p = c.Parameters.Add("?horario", MySqlDbType.DateTime, 0)
                p.Value = horario
                p = c.Parameters.Add("?tipo_pago", MySqlDbType.Enum, 0)
                p.Value = tipo_pago
                p = c.Parameters.Add("?contrato_id", MySqlDbType.UInt24, 5)
                p.Value = contrato_id
                p = c.Parameters.Add("?cliente_sucursal_id", MySqlDbType.UInt32, 10)
                ' A cliente_sucursal_id of 0 is stored as NULL, while contrato_id is always sent
                ' as given, even when it is 0.
                If cliente_sucursal_id = 0 Then p.Value = DBNull.Value Else p.Value = cliente_sucursal_id
                c.ExecuteNonQuery()
                If _tran Is Nothing Then myTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then myTrans.Rollback()
                ' Only the message is kept. The original exception type, inner exception and stack
                ' trace are not passed on to the caller.
                Throw New Exception(ex.Message)
            End Try
            ' After a successful insert, the generated key is copied into id, so a later Update or
            ' Delete on this same object targets the new row.
            id = c.LastInsertedId
            Return c.LastInsertedId
        End Using
    End Function
    'Update
    Public Overloads Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim p As New MySqlParameter
        Using c As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            Dim myTrans As MySqlTransaction
            If _tran Is Nothing Then myTrans = _Conexion.BeginTransaction() Else myTrans = _tran
            c.Transaction = myTrans
            c.Connection = _Conexion
            Try
                ' Matches the row by id and overwrites every data column. It returns True whenever
                ' no exception occurs, even if no row has that id.
                c.CommandText = "UPDATE contrato_entrega SET importe=?importe,modalidad=?modalidad,horario=?horario,tipo_pago=?tipo_pago,contrato_id=?contrato_id,cliente_sucursal_id=?cliente_sucursal_id WHERE id=?id"
                p = c.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                p.Value = id
                p = c.Parameters.Add("?importe", MySqlDbType.Decimal, 10)
                p.Value = importe
                p = c.Parameters.Add("?modalidad", MySqlDbType.Set, 0)
                p.Value = modalidad
                p = c.Parameters.Add("?horario", MySqlDbType.DateTime, 0)
                p.Value = horario
                p = c.Parameters.Add("?tipo_pago", MySqlDbType.Enum, 0)
                p.Value = tipo_pago
                p = c.Parameters.Add("?contrato_id", MySqlDbType.UInt24, 5)
                p.Value = contrato_id
                p = c.Parameters.Add("?cliente_sucursal_id", MySqlDbType.UInt32, 10)
                ' Uses the same zero-to-NULL rule as Insert, so setting cliente_sucursal_id to 0
                ' clears the link in the stored row.
                If cliente_sucursal_id = 0 Then p.Value = DBNull.Value Else p.Value = cliente_sucursal_id
                c.ExecuteNonQuery()
                If _tran Is Nothing Then myTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then myTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    'InsertUpdate
    Public Overloads Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim p As New MySqlParameter
        Using c As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            Dim myTrans As MySqlTransaction
            If _tran Is Nothing Then myTrans = _Conexion.BeginTransaction() Else myTrans = _tran
            c.Transaction = myTrans
            c.Connection = _Conexion
            Try
                ' This is an upsert: if the key already exists, MySQL updates that row instead of
                ' failing, and otherwise it inserts a new one.
                c.CommandText = "INSERT INTO contrato_entrega (id,importe,modalidad,horario,tipo_pago,contrato_id,cliente_sucursal_id) " & _
                                 "VALUES (?id,?importe,?modalidad,?horario,?tipo_pago,?contrato_id,?cliente_sucursal_id)" & vbCrLf & _
                                 " ON DUPLICATE KEY UPDATE importe=?importe,modalidad=?modalidad,horario=?horario,tipo_pago=?tipo_pago,contrato_id=?contrato_id,cliente_sucursal_id=?cliente_sucursal_id"
                p = c.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                ' An id of 0 is sent as NULL so the database generates a key and a new row is
                ' inserted. A non-zero id that already exists, for example 15, takes the ON
                ' DUPLICATE KEY UPDATE branch instead.
                If id = 0 Then p.Value = DBNull.Value Else p.Value = id
                p = c.Parameters.Add("?importe", MySqlDbType.Decimal, 10)
                p.Value = importe
                p = c.Parameters.Add("?modalidad", MySqlDbType.Set, 0)
                p.Value = modalidad
                p = c.Parameters.Add("?horario", MySqlDbType.DateTime, 0)
                p.Value = horario
                p = c.Parameters.Add("?tipo_pago", MySqlDbType.Enum, 0)
                p.Value = tipo_pago
                p = c.Parameters.Add("?contrato_id", MySqlDbType.UInt24, 5)
                p.Value = contrato_id
                p = c.Parameters.Add("?cliente_sucursal_id", MySqlDbType.UInt32, 10)
                If cliente_sucursal_id = 0 Then p.Value = DBNull.Value Else p.Value = cliente_sucursal_id
                c.ExecuteNonQuery()
                If _tran Is Nothing Then myTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then myTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The id is replaced only when the driver reports a positive inserted id. Otherwise
            ' the existing id is kept and returned; for example, updating the row with id 15
            ' returns 15.
            If c.LastInsertedId > 0 Then id = c.LastInsertedId
            Return id
        End Using
    End Function
    'Delete
    Public Overloads Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim p As New MySqlParameter
        Using c As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            Dim myTrans As MySqlTransaction
            If _tran Is Nothing Then myTrans = _Conexion.BeginTransaction() Else myTrans = _tran
            c.Transaction = myTrans
            c.Connection = _Conexion
            Try
                ' Deletes by the current id only, and returns True whenever no exception occurs,
                ' even if no row matched.
                c.CommandText = "DELETE FROM contrato_entrega WHERE id=?id"
                p = c.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                p.Value = id
                c.ExecuteNonQuery()
                If _tran Is Nothing Then myTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then myTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function


    Public ReadOnly Property vDireccion As String
        Get
            ' Reading this triggers the lazy load of Cliente_sucursal, which may query the
            ' database through the session connection.
            Return Cliente_sucursal.direccion
        End Get
    End Property

    Public ReadOnly Property vModalidadDays As SortedSet(Of DayOfWeek)
        Get
            ' Works by uppercasing modalidad and searching it for each Spanish day name, with and
            ' without the accent on miércoles and sábado. For example, "lunes y jueves" yields
            ' Monday and Thursday. Because the search is for substrings, any text containing a day
            ' name counts. The SortedSet orders days by enum value, so Sunday comes first when
            ' present.
            Dim ret As New SortedSet(Of DayOfWeek)
            ' The constructor and CargarFila both make modalidad an empty string rather than
            ' Nothing, which these ToUpper calls depend on; an empty string yields an empty set.
            If modalidad.ToUpper.Contains("LUNES") Then ret.Add(DayOfWeek.Monday)
            If modalidad.ToUpper.Contains("MARTES") Then ret.Add(DayOfWeek.Tuesday)
            If modalidad.ToUpper.Contains("MIÉRCOLES") Or modalidad.ToUpper.Contains("MIERCOLES") Then ret.Add(DayOfWeek.Wednesday)
            If modalidad.ToUpper.Contains("JUEVES") Then ret.Add(DayOfWeek.Thursday)
            If modalidad.ToUpper.Contains("VIERNES") Then ret.Add(DayOfWeek.Friday)
            If modalidad.ToUpper.Contains("SÁBADO") Or modalidad.ToUpper.Contains("SABADO") Then ret.Add(DayOfWeek.Saturday)
            If modalidad.ToUpper.Contains("DOMINGO") Then ret.Add(DayOfWeek.Sunday)
            Return ret
        End Get
    End Property

    Public ReadOnly Property v_ImporteModalidad As String
        Get
            ' The currency format uses the current culture's symbol and separators, followed by
            ' the raw modalidad text after a dash.
            Return String.Format("{0:c}", importe) & " - " & modalidad
        End Get
    End Property

    ''' <summary>
    ''' Entregas pertenecientes a las ID de contrato en la lista
    ''' </summary>
    Public Shared Function FillListByContratoIds(ContratoID As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of contrato_entrega)
        Using c As New MySqlCommand
            Dim Lista As New List(Of contrato_entrega)
            ' Skipping the query for an empty list avoids building "IN ()", and also avoids the
            ' Remove call, which would throw on an empty string.
            If ContratoID.Count > 0 Then
                With c
                    Dim ids As String = ""
                    ' The ids are concatenated directly into the SQL instead of bound as
                    ' parameters; since they are Integers, the text holds only digits, minus signs
                    ' and commas.
                    For Each id As Integer In ContratoID
                        ids &= id & ","
                    Next
                    ' Strips the trailing comma, so [3, 7] becomes "3,7," and then "3,7".
                    ids = ids.Remove(ids.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM contrato_entrega c " & vbCrLf
                    .CommandText &= " WHERE contrato_id IN (" & ids & ")"
                    .Connection = _Conexion
                    Dim solda As New MySqlDataAdapter(c)
                    Dim sdt As New DataTable
                    solda.Fill(sdt)
                    CargarLista(sdt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

End Class
