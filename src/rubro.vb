Imports MySql.Data.MySqlClient

''' <summary>
''' A product line; a line may hang from a parent line (rubro_padre_id).
''' </summary>
Public Class rubro

    Public Property id As Integer
    Public Property descripcion As String
    Public Property cod_bar As String
    Public Property rubro_padre_id As Integer

    Private Shared ReadOnly Property tabla As String
        Get
            Return "rubro"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' Every row of the table, or the rows that the WHERE clause (with its parameters) selects.
    ''' </summary>
    Private Shared Function Listar(ByRef _Conexion As MySqlConnection, donde As String, ParamArray parametros() As MySqlParameter) As List(Of rubro)
        Return dbTABLAS.Listar(Of rubro)(tabla, donde, _Conexion, parametros)
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of rubro)
        Return Listar(_Conexion, "")
    End Function

    ''' <summary>Loads the row with this key; with no such row the object keeps its values.</summary>
    Public Sub FillByrubro(Id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = Listar(_Conexion, prefijo & ".id=?id", New MySqlParameter("?id", Id))
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub

    ''' <summary>The key that the table generates is stored in id.</summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Private _RubroPadre As rubro
    ''' <summary>Loaded on first read through the session connection; an empty rubro while rubro_padre_id is 0.</summary>
    Public Property RubroPadre As rubro
        Get
            If _RubroPadre Is Nothing Then
                _RubroPadre = New rubro
                If rubro_padre_id > 0 Then _RubroPadre.FillByrubro(rubro_padre_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _RubroPadre
        End Get
        Set(value As rubro)
            _RubroPadre = value
        End Set
    End Property

    ''' <summary>The line's parents, from the top one down to its own parent (a loop in the data ends the walk).</summary>
    Public ReadOnly Property RubrosPadres As List(Of rubro)
        Get
            Dim lst As New List(Of rubro)
            Dim r = Me
            While r.rubro_padre_id > 0 AndAlso Not lst.Exists(Function(x) x.id = r.rubro_padre_id)
                r = r.RubroPadre
                lst.Insert(0, r)
            End While
            Return lst
        End Get
    End Property
    ''' <summary>
    ''' The descriptions of the parents joined by separador, then separadorFinal and the line's own:
    ''' ("/", ": ") gives "Hogar/Cocina: Hornos"; a line with no parent gives its description alone.
    ''' </summary>
    Default Public ReadOnly Property vDescripcionConPadres(separador As String, separadorFinal As String) As String
        Get
            Dim padres = RubrosPadres
            If padres.Count = 0 Then Return descripcion
            Return String.Join(separador, padres.Select(Function(x) x.descripcion)) & separadorFinal & descripcion
        End Get
    End Property
    ''' <summary>The units of the line in stock now in the branches of the session's company.</summary>
    Public ReadOnly Property vStockActual As Integer
        Get
            Return producto_stk.GetCantidadStock(id, "", ClsVariablesSesion.Instancia.getConn)
        End Get
    End Property

    Private Shared _niveles As Dictionary(Of Integer, Integer)
    ''' <summary>Drops the cached depth of every line, after the lines were changed.</summary>
    Public Shared Sub ClearNiveles()
        _niveles = Nothing
    End Sub
    ''' <summary>How deep the line hangs: 0 for a line with no parent.</summary>
    Public ReadOnly Property nivel As Integer
        Get
            If _niveles Is Nothing Then _niveles = New Dictionary(Of Integer, Integer)
            If Not _niveles.ContainsKey(id) Then _niveles(id) = RubrosPadres.Count
            Return _niveles(id)
        End Get
    End Property

End Class
