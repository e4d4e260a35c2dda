' Maps rows of estilo_propiedad, name and value pairs that each point to an estilo_control row
' through estilo_control_id, and writes them back with MySQL commands. The three read paths all
' fill a DataTable and hand each row to CargarFila: all rows, rows of one control, or one row by
' id. Writes follow the same transaction pattern as estilo_control: they join the caller's
' transaction or run and finish their own. The parent object is not queried. It is looked up
' lazily by id in ClsEnumerados.Instancia.lst_estilo_control.
Imports MySql.Data.MySqlClient

Public Class estilo_propiedad
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Private _nombre As String
    Public Property nombre() As String
        Get
            Return _nombre
        End Get
        Set(ByVal value As String)
            _nombre = value
        End Set
    End Property
    Private _valor As String
    Public Property valor() As String
        Get
            Return _valor
        End Get
        Set(ByVal value As String)
            _valor = value
        End Set
    End Property
    ''' <summary>
    ''' This is the link to the parent row. A value of 0 means no parent, and the Estilo_control
    ''' getter then returns a new empty estilo_control.
    ''' </summary>
    Private _estilo_control_id As Integer
    Public Property estilo_control_id() As Integer
        Get
            Return _estilo_control_id
        End Get
        Set(ByVal value As Integer)
            _estilo_control_id = value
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
    ''' <summary>
    ''' Once resolved, the parent is cached, so changing estilo_control_id afterwards does not
    ''' change what the getter returns until the setter assigns Nothing.
    ''' </summary>
    Private _Estilo_control As estilo_control
    Public Property Estilo_control() As estilo_control
        Get
            ' When estilo_control_id is 4, the getter returns the shared list's entry with id 4
            ' itself, not a copy, so edits made through it are seen by every other user of that
            ' list.
            If _Estilo_control Is Nothing Then
                _Estilo_control = New estilo_control
                If (_estilo_control_id > 0 AndAlso Me.estilo_control_id > 0) Then
                    ' An id missing from the cache leaves the empty estilo_control.
                    _Estilo_control = If(ClsEnumerados.Instancia.lst_estilo_control.FirstOrDefault(Function(ec) ec.id = Me.estilo_control_id), _Estilo_control)
                End If
            End If
            Return _Estilo_control
        End Get
        Set(ByVal value As estilo_control)
            _Estilo_control = value
        End Set
    End Property
    Public Sub New()
        id = 0
        nombre = ""
        valor = ""
        estilo_control_id = 0
    End Sub
    ''' <summary>
    ''' The columns carry the alias e, so each query built from CAMPOS aliases estilo_propiedad as
    ''' e.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "e.id,e.nombre,e.valor,e.estilo_control_id"
        End Get
    End Property
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of estilo_propiedad)
        Using ocmd As New MySqlCommand
            Dim Lista As New List(Of estilo_propiedad)
            With ocmd
                .CommandText = "SELECT " & CAMPOS & " FROM estilo_propiedad e"
                .Connection = _Conexion
                Dim Dap As New MySqlDataAdapter(ocmd)
                Dim Dt As New DataTable
                Dap.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' The vbCrLf keeps the FROM clause and the appended WHERE clause apart when the text is
    ''' concatenated. The id is bound as a parameter, and a control with no properties yields an
    ''' empty list.
    ''' </summary>
    Public Shared Function FillListByEstilo_control(ByVal estilo_control_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of estilo_propiedad)

        Using ocmd As New MySqlCommand
            Dim Lista As New List(Of estilo_propiedad)
            With ocmd
                .CommandText = "SELECT " & CAMPOS & " FROM estilo_propiedad e" & vbCrLf
                .CommandText &= "WHERE estilo_control_id = ?estilo_control_id"

                .Parameters.AddWithValue("?estilo_control_id", estilo_control_id)

                .Connection = _Conexion
                Dim Dap As New MySqlDataAdapter(ocmd)
                Dim Dt As New DataTable
                Dap.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Lista is filled in place, one object per row, in the order the rows came back.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of estilo_propiedad))
        If Dt.Rows.Count > 0 Then
            For Each Drow As DataRow In Dt.Rows
                Dim O As New estilo_propiedad
                CargarFila(Drow, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' NULL columns become 0 or "". A NULL estilo_control_id therefore reads as 0, which the
    ''' Estilo_control getter treats as having no parent.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As estilo_propiedad)
        If Fila("id") IsNot DBNull.Value Then O.id = CInt(Fila("id")) Else O.id = 0
        If Fila("nombre") IsNot DBNull.Value Then O.nombre = CStr(Fila("nombre")) Else O.nombre = ""
        If Fila("valor") IsNot DBNull.Value Then O.valor = CStr(Fila("valor")) Else O.valor = ""
        If Fila("estilo_control_id") IsNot DBNull.Value Then O.estilo_control_id = CInt(Fila("estilo_control_id")) Else O.estilo_control_id = 0
    End Sub
    ''' <summary>
    ''' Loads into this instance. When no row has that id, every property keeps its previous value.
    ''' </summary>
    Public Sub FillByestilo_propiedad(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using ocmd As New MySqlCommand
            ocmd.CommandText = "SELECT " & CAMPOS & " FROM estilo_propiedad e WHERE id=?id"
            ocmd.Connection = _Conexion
            ocmd.Parameters.AddWithValue("id", Id)
            Dim Dap As New MySqlDataAdapter(ocmd)
            Dim Dt As New DataTable
            Dap.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Drow As DataRow = Dt.Rows(0)
                CargarFila(Drow, Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' The cached parent is not copied, so the clone resolves its own Estilo_control from the
    ''' shared list on first access.
    ''' </summary>
    Public Function Clone() As estilo_propiedad
        Dim o As New estilo_propiedad()
        o.id = id
        o.nombre = nombre
        o.valor = valor
        o.estilo_control_id = estilo_control_id
        o.EstadoFila = EstadoFila
        Return o
    End Function
    ''' <summary>
    ''' Unlike estilo_control.Insert, id is sent explicitly along with the other columns. Afterwards
    ''' both the id property and the return value come from the driver's LastInsertedId.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim par As New MySqlParameter
        Using ocmd As New MySqlCommand
            ' The connection is opened if needed and left open. Commit and rollback happen here
            ' only when this method began the transaction itself; a transaction passed in is left
            ' for the caller to finish.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            Dim Mytran As MySqlTransaction
            If _tran Is Nothing Then
                Mytran = _Conexion.BeginTransaction
            Else
                Mytran = _tran
            End If
            With ocmd
                .Transaction = Mytran
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO estilo_propiedad (id,nombre,valor,estilo_control_id) VALUES (?id,?nombre,?valor,?estilo_control_id)"
                    .Parameters.Add("?id", MySqlDbType.Int32, 11).Value = id
                    .Parameters.Add("?nombre", MySqlDbType.VarString, 80).Value = nombre
                    .Parameters.Add("?valor", MySqlDbType.VarString, 150).Value = valor
                    .Parameters.Add("?estilo_control_id", MySqlDbType.Int24, 6).Value = estilo_control_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Mytran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Mytran.Rollback()
                    ' Only the message survives; the original exception type and inner exception
                    ' are dropped.
                    Throw New Exception(ex.Message)
                End Try
                id = CInt(.LastInsertedId)
                Return CInt(.LastInsertedId)
            End With
        End Using
    End Function
    ''' <summary>
    ''' Because estilo_control_id is in the SET list, changing it before calling Update moves the
    ''' property to another control. True is returned whenever no exception is raised, even when no
    ''' row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim par As New MySqlParameter
        Using ocmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            Dim Mytran As MySqlTransaction
            If _tran Is Nothing Then
                Mytran = _Conexion.BeginTransaction
            Else
                Mytran = _tran
            End If
            With ocmd
                .Transaction = Mytran
                .Connection = _Conexion
                Try
                    .CommandText = "UPDATE estilo_propiedad SET nombre=?nombre,valor=?valor,estilo_control_id=?estilo_control_id WHERE id=?id"
                    .Parameters.Add("?id", MySqlDbType.Int32, 11).Value = id
                    .Parameters.Add("?nombre", MySqlDbType.VarString, 80).Value = nombre
                    .Parameters.Add("?valor", MySqlDbType.VarString, 150).Value = valor
                    .Parameters.Add("?estilo_control_id", MySqlDbType.Int24, 6).Value = estilo_control_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Mytran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Mytran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        End Using
    End Function
    ''' <summary>
    ''' A duplicate id makes the same statement update nombre, valor and estilo_control_id instead
    ''' of inserting. Example: id 8 already stored means row 8 is overwritten with the current three
    ''' values.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim par As New MySqlParameter
        Using ocmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            Dim Mytran As MySqlTransaction
            If _tran Is Nothing Then
                Mytran = _Conexion.BeginTransaction
            Else
                Mytran = _tran
            End If
            With ocmd
                .Transaction = Mytran
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO estilo_propiedad (id,nombre,valor,estilo_control_id) VALUES (?id,?nombre,?valor,?estilo_control_id)" & vbCrLf & _
                 " ON DUPLICATE KEY UPDATE nombre=?nombre,valor=?valor,estilo_control_id=?estilo_control_id"
                    .Parameters.Add("?id", MySqlDbType.Int32, 11).Value = id
                    .Parameters.Add("?nombre", MySqlDbType.VarString, 80).Value = nombre
                    .Parameters.Add("?valor", MySqlDbType.VarString, 150).Value = valor
                    .Parameters.Add("?estilo_control_id", MySqlDbType.Int24, 6).Value = estilo_control_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Mytran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Mytran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' id changes only when the driver reports a positive value. The return value is
                ' that driver value itself, not id, so when it is 0 the caller gets 0 while id
                ' keeps its earlier value.
                If .LastInsertedId > 0 Then id = CInt(.LastInsertedId)
                Return CInt(.LastInsertedId)
            End With
        End Using
    End Function
    ''' <summary>
    ''' Deletes by id only and returns True even when no row matched. The object keeps its values,
    ''' including estilo_control_id.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim par As New MySqlParameter
        Using ocmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            Dim Mytran As MySqlTransaction
            If _tran Is Nothing Then
                Mytran = _Conexion.BeginTransaction
            Else
                Mytran = _tran
            End If
            With ocmd
                .Transaction = Mytran
                .Connection = _Conexion
                Try
                    .CommandText = "DELETE FROM estilo_propiedad WHERE id=?id"
                    .Parameters.Add("?id", MySqlDbType.Int32, 11).Value = id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Mytran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Mytran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        End Using
    End Function
End Class
