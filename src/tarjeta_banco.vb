''' <summary>
''' Maps rows of the tarjeta_banco table, which pair a card with a bank, and provides the database
''' access for them. The shared Fill functions build a SELECT from CAMPOS under the alias t, fill a
''' DataTable and pass each row through CargarLista and CargarFila, which leave the
''' column-to-property mapping to dbTABLAS. Insert, Update, InsertUpdate and Delete also delegate to
''' dbTABLAS and accept an optional transaction. The related tarjeta, banco and promotion list are
''' loaded on first read through the session connection and then cached in private fields. Named
''' extra values are kept through an adicional helper bound to this instance.
''' </summary>
Public Class tarjeta_banco

    Public Property id As Integer
    Public Property banco_id As Integer
    Public Property tarjeta_id As Integer
    Public Property codigo As Integer
    Public Property adicionales As String
    Public Property baja As Date
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Cache for the Tarjeta property; stays Nothing until the first read or an explicit set.
    ''' </summary>
    Private _Tarjeta As tarjeta
    Public Property Tarjeta As tarjeta
        Get
            If _Tarjeta Is Nothing Then
                _Tarjeta = New tarjeta
                ' The backing field of the tarjeta_id auto-property is read directly, so an id of
                ' zero or less leaves an empty tarjeta without querying. The object is cached
                ' either way, so changing tarjeta_id later does not reload it unless Tarjeta is
                ' set to Nothing first.
                If _tarjeta_id > 0 Then
                    _Tarjeta.FillBytarjeta(_tarjeta_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Tarjeta
        End Get
        Set(value As tarjeta)
            _Tarjeta = value
        End Set
    End Property

    Private _Banco As banco
    Public Property Banco As banco
        Get
            If _Banco Is Nothing Then
                _Banco = New banco
                If _banco_id > 0 Then
                    ' Looks the bank up in the in-memory list held by ClsEnumerados instead of
                    ' querying. If no entry matches, the empty banco created above is kept and
                    ' cached.
                    Dim lst = (From t As banco In ClsEnumerados.Instancia.lst_Banco Where t.id = _banco_id)
                    If lst.Count > 0 Then
                        _Banco = lst.First
                    End If
                End If
            End If
            Return _Banco
        End Get
        Set(value As banco)
            _Banco = value
        End Set
    End Property
    Private _lst_TarjetaBancoPromocion As List(Of tarjeta_banco_promocion)
    Public Property lst_TarjetaBancoPromocion As List(Of tarjeta_banco_promocion)
        Get
            If _lst_TarjetaBancoPromocion Is Nothing Then
                ' Loaded once using the id current at first read. A later change of id does not
                ' reload the list unless the property is set to Nothing.
                _lst_TarjetaBancoPromocion = tarjeta_banco_promocion.FillListByTarjeta_banco(Me.id, ClsVariablesSesion.Instancia.getConn())
            End If
            Return _lst_TarjetaBancoPromocion
        End Get
        Set(value As List(Of tarjeta_banco_promocion))
            _lst_TarjetaBancoPromocion = value
        End Set
    End Property

    Private Shared ReadOnly Property tabla As String
        Get
            Return "tarjeta_banco"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo As String
        Get
            Return "t"
        End Get
    End Property
    Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing,
                                                   Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS As String
        Get
            ' Replaces the table's own column prefix with "t" so the field list matches the alias
            ' in every query here. For example, if dbTABLAS used "x", then "x.id, x.codigo" would
            ' become "t.id, t.codigo".
            Return dbTABLAS.CAMPOS(tabla).Replace(dbTABLAS.prefijo(tabla) & ".", prefijo & ".")
        End Get
    End Property

    ''' <summary>
    ''' Initialised with Me before the constructor body runs, so every getAdicional and setAdicional
    ''' call below works on this instance's data.
    ''' </summary>
    Private _adicional As New adicional(Me)
    Sub New()
        ' Per-table setup of this instance's columns is left to dbTABLAS.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub
    Public Function Clone() As tarjeta_banco
        Dim neo As New tarjeta_banco
        ' The copy is a fresh instance whose own constructor has already run Nuevo; dbTABLAS then
        ' copies the table's values from this one into it.
        dbTABLAS.Clone(Me, tabla, neo)
        Return neo
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_banco)
        Using com As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of tarjeta_banco)
            ' No WHERE clause, so every row of the table is returned.
            com.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_banco t"
            com.Connection = _Conexion
            Dim Dap As New MySql.Data.MySqlClient.MySqlDataAdapter(com)
            Dim Dt As New DataTable
            Dap.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByTarjeta(tarjeta_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional baja As Boolean? = Nothing) As List(Of tarjeta_banco)
        Using com As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of tarjeta_banco)
            With com
                .CommandText = "SELECT " + CAMPOS + " FROM tarjeta_banco t" + vbCrLf
                .CommandText &= "WHERE tarjeta_id = ?tarjeta_id"
                .Parameters.AddWithValue("?tarjeta_id", tarjeta_id)
                ' The baja filter is added only when the field list has a baja column and a value
                ' was passed. True keeps rows whose baja is set, False keeps rows where it is
                ' NULL, and Nothing applies no filter.
                If CAMPOS.IndexOf("baja") >= 0 AndAlso baja IsNot Nothing Then
                    If baja Then
                        .CommandText &= vbCrLf & " AND NOT IsNull(t.baja)"
                    Else
                        .CommandText &= vbCrLf & " AND IsNull(t.baja)"
                    End If
                End If
                .Connection = _Conexion
                Dim Dap As New MySql.Data.MySqlClient.MySqlDataAdapter(com)
                Dim Dt As New DataTable
                Dap.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns every card linked to the given bank; an unknown banco_id yields an empty list.
    ''' </summary>
    Public Shared Function FillListByBanco(banco_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_banco)
        Using com As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of tarjeta_banco)
            com.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_banco t" + vbCrLf
            com.CommandText &= "WHERE banco_id = ?banco_id"
            com.Parameters.AddWithValue("?banco_id", banco_id)
            com.Connection = _Conexion
            Dim Dap As New MySql.Data.MySqlClient.MySqlDataAdapter(com)
            Dim Dt As New DataTable
            Dap.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_banco))
        ' An empty result gives an empty list, never Nothing, so callers can iterate without
        ' checking.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New tarjeta_banco
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_banco)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub
    Sub FillBytarjeta_banco(Id As Integer,
    ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using com As New MySql.Data.MySqlClient.MySqlCommand
            com.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_banco t WHERE id=?id"
            com.Connection = _Conexion
            com.Parameters.AddWithValue("id", Id)
            Dim Dap As New MySql.Data.MySqlClient.MySqlDataAdapter(com)
            Dim Dt As New DataTable
            Dap.Fill(Dt)
            ' When no row matches, the object keeps the values it already had and nothing signals
            ' the miss.
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                Me.CargarFila(Fila, Me)
            End If
        End Using
    End Sub
    Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                    Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        ' The id produced by dbTABLAS replaces this object's id, so later Update or Delete calls
        ' target the new row.
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function
    Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                    Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                          Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim res As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        ' Only a positive result overwrites id; otherwise the existing id is returned unchanged.
        If res > 0 Then Me.id = res
        Return Me.id
    End Function
    Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                    Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
    Public Function getAdicional(nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
    Public Function getAdicionales(nombreAdicional As String) As List(Of String)
        Return _adicional.getAdicionales(nombreAdicional)
    End Function
    Public Sub setAdicional(nombreAdicional As String, valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Sub setAdicional(nombreAdicional As String, valores As String())
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Function hasAdicional(nombreAdicional As String, unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function
    Public Function vLstNombresAdicionales() As List(Of String)
        Return _adicional.vLstNombresAdicionales
    End Function
    ''' <summary>
    ''' The key under which the extra value read and written by vLimiteUsoTotalAdic is stored.
    ''' </summary>
    ReadOnly Property vNombreAdicNombreTarjeta() = "nombre_tarjeta"
    Public Property vLimiteUsoTotalAdic As String
        Get
            ' The stored text is converted with CInt and back to String, so a non-numeric value
            ' makes the getter throw an InvalidCastException.
            Dim limiteUsoTotal As String = CInt(Me.getAdicional(Me.vNombreAdicNombreTarjeta))
            Return limiteUsoTotal
        End Get
        Set(value As String)
            Me.setAdicional(Me.vNombreAdicNombreTarjeta, value)
        End Set
    End Property


    ReadOnly Property v_banco As String
        Get
            ' Uses the lazily loaded Banco, so an unmatched banco_id yields the name of an empty
            ' banco rather than an error.
            Return Banco.nombre
        End Get
    End Property
    ReadOnly Property v_tarjeta As String
        Get
            ' Triggers the Tarjeta lazy load and may run a query on first access.
            Return Tarjeta.nombre
        End Get
    End Property
    ''' <summary>
    ''' A plain flag; none of the methods shown here read or set it.
    ''' </summary>
    Public Property v_seleccionado As Boolean
    Public ReadOnly Property vNroBanco As Integer
        Get
            ' Same lookup as v_banco, so an unmatched id returns the empty banco's number.
            Return Banco.nro_banco
        End Get
    End Property
    Public ReadOnly Property vBaja As Boolean
        Get
            ' The date counts as unset, and vBaja is False, when it equals the default reported by
            ' dbCOLUMNS for Date or the language default from CDate(Nothing), which is 1/1/0001.
            ' Any other date means the row is marked as removed.
            If Me.baja = dbCOLUMNS.getDefaultValue(baja.GetType) OrElse
                Me.baja = CDate(Nothing) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
    ''' <summary>
    ''' The codigo is not treated as unique, so several matches are all returned.
    ''' </summary>
    Public Shared Function FillListByCodigo(codigo As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_banco)
        Using com As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of tarjeta_banco)
            com.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_banco t" + vbCrLf
            com.CommandText &= "WHERE codigo = ?codigo"
            com.Parameters.AddWithValue("?codigo", codigo)
            com.Connection = _Conexion
            Dim Dap As New MySql.Data.MySqlClient.MySqlDataAdapter(com)
            Dim Dt As New DataTable
            Dap.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
End Class
