' Maps rows of the plato table to objects and back, handing column lists, row loading, initial
' values, cloning and all writes to dbTABLAS, keyed by the table name. The shared SELECT methods
' build a query from CAMPOS, the table name and prefijo. They fill a DataTable through a
' MySqlDataAdapter, and CargarLista then turns each row into a new plato via CargarFila. Instance
' methods load one row into the current object, or insert, update or delete it, optionally within
' a caller-supplied transaction. Rubro resolves the related rubro from a shared list.
Option Explicit On
Option Strict On

Imports MySql.Data.MySqlClient

Public Class plato

#Region "DB"
  ''' <summary>
  ''' Every dbTABLAS call and FROM clause is keyed by this name, so changing it redirects all
  ''' mapping and queries.
  ''' </summary>
  Private Shared ReadOnly Property tabla As String
    Get
      tabla = "plato"
    End Get
  End Property

  Protected Shared ReadOnly Property prefijo As String
    Get
      ' Appended right after the table name in each FROM clause, so it serves as the table alias.
      prefijo = dbTABLAS.prefijo(tabla)
    End Get
  End Property

  Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
    Get
      lstColumnas = dbTABLAS.lstColumnas(tabla)
    End Get
  End Property

  Protected Shared ReadOnly Property misColumnas(
                                 Optional esPrimary As Boolean? = Nothing,
                                 Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
    Get
      ' A Nothing filter is passed on unchanged to dbTABLAS, and the last argument is always True
      ' here.
      misColumnas = dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
    End Get
  End Property

  Protected Shared ReadOnly Property CAMPOS As String
    Get
      CAMPOS = dbTABLAS.CAMPOS(tabla)
    End Get
  End Property
#End Region

  Private _id As Integer
  Private _descripcion As String
  Private _orden As Integer
  Private _rubro_id As Integer
  Private _EstadoFila As Char

  Public Property id() As Integer
    Get
      Return _id
    End Get
    Set(value As Integer)
      _id = value
    End Set
  End Property
  Public Property descripcion() As String
    Get
      Return _descripcion
    End Get
    Set(value As String)
      _descripcion = value
    End Set
  End Property
  Public Property orden() As Integer
    Get
      Return _orden
    End Get
    Set(value As Integer)
      _orden = value
    End Set
  End Property
  Public Property rubro_id() As Integer
    Get
      Return _rubro_id
    End Get
    Set(value As Integer)
      _rubro_id = value
    End Set
  End Property

  Public Property EstadoFila As Char
    Get
      Return _EstadoFila
    End Get
    Set(value As Char)
      _EstadoFila = value
    End Set
  End Property

  'Objetos relacionados
  Private _Rubro As rubro
  Public Property Rubro As rubro
    Get
      ' The first read creates an empty rubro and swaps in the lst_Rubro entry whose id matches
      ' rubro_id, if rubro_id is positive and such an entry exists. The result is cached, so a
      ' later change to rubro_id does not refresh it unless Rubro is first set to Nothing. With
      ' rubro_id 0, the getter returns a blank rubro, not Nothing.
      If _Rubro Is Nothing Then
        _Rubro = New rubro
        If _rubro_id > 0 Then
          Dim objRelacionado As rubro = ClsEnumerados.Instancia.lst_Rubro.Find(Function(x) x.id = _rubro_id)
          If objRelacionado IsNot Nothing Then _Rubro = objRelacionado
        End If
      End If
      Rubro = _Rubro
    End Get
    Set(value As rubro)
      _Rubro = value
    End Set
  End Property

#Region "Contructores"
  Public Sub New()
    dbTABLAS.Nuevo(Me, tabla)
  End Sub

  Public Function Clone() As plato
    Clone = New plato()
    ' The copy is made by dbTABLAS.Clone into a fresh plato, which is returned.
    dbTABLAS.Clone(Me, tabla, Clone)
  End Function

#End Region

#Region "SELECT"
  Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of plato)
    Using Cmd As New MySqlCommand
      Dim lista As New List(Of plato)
      With Cmd
        .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
        .Connection = _Conexion
        Dim da As New MySqlDataAdapter(Cmd)
        Dim Dt As New DataTable
        da.Fill(Dt)
        CargarLista(Dt, lista)
      End With
      FillList = lista
    End Using
  End Function

  Public Shared Function FillListByRubro(rubro_id As Integer,
                                      ByRef _Conexion As MySqlConnection) As List(Of plato)
    Using Cmd As New MySqlCommand
      Dim lista As New List(Of plato)
      With Cmd
        .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
        ' rubro_id is bound as a parameter rather than concatenated into the SQL text.
        .CommandText &= "WHERE rubro_id = ?rubro_id"
        .Parameters.AddWithValue("?rubro_id", rubro_id)
        .Connection = _Conexion
        Dim da As New MySqlDataAdapter(Cmd)
        Dim Dt As New DataTable
        da.Fill(Dt)
        CargarLista(Dt, lista)
      End With
      FillListByRubro = lista
    End Using
  End Function

  Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of plato))
    If Dt.Rows.Count > 0 Then
      For Each Fila As DataRow In Dt.Rows
        ' Each row gets its own plato built by New, so dbTABLAS.Nuevo runs before CargarFila
        ' overwrites it from the row.
        Dim O As New plato
        CargarFila(Fila, O)
        Lista.Add(O)
      Next
    End If
  End Sub

  Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As plato)
    dbTABLAS.CargarFila(O, tabla, Fila)
  End Sub
  Public Sub FillByplato(Id As Integer, ByRef _Conexion As MySqlConnection)
    Using Cmd As New MySqlCommand
      With Cmd
        .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE id=?id"
        .Connection = _Conexion
        .Parameters.AddWithValue("id", Id)
        Dim da As New MySqlDataAdapter(Cmd)
        Dim Dt As New DataTable
        da.Fill(Dt)
        ' If no row matches, the object keeps its current values, and because this is a Sub the
        ' caller gets no signal.
        If Dt.Rows.Count > 0 Then
          CargarFila(Dt.Rows(0), Me)
        End If
      End With
    End Using
  End Sub
#End Region

#Region "INSERT-UPDATE-DELETE"
  Public Function Insert(ByRef _Conexion As MySqlConnection,
                         Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
    ' The key returned by dbTABLAS.Insert is stored in id, so the object can later be updated or
    ' deleted.
    Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
    Insert = Me.id
  End Function

  ''' <summary>
  ''' Like the other write methods, this forwards the optional transaction to dbTABLAS unchanged.
  ''' </summary>
  Public Function Update(ByRef _Conexion As MySqlConnection,
                         Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Update = dbTABLAS.Update(Me, tabla, _Conexion, _tran)
  End Function

  Public Function InsertUpdate(ByRef _Conexion As MySqlConnection,
                         Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
    Dim retVal = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
    ' Only a positive result replaces id; zero or a negative value leaves the existing id, which
    ' is then returned.
    If retVal > 0 Then Me.id = retVal
    InsertUpdate = Me.id
  End Function

  Public Function Delete(ByRef _Conexion As MySqlConnection,
                        Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Delete = dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
  End Function
#End Region

End Class
