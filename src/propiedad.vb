' Maps one row of the "propiedad" table to an object that grids and the web sync use. Rows are
' read with a SELECT built from the shared table metadata in dbTABLAS, then passed through
' CargarLista and CargarFila, which hand each DataRow to dbTABLAS.CargarFila. The same metadata
' drives Insert, Update, InsertUpdate and Delete. Child lists and the rubro are loaded the first
' time they are read, using the session connection. Extra values such as id_web and grupo_id_web
' live in the _adicional helper rather than in columns. Callers fill lst_propiedad_valor_remove
' before saving and then call RemoverValorPropiedades to delete those values inside the session
' transaction.
Imports modFunciones
Imports MySql.Data.MySqlClient

Public Class propiedad

    '----------------------------------------------------------------------------------------------------------
    ' OJO: VER LOS PQ_CONSULTAS_CRITERIOS DONDE SE USAN ESTOS ADICIONALES
    '----------------------------------------------------------------------------------------------------------
    'vIdWebAdic desde el adicional del id_web, un conversor normal como si fuera de PERTENECE_PRODUCTO
    'vGrupoIdWebAdic desde el adicional del grupo_id_web, un conversor normal como si fuera de PERTENECE_PRODUCTO
    'Estos grupo_id_web y id_web se usan para vincular propiedades con la web   

    Private _adicional As adicional
    Public Const VALOR_SIN_ESPECIFICAR As String = "SIN ESPECIFICAR"
    Public Const VALOR_PESO As String = "PESO"
    Public Const VALOR_VOLUMEN As String = "VOLUMEN"

    'esta lista se la llena desde afuera antes de llamar a update o insertupdate
    'le saque el valor remove porque si tenia valor remove no entraba al if en la grilla
    Private _lst_propiedad_valor_remove As List(Of propiedad_valor)

    ''' <summary>
    ''' Auto-implemented ReadOnly properties with New, so each id/label pair is built once per type
    ''' and every read returns that same shared instance.
    ''' </summary>
    Public Shared ReadOnly Property VISIBILIDAD_HOME As New FuncUtiles.datoEntero With {.id = 1, .valor = "HOME"}
    Public Shared ReadOnly Property VISIBILIDAD_PRODUCT_DETAIL As New FuncUtiles.datoEntero With {.id = 2, .valor = "DETALLE DEL PRODUCTO"}

    ''' <summary>
    ''' Key strings for the two adicional entries; other code reads them through the shared
    ''' properties below so every caller uses the same key text.
    ''' </summary>
    Private Shared _vNombreAdicIdWeb As String = "id_web"
    Private Shared _vNombreAdicGrupoIdWeb As String = "grupo_id_web"

    ''' <summary>
    ''' Every adicional accessor delegates to _adicional, which the constructor creates. Refresh
    ''' only resets public writable properties, so this private helper survives a Refresh.
    ''' </summary>
    Public Function getAdicional(ByVal nombreAdicional As String) As String
        Return Me._adicional.getAdicional(nombreAdicional)
    End Function

    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As String)
        Me._adicional.setAdicional(nombreAdicional, valor)
    End Sub

    ''' <summary>
    ''' Overload picked by the compiler from the argument type. An Integer argument, as from
    ''' vIdWebAdic, widens to Decimal and lands here rather than on the String overload.
    ''' </summary>
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As Decimal)
        Me._adicional.setAdicional(nombreAdicional, valor)
    End Sub

    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores() As Decimal)
        Me._adicional.setAdicional(nombreAdicional, valores)
    End Sub

    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores() As String)
        Me._adicional.setAdicional(nombreAdicional, valores)
    End Sub

    Public Function hasAdicional(ByVal nombreAdicional As String, ByVal unValor As String) As Boolean
        Return Me._adicional.hasAdicional(nombreAdicional, unValor)
    End Function

    Public Shared ReadOnly Property vNombreAdicIdWeb As String
        Get
            Return _vNombreAdicIdWeb
        End Get
    End Property

    ''' <summary>
    ''' Reads the id_web adicional as text. "12" gives 12, while an empty or non-numeric value such
    ''' as "abc" gives 0. A value of 0 therefore means either "not set" or a stored zero.
    ''' </summary>
    Public Property vIdWebAdic As Integer
        Get
            Dim vValor = getAdicional(vNombreAdicIdWeb)
            If IsNumeric(vValor) Then
                Return CInt(vValor)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            setAdicional(vNombreAdicIdWeb, value)
        End Set
    End Property

    Public Shared ReadOnly Property vNombreAdicGrupoIdWeb As String
        Get
            Return _vNombreAdicGrupoIdWeb
        End Get
    End Property

    ''' <summary>
    ''' Same conversion as vIdWebAdic, applied to the grupo_id_web key. Non-numeric or missing text
    ''' reads back as 0.
    ''' </summary>
    Public Property vGrupoIdWebAdic As Integer
        Get
            Dim vValor = getAdicional(vNombreAdicGrupoIdWeb)
            If IsNumeric(vValor) Then
                Return CInt(vValor)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            setAdicional(vNombreAdicGrupoIdWeb, value)
        End Set
    End Property

    Public Property lst_propiedad_valor_remove As List(Of propiedad_valor)
        Get
            ' Created on demand, so the getter never returns Nothing, even after the setter or
            ' Refresh has assigned Nothing.
            If _lst_propiedad_valor_remove Is Nothing Then
                _lst_propiedad_valor_remove = New List(Of propiedad_valor)
            End If
            Return _lst_propiedad_valor_remove
        End Get
        Set(ByVal value As List(Of propiedad_valor))
            _lst_propiedad_valor_remove = value
        End Set
    End Property

    ''' <summary>
    ''' Sorts by orden before joining names. Values with orden 2 "Rojo" and orden 1 "Azul" give
    ''' "Azul, Rojo". Reading this triggers the lazy load of lst_PropiedadValor.
    ''' </summary>
    Public ReadOnly Property vValores As String
        Get
            Return String.Join(", ", lst_PropiedadValor.OrderBy(Function(x) x.orden).Select(Function(x) x.nombre))
        End Get
    End Property

    Public ReadOnly Property vObligatorio As String
        Get
            If (obligatorio) Then
                Return "Si"
            Else
                Return "No"
            End If
        End Get
    End Property

    Public ReadOnly Property vObservaciones As String
        Get
            Dim vRes = getAdicional("observaciones")

            ' AndAlso keeps non-numeric text from reaching the numeric comparison. Because the
            ' comparison is numeric, "1" and "1.0" both give "Si", while "0" or an empty value
            ' gives "No".
            If IsNumeric(vRes) AndAlso vRes = 1 Then
                Return "Si"
            Else
                Return "No"
            End If
        End Get
    End Property

    Public ReadOnly Property vCodifica As String
        Get
            If (codifica) Then
                Return "Si"
            Else
                Return "No"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Rubro never returns Nothing from its getter, so with rubro_id 0 or an id not in the cached
    ''' list this yields the description of an empty new rubro.
    ''' </summary>
    Public ReadOnly Property vNombreRubro() As String
        Get
            Dim vRes As String = ""
            If Rubro IsNot Nothing Then
                vRes = Rubro.descripcion
            End If
            Return vRes
        End Get
    End Property

    Public ReadOnly Property vCodigosValores As String
        Get
            ' Each entry is code and name. codigo "R" with nombre "Rojo" becomes "R (Rojo)", and
            ' entries are joined in orden order.
            Return String.Join(", ", lst_PropiedadValor.OrderBy(Function(x) x.orden).Select(Function(x) x.codigo & " (" & x.nombre & ")"))
        End Get
    End Property

    Public ReadOnly Property vValores_Remove As String
        Get
            Dim vRes As String = ""
            ' Appends ", " after every name and then strips the last two characters. For "A" and
            ' "B", "A, B, " becomes "A, B". An empty list stays "" because its length is 0.
            For Each x As propiedad_valor In Me.lst_propiedad_valor_remove
                vRes = vRes & x.nombre & ", "
            Next
            If vRes.Length > 1 Then
                vRes = vRes.Remove(vRes.Length - 2)
            End If
            Return vRes
        End Get
    End Property

    'orden + pertenece  en base a la diferencia debe saber si es de producto, original, estado, pregunta 
    Public ReadOnly Property vOrdenPertenece As Integer
        Get
            ' Offsets group rows by pertenece when sorted. orden 3 with "PRODUCTO" gives 10003,
            ' and with "ESTADO" gives 40003. Any other text leaves 3. The grouping holds only
            ' while orden stays below 10000. Trim and ToUpper let " producto " match, but
            ' pertenece must not be Nothing or Trim throws.
            Dim vRes = Me.orden
            Select Case pertenece.Trim().ToUpper
                Case "PRODUCTO"
                    vRes += 10000
                Case "ORDEN"
                    vRes += 20000
                Case "PRODUCTO_STK"
                    vRes += 30000
                Case "ESTADO"
                    vRes += 40000
                Case "PREGUNTA"
                    vRes += 50000
            End Select
            Return vRes
        End Get
    End Property

    'devuelve true si esta dada de baja SOLO cuando tuvo fecha_baja editada si es inmediatamente despues de un 'iniciar fila' esta propiedad 
    'con este contexto devuelve siempre false 
    Public ReadOnly Property vDadaDeBaja As Boolean
        Get
            ' True whenever fecha_baja differs from the default that dbCOLUMNS.getDefaultValue
            ' gives for the Date type, so a never-assigned date counts as not dropped.
            Return Me.fecha_baja <> dbCOLUMNS.getDefaultValue(Me.fecha_baja.GetType)
        End Get
    End Property


    Public Sub Refresh()

        ' The id is saved first because the reset loop below sets id to 0, and the reload needs
        ' the original key.
        Dim lId As Integer = Me.id
        '-----------------------------------------------------------
        'codigo para resetear todos los elementos de la instancia 
        For Each pInfo As Reflection.PropertyInfo In Me.GetType().GetProperties()
            ' Assigning Nothing turns Integer and Boolean properties into 0 and False and strings
            ' and lists into Nothing, so the lazy getters reload on the next read. Writable
            ' wrappers such as vIdWebAdic and vGrupoIdWebAdic are also called, storing 0 through
            ' setAdicional.
            If pInfo.CanWrite AndAlso pInfo.GetSetMethod().IsPublic Then
                pInfo.SetValue(Me, Nothing, Nothing)
            End If
        Next
        '-----------------------------------------------------------

        Me.FillBypropiedad(lId, ClsVariablesSesion.Instancia.getConn)

    End Sub

    Public Sub RemoverValorPropiedades()
        ' Deletes each pending value inside the session transaction. If a Delete throws, Clear is
        ' not reached and the list keeps every entry for a retry.
        For Each x As propiedad_valor In Me.lst_propiedad_valor_remove
            x.Delete(ClsVariablesSesion.Instancia.getConn, ClsVariablesSesion.Instancia.getTrn)
        Next
        ' Emptying the list makes a second call a no-op and clears vValores_Remove.
        Me.lst_propiedad_valor_remove.Clear()
    End Sub

    Public Function LastIDPropiedadValor() As Integer
        ' Computed only from the in-memory list, which is lazily loaded. Ids 3 and 7 give 8, and
        ' an empty list gives 1. Rows in the database but not in the list are not considered.
        If Me.lst_PropiedadValor.Count > 0 Then
            Return Me.lst_PropiedadValor.Select(Function(pv) pv.id).Max() + 1
        End If
        Return 1
    End Function

    Public Function getModelos() As List(Of String)
        'obtienes todos los modelos de la propiedad codigo interno y sin duplicados
        Using command = New MySqlCommand

            Dim res As New List(Of String)
            res.Add("TODOS")

            command.Connection = ClsVariablesSesion.Instancia.getConn

            command.CommandText = "SELECT distinct pv.nombre as modelo FROM propiedad pro " &
                " JOIN propiedad_valor pv  on pv.propiedad_id = pro.id" &
                " WHERE pro.nombre = 'MODELO'"

            Dim MyDataAdapter = New MySqlDataAdapter(command)
            Dim myDataSet = New DataTable


            MyDataAdapter.Fill(myDataSet)

            If myDataSet.Rows.Count > 0 Then
                For Each fila As DataRow In myDataSet.Rows
                    ' DBNull names become "" so the list holds only strings. A null name therefore
                    ' appears as an empty entry.
                    Dim modelo As String = If(fila("modelo") IsNot DBNull.Value, fila("modelo"), "")
                    res.Add(modelo)
                Next
            End If


            Return res


        End Using
    End Function

#Region "Propiedades"
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Private _id As Integer
    Public Property nombre() As String
        Get
            Return _nombre
        End Get
        Set(ByVal value As String)
            _nombre = value
        End Set
    End Property
    Private _nombre As String
    Public Property tipo() As String
        Get
            Return _tipo
        End Get
        Set(ByVal value As String)
            _tipo = value
        End Set
    End Property
    Private _tipo As String
    Public Property orden() As Integer
        Get
            Return _orden
        End Get
        Set(ByVal value As Integer)
            _orden = value
        End Set
    End Property
    Private _orden As Integer
    Public Property obligatorio() As Boolean
        Get
            Return _obligatorio
        End Get
        Set(ByVal value As Boolean)
            _obligatorio = value
        End Set
    End Property
    Private _obligatorio As Boolean
    Public Property pertenece() As String
        Get
            Return _pertenece
        End Get
        Set(ByVal value As String)
            _pertenece = value
        End Set
    End Property
    Private _pertenece As String
    Public Property rubro_id() As Integer
        Get
            Return _rubro_id
        End Get
        Set(ByVal value As Integer)
            _rubro_id = value
        End Set
    End Property
    Private _rubro_id As Integer
    Public Property visibilidad() As String
        Get
            Return _visibilidad
        End Get
        Set(ByVal value As String)
            _visibilidad = value
        End Set
    End Property
    Private _visibilidad As String
    Public Property codifica() As Boolean
        Get
            Return _codifica
        End Get
        Set(ByVal value As Boolean)
            _codifica = value
        End Set
    End Property
    Private _codifica As Boolean
    Public Property fecha_baja() As Date
        Get
            Return _fecha_baja
        End Get
        Set(ByVal value As Date)
            _fecha_baja = value
        End Set
    End Property
    Private _fecha_baja As Date
    Public Property adicionales() As String
        Get
            Return _adicionales
        End Get
        Set(ByVal value As String)
            _adicionales = value
        End Set
    End Property
    Private _adicionales As String
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property
    Private _EstadoFila As Char
    ''' <summary>
    ''' Resolved once from the cached ClsEnumerados.Instancia.lst_Rubro and then kept. Changing
    ''' rubro_id afterwards does not re-resolve until Rubro is set to Nothing.
    ''' </summary>
    Public Property Rubro() As rubro
        Get
            If _Rubro Is Nothing Then
                _Rubro = New rubro
                If rubro_id > 0 Then
                    Dim auxrubro = ClsEnumerados.Instancia.lst_Rubro.Find(Function(x) x.id = rubro_id)
                    ' Without a match the empty new rubro created above is kept, so callers always
                    ' get an object.
                    If auxrubro IsNot Nothing Then _Rubro = auxrubro
                End If
            End If
            Return _Rubro
        End Get
        Set(ByVal Value As rubro)
            _Rubro = Value
        End Set
    End Property
    Private _Rubro As rubro
    Public Property lst_PropiedadProducto_stk() As List(Of propiedad_producto_stk)
        Get
            If _lst_PropiedadProducto_stk Is Nothing Then
                ' Queries by Me.id with no id check, so an unsaved instance with id 0 still runs
                ' the query.
                _lst_PropiedadProducto_stk = propiedad_producto_stk.FillListByPropiedad(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_PropiedadProducto_stk
        End Get
        Set(ByVal value As List(Of propiedad_producto_stk))
            _lst_PropiedadProducto_stk = value
        End Set
    End Property
    Private _lst_PropiedadProducto_stk As List(Of propiedad_producto_stk)
    Public Property lst_PropiedadProducto() As List(Of propiedad_producto)
        Get
            If _lst_PropiedadProducto Is Nothing Then
                _lst_PropiedadProducto = propiedad_producto.FillListByPropiedad(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_PropiedadProducto
        End Get
        Set(ByVal value As List(Of propiedad_producto))
            _lst_PropiedadProducto = value
        End Set
    End Property
    Private _lst_PropiedadProducto As List(Of propiedad_producto)
    Public Property lst_PropiedadValor() As List(Of propiedad_valor)
        Get
            If _lst_PropiedadValor Is Nothing Then
                _lst_PropiedadValor = New List(Of propiedad_valor)
                ' An unsaved instance with id 0 gets an empty list without touching the database.
                If id > 0 Then
                    _lst_PropiedadValor = propiedad_valor.FillListByPropiedad(Me.id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_PropiedadValor
        End Get
        Set(ByVal value As List(Of propiedad_valor))
            _lst_PropiedadValor = value
        End Set
    End Property
    Private _lst_PropiedadValor As List(Of propiedad_valor)

#End Region

#Region "Generadas"
    ''' <summary>
    ''' Table key passed to every dbTABLAS call; the prefix, column list and SQL field text below
    ''' are all looked up through it.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "propiedad"
        End Get
    End Property
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    ''' <summary>
    ''' Passes its optional Nullable filters straight to dbTABLAS.misColumnas together with True.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Nullable(Of Boolean) = Nothing, Optional ByVal esAutoIncrement As Nullable(Of Boolean) = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property
    Public Sub New()
        ' The adicional helper is bound to this instance before dbTABLAS.Nuevo runs, and the
        ' removal list starts empty.
        Me._adicional = New adicional(Me)
        Me._lst_propiedad_valor_remove = New List(Of propiedad_valor)
        dbTABLAS.Nuevo(Me, propiedad.tabla)
    End Sub

    ''' <summary>
    ''' No WHERE clause, so every row of the table is loaded, including rows with a fecha_baja set.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of propiedad)
        Using _Comando As New MySqlCommand
            Dim res As New List(Of propiedad)
            With _Comando
                .CommandText = "SELECT " & propiedad.CAMPOS & " FROM " & propiedad.tabla & " " & propiedad.prefijo
                .Connection = _Conexion
                Dim MyDataAdapter = New MySqlDataAdapter(_Comando)
                Dim myDataSet = New DataTable
                MyDataAdapter.Fill(myDataSet)
                propiedad.CargarLista(myDataSet, res)
            End With
            Return res
        End Using
    End Function
    ''' <summary>
    ''' rubro_id is sent as a parameter rather than concatenated into the SQL text.
    ''' </summary>
    Public Shared Function FillListByRubro(ByVal rubro_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of propiedad)
        Using _Comando As New MySqlCommand
            Dim res As New List(Of propiedad)
            With _Comando
                .CommandText = "SELECT " & propiedad.CAMPOS & " FROM " & propiedad.tabla & " " & propiedad.prefijo & vbNewLine
                .CommandText &= "WHERE rubro_id = ?rubro_id"
                .Parameters.AddWithValue("?rubro_id", rubro_id)
                .Connection = _Conexion
                Dim MyDataAdapter = New MySqlDataAdapter(_Comando)
                Dim myDataSet = New DataTable
                MyDataAdapter.Fill(myDataSet)
                propiedad.CargarLista(myDataSet, res)
            End With
            Return res
        End Using
    End Function
    ''' <summary>
    ''' Each row goes through the full constructor before being filled. An empty table leaves Lista
    ''' unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of propiedad))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New propiedad()
                propiedad.CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As propiedad)
        dbTABLAS.CargarFila(O, propiedad.tabla, Fila)
    End Sub
    ''' <summary>
    ''' Fills Me from the first matching row. When no row matches, the fields are left exactly as
    ''' they were.
    ''' </summary>
    Public Sub FillBypropiedad(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Comando As New MySqlCommand
            With _Comando
                .CommandText = "SELECT " & propiedad.CAMPOS & " FROM " & propiedad.tabla & " " & propiedad.prefijo &
                    vbNewLine & "WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim MyDataAdapter = New MySqlDataAdapter(_Comando)
                Dim myDataSet = New DataTable
                MyDataAdapter.Fill(myDataSet)
                If myDataSet.Rows.Count > 0 Then
                    Dim Fila As DataRow = myDataSet.Rows(0)
                    propiedad.CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    Public Function Clone() As propiedad
        Dim res As New propiedad
        ' The copy is built by dbTABLAS from the table metadata into a freshly constructed
        ' instance with its own adicional helper.
        dbTABLAS.Clone(Me, propiedad.tabla, res)
        Return res
    End Function
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' Stores the id returned by dbTABLAS.Insert on this instance so later Update or child
        ' inserts use it.
        Me.id = dbTABLAS.Insert(Me, propiedad.tabla, _Conexion, _tran)
        Return Me.id
    End Function
    '--------------------------------------------------------------------------------------------------------
    'NOTA para el formio no hace falta colocarle id_web ni grupo_id_web como campo ya que no son parte de la db
    'sino que son valores que se setean en el corte con la web y luego se utilizan para aplicar propiedades en la web
    '--------------------------------------------------------------------------------------------------------
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, propiedad.tabla, _Conexion, _tran)
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The returned id is only copied when positive; otherwise the existing id is kept and
        ' returned.
        Dim i As Integer = dbTABLAS.InsertUpdate(Me, propiedad.tabla, _Conexion, _tran)
        If i > 0 Then Me.id = i
        Return Me.id
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' Only this row goes through dbTABLAS.Delete. Child values are not handled here;
        ' RemoverValorPropiedades deletes only what is in lst_propiedad_valor_remove.
        Return dbTABLAS.Delete(Me, propiedad.tabla, _Conexion, _tran)
    End Function

#End Region

End Class
