' Maps rows of the percepcion table to objects and back over MySQL. The shared Fill functions
' build a SELECT from the column list and prefix that dbTABLAS keeps for the table name. They fill
' a DataTable and pass each row through CargarLista and CargarFila. The instance methods Insert,
' Update, InsertUpdate and Delete hand the object and the table name to dbTABLAS. The related
' impuesto, rubro and provincia are looked up lazily, from the id fields, in lists held by
' ClsEnumerados.Instancia.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class percepcion
   Public Property id As Integer
   Public Property descripcion As String
   Public Property codigo As String
   Public Property iibb As String
   Public Property impuesto_id As Integer
   Public Property rubro_id As Integer
   Public Property provincia_id As Integer

   Public Property EstadoFila As Char

   ' Foreings

   Dim _Impuesto As impuesto
   ''' <summary>
   ''' On first read this creates an empty impuesto, then swaps in the entry from lst_impuesto whose
   ''' id matches when impuesto_id is above zero. _impuesto_id is the backing field VB generates for
   ''' the impuesto_id auto-property. The getter never returns Nothing. The result is cached, so
   ''' changing impuesto_id later has no effect unless the setter is given Nothing first.
   ''' </summary>
   Public Property Impuesto As impuesto
       Get
           If _Impuesto Is Nothing Then
               _Impuesto = New impuesto
               If _impuesto_id > 0 Then
                   Dim i = ClsEnumerados.Instancia.lst_impuesto.Find(Function(x) x.id = _impuesto_id)
                   If i IsNot Nothing Then
                       _Impuesto = i
                   End If
               End If

           End If
           Return _Impuesto
       End Get
       Set(value As impuesto)
           _Impuesto = value
       End Set
   End Property

   Dim _rubro As rubro
   Public Property Rubro As rubro
       Get
           ' _Rubro and _rubro are the same field, because VB names are case-insensitive. With
           ' rubro_id at zero or with no match in lst_Rubro, this returns an empty rubro that
           ' stays cached.
           If _Rubro Is Nothing Then
               _Rubro = New rubro
               If _rubro_id > 0 Then
                   Dim i = ClsEnumerados.Instancia.lst_Rubro.Find(Function(x) x.id = _rubro_id)
                   If i IsNot Nothing Then
                       _Rubro = i
                   End If
               End If

           End If
           Return _Rubro
       End Get
       Set(value As rubro)
           _Rubro = value
       End Set
   End Property

   Dim _Provincia As provincia
   Public Property Provincia As provincia
       Get
           ' Same lazy, cached lookup, against ClsEnumerados.Instancia.Provincias by provincia_id.
           If _Provincia Is Nothing Then
               _Provincia = New provincia
               If _provincia_id > 0 Then
                   Dim i = ClsEnumerados.Instancia.Provincias.Find(Function(x) x.id = _provincia_id)
                   If i IsNot Nothing Then
                       _Provincia = i
                   End If
               End If

           End If
           Return _Provincia
       End Get
       Set(value As provincia)
           _Provincia = value
       End Set
   End Property

   ''' <summary>
   ''' Every dbTABLAS call here is keyed by this name, so it decides which columns, prefix and
   ''' metadata are used.
   ''' </summary>
   Private Shared ReadOnly Property tabla As String
       Get
           Return "percepcion"
       End Get
   End Property

   ' Prefijo
   Private Shared ReadOnly Property prefijo As String
       Get
           ' Placed right after the table name in each FROM clause built below.
           Return dbTABLAS.prefijo(tabla)
       End Get
   End Property

   Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
       Get
           Return dbTABLAS.lstColumnas(tabla)
       End Get
   End Property

   Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
       Get
           Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
       End Get
   End Property

   Public Shared ReadOnly Property CAMPOS As String
       Get
           Return dbTABLAS.CAMPOS(tabla)
       End Get
   End Property

   ''' <summary>
   ''' dbTABLAS.Nuevo sets up the new instance. CargarLista builds one instance per row, so this
   ''' runs for every loaded row as well.
   ''' </summary>
   Public Sub New()
       dbTABLAS.Nuevo(Me, tabla)
   End Sub

   ''' <summary>
   ''' Returns every row with no filter, and an empty list when the table is empty. The adapter's
   ''' Fill opens the connection if it is closed and closes it afterwards.
   ''' </summary>
   Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of percepcion)
       Using cmd As New MySqlCommand
           Dim Datos As New List(Of percepcion)
           cmd.CommandText = $"SELECT {CAMPOS} FROM {tabla} {prefijo}"
           cmd.Connection = _Conexion
           Dim Da As New MySqlDataAdapter(cmd)
           Dim Dt As New DataTable
           Da.Fill(Dt)

           CargarLista(Dt, Datos)
           Return Datos
       End Using
   End Function
   Public Shared Function FillListByRubro(rubro_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of percepcion)
       Using cmd As New MySqlCommand
           Dim Datos As New List(Of percepcion)
           ' vbNewLine keeps the FROM clause apart from the WHERE appended next. The value goes in
           ' as a parameter, not as text.
           cmd.CommandText = $"SELECT {CAMPOS} FROM {tabla} {prefijo}" & vbNewLine
           cmd.CommandText &= "WHERE rubro_id = ?rubro_id"
           cmd.Parameters.AddWithValue("?rubro_id", rubro_id)
           cmd.Connection = _Conexion
           Dim Da As New MySqlDataAdapter(cmd)
           Dim Dt As New DataTable
           Da.Fill(Dt)

           CargarLista(Dt, Datos)
           Return Datos
       End Using
   End Function
   Public Shared Function FillListByImpuesto(impuesto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of percepcion)
       Using cmd As New MySqlCommand
           Dim Datos As New List(Of percepcion)
           cmd.CommandText = $"SELECT {CAMPOS} FROM {tabla} {prefijo}" & vbNewLine
           cmd.CommandText &= "WHERE impuesto_id = ?impuesto_id"
           cmd.Parameters.AddWithValue("?impuesto_id", impuesto_id)
           cmd.Connection = _Conexion
           Dim Da As New MySqlDataAdapter(cmd)
           Dim Dt As New DataTable
           Da.Fill(Dt)

           CargarLista(Dt, Datos)
           Return Datos
       End Using
   End Function

   ''' <summary>
   ''' Takes a comma-separated id string. Each piece is trimmed of spaces and single quotes and kept
   ''' only if it parses as an Integer. Each kept value becomes its own numbered parameter. For
   ''' example, "3, '7',x" gives ?provincia0=3 and ?provincia1=7, and the clause becomes IN
   ''' (?provincia0,?provincia1), with "x" dropped.
   ''' </summary>
   Public Shared Function FillListByProvincias(StringIdsProvincias As String, ByRef _Conexion As MySqlConnection) As List(Of percepcion)
       Using cmd As New MySqlCommand
           Dim Datos As New List(Of percepcion)
           cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
           Dim nombres As New List(Of String)
           If StringIdsProvincias IsNot Nothing Then
               For Each parte As String In StringIdsProvincias.Split(","c)
                   Dim valor As Integer
                   If Integer.TryParse(parte.Trim().Trim("'"c), valor) Then
                       Dim nombre As String = "?provincia" & nombres.Count
                       nombres.Add(nombre)
                       cmd.Parameters.AddWithValue(nombre, valor)
                   End If
               Next
           End If
           ' When the input is Nothing, empty or has no numeric pieces, this returns the empty
           ' list without querying, so an empty IN () is never sent.
           If nombres.Count = 0 Then
               Return Datos
           End If
           cmd.CommandText &= "WHERE provincia_id IN (" & String.Join(",", nombres) & ")"
           cmd.Connection = _Conexion
           Dim Da As New MySqlDataAdapter(cmd)
           Dim Dt As New DataTable
           Da.Fill(Dt)

           CargarLista(Dt, Datos)
           Return Datos
       End Using
   End Function

   Public Shared Function FillListByProvincia(provincia_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of percepcion)
       Using cmd As New MySqlCommand
           Dim Datos As New List(Of percepcion)
           cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
           cmd.CommandText &= "WHERE provincia_id = ?provincia_id"
           cmd.Parameters.AddWithValue("?provincia_id", provincia_id)
           cmd.Connection = _Conexion
           Dim Da As New MySqlDataAdapter(cmd)
           Dim Dt As New DataTable
           Da.Fill(Dt)

           CargarLista(Dt, Datos)
           Return Datos
       End Using
   End Function

   ''' <summary>
   ''' Returns a list rather than a single object. The list is empty when no row has this id.
   ''' </summary>
   Public Shared Function PercepcionById(ByVal id As Integer, ByRef _Conexion As MySqlConnection) As List(Of percepcion)
       Using cmd As New MySqlCommand
           Dim Datos As New List(Of percepcion)
           cmd.CommandText = $"SELECT {CAMPOS} FROM {tabla} {prefijo}" & vbNewLine
           cmd.CommandText &= "WHERE id = ?id"
           cmd.Parameters.AddWithValue("?id", id)
           cmd.Connection = _Conexion
           Dim Da As New MySqlDataAdapter(cmd)
           Dim Dt As New DataTable
           Da.Fill(Dt)

           CargarLista(Dt, Datos)
           Return Datos
       End Using
   End Function

   ''' <summary>
   ''' Appends to the list it is given and does not clear it first. An empty table leaves the list
   ''' untouched.
   ''' </summary>
   Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of percepcion))
       If Dt.Rows.Count > 0 Then
           For Each i As DataRow In Dt.Rows
               Dim n As New percepcion
               CargarFila(i, n)
               Lista.Add(n)
           Next
       End If
   End Sub

   Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As percepcion)
       dbTABLAS.CargarFila(O, tabla, Fila)
   End Sub

   ''' <summary>
   ''' Loads the first matching row into this instance. When no row matches, the current property
   ''' values are left as they were.
   ''' </summary>
   Public Sub FillBypercepcion(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
       Using cmd As New MySqlCommand
           cmd.CommandText = $"SELECT {CAMPOS} FROM {tabla} {prefijo} WHERE id=?id"
           cmd.Connection = _Conexion
           cmd.Parameters.AddWithValue("id", Id)
           Dim Da As New MySqlDataAdapter(cmd)
           Dim Dt As New DataTable
           Da.Fill(Dt)
           If Dt.Rows.Count > 0 Then
               CargarFila(Dt.Rows(0), Me)
           End If
       End Using

   End Sub

   ''' <summary>
   ''' Assigning to the function name sets the return value. The copying of values is done by
   ''' dbTABLAS.Clone.
   ''' </summary>
   Public Function Clone() As percepcion
       Clone = New percepcion
       dbTABLAS.Clone(Me, tabla, Clone)
   End Function

   Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
       ' The value returned by dbTABLAS.Insert is stored in id, so the object carries its new key
       ' after the insert.
       id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
       Return id
   End Function

   Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
       Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
   End Function

   ''' <summary>
   ''' id is overwritten only when dbTABLAS returns a positive value. For example, a result of 0 on
   ''' an object with id 15 leaves id at 15 and returns 15.
   ''' </summary>
   Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
       Dim res = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
       If res > 0 Then
           id = res
       End If
       Return id
   End Function

   Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
       Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
   End Function

   ''' <summary>
   ''' Reading this triggers the lazy Impuesto lookup, plus the Rubro lookup when rubro_id is above
   ''' zero. With rubro_id 4, the text is the impuesto nombre, " - ", then the rubro descripcion.
   ''' With rubro_id 0, it is the nombre alone.
   ''' </summary>
   ReadOnly Property vDescripcionImpuestoRubro() As String
       Get
           If rubro_id > 0 Then
               Return String.Format("{0} - {1}", Impuesto.nombre, Rubro.descripcion)
           Else
               Return Impuesto.nombre
           End If
       End Get
   End Property


End Class
