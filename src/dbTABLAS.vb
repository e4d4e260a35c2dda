Imports System.Globalization
Imports System.Reflection
Imports MySql.Data.MySqlClient
Imports MySql.Data.Types

''' <summary>
''' Maps an entity to its table. The columns come from information_schema for the database of the
''' connection a write is handed, else for the session's database (ClsVariablesSesion.Db), and are
''' matched by name to the entity's properties; a column
''' with no property is left to the database. The table alias is the table's first letter. Values go
''' in as parameters. An empty value (0, "", 1900-01-01) goes in as NULL where the column allows
''' NULL, and a NULL comes back as that empty value. A generated key comes back into the object.
''' </summary>
Public Module dbTABLAS

    ''' <summary>The columns of each table, per database.</summary>
    Private ReadOnly _dbtColumnas As New Dictionary(Of String, Dictionary(Of String, List(Of dbCOLUMNS)))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>The entity type that Nuevo registered for each table.</summary>
    Private ReadOnly _dbtTipos As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _dbtMiembros As New Dictionary(Of String, MemberInfo)

#Region "Columnas"
    ''' <summary>
    ''' The table's columns in table order, in the database of the connection given, else in the
    ''' session's. Each database is read once; a table not found is looked up again, so a table
    ''' created later is seen.
    ''' </summary>
    Public Function lstColumnas(table As String, Optional cn As MySqlConnection = Nothing) As List(Of dbCOLUMNS)
        Dim db = If(cn Is Nothing, ClsVariablesSesion.Db, cn.Database)
        SyncLock _dbtColumnas
            Dim tablas As Dictionary(Of String, List(Of dbCOLUMNS)) = Nothing
            If Not _dbtColumnas.TryGetValue(db, tablas) OrElse Not tablas.ContainsKey(table) Then
                tablas = New Dictionary(Of String, List(Of dbCOLUMNS))(StringComparer.OrdinalIgnoreCase)
                For Each c In dbCOLUMNS.FillList(If(cn, ClsVariablesSesion.Instancia.getConn), db)
                    If Not tablas.ContainsKey(c.TABLE_NAME) Then tablas(c.TABLE_NAME) = New List(Of dbCOLUMNS)
                    tablas(c.TABLE_NAME).Add(c)
                Next
                For Each l In tablas.Values
                    l.Sort(Function(a, b) CInt(a.ORDINAL_POSITION).CompareTo(CInt(b.ORDINAL_POSITION)))
                Next
                _dbtColumnas(db) = tablas
            End If
            If tablas.ContainsKey(table) Then Return tablas(table)
            Return New List(Of dbCOLUMNS)
        End SyncLock
    End Function
    Public Function get_lstColumnas(table As String) As List(Of dbCOLUMNS)
        Return lstColumnas(table)
    End Function

    ''' <summary>
    ''' The names of the table's columns. Each filter left at Nothing is not applied;
    ''' SoloCamposEntidad keeps only the columns that the entity registered by Nuevo has a property for.
    ''' </summary>
    Public Function misColumnas(table As String, Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing, Optional SoloCamposEntidad As Boolean = False, Optional cn As MySqlConnection = Nothing) As List(Of String)
        Dim tipo As Type = Nothing
        If SoloCamposEntidad Then _dbtTipos.TryGetValue(table, tipo)
        Return lstColumnas(table, cn).Where(Function(c) (esPrimary Is Nothing OrElse dbtEsPrimaria(c) = esPrimary.Value) AndAlso
                                                    (esAutoIncrement Is Nothing OrElse dbtEsAutoIncremental(c) = esAutoIncrement.Value) AndAlso
                                                    (tipo Is Nothing OrElse dbtMiembro(tipo, c.COLUMN_NAME) IsNot Nothing)).
                                  Select(Function(c) c.COLUMN_NAME).ToList()
    End Function
    Public Function get_misColumnas(table As String, Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing, Optional SoloCamposEntidad As Boolean = False) As List(Of String)
        Return misColumnas(table, esPrimary, esAutoIncrement, SoloCamposEntidad)
    End Function

    ''' <summary>The alias of the table in the queries: its first letter.</summary>
    Public Function prefijo(table As String) As String
        Return table.Substring(0, 1)
    End Function
    Public Function get_prefijo(table As String) As String
        Return prefijo(table)
    End Function

    ''' <summary>Every column of the table, qualified with the alias: "p.id,p.nombre".</summary>
    Public Function CAMPOS(table As String) As String
        Return String.Join(",", lstColumnas(table).Select(Function(c) prefijo(table) & "." & c.COLUMN_NAME))
    End Function
    Public Function get_CAMPOS(table As String) As String
        Return CAMPOS(table)
    End Function

    Private Function dbtEsPrimaria(c As dbCOLUMNS) As Boolean
        Return c.COLUMN_KEY = "PRI"
    End Function
    Private Function dbtEsAutoIncremental(c As dbCOLUMNS) As Boolean
        Return c.EXTRA.ToLower.Contains("auto_increment")
    End Function
#End Region

#Region "Miembros"
    ''' <summary>
    ''' The public property (or field) of the type named like the column, case aside; the one of the
    ''' most derived class wins where a class hides its base's.
    ''' </summary>
    Private Function dbtMiembro(tipo As Type, columna As String) As MemberInfo
        Dim clave = tipo.FullName & "|" & columna.ToLower
        SyncLock _dbtMiembros
            If Not _dbtMiembros.ContainsKey(clave) Then
                Dim m As MemberInfo = tipo.GetProperties(BindingFlags.Public Or BindingFlags.Instance).
                    Where(Function(p) String.Equals(p.Name, columna, StringComparison.OrdinalIgnoreCase) AndAlso p.GetIndexParameters().Length = 0).
                    OrderByDescending(Function(p) dbtProfundidad(p.DeclaringType)).FirstOrDefault()
                If m Is Nothing Then
                    m = tipo.GetFields(BindingFlags.Public Or BindingFlags.Instance).
                        FirstOrDefault(Function(f) String.Equals(f.Name, columna, StringComparison.OrdinalIgnoreCase))
                End If
                _dbtMiembros(clave) = m
            End If
            Return _dbtMiembros(clave)
        End SyncLock
    End Function
    Private Function dbtProfundidad(t As Type) As Integer
        Dim n = 0
        While t IsNot Nothing
            n += 1
            t = t.BaseType
        End While
        Return n
    End Function
    Private Function dbtTipoDe(m As MemberInfo) As Type
        If TypeOf m Is PropertyInfo Then Return DirectCast(m, PropertyInfo).PropertyType
        Return DirectCast(m, FieldInfo).FieldType
    End Function
    Private Function dbtLeer(m As MemberInfo, obj As Object) As Object
        If TypeOf m Is PropertyInfo Then Return DirectCast(m, PropertyInfo).GetValue(obj, Nothing)
        Return DirectCast(m, FieldInfo).GetValue(obj)
    End Function
    Private Sub dbtEscribir(m As MemberInfo, obj As Object, valor As Object)
        If TypeOf m Is PropertyInfo Then
            If DirectCast(m, PropertyInfo).CanWrite Then DirectCast(m, PropertyInfo).SetValue(obj, valor, Nothing)
        ElseIf Not DirectCast(m, FieldInfo).IsInitOnly Then
            DirectCast(m, FieldInfo).SetValue(obj, valor)
        End If
    End Sub
    Private Function dbtLegible(m As MemberInfo) As Boolean
        Return m IsNot Nothing AndAlso (Not TypeOf m Is PropertyInfo OrElse DirectCast(m, PropertyInfo).CanRead)
    End Function

    ''' <summary>The columns of the table (in the connection's database, if one is given) that the object has a member for, with that member.</summary>
    Private Function dbtMapeo(tipo As Type, tabla As String, Optional cn As MySqlConnection = Nothing) As List(Of KeyValuePair(Of dbCOLUMNS, MemberInfo))
        Return lstColumnas(tabla, cn).Select(Function(c) New KeyValuePair(Of dbCOLUMNS, MemberInfo)(c, dbtMiembro(tipo, c.COLUMN_NAME))).
            Where(Function(cm) dbtLegible(cm.Value)).ToList()
    End Function

    ''' <summary>A value read from the database (or from a column default) as the member's type.</summary>
    Private Function dbtConvertir(valor As Object, tipo As Type) As Object
        If valor Is Nothing OrElse valor Is DBNull.Value Then Return dbCOLUMNS.getDefaultValue(tipo)
        Dim t = If(Nullable.GetUnderlyingType(tipo), tipo)
        If t.IsInstanceOfType(valor) Then Return valor
        If TypeOf valor Is MySqlDateTime Then
            Dim md = DirectCast(valor, MySqlDateTime)
            If Not md.IsValidDateTime Then Return dbCOLUMNS.getDefaultValue(tipo)
            valor = md.GetDateTime()
            If t.IsInstanceOfType(valor) Then Return valor
        End If
        If t.IsEnum Then
            If TypeOf valor Is String Then Return [Enum].Parse(t, valor, True)
            Return [Enum].ToObject(t, valor)
        End If
        If t Is GetType(String) Then
            If TypeOf valor Is Byte() Then Return Text.Encoding.UTF8.GetString(DirectCast(valor, Byte()))
            If TypeOf valor Is Date Then Return DirectCast(valor, Date).ToString("yyyy-MM-dd HH:mm:ss")
            Return Convert.ToString(valor, CultureInfo.InvariantCulture)
        End If
        If t Is GetType(Boolean) AndAlso TypeOf valor Is String Then Return DirectCast(valor, String) <> "" AndAlso DirectCast(valor, String) <> "0"
        If t Is GetType(Char) Then
            Dim s = Convert.ToString(valor, CultureInfo.InvariantCulture)
            Return If(s = "", dbCOLUMNS.getDefaultValue(t), s(0))
        End If
        If t Is GetType(TimeSpan) Then
            If TypeOf valor Is Date Then Return DirectCast(valor, Date).TimeOfDay
            Return TimeSpan.Parse(valor.ToString, CultureInfo.InvariantCulture)
        End If
        If t Is GetType(Date) AndAlso TypeOf valor Is String Then Return Date.Parse(valor, CultureInfo.InvariantCulture)
        Return Convert.ChangeType(valor, t, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The value as it goes to the column: the empty value of its type goes as NULL where the column allows NULL.</summary>
    Private Function dbtValorColumna(c As dbCOLUMNS, m As MemberInfo, obj As Object) As Object
        Dim valor = dbtLeer(m, obj)
        If valor Is Nothing Then Return DBNull.Value
        If TypeOf valor Is String AndAlso m.GetCustomAttributes(GetType(modFunciones.dbAtributos.dbCampo), True).Cast(Of modFunciones.dbAtributos.dbCampo).Any(Function(a) a.esLimpiarEspacios) Then valor = DirectCast(valor, String).Trim
        If TypeOf valor Is Date AndAlso DirectCast(valor, Date) = Date.MinValue Then valor = dbCOLUMNS.getDefaultValue(GetType(Date))
        If c.IS_NULLABLE = "YES" AndAlso Not TypeOf valor Is Boolean AndAlso valor.Equals(dbCOLUMNS.getDefaultValue(valor.GetType)) Then Return DBNull.Value
        If TypeOf valor Is [Enum] Then Return valor.ToString
        Return valor
    End Function

    ''' <summary>A column's default as the information_schema gives it ('text', 0, NULL, a function), as the member's type.</summary>
    Private Function dbtValorPorDefecto(c As dbCOLUMNS, tipo As Type) As Object
        Dim d = c.COLUMN_DEFAULT
        If d = "" OrElse d.ToUpper = "NULL" Then Return dbCOLUMNS.getDefaultValue(tipo)
        If d.Length >= 2 AndAlso d.StartsWith("'") AndAlso d.EndsWith("'") Then d = d.Substring(1, d.Length - 2).Replace("''", "'")
        Try
            Return dbtConvertir(d, tipo)
        Catch ex As Exception
            ' An expression such as current_timestamp() is the database's to fill.
            Return dbCOLUMNS.getDefaultValue(tipo)
        End Try
    End Function

    Private Function dbtComando(_Conexion As MySqlConnection, _tran As MySqlTransaction) As MySqlCommand
        If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
        Dim cmd As New MySqlCommand With {.Connection = _Conexion}
        If _tran IsNot Nothing Then cmd.Transaction = _tran
        Return cmd
    End Function
#End Region

#Region "Objeto"
    ''' <summary>
    ''' Registers the object's type for the table and gives each column's member the column's
    ''' default, or the empty value of its type where the column has none.
    ''' </summary>
    Public Sub Nuevo(obj As Object, tabla As String)
        _dbtTipos(tabla) = obj.GetType
        For Each cm In dbtMapeo(obj.GetType, tabla)
            dbtEscribir(cm.Value, obj, dbtValorPorDefecto(cm.Key, dbtTipoDe(cm.Value)))
        Next
    End Sub

    ''' <summary>Loads the row's columns of the table into the object; a column missing from the row is skipped.</summary>
    Public Sub CargarFila(obj As Object, tabla As String, Fila As DataRow)
        For Each cm In dbtMapeo(obj.GetType, tabla)
            If Fila.Table.Columns.Contains(cm.Key.COLUMN_NAME) Then
                dbtEscribir(cm.Value, obj, dbtConvertir(Fila(cm.Key.COLUMN_NAME), dbtTipoDe(cm.Value)))
            End If
        Next
    End Sub

    ''' <summary>Copies the table's columns from one object to another.</summary>
    Public Sub Clone(origen As Object, tabla As String, destino As Object)
        For Each cm In dbtMapeo(origen.GetType, tabla)
            Dim m = dbtMiembro(destino.GetType, cm.Key.COLUMN_NAME)
            If m IsNot Nothing Then dbtEscribir(m, destino, dbtLeer(cm.Value, origen))
        Next
    End Sub
#End Region

#Region "Lectura"
    ''' <summary>Loads each row that the command gives into a new T, through the table's columns.</summary>
    Public Function Leer(Of T As New)(tabla As String, cmd As MySqlCommand) As List(Of T)
        Dim lst As New List(Of T)
        Dim Dt As New DataTable
        Using da As New MySqlDataAdapter(cmd)
            da.Fill(Dt)
        End Using
        For Each Fila As DataRow In Dt.Rows
            Dim O As New T
            CargarFila(O, tabla, Fila)
            lst.Add(O)
        Next
        Return lst
    End Function

    ''' <summary>The table's columns for the rows that meet donde (every row when it is empty).</summary>
    Private Function dbtSelect(tabla As String, donde As String, _Conexion As MySqlConnection, parametros() As MySqlParameter) As MySqlCommand
        Dim cmd As New MySqlCommand("SELECT " & CAMPOS(tabla) & " FROM " & tabla & " " & prefijo(tabla) & If(donde = "", "", " WHERE " & donde), _Conexion)
        cmd.Parameters.AddRange(parametros)
        Return cmd
    End Function

    Public Function Consultar(tabla As String, donde As String, ByRef _Conexion As MySqlConnection, ParamArray parametros() As MySqlParameter) As DataTable
        Using cmd = dbtSelect(tabla, donde, _Conexion, parametros), da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            Return Dt
        End Using
    End Function

    Public Function Listar(Of T As New)(tabla As String, donde As String, ByRef _Conexion As MySqlConnection, ParamArray parametros() As MySqlParameter) As List(Of T)
        Using cmd = dbtSelect(tabla, donde, _Conexion, parametros)
            Return Leer(Of T)(tabla, cmd)
        End Using
    End Function

    ''' <summary>
    ''' The rows that meet donde, where ?valor stands for valor; a List(Of Integer) goes as one
    ''' parameter per id, and an empty list gives no rows.
    ''' </summary>
    Public Function ListarDonde(Of T As New)(tabla As String, donde As String, valor As Object, ByRef _Conexion As MySqlConnection) As List(Of T)
        Using cmd = dbtSelect(tabla, donde, _Conexion, {})
            If TypeOf valor Is List(Of Integer) Then
                Dim ids = DirectCast(valor, List(Of Integer))
                If ids.Count = 0 Then Return New List(Of T)
                cmd.CommandText = cmd.CommandText.Replace("?valor", String.Join(",", ids.Select(Function(x, i) "?valor" & i)))
                For i = 0 To ids.Count - 1
                    cmd.Parameters.AddWithValue("?valor" & i, ids(i))
                Next
            ElseIf valor IsNot Nothing Then
                cmd.Parameters.AddWithValue("?valor", valor)
            End If
            Return Leer(Of T)(tabla, cmd)
        End Using
    End Function
#End Region

#Region "Escritura"
    ''' <summary>
    ''' Inserts the object. An auto-increment key of 0 is left to the database, and the generated
    ''' key is written into the object and returned; without one, the value of the first key column
    ''' is returned when it is a number, else 0.
    ''' </summary>
    Public Function Insert(obj As Object, tabla As String, ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Using cmd = dbtComando(_Conexion, _tran)
            cmd.CommandText = ArmarInsert(obj, tabla, "", cmd)
            cmd.ExecuteNonQuery()
            Return dbtClave(obj, tabla, cmd.LastInsertedId, _Conexion)
        End Using
    End Function

    ''' <summary>Updates the row of the object's primary key; True when the row is there.</summary>
    Public Function Update(obj As Object, tabla As String, ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Using cmd = dbtComando(_Conexion, _tran)
            Dim cols = dbtMapeo(obj.GetType, tabla, _Conexion)
            Dim sets = cols.Where(Function(cm) Not dbtEsPrimaria(cm.Key)).Select(Function(cm) $"`{cm.Key.COLUMN_NAME}`=" & dbtParametro(cmd, cm, obj, ""))
            cmd.CommandText = $"UPDATE `{tabla}` SET " & String.Join(",", sets) & dbtDonde(cmd, obj, tabla)
            Return cmd.ExecuteNonQuery() > 0
        End Using
    End Function

    ''' <summary>
    ''' Inserts the object, or updates the row with its key if there is one. Returns what Insert
    ''' returns; with an auto-increment key, the row's key in both cases.
    ''' </summary>
    Public Function InsertUpdate(obj As Object, tabla As String, ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Using cmd = dbtComando(_Conexion, _tran)
            Dim cols = dbtMapeo(obj.GetType, tabla, _Conexion)
            Dim sets = cols.Where(Function(cm) Not dbtEsPrimaria(cm.Key)).Select(Function(cm) $"`{cm.Key.COLUMN_NAME}`=VALUES(`{cm.Key.COLUMN_NAME}`)").ToList()
            For Each cm In cols.Where(Function(y) dbtEsAutoIncremental(y.Key))
                sets.Add($"`{cm.Key.COLUMN_NAME}`=LAST_INSERT_ID(`{cm.Key.COLUMN_NAME}`)")
            Next
            If sets.Count = 0 Then sets.AddRange(cols.Select(Function(cm) $"`{cm.Key.COLUMN_NAME}`=`{cm.Key.COLUMN_NAME}`"))
            cmd.CommandText = ArmarInsert(obj, tabla, "", cmd) & " ON DUPLICATE KEY UPDATE " & String.Join(",", sets)
            cmd.ExecuteNonQuery()
            Return dbtClave(obj, tabla, cmd.LastInsertedId, _Conexion)
        End Using
    End Function

    ''' <summary>Deletes the row of the object's primary key; True when a row was deleted.</summary>
    Public Function Delete(obj As Object, tabla As String, ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Using cmd = dbtComando(_Conexion, _tran)
            cmd.CommandText = $"DELETE FROM `{tabla}`" & dbtDonde(cmd, obj, tabla)
            Return cmd.ExecuteNonQuery() > 0
        End Using
    End Function

    ''' <summary>Sets the column to the server's current time in the object's row, and nothing else.</summary>
    Public Function UpdateTimeStampNow(obj As Object, tabla As String, columna As String, ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Using cmd = dbtComando(_Conexion, _tran)
            cmd.CommandText = $"UPDATE `{tabla}` SET `{columna}`=NOW()" & dbtDonde(cmd, obj, tabla)
            Return cmd.ExecuteNonQuery() > 0
        End Using
    End Function

    Private Function dbtParametro(cmd As MySqlCommand, cm As KeyValuePair(Of dbCOLUMNS, MemberInfo), obj As Object, suf As String) As String
        Dim nombre = "?p" & cmd.Parameters.Count & suf
        cmd.Parameters.AddWithValue(nombre, dbtValorColumna(cm.Key, cm.Value, obj))
        Return nombre
    End Function

    Private Function dbtDonde(cmd As MySqlCommand, obj As Object, tabla As String) As String
        Dim claves = dbtMapeo(obj.GetType, tabla, cmd.Connection).Where(Function(cm) dbtEsPrimaria(cm.Key)).ToList()
        If claves.Count = 0 Then Throw New Exception("La tabla " & tabla & " no tiene clave primaria en la entidad " & obj.GetType.Name)
        Return " WHERE " & String.Join(" AND ", claves.Select(Function(cm) $"`{cm.Key.COLUMN_NAME}`=" & dbtParametro(cmd, cm, obj, "k")).ToList())
    End Function

    ''' <summary>Writes a generated key into the object and returns the key as Insert describes.</summary>
    Private Function dbtClave(obj As Object, tabla As String, generado As Long, cn As MySqlConnection) As Integer
        Dim cols = dbtMapeo(obj.GetType, tabla, cn)
        Dim ai = cols.FirstOrDefault(Function(cm) dbtEsAutoIncremental(cm.Key))
        If ai.Key IsNot Nothing Then
            Dim actual = Convert.ToInt64(dbtLeer(ai.Value, obj))
            If generado > 0 Then
                dbtEscribir(ai.Value, obj, dbtConvertir(generado, dbtTipoDe(ai.Value)))
                Return CInt(generado)
            End If
            Return CInt(actual)
        End If
        Dim claves = cols.Where(Function(cm) dbtEsPrimaria(cm.Key)).ToList()
        If claves.Count > 0 Then
            Dim v = dbtLeer(claves(0).Value, obj)
            If v IsNot Nothing AndAlso (TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Short OrElse TypeOf v Is UInteger) Then Return CInt(v)
        End If
        Return 0
    End Function
#End Region

#Region "Lotes"
    ''' <summary>
    ''' The columns a row of several goes in with: those the registered entity has, less the
    ''' auto-increment key, which the database assigns.
    ''' </summary>
    Private Function dbtColumnasLote(tipo As Type, tabla As String, Optional cn As MySqlConnection = Nothing) As List(Of KeyValuePair(Of dbCOLUMNS, MemberInfo))
        Return dbtMapeo(tipo, tabla, cn).Where(Function(cm) Not dbtEsAutoIncremental(cm.Key)).ToList()
    End Function

    ''' <summary>"INSERT INTO `t` (`a`,`b`) VALUES " for the entity that Nuevo registered for the table.</summary>
    Public Function EncabezadoInsert(tabla As String) As String
        Return $"INSERT INTO `{tabla}` (" & String.Join(",", dbtColumnasLote(_dbtTipos(tabla), tabla).Select(Function(cm) $"`{cm.Key.COLUMN_NAME}`")) & ") VALUES "
    End Function

    ''' <summary>"(?a,?b)": one row of values for EncabezadoInsert, its parameters added to cmd with the suffix.</summary>
    Public Function ArmarValoresInsert(obj As Object, tabla As String, suf As String, cmd As MySqlCommand) As String
        Return "(" & String.Join(",", dbtColumnasLote(obj.GetType, tabla, cmd.Connection).Select(Function(cm) dbtParametro(cmd, cm, obj, suf))) & ")"
    End Function

    ''' <summary>The INSERT of one object, its parameters added to cmd with the suffix. An auto-increment key of 0 is left out.</summary>
    Public Function ArmarInsert(obj As Object, tabla As String, suf As String, cmd As MySqlCommand) As String
        Dim cols = dbtMapeo(obj.GetType, tabla, cmd.Connection).Where(Function(cm) Not (dbtEsAutoIncremental(cm.Key) AndAlso Convert.ToInt64(dbtLeer(cm.Value, obj)) = 0)).ToList()
        Return $"INSERT INTO `{tabla}` (" & String.Join(",", cols.Select(Function(cm) $"`{cm.Key.COLUMN_NAME}`")) & ") VALUES (" &
            String.Join(",", cols.Select(Function(cm) dbtParametro(cmd, cm, obj, suf))) & ")"
    End Function

    ''' <summary>
    ''' Inserts the objects as multi-row INSERTs of at most tamanoLote rows, and returns their
    ''' generated keys in list order, read back under the filter (SQL of the caller) from the first
    ''' key of each INSERT.
    ''' </summary>
    Public Function InsertarMultiFila(Of T)(lista As List(Of T), tabla As String, encabezado As String, armarValores As Func(Of T, String, MySqlCommand, String), ByRef _Conexion As MySqlConnection, _tran As MySqlTransaction, filtro As String, tamanoLote As Integer) As List(Of Long)
        Dim ids As New List(Of Long)
        Dim ai = misColumnas(tabla, esAutoIncrement:=True, cn:=_Conexion).FirstOrDefault()
        For desde = 0 To lista.Count - 1 Step Math.Max(tamanoLote, 1)
            Dim lote = lista.Skip(desde).Take(Math.Max(tamanoLote, 1)).ToList()
            Using cmd = dbtComando(_Conexion, _tran)
                cmd.CommandText = encabezado & String.Join(",", lote.Select(Function(o, i) armarValores(o, "r" & i, cmd)))
                cmd.ExecuteNonQuery()
                If ai Is Nothing Then Continue For
                Dim primero = cmd.LastInsertedId
                cmd.Parameters.Clear()
                cmd.CommandText = $"SELECT `{ai}` FROM `{tabla}` WHERE " & If(String.IsNullOrEmpty(filtro), "", filtro & " AND ") &
                    $"`{ai}`>=?primero ORDER BY `{ai}` LIMIT " & lote.Count
                cmd.Parameters.AddWithValue("?primero", primero)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        ids.Add(Convert.ToInt64(dr(0)))
                    End While
                End Using
            End Using
        Next
        Return ids
    End Function

    ''' <summary>
    ''' Runs the statement armar builds for each object, tamanoLote to a round trip when enLote is
    ''' True, else one by one, and returns the key each generated, in list order.
    ''' </summary>
    Public Function EjecutarEnLote(Of T)(lista As List(Of T), armar As Func(Of T, String, MySqlCommand, String), enLote As Boolean, ByRef _Conexion As MySqlConnection, _tran As MySqlTransaction, tamanoLote As Integer) As List(Of Long)
        Dim ids As New List(Of Long)
        Dim tam = If(enLote, Math.Max(tamanoLote, 1), 1)
        For desde = 0 To lista.Count - 1 Step tam
            Dim lote = lista.Skip(desde).Take(tam).ToList()
            Using cmd = dbtComando(_Conexion, _tran)
                cmd.CommandText = String.Join(";", lote.Select(Function(o, i) armar(o, "r" & i, cmd) & ";SELECT LAST_INSERT_ID()"))
                Using dr = cmd.ExecuteReader()
                    Do
                        While dr.Read()
                            ids.Add(Convert.ToInt64(dr(0)))
                        End While
                    Loop While dr.NextResult()
                End Using
            End Using
        Next
        Return ids
    End Function
#End Region

End Module
