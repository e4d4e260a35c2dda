' Holds the application's session state: a shared singleton that owns one MySQL connection and
' transaction, the current user, branch, cash operation and company, and dates read from the
' server. Connection settings live in shared fields seeded from My.Settings, and each new instance
' copies them into its connection string, so they must be set before the instance is built.
' getConn opens the connection on demand, and the transaction and date queries all go through it.
' Idle time comes from Windows through GetLastInputInfo.
Imports MySql.Data.MySqlClient
Imports System.Runtime.InteropServices

Partial Public Class ClsVariablesSesion
    Private Shared _Instancia As ClsVariablesSesion

    Private _conn As MySqlConnection
    Private _trn As MySqlTransaction

    Private _ttl As Date

    Private Shared _DbDomain As String = My.Settings.DbDomain
    Private Shared _DbUser As String
    Private Shared _DbPass As String
    Private Shared _DbName As String = My.Settings.Db

    Private Declare Function GetLastInputInfo Lib "User32.dll" (ByRef lastInput As LASTINPUTINFO) As Boolean

    ''' <summary>
    ''' Mirrors the Win32 structure; cbSize must hold the structure's size before the call, which is
    ''' why the property sets it each time.
    ''' </summary>
    Public Structure LASTINPUTINFO
        <MarshalAs(UnmanagedType.U4)>
        Public cbSize As Integer

        <MarshalAs(UnmanagedType.U4)>
        Public dwTime As Integer
    End Structure

    Dim lastInputInf As New LASTINPUTINFO()

    Public ReadOnly Property ttl_tiempo_inactividad As Integer
        Get

            lastInputInf.cbSize = Marshal.SizeOf(lastInputInf)
            lastInputInf.dwTime = 0

            GetLastInputInfo(lastInputInf)

            ' Milliseconds since the last input are turned into seconds. CInt rounds halves to
            ' even, so 150000 ms gives 150 s, and then 150/60 = 2.5 rounds to 2 minutes, while 90
            ' s gives 1.5, which rounds to 2.
            Dim ticks As Integer = CInt((Environment.TickCount - lastInputInf.dwTime) / 1000)


            Return CInt(ticks / 60)


        End Get
    End Property

    Sub New()
        ' Starts the five-minute clock that FechaHoy uses to decide when to query the server date
        ' again.
        _ttl = Now()
        _conn = New MySqlConnection()

        Try

            ' The shared settings are read only here, so changing DbDomain or Db later does not
            ' affect an instance that already exists.
            _conn.ConnectionString = "server=" & _DbDomain & "; persist security info=False;database=" & _DbName & ";logging=True;password=" & _DbPass & ";user id=" & _DbUser & ";connect timeout=150;default command timeout=160;Pooling=false;Connection Lifetime=1; Max Pool Size=1;Allow User Variables=True;allow zero datetime=yes"

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub
    Public ReadOnly Property getDbName As String
        Get
            Dim dbn = ""
            ' Takes the last segment that contains "database" and strips the "database=" prefix by
            ' its length, which works because the segment is built without a leading space.
            Dim ht = Me._conn.ConnectionString.Split(";"c)
            For Each item In ht
                If item.Contains("database") Then
                    dbn = item.Remove(0, "database=".Length)
                End If
            Next

            Return dbn
        End Get
    End Property
    Public Shared Property DbDomain() As String
        Get
            Return _DbDomain
        End Get
        Set(ByVal Value As String)
            _DbDomain = Value
            ' The domain and database name are saved to My.Settings, while the user and password
            ' are kept only in memory.
            My.Settings.DbDomain = Value
        End Set
    End Property

    Public Shared Property DbUser() As String
        Get
            Return _DbUser
        End Get
        Set(ByVal Value As String)
            _DbUser = Value
        End Set
    End Property

    Public Shared Property DbPass() As String
        Get
            Return _DbPass
        End Get
        Set(ByVal Value As String)
            _DbPass = Value
        End Set
    End Property

    Public Shared Property Db() As String
        Get
            Return _DbName
        End Get
        Set(ByVal Value As String)
            _DbName = Value
            My.Settings.Db = Value
        End Set
    End Property

    Public Shared Property SSlMode() As String
        Get
            Return My.Settings.SSlMode
        End Get
        Set(ByVal Value As String)
            My.Settings.SSlMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Opens and closes a connection to ip with the session's database and credential, waiting 5
    ''' seconds at most as the setup dialog's other probes do; err holds the server's message when
    ''' it fails.
    ''' </summary>
    Public Shared Function ProbarConexion(ByVal ip As String, ByRef err As String) As Boolean
        Dim dominio As String = _DbDomain
        Try
            ' The shared domain is swapped just long enough for a throwaway instance to build its
            ' connection string, and Finally restores it on both success and failure.
            _DbDomain = ip
            Dim constructor As New MySqlConnectionStringBuilder(New ClsVariablesSesion()._conn.ConnectionString)
            constructor.ConnectionTimeout = 5
            Using cnx As New MySqlConnection(constructor.ConnectionString)
                cnx.Open()
            End Using
            Return True
        Catch ex As Exception
            err = ex.Message
            Return False
        Finally
            _DbDomain = dominio
        End Try
    End Function

    Public Shared Property Instancia() As ClsVariablesSesion
        Get
            ' Created lazily with whatever shared settings are in place at first access, and it
            ' can be replaced through the setter.
            If _Instancia Is Nothing Then
                _Instancia = New ClsVariablesSesion
            End If

            Return _Instancia
        End Get
        Set(ByVal Value As ClsVariablesSesion)
            _Instancia = Value
        End Set
    End Property

    Public Property getConn As MySqlConnection
        Get
            ' Any access opens the connection if it is not open, so callers never need to call
            ' Open themselves.
            If _conn.State <> ConnectionState.Open Then _conn.Open()
            Return _conn
        End Get
        Set(value As MySqlConnection)
            _conn = value
        End Set
    End Property

    Public Sub IniciarTrn()
        Try
            _trn = getConn.BeginTransaction()
        Catch ex As Exception
            ' If beginning a transaction fails, the one kept from an earlier call is rolled back
            ' and a new one is begun; if that second attempt also fails, the exception reaches the
            ' caller.
            If _trn IsNot Nothing Then _trn.Rollback()
            _trn = getConn.BeginTransaction()
        End Try
    End Sub

    Public ReadOnly Property getTrn As MySqlTransaction
        Get
            Return _trn
        End Get
    End Property

    Private _Usuario As usuario
    Public Property Usuario As usuario

        Set(value As usuario)
            _Usuario = value
            ' Assigning a user who is not Nothing immediately runs setUsuarioIdMysqlSession on
            ' that user.
            If _Usuario IsNot Nothing Then _Usuario.setUsuarioIdMysqlSession()
        End Set
        Get

            ' This getter and the Sucursal, CajaOperacion and Empresa getters all create an empty
            ' object on first read, so none of them returns Nothing.
            If _Usuario Is Nothing Then
                _Usuario = New usuario
            End If

            Return _Usuario
        End Get

    End Property

    Private _sucursal As sucursal
    Public Property Sucursal As sucursal
        Set(value As sucursal)
            _sucursal = value
        End Set
        Get
            If _sucursal Is Nothing Then
                _sucursal = New sucursal
            End If
            Return _sucursal
        End Get
    End Property

    Private _cajaOperacion As caja_operacion
    Public Property CajaOperacion As caja_operacion
        Set(value As caja_operacion)
            _cajaOperacion = value
        End Set
        Get
            If _cajaOperacion Is Nothing Then
                _cajaOperacion = New caja_operacion
            End If
            Return _cajaOperacion
        End Get
    End Property

    Private _empresa As empresa
    Public Property Empresa As empresa
        Set(value As empresa)
            _empresa = value
        End Set
        Get
            If _empresa Is Nothing Then
                _empresa = New empresa
            End If
            Return _empresa
        End Get
    End Property

    ''' <summary>
    ''' The 1900-01-01 value marks the date as not loaded yet.
    ''' </summary>
    Private _fechaHoy As Date = "1900-01-01 00:00:00"

    Public ReadOnly Property FechaHoy As Date
        Get
            ' Once more than five minutes have passed since the last reload, the cache is cleared,
            ' so a session that runs past midnight picks up the new server date.
            If DateDiff(DateInterval.Minute, _ttl, Now()) > 5 Then
                _fechaHoy = "1900-01-01 00:00:00"
                _ttl = Now()
            End If
            If _fechaHoy = "1900-01-01 00:00:00" Then
                Using dbCmd As New MySqlCommand
                    With dbCmd
                        .Connection = Me.getConn
                        .CommandText = "SELECT CURRENT_DATE()"
                        _fechaHoy = Date.Parse(.ExecuteScalar.ToString)
                    End With
                End Using
            End If
            Return _fechaHoy
        End Get
    End Property

    ''' <summary>
    ''' Unlike FechaHoy, this queries the server on every read.
    ''' </summary>
    Public ReadOnly Property FechaHora As Date
        Get
            Using dbCmd As New MySqlCommand
                With dbCmd
                    .Connection = Me.getConn
                    .CommandText = "SELECT NOW()"
                    Return Date.Parse(.ExecuteScalar.ToString)
                End With
            End Using
        End Get
    End Property
End Class
