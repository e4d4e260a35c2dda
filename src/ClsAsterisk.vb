' Keeps one shared MySQL connection to the CDR database, built from shared server, database, user
' and password values; Instancia creates the single instance lazily on first access. The
' constructor writes the connection string once, getConn opens that connection whenever it is not
' open, and IniciarTrn begins a transaction on it that getTrn then exposes. The class also
' declares the Win32 GetLastInputInfo call and its LASTINPUTINFO structure.
Imports System.Runtime.InteropServices
Imports MySql.Data.MySqlClient

Public Class ClsAsterisk

	Dim _conn As MySqlConnection
	Dim _trn As MySqlTransaction
	Dim _ttl As DateTime
	''' <summary>
	''' Server and database read application settings when the class is first used; user and
	''' password have no default and stay Nothing until assigned.
	''' </summary>
	Private Shared _asterisk_ip As String = My.Settings.AsteriskIp
	Private Shared _cdr_user As String
	Private Shared _cdr_pass As String
	Private Shared _cdr_db As String = My.Settings.CdrDb

	Dim lastInputInf As New LASTINPUTINFO

	Private Declare Function GetLastInputInfo Lib "User32.dll" (ByRef lastInput As LASTINPUTINFO) As Boolean

	Private Shared _Instancia As ClsAsterisk
	''' <summary>
	''' asterisk_ip and cdr_db start from the settings AsteriskIp and CdrDb; they, cdr_user and cdr_pass
	''' must be set before the first Instancia access. The connection string is built only here and is not rebuilt when they change later.
	''' </summary>
	Sub New()
		_ttl = Now
		_conn = New MySqlConnection

		Try
			' Pooling is off, with a 150-second connect timeout and a 160-second command timeout;
			' Allow User Variables lets SQL text use @variables.
			_conn.ConnectionString = _
					"server=" & _asterisk_ip &
					"; persist security info=False" &
					";database=" & _cdr_db &
					";logging=True" &
					";password=" & _cdr_pass &
					";user id=" & _cdr_user &
					";connect timeout=150" &
					";default command timeout=160" &
					";Pooling=false" &
					";Connection Lifetime=1" &
					"; Max Pool Size=1" &
					";Allow User Variables=True" &
					";allow zero datetime=yes"
		Catch ex As Exception
			Throw
		End Try
	End Sub
	''' <summary>
	''' Splits the connection string on ';' and keeps the text after "database=" from the last piece
	''' containing "database", e.g. ";database=cdr;" gives "cdr"; returns "" if no piece matches.
	''' </summary>
	ReadOnly Property getDbName() As String
		Get
			Dim dbName = ""
			Dim x = _conn.ConnectionString.Split(";")
			For Each i In x
				If i.Contains("database") Then dbName = i.Remove(0, "database=".Length)
			Next
			Return dbName
		End Get
	End Property


	Public Shared Property asterisk_ip As String
		Get
			Return _asterisk_ip
		End Get
		Set(value As String)
			_asterisk_ip = value
		End Set
	End Property
	Public Shared Property cdr_db As String
		Get
			Return _cdr_db
		End Get
		Set(value As String)
			_cdr_db = value
		End Set
	End Property

	Public Shared Property cdr_user As String
		Get
			Return _cdr_user
		End Get
		Set(value As String)
			_cdr_user = value
		End Set
	End Property
	Public Shared Property cdr_pass As String
		Get
			Return _cdr_pass
		End Get
		Set(value As String)
			_cdr_pass = value
		End Set
	End Property

	''' <summary>
	''' Assigning Nothing makes the next Get build a new instance, which is the only way later
	''' changes to the shared values reach the connection string.
	''' </summary>
	Public Shared Property Instancia() As ClsAsterisk
		Get
			If _Instancia Is Nothing Then _Instancia = New ClsAsterisk
			Return _Instancia
		End Get
		Set(ByVal value As ClsAsterisk)
			_Instancia = value
		End Set
	End Property

	Public Property getConn() As MySqlConnection
		Get
			' Every Get opens the connection if needed, so all callers share this single open
			' connection.
			If _conn.State <> ConnectionState.Open Then _conn.Open()
			Return _conn
		End Get
		Set(ByVal value As MySqlConnection)
			_conn = value
		End Set
	End Property
	''' <summary>
	''' If BeginTransaction throws, the transaction still held in _trn is rolled back and a new one
	''' is begun; a second failure propagates to the caller.
	''' </summary>
	Public Sub IniciarTrn()
		Try
			_trn = getConn.BeginTransaction
		Catch ex As Exception
			If _trn IsNot Nothing Then _trn.Rollback()
			_trn = getConn.BeginTransaction
		End Try
	End Sub
	''' <summary>
	''' Returns Nothing until IniciarTrn has run.
	''' </summary>
	ReadOnly Property getTrn() As MySqlTransaction
		Get
			Return _trn
		End Get
	End Property

	''' <summary>
	''' Before GetLastInputInfo is called, cbSize must hold the structure size (8 bytes); dwTime
	''' then receives the tick count of the last input event.
	''' </summary>
	<StructLayout(LayoutKind.Sequential)>
	Structure LASTINPUTINFO
		<MarshalAs(UnmanagedType.U4)> Public cbSize As Integer
		<MarshalAs(UnmanagedType.U4)> Public dwTime As Integer
	End Structure

End Class
