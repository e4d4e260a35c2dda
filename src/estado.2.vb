' Maps rows of the MySQL estado table (id, estado, negativo) to objects and writes them back.
' Reads fill a DataTable through a MySqlDataAdapter. Leer returns that table as it is, FillList
' turns it into a list, and FillByestado copies its first row into the current instance. Insert
' and Update follow one pattern: open the connection if it is closed, start their own transaction
' only when the caller passes none, and commit or roll back only that own transaction. Failures
' are rethrown as plain Exception objects that carry only the message.
Imports System.Data.Common
Imports System.Linq
Imports MySql.Data.MySqlClient
Imports modFunciones


''' <summary>
''' Entity over the estado table. The column estado is exposed through the property estado.
''' </summary>
Public Class estado
    'Entidad  "estado"
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property

    Private _estado As String
    Public Property estado() As String
        Get
            ' The getter trims on every read, so values stored with trailing spaces come back
            ' without them. It calls Trim on the field directly, so if Nothing is assigned through
            ' the setter, every later read throws.
            Return _estado.Trim
        End Get
        Set(ByVal Value As String)
            _estado = Value
        End Set
    End Property

    Private _negativo As Integer
    Public Property negativo() As Integer
        Get
            Return _negativo
        End Get
        Set(ByVal Value As Integer)
            _negativo = Value
        End Set
    End Property

    ''' <summary>
    ''' Row-state marker carried with the object; neither Insert nor Update reads or writes it.
    ''' </summary>
    Private m_EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return m_EstadoFila
        End Get
        Set(ByVal value As Char)
            m_EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' Setting estado to an empty string gives the trimming getter a value to work on before any
    ''' load happens.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.estado = ""
        Me.negativo = 0
    End Sub

    'Traer todos los registros de estado
    Public Function Leer(ByRef _Conexion As MySqlConnection) As DataTable
        ' Instance method that uses no instance state and returns the raw rows without mapping
        ' them. The adapter's Fill opens a closed connection and closes it again; a connection
        ' that is already open is left open.
        Using Cmd As MySqlCommand = New MySqlCommand()
            With Cmd
                ' There is no ORDER BY, so rows come in whatever order the server returns them,
                ' here and in FillList.
                .CommandText = "SELECT id,estado,negativo FROM estado"
                .Connection = _Conexion
                Dim Da As MySqlDataAdapter = New MySqlDataAdapter(Cmd)
                Dim Dt As DataTable = New DataTable
                Da.Fill(Dt)
                Return Dt
            End With
        End Using
    End Function

    ''' <summary>
    ''' Obtiene todos los registros de estado
    ''' </summary>
    ''' <returns>Retorna una lista de la clase</returns>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of estado)
        Using Cmd As MySqlCommand = New MySqlCommand()
            Dim Lista As New List(Of estado)
            With Cmd
                .CommandText = "SELECT id,estado,negativo FROM estado"
                .Connection = _Conexion
                Dim Da As MySqlDataAdapter = New MySqlDataAdapter(Cmd)
                Dim Dt As DataTable = New DataTable
                Da.Fill(Dt)
                For Each Fila As DataRow In Dt.Rows
                    Dim O As estado = New estado
                    ' A NULL column leaves the constructor default in place: 0 for id and
                    ' negativo, "" for estado.
                    If Fila("id") IsNot DBNull.Value Then O.id = Fila("id")
                    If Fila("estado") IsNot DBNull.Value Then O.estado = Fila("estado")
                    If Fila("negativo") IsNot DBNull.Value Then O.negativo = Fila("negativo")
                    Lista.Add(O)
                Next
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    '''  Obtiene un objeto de la clase estado usando como filtro la llave primaria 
    ''' </summary>
    ''' <param name="id">Propiedad del objeto</param>
    Public Sub FillByestado(id As Integer, ByRef _Conexion As MySqlConnection)
        ' Loads into the current instance instead of returning a new one. When no row has the
        ' given id, nothing is assigned and the object keeps its previous values. A NULL column
        ' also leaves the matching property unchanged.
        Using Cmd As MySqlCommand = New MySqlCommand()
            With Cmd
                .CommandText = "SELECT id,estado,negativo FROM estado where id=?id LIMIT 1"
                .Parameters.AddWithValue("?id", id)
                .Connection = _Conexion
                Dim Da As MySqlDataAdapter = New MySqlDataAdapter(Cmd)
                Dim Dt As DataTable = New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    With Dt.Rows(0)
                        If .Item("id") IsNot DBNull.Value Then Me.id = .Item("id")
                        If .Item("estado") IsNot DBNull.Value Then Me.estado = .Item("estado")
                        If .Item("negativo") IsNot DBNull.Value Then Me.negativo = .Item("negativo")

                    End With
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Insertar un nuevo registro en estado
    ''' </summary>
    ''' <returns>Retorna el valor de la llave primaria del nuevo registro</returns>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Cmd As MySqlCommand = New MySqlCommand
        Dim Param As MySqlParameter = New MySqlParameter
        ' The connection is opened if needed and left open afterwards, so the caller is
        ' responsible for closing it.
        If _Conexion.State = System.Data.ConnectionState.Closed Then _Conexion.Open()
        Dim _myTrans As MySqlTransaction
        ' A transaction passed by the caller is used but never committed or rolled back here,
        ' which lets several writes commit together. Without one, the method commits or rolls back
        ' its own.
        If (_tran Is Nothing) Then
            _myTrans = _Conexion.BeginTransaction
        Else
            _myTrans = _tran
        End If
        Cmd.Transaction = _myTrans
        Cmd.Connection = _Conexion
        Try
            Cmd.CommandText = "INSERT INTO estado (estado,negativo) VALUES (?estado,?negativo)"

            ' The declared size of 60 is the maximum length of estado sent to the driver.
            Param = Cmd.Parameters.Add("?estado", MySqlDbType.VarChar, 60)
            Param.Value = Me.estado

            Param = Cmd.Parameters.Add("?negativo", MySqlDbType.Int16, 1)
            Param.Value = Me.negativo
            Cmd.ExecuteNonQuery()
            If (_tran Is Nothing) Then _myTrans.Commit()
        Catch ex As Exception
            If _tran Is Nothing Then _myTrans.Rollback()
            ' Only the message survives, so callers catch a plain Exception without the original
            ' exception type or inner details.
            Throw New Exception(ex.Message)
        End Try
        ' Returns the generated key, which the command holds as a Long, converted to Integer. The
        ' instance's id is not updated, so set id before calling Update on this object.
        Return Cmd.LastInsertedId()
    End Function

    ''' <summary>
    ''' Actualizar registro en estado
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Cmd As MySqlCommand = New MySqlCommand
        Dim Param As MySqlParameter = New MySqlParameter
        If _Conexion.State = System.Data.ConnectionState.Closed Then _Conexion.Open()
        Dim _myTrans As MySqlTransaction
        If (_tran Is Nothing) Then
            _myTrans = _Conexion.BeginTransaction
        Else
            _myTrans = _tran
        End If
        Cmd.Transaction = _myTrans
        Cmd.Connection = _Conexion
        Try
            ' The row is matched by id, so id must hold an existing key. When no row matches,
            ' nothing changes and the method still returns True; a failure throws instead of
            ' returning False.
            Cmd.CommandText = "UPDATE estado SET " & _
                " estado = ?estado, negativo = ?negativo " & _
                " WHERE " & _
                " id = ?id "
            Param = Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
            Param.Value = Me.id
            Param = Cmd.Parameters.Add("?estado", MySqlDbType.VarChar, 60)
            Param.Value = Me.estado
            Param = Cmd.Parameters.Add("?negativo", MySqlDbType.Int16, 1)
            Param.Value = Me.negativo
            Cmd.ExecuteNonQuery()
            If (_tran Is Nothing) Then _myTrans.Commit()
        Catch ex As Exception
            If _tran Is Nothing Then _myTrans.Rollback()
            Throw New Exception(ex.Message)
        End Try
        Return True
    End Function


End Class
