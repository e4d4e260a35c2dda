' Represents one row of the "propiedad" table as a mutable object, loading and saving its columns
' through shared dbTABLAS helpers keyed by the table name. Related collections (values, product
' links, stock links) and the rubro are loaded the first time their getters are read, using the
' session connection, and then cached until the property is set back to Nothing. Extra attributes
' go through an adicional helper bound to this instance, with typed wrappers for the web ids.
' Read-only "v" properties format flags and lists for display. Refresh resets every public
' writable property and reloads by id, while removed values are queued and later deleted inside
' the session transaction.
Imports MySql.Data.MySqlClient
Imports MySql.Data

Imports System.Reflection

Imports modFunciones.FuncUtiles
Imports modRecursos

Public Class propiedad
    ''' <summary>
    ''' Helper built around this instance in the constructor; every getAdicional, setAdicional and
    ''' hasAdicional call below delegates to it.
    ''' </summary>
    Private _adicional As adicional
    ''' <summary>
    ''' Values queued for deletion. They are removed from the database only when
    ''' RemoverValorPropiedades runs.
    ''' </summary>
    Private _lst_propiedad_valor_remove As List(Of propiedad_valor)
    Private _id As Integer
    Private _nombre As String
    Private _tipo As String
    Private _orden As Integer
    Private _obligatorio As Boolean
    Private _pertenece As String
    Private _rubro_id As Integer
    Private _visibilidad As String
    Private _codifica As Boolean
    ''' <summary>
    ''' vDadaDeBaja treats the type's default value, as reported by dbCOLUMNS, as "not deactivated";
    ''' any other date marks the row as deactivated.
    ''' </summary>
    Private _fecha_baja As Date
    Private _adicionales As String
    Private _EstadoFila As Char

#Disable Warning IDE1006 ' Estilos de nombres
    ''' <summary>
    ''' These auto-properties are initialised once, so every caller shares the same datoEntero
    ''' instances.
    ''' </summary>
    Public Shared ReadOnly Property VISIBILIDAD_HOME As datoEntero = New datoEntero With {.id = 1, .valor = "HOME"}
    Public Shared ReadOnly Property VISIBILIDAD_PRODUCT_DETAIL As datoEntero = New datoEntero With {.id = 2, .valor = "DETALLE DEL PRODUCTO"}

    Public Const VALOR_SIN_ESPECIFICAR = "SIN ESPECIFICAR"
    Public Const VALOR_PESO = "PESO"
    Public Const VALOR_VOLUMEN = "VOLUMEN"

    ''' <summary>
    ''' Key names in the adicional store read and written by vIdWebAdic and vGrupoIdWebAdic.
    ''' </summary>
    Public Shared ReadOnly Property vNombreAdicIdWeb As String = "id_web"
    Public Shared ReadOnly Property vNombreAdicGrupoIdWeb As String = "grupo_id_web"

    Public Function getAdicional(nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function

    Public Sub setAdicional(nombreAdicional As String, valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Sub setAdicional(nombreAdicional As String, valor As Decimal)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Sub setAdicional(nombreAdicional As String, valores As Decimal())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Sub setAdicional(nombreAdicional As String, valores As String())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub

    Public Function hasAdicional(nombreAdicional As String, unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function

    ''' <summary>
    ''' Non-numeric or missing text reads as 0: "15" gives 15, "abc" or Nothing gives 0. The setter
    ''' passes an Integer, which resolves to the Decimal overload of setAdicional because that
    ''' widening is preferred over conversion to String.
    ''' </summary>
    Public Property vIdWebAdic As Integer
        Get
            Dim aux = getAdicional(vNombreAdicIdWeb)
            If IsNumeric(aux) Then
                Return CInt(aux)
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            setAdicional(vNombreAdicIdWeb, value)
        End Set
    End Property

    Public Property vGrupoIdWebAdic As Integer
        Get
            Dim aux = getAdicional(vNombreAdicGrupoIdWeb)
            If IsNumeric(aux) Then
                Return CInt(aux)
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            setAdicional(vNombreAdicGrupoIdWeb, value)
        End Set
    End Property

#Enable Warning IDE1006 ' Estilos de nombres

    ''' <summary>
    ''' The adicional helper and the removal queue are created before dbTABLAS.Nuevo receives the
    ''' instance.
    ''' </summary>
    Public Sub New()
        _adicional = New adicional(Me)
        _lst_propiedad_valor_remove = New List(Of propiedad_valor)
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' The getter recreates the list when Nothing has been assigned, so callers never read Nothing
    ''' here. RemoverValorPropiedades also reads the list through this getter.
    ''' </summary>
    Public Property lst_propiedad_valor_remove As List(Of propiedad_valor)
        Get
            If _lst_propiedad_valor_remove Is Nothing Then
                _lst_propiedad_valor_remove = New List(Of propiedad_valor)
            End If
            Return _lst_propiedad_valor_remove
        End Get
        Set(value As List(Of propiedad_valor))
            _lst_propiedad_valor_remove = value
        End Set
    End Property

    ''' <summary>
    ''' Reading this triggers the lazy load of lst_PropiedadValor. Names are joined in orden order,
    ''' so orden 2 "Rojo" and orden 1 "Azul" give "Azul, Rojo".
    ''' </summary>
    Public ReadOnly Property vValores As String
        Get
            Return String.Join(", ", From x In lst_PropiedadValor Order By x.orden Select x.nombre)
        End Get
    End Property

    Public ReadOnly Property vObligatorio As String
        Get
            If obligatorio Then
                Return "Si"
            Else
                Return "No"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only numeric text equal to 1 yields "Si"; "0", "2", non-numeric text or a missing value all
    ''' yield "No". The comparison with 1 relies on implicit string-to-number conversion.
    ''' </summary>
    Public ReadOnly Property vObservaciones As String
        Get
            Dim observaciones = getAdicional("observaciones")

            If (IsNumeric(observaciones)) Then
                If (observaciones = 1) Then
                    observaciones = "Si"
                Else
                    observaciones = "No"
                End If
            Else
                observaciones = "No"
            End If

            Return observaciones
        End Get
    End Property

    Public ReadOnly Property vCodifica As String
        Get
            If codifica Then
                Return "Si"
            Else
                Return "No"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Goes through the Rubro getter, which creates a blank rubro when none matches, so the result
    ''' is that blank rubro's descripcion in that case.
    ''' </summary>
    Public ReadOnly Property vNombreRubro As String
        Get
            Dim nombre_rubro = ""

            If Rubro IsNot Nothing Then nombre_rubro = Rubro.descripcion

            Return nombre_rubro

        End Get
    End Property

    ''' <summary>
    ''' Formats each value as code followed by the name in parentheses, ordered by orden, for
    ''' example "A01 (Rojo), B02 (Azul)".
    ''' </summary>
    Public ReadOnly Property vCodigosValores As String
        Get
            Return String.Join(", ", From x In lst_PropiedadValor Order By x.orden Select x.codigo & " (" & x.nombre & ")")
        End Get
    End Property

    ''' <summary>
    ''' Appends ", " after every name and then cuts the last two characters: "Rojo" and "Azul" build
    ''' "Rojo, Azul, " and end as "Rojo, Azul". An empty queue leaves "" and skips the trim.
    ''' </summary>
    Public ReadOnly Property vValores_Remove As String
        Get
            Dim resultado = ""

            For Each itm As propiedad_valor In lst_propiedad_valor_remove
                resultado &= itm.nombre & ", "
            Next

            If resultado.Length > 1 Then
                resultado = resultado.Remove(resultado.Length - 2)
            End If

            Return resultado
        End Get
    End Property

    ''' <summary>
    ''' Sort key that groups rows by pertenece before orden. A PRODUCTO row with orden 3 gives
    ''' 10003, while an ORDEN row with orden 3 gives 20003. Unmatched values keep the bare orden.
    ''' Groups stay apart only while orden is below 10000, and pertenece must not be Nothing because
    ''' Trim is called on it.
    ''' </summary>
    Public ReadOnly Property vOrdenPertenece As Integer
        Get
            Dim ordenPertenece = Me.orden
            Select Case pertenece.Trim().ToUpper()
                Case "PRODUCTO"
                    ordenPertenece += 10000
                Case "ORDEN"
                    ordenPertenece += 20000
                Case "PRODUCTO_STK"
                    ordenPertenece += 30000
                Case "ESTADO"
                    ordenPertenece += 40000
                Case "PREGUNTA"
                    ordenPertenece += 50000
            End Select
            Return ordenPertenece
        End Get
    End Property

    Public ReadOnly Property vDadaDeBaja As Boolean
        Get
            Return fecha_baja <> dbCOLUMNS.getDefaultValue(fecha_baja.GetType())
        End Get
    End Property

    ''' <summary>
    ''' id is saved first because the reflection loop also resets id to 0. Setting each public
    ''' writable property to Nothing turns value types into their defaults and cached lists and
    ''' Rubro into Nothing, so their getters reload on the next read. If no row matches the saved
    ''' id, the object keeps those defaults.
    ''' </summary>
    Public Sub Refresh()

        Dim _id = Me.id

        For Each prop As PropertyInfo In Me.GetType().GetProperties()
            If prop.CanWrite AndAlso prop.GetSetMethod().IsPublic Then
                prop.SetValue(Me, Nothing, Nothing)
            End If
        Next

        FillBypropiedad(_id, ClsVariablesSesion.Instancia.getConn)
    End Sub

    ''' <summary>
    ''' Deletes each queued value with the session connection and transaction, then empties the
    ''' queue so a second call does not repeat the deletes. If a Delete throws, the queue is not
    ''' cleared. Committing the transaction is left to the caller.
    ''' </summary>
    Public Sub RemoverValorPropiedades()
        For Each valor In lst_propiedad_valor_remove
            valor.Delete(ClsVariablesSesion.Instancia.getConn, ClsVariablesSesion.Instancia.getTrn)
        Next
        lst_propiedad_valor_remove.Clear()
    End Sub

    ''' <summary>
    ''' Computed from the in-memory list only, after its lazy load, so unsaved entries count too.
    ''' For example, ids 3 and 7 give 8, and an empty list gives 1.
    ''' </summary>
    Public Function LastIDPropiedadValor() As Integer
        If lst_PropiedadValor.Count > 0 Then
            Return (From pv In lst_PropiedadValor Select pv.id).Max + 1
        Else
            Return 1
        End If
    End Function

    Public Function getModelos() As List(Of String)
        Using Comm As New MySqlCommand()
            Dim lista As New List(Of String)
            lista.Add("TODOS")
            With Comm
                .Connection = ClsVariablesSesion.Instancia.getConn
                .CommandText = "SELECT distinct pv.nombre as modelo" &
                                 " FROM propiedad pro " &
                                 " JOIN propiedad_valor pv " &
                                 " on pv.propiedad_id = pro.id" &
                                 " WHERE pro.nombre = 'MODELO'"
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable()
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    For Each Fila As DataRow In Dt.Rows
                        Dim modelo As String
                        If Fila("modelo") IsNot DBNull.Value Then
                            modelo = Fila("modelo")
                        Else
                            modelo = ""
                        End If
                        lista.Add(modelo)
                    Next
                End If
            End With
            Return lista
        End Using
    End Function

#Disable Warning IDE1006 ' Estilos de nombres
    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property

    Public Property nombre As String
        Get
            Return _nombre
        End Get
        Set(value As String)
            _nombre = value
        End Set
    End Property

    Public Property tipo As String
        Get
            Return _tipo
        End Get
        Set(value As String)
            _tipo = value
        End Set
    End Property

    Public Property orden As Integer
        Get
            Return _orden
        End Get
        Set(value As Integer)
            _orden = value
        End Set
    End Property

    Public Property obligatorio As Boolean
        Get
            Return _obligatorio
        End Get
        Set(value As Boolean)
            _obligatorio = value
        End Set
    End Property

    Public Property pertenece As String
        Get
            Return _pertenece
        End Get
        Set(value As String)
            _pertenece = value
        End Set
    End Property

    Public Property rubro_id As Integer
        Get
            Return _rubro_id
        End Get
        Set(value As Integer)
            _rubro_id = value
        End Set
    End Property

    Public Property visibilidad As String
        Get
            Return _visibilidad
        End Get
        Set(value As String)
            _visibilidad = value
        End Set
    End Property

    Public Property codifica As Boolean
        Get
            Return _codifica
        End Get
        Set(value As Boolean)
            _codifica = value
        End Set
    End Property

    Public Property fecha_baja As Date
        Get
            Return _fecha_baja
        End Get
        Set(value As Date)
            _fecha_baja = value
        End Set
    End Property

    Public Property adicionales As String
        Get
            Return _adicionales
        End Get
        Set(value As String)
            _adicionales = value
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

    Private _Rubro As rubro
    ''' <summary>
    ''' Looks up rubro_id in the cached ClsEnumerados list. When rubro_id is 0 or less, or nothing
    ''' matches, a blank new rubro is cached instead. Because the result is kept, a later change to
    ''' rubro_id is not reflected until Rubro is set to Nothing.
    ''' </summary>
    Public Property Rubro As rubro
        Get
            If _Rubro Is Nothing Then
                _Rubro = New rubro

                If rubro_id > 0 Then
                    Dim rubroEncontrado As rubro = ClsEnumerados.Instancia.lst_Rubro.Find(Function(x) x.id = rubro_id)
                    If rubroEncontrado IsNot Nothing Then
                        _Rubro = rubroEncontrado
                    End If
                End If
            End If
            Return _Rubro
        End Get
        Set(value As rubro)
            _Rubro = value
        End Set
    End Property


    Private _lst_PropiedadProducto_stk As List(Of propiedad_producto_stk)
    ''' <summary>
    ''' The empty list is immediately replaced by the query result for the current id. Unlike
    ''' lst_PropiedadValor, this query runs even when id is 0.
    ''' </summary>
    Public Property lst_PropiedadProducto_stk As List(Of propiedad_producto_stk)
        Get
            If _lst_PropiedadProducto_stk Is Nothing Then
                _lst_PropiedadProducto_stk = New List(Of propiedad_producto_stk)
                _lst_PropiedadProducto_stk = propiedad_producto_stk.FillListByPropiedad(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_PropiedadProducto_stk
        End Get
        Set(value As List(Of propiedad_producto_stk))
            _lst_PropiedadProducto_stk = value
        End Set
    End Property

    Private _lst_PropiedadProducto As List(Of propiedad_producto)
    ''' <summary>
    ''' Loaded once from the database by the current id on first read. Later changes to id do not
    ''' reload it unless the property is set to Nothing.
    ''' </summary>
    Public Property lst_PropiedadProducto As List(Of propiedad_producto)
        Get
            If _lst_PropiedadProducto Is Nothing Then
                _lst_PropiedadProducto = New List(Of propiedad_producto)
                _lst_PropiedadProducto = propiedad_producto.FillListByPropiedad(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_PropiedadProducto
        End Get
        Set(value As List(Of propiedad_producto))
            _lst_PropiedadProducto = value
        End Set
    End Property


    Private _lst_PropiedadValor As List(Of propiedad_valor)
    ''' <summary>
    ''' Queries only when id &gt; 0, so an unsaved propiedad gets an empty list without touching the
    ''' database. The list stays cached after Insert changes id, until it is set to Nothing or
    ''' Refresh runs.
    ''' </summary>
    Public Property lst_PropiedadValor As List(Of propiedad_valor)
        Get
            If _lst_PropiedadValor Is Nothing Then
                _lst_PropiedadValor = New List(Of propiedad_valor)

                If id > 0 Then
                    _lst_PropiedadValor = propiedad_valor.FillListByPropiedad(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_PropiedadValor
        End Get
        Set(value As List(Of propiedad_valor))
            _lst_PropiedadValor = value
        End Set
    End Property

    ''' <summary>
    ''' Table name that keys every dbTABLAS call in this class, including column lists, prefix and
    ''' loading.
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

    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property

    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

#Enable Warning IDE1006 ' Estilos de nombres

    ''' <summary>
    ''' Selects every row using the shared column list and table alias. Each row becomes a new
    ''' propiedad through CargarLista.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of propiedad)
        Using Comm As New MySqlCommand()
            Dim Lista As New List(Of propiedad)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable()
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' The rubro filter is sent as a parameter rather than concatenated into the SQL, and vbCrLf
    ''' separates the WHERE clause from the select.
    ''' </summary>
    Public Shared Function FillListByRubro(rubro_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of propiedad)
        Using Comm As New MySqlCommand()
            Dim Lista As New List(Of propiedad)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText &= "WHERE rubro_id = ?rubro_id"
                .Parameters.AddWithValue("?rubro_id", rubro_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable()
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' An empty table leaves Lista unchanged. Each row gets a fresh propiedad, so the constructor
    ''' runs before CargarFila overwrites its columns.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of propiedad))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New propiedad
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As propiedad)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' <summary>
    ''' Fills this instance from the first matching row only. When no row is found, the current
    ''' values are left as they are.
    ''' </summary>
    Public Sub FillBypropiedad(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand()
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & "WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable()
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Builds a new instance through the constructor and lets dbTABLAS.Clone copy this object's
    ''' table data into it.
    ''' </summary>
    Public Function Clone() As propiedad
        Dim O As New propiedad
        dbTABLAS.Clone(Me, tabla, O)
        Return O
    End Function

    ''' <summary>
    ''' Stores the returned key in id so later Update or Delete calls target the new row. Already
    ''' cached child lists are not reloaded.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return id
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' id is replaced only when the helper returns a positive key. A return of 0 leaves the current
    ''' id, while 42 sets id to 42.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim nuevoId = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If nuevoId > 0 Then id = nuevoId
        Return id
    End Function

    ''' <summary>
    ''' Removes only this row through dbTABLAS. Values queued in lst_propiedad_valor_remove are
    ''' handled separately by RemoverValorPropiedades.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

End Class
