' Maps rows of the material_utilidad table to objects holding a quantity limit, a utilidad value
' and a material_id, and writes them back. The shared FillList methods run a SELECT built from
' CAMPOS, fill a DataTable and pass it to CargarLista, which makes one object per row and has
' CargarFila copy the columns, turning NULLs into zero. Insert, Update, InsertUpdate and Delete
' share one pattern: open the connection if it is closed, start their own transaction only when
' the caller passes none, and commit or roll back only that transaction. The Material property
' resolves the related material lazily from a shared in-memory list.
Imports modFunciones
Imports MySql.Data.MySqlClient

Public Class material_utilidad
   Private _id As Integer
   Public Property id As Integer
      Get
         Return _id
      End Get
      Set(ByVal value As Integer)
      _id = value
      End Set
   End Property
   Private _cantidad_hasta As Decimal
   Public Property cantidad_hasta As Decimal
      Get
         Return _cantidad_hasta
      End Get
      Set(ByVal value As Decimal)
      _cantidad_hasta = value
      End Set
   End Property
   Private _utilidad As Decimal
   Public Property utilidad As Decimal
      Get
         Return _utilidad
      End Get
      Set(ByVal value As Decimal)
      _utilidad = value
      End Set
   End Property
   Private _material_id As Integer
   Public Property material_id As Integer
      Get
         Return _material_id
      End Get
      Set(ByVal value As Integer)
      _material_id = value
      End Set
   End Property
   ''' <summary>
   ''' EstadoFila is not set in New, so a new object holds the Char default; among the shown members
   ''' only Clone reads it.
   ''' </summary>
   Private _EstadoFila As Char
   Public Property EstadoFila As Char
      Get
         Return _EstadoFila
      End Get
      Set(ByVal value As Char)
         _EstadoFila = value
      End Set
   End Property
   Private _Material As material
   Public Property Material As material
      Get
         ' The material is resolved once, on first read. If material_id is positive and found in
         ' ClsEnumerados.Instancia.lstMaterial, that instance is cached; otherwise an empty new
         ' material is cached. Because the cached value is kept, changing material_id later does
         ' not change what this property returns until it is set to Nothing.
         If _Material Is Nothing Then
            _Material = New material
            If  _material_id > 0 Then
               Dim tmp As material
               tmp = ClsEnumerados.Instancia.lstMaterial.Find(Function(x) x.id = _material_id)

               If Not tmp Is Nothing Then
                  _Material = tmp
               End If
            End If
         End If
         Return _Material
      End Get
      Set(ByVal value As material)
         _Material = value
      End Set
   End Property

   ''' <summary>
   ''' Every SELECT here uses this column list. The m prefix needs the table to be aliased as m, and
   ''' CargarFila reads the columns by these names without the prefix.
   ''' </summary>
   Public Shared ReadOnly Property CAMPOS As String
      Get
         Return "m.id,m.cantidad_hasta,m.utilidad,m.material_id"
      End Get
   End Property


    Public Sub New()
        id = 0
        cantidad_hasta = 0.00
        utilidad = 0.00
        material_id = 0
    End Sub

    ''' <summary>
    ''' Copies the four columns and EstadoFila but not the cached Material, so the copy resolves its
    ''' Material again from material_id on first read.
    ''' </summary>
    Public Function Clone() As material_utilidad
        Dim O As New material_utilidad
        O.id = Me.id
        O.cantidad_hasta = Me.cantidad_hasta
        O.utilidad = Me.utilidad
        O.material_id = Me.material_id
        O.EstadoFila = Me.EstadoFila
        Return O
    End Function

   ''' <summary>
   ''' Reads every row of the table with no filter; an empty table gives an empty list, not Nothing.
   ''' </summary>
   Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of material_utilidad)
      Using Cmd As New MySqlCommand
         Dim Dta As MySqlDataAdapter
         Dim Dt As DataTable
         Dim Ls As New List(Of material_utilidad)
         Cmd.CommandText = "SELECT " & CAMPOS & " FROM material_utilidad m"
         Cmd.Connection = _Conexion
         Dta = New MySqlDataAdapter(Cmd)
         Dt = New DataTable
         Dta.Fill(Dt)
         CargarLista(Dt, Ls)
         Return Ls
      End Using
   End Function

    Public Shared Function FillListByMaterial(material_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of material_utilidad)
        Using Cmd As New MySqlCommand
            Dim Dta As MySqlDataAdapter
            Dim Dt As DataTable
            Dim Ls As New List(Of material_utilidad)
            ' The line break inside the string literal supplies the whitespace needed before the
            ' WHERE clause appended on the next line.
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM material_utilidad m
"
            Cmd.CommandText &= "WHERE material_id = ?material_id"
            Cmd.Parameters.AddWithValue("?material_id", material_id)
            Cmd.Connection = _Conexion
            Dta = New MySqlDataAdapter(Cmd)
            Dt = New DataTable
            Dta.Fill(Dt)
            CargarLista(Dt, Ls)
            Return Ls
        End Using
    End Function

    ''' <summary>
    ''' Rows are added in the order the DataTable returns them, and the list passed in is appended
    ''' to, not cleared.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of material_utilidad))
      If Dt.Rows.Count > 0 Then
         For Each Dr As DataRow In Dt.Rows
            Dim mat_utilidad As New material_utilidad
            CargarFila(Dr, mat_utilidad)
            Lista.Add(mat_utilidad)
         Next
      End If
    End Sub

   Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As material_utilidad)
      
      ' Each column falls back to zero when NULL, so a NULL material_id leaves the object with 0,
      ' which the Material property treats as no material.
      If Fila("id") IsNot DBNull.Value Then
         O.id = Fila("id")
      Else
         O.id = 0
      End If

      If Fila("cantidad_hasta") IsNot DBNull.Value Then
         O.cantidad_hasta = Fila("cantidad_hasta")
      Else
         O.cantidad_hasta = 0.00
      End If

      If Fila("utilidad") IsNot DBNull.Value Then
         O.utilidad = Fila("utilidad")
      Else
         O.utilidad = 0.00
      End If

      If Fila("material_id") IsNot DBNull.Value Then
         O.material_id = Fila("material_id")
      Else
         O.material_id = 0
      End If

     
   End Sub

   ''' <summary>
   ''' Loads into this instance rather than returning a new one; when no row has the given id, the
   ''' object keeps its current values.
   ''' </summary>
   Public Sub FillBymaterial_utilidad(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
      Using Cmd As New MySqlCommand
         Dim Dta As MySqlDataAdapter
         Dim Dt As DataTable
         Cmd.CommandText = "SELECT " & CAMPOS & " FROM material_utilidad m WHERE id=?id"
         Cmd.Connection = _Conexion
         Cmd.Parameters.AddWithValue("id", Id)
         Dta = New MySqlDataAdapter(Cmd)
         Dt = New DataTable
         Dta.Fill(Dt)
         If Dt.Rows.Count > 0 Then
            CargarFila(Dt.Rows(0), Me)
         End If
      End Using
   End Sub

   Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
      Dim Rst As Integer
      Dim pump As New MySqlParameter
      Dim Tran As MySqlTransaction
      Using Cmd As New MySqlCommand
         ' This method opens the connection but never closes it, so the connection stays open for
         ' the caller.
         If _Conexion.State = ConnectionState.Closed Then
            _Conexion.Open()
         End If
         ' When the caller supplies _tran, the commit and rollback below are skipped and the
         ' caller must finish that transaction; otherwise this method owns the transaction and
         ' ends it.
         If _tran Is Nothing Then
            Tran = _Conexion.BeginTransaction()
         Else
            Tran = _tran
         End If
         Cmd.Transaction = Tran
         Cmd.Connection = _Conexion
         Try
            Cmd.CommandText = "INSERT INTO material_utilidad (cantidad_hasta,utilidad,material_id) VALUES (?cantidad_hasta,?utilidad,?material_id)"
            Cmd.Parameters.Add("?cantidad_hasta", MySqlDbType.Decimal, 10).Value = Me.cantidad_hasta
            Cmd.Parameters.Add("?utilidad", MySqlDbType.Decimal, 7).Value = Me.utilidad
            Cmd.Parameters.Add("?material_id", MySqlDbType.UInt32, 10).Value = Me.material_id
            Cmd.ExecuteNonQuery()
            If _tran Is Nothing Then
               Tran.Commit()
            End If

         Catch ex As Exception
            If _tran Is Nothing Then
               Tran.Rollback()
            End If
            ' The caught exception is replaced by a new Exception that carries only its message,
            ' so callers always see a plain Exception type.
            Throw New Exception(ex.Message)
         End Try
         ' The id comes from the auto-increment value the driver reports for this insert; for
         ' example, if the server assigns 15, both Me.id and the return value become 15.
         Me.id = Cmd.LastInsertedId
         Rst = Cmd.LastInsertedId
         
      End Using
      Return Rst
   End Function

   Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
      Dim pump As New MySqlParameter
      Dim Tran As MySqlTransaction
      Using Cmd As New MySqlCommand
         If _Conexion.State = ConnectionState.Closed Then
            _Conexion.Open()
         End If
         If _tran Is Nothing Then
            Tran = _Conexion.BeginTransaction()
         Else
            Tran = _tran
         End If
         Cmd.Transaction = Tran
         Cmd.Connection = _Conexion
         Try
            Cmd.CommandText = "UPDATE material_utilidad SET cantidad_hasta=?cantidad_hasta,utilidad=?utilidad,material_id=?material_id WHERE id=?id"
            Cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5).Value = Me.id
            Cmd.Parameters.Add("?cantidad_hasta", MySqlDbType.Decimal, 10).Value = Me.cantidad_hasta
            Cmd.Parameters.Add("?utilidad", MySqlDbType.Decimal, 7).Value = Me.utilidad
            Cmd.Parameters.Add("?material_id", MySqlDbType.UInt32, 10).Value = Me.material_id
            Cmd.ExecuteNonQuery()
            If _tran Is Nothing Then
               Tran.Commit()
            End If

         Catch ex As Exception
            If _tran Is Nothing Then
               Tran.Rollback()
            End If
            Throw New Exception(ex.Message)
         End Try
         ' Returns True whenever no exception occurs, including when no row matched Me.id.
         Return True
      End Using
   End Function

   Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
      Dim pump As New MySqlParameter
      Dim Tran As MySqlTransaction
      Using Cmd As New MySqlCommand
         If _Conexion.State = ConnectionState.Closed Then
            _Conexion.Open()
         End If
         If _tran Is Nothing Then
            Tran = _Conexion.BeginTransaction()
         Else
            Tran = _tran
         End If
         Cmd.Transaction = Tran
         Cmd.Connection = _Conexion
         Try
            Cmd.CommandText = "INSERT INTO material_utilidad (id,cantidad_hasta,utilidad,material_id) VALUES (?id,?cantidad_hasta,?utilidad,?material_id)
 ON DUPLICATE KEY UPDATE cantidad_hasta=?cantidad_hasta,utilidad=?utilidad,material_id=?material_id"
            pump =Cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5)
            ' An id of 0 is sent as NULL so the server assigns a new auto-increment id. A non-zero
            ' id that already exists hits the duplicate key, and that row's three other columns
            ' are updated instead.
            If Me.id = 0 Then
               pump.Value = DBNull.Value
            Else
               pump.Value = Me.id
            End If
            pump =Cmd.Parameters.Add("?cantidad_hasta", MySqlDbType.Decimal, 10)
            pump.Value = Me.cantidad_hasta
            pump =Cmd.Parameters.Add("?utilidad", MySqlDbType.Decimal, 7)
            pump.Value = Me.utilidad
            pump =Cmd.Parameters.Add("?material_id", MySqlDbType.UInt32, 10)
            pump.Value = Me.material_id
            Cmd.ExecuteNonQuery()
            If _tran Is Nothing Then
               Tran.Commit()
            End If

         Catch ex As Exception
            If _tran Is Nothing Then
               Tran.Rollback()
            End If
            Throw New Exception(ex.Message)
         End Try
         ' Only a positive reported id replaces Me.id, so when the statement updated an existing
         ' row and reported no new id, the existing id is kept and returned. For example, an
         ' object with id 0 that becomes row 22 returns 22, while an object with id 7 that updates
         ' its row returns 7.
         If Cmd.LastInsertedId > 0 Then
            Me.id = Cmd.LastInsertedId
         End If
         Return Me.id
      End Using
   End Function


   Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
      Dim Rst As Integer
      Dim pump As New MySqlParameter
      Dim Tran As MySqlTransaction
      Using Cmd As New MySqlCommand
         If _Conexion.State = ConnectionState.Closed Then
            _Conexion.Open()
         End If
         If _tran Is Nothing Then
            Tran = _Conexion.BeginTransaction()
         Else
            Tran = _tran
         End If
         Cmd.Transaction = Tran
         Cmd.Connection = _Conexion
         Try
            Cmd.CommandText = "DELETE FROM material_utilidad WHERE id=?id"
            ' Deletes by Me.id only, and the method returns True even if no row had that id.
            Cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5).Value = Me.id
            Cmd.ExecuteNonQuery()
            If _tran Is Nothing Then
               Tran.Commit()
            End If

         Catch ex As Exception
            If _tran Is Nothing Then
               Tran.Rollback()
            End If
            Throw New Exception(ex.Message)
         End Try
         Return True
      End Using
   End Function

End Class
