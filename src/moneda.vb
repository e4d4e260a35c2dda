Imports MySql.Data.MySqlClient

''' <summary>
''' A currency. cotizacion is its value in the base currency; a currency that depends on another (moneda_depende_id) holds its value as a percentage of that one's;
''' a currency reckoned in another (moneda_base_id, as a note of a currency) has that one as its base.
''' </summary>
Public Class moneda

    Public Property id As Integer
    Public Property nombre As String
    Public Property simbolo As String
    Public Property cotizacion As Decimal
    Public Property moneda_depende_id As Integer
    Public Property moneda_base_id As Integer

    Private Shared ReadOnly Property tabla As String
        Get
            Return "moneda"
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
    ''' <summary>The currency with this id, loaded through the session connection.</summary>
    Public Sub New(id As Integer)
        Me.New()
        FillBymoneda(id, ClsVariablesSesion.Instancia.getConn)
    End Sub

    ''' <summary>
    ''' Every row of the table, or the rows that the WHERE clause (with its parameters) selects.
    ''' </summary>
    Private Shared Function Listar(ByRef _Conexion As MySqlConnection, donde As String, ParamArray parametros() As MySqlParameter) As List(Of moneda)
        Return dbTABLAS.Listar(Of moneda)(tabla, donde, _Conexion, parametros)
    End Function

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of moneda)
        Return Listar(_Conexion, "")
    End Function

    ''' <summary>Loads the row with this key; with no such row the object keeps its values.</summary>
    Public Sub FillBymoneda(Id As Integer, ByRef _Conexion As MySqlConnection)
        Dim lst = Listar(_Conexion, prefijo & ".id=?id", New MySqlParameter("?id", Id))
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub

    ''' <summary>The key that the table generates is stored in id.</summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    Private _Moneda_Depende As moneda
    ''' <summary>Loaded on first read through the session connection; an empty moneda while moneda_depende_id is 0.</summary>
    Public Property Moneda_Depende As moneda
        Get
            If _Moneda_Depende Is Nothing Then
                _Moneda_Depende = New moneda
                If moneda_depende_id > 0 Then _Moneda_Depende.FillBymoneda(moneda_depende_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Moneda_Depende
        End Get
        Set(value As moneda)
            _Moneda_Depende = value
        End Set
    End Property

    Private _Moneda_Base As moneda
    ''' <summary>Loaded on first read through the session connection; an empty moneda while moneda_base_id is 0.</summary>
    Public Property Moneda_Base As moneda
        Get
            If _Moneda_Base Is Nothing Then
                _Moneda_Base = New moneda
                If moneda_base_id > 0 Then _Moneda_Base.FillBymoneda(moneda_base_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Moneda_Base
        End Get
        Set(value As moneda)
            _Moneda_Base = value
        End Set
    End Property

    ''' <summary>The value in the base currency now.</summary>
    Public ReadOnly Property v_cotizacion As Decimal
        Get
            If moneda_depende_id > 0 Then Return Math.Round((cotizacion / 100) * Moneda_Depende.v_cotizacion, 2)
            Return cotizacion
        End Get
    End Property

    ''' <summary>The value in the base currency at the date: the last rate of moneda_historico up to then, else today's.</summary>
    Public ReadOnly Property v_cotizacion(aFecha As Date) As Decimal
        Get
            Dim c As Decimal = cotizacion
            Using cmd As New MySqlCommand("SELECT cotizacion FROM moneda_historico WHERE moneda_id=?id AND fechahora<=?fecha ORDER BY fechahora DESC LIMIT 1", ClsVariablesSesion.Instancia.getConn)
                cmd.Parameters.AddWithValue("?id", id)
                cmd.Parameters.AddWithValue("?fecha", aFecha)
                Dim r = cmd.ExecuteScalar()
                If r IsNot Nothing AndAlso r IsNot DBNull.Value Then c = CDec(r)
            End Using
            If moneda_depende_id > 0 Then Return Math.Round((c / 100) * Moneda_Depende.v_cotizacion(aFecha), 2)
            Return c
        End Get
    End Property

    ''' <summary>An amount of this currency in the base currency.</summary>
    Public Function Cotizar(importe As Decimal) As Decimal
        Return importe * v_cotizacion
    End Function
    ''' <summary>An amount in the base currency at the rate given (an amount with no rate stays as it is).</summary>
    Public Shared Function Cotizar(importe As Decimal, cotizacion As Decimal) As Decimal
        If cotizacion = 0 Then Return importe
        Return importe * cotizacion
    End Function
    Public Function CotizarAFecha(importe As Decimal, aFecha As Date) As Decimal
        Return importe * v_cotizacion(aFecha)
    End Function
    ''' <summary>An amount of the base currency in a currency worth cotizacion.</summary>
    Public Shared Function CotizarDePeso(importe As Decimal, cotizacion As Decimal) As Decimal
        If cotizacion = 0 Then Return importe
        Return importe / cotizacion
    End Function

    ''' <summary>The currency this one is reckoned in: its base, or itself.</summary>
    Public ReadOnly Property v_Base_o_Moneda As moneda
        Get
            Return If(moneda_base_id > 0, Moneda_Base, Me)
        End Get
    End Property
    Public Function TienenMismaBase(otra As moneda) As Boolean
        Return otra IsNot Nothing AndAlso v_Base_o_Moneda.id = otra.v_Base_o_Moneda.id
    End Function
    Public ReadOnly Property SimbNom As String
        Get
            Return simbolo & " " & nombre
        End Get
    End Property

End Class
