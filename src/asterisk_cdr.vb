' Maps one call detail record of the cdr table between MySQL and memory. The shared Fill methods
' build a SELECT from the CAMPOS column list, fill a DataTable through a MySqlDataAdapter on the
' connection from ClsAsterisk.Instancia, and hand it to CargarLista, which turns each row into an
' object through CargarFila. Instance methods pass the object to dbTABLAS to insert, update,
' upsert or delete it in the same table. Two read-only properties format the duration and the
' disposition for display in Spanish.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class asterisk_cdr

    Private _clid As String

    Public Property uniqueid As String = ""
    ''' <summary>
    ''' Defaults to 1900-01-01, the same value CargarFila writes for a NULL calldate, so an unset
    ''' date and a NULL column look alike.
    ''' </summary>
    Public Property calldate As Date = CDate("1900-01-01 00:00:00")
    Public Property src As String = ""
    Public Property dst As String = ""
    Public Property dcontext As String = ""
    Public Property channel As String = ""
    Public Property dstchannel As String = ""
    Public Property lastapp As String = ""
    Public Property lastdata As String = ""
    Public Property duration As Integer = 0
    Public Property billsec As Integer = 0
    Public Property disposition As String = ""
    Public Property accountcode As String = ""
    Public Property amaflags As Integer = 0
    Public Property userfield As String = ""
    Public Property recordingfile As String = ""
    Public Property cnum As String = ""
    Public Property cnam As String = ""
    Public Property outbound_cnum As String = ""
    Public Property outbound_cnam As String = ""
    Public Property dst_cnam As String = ""
    Public Property did As String = ""

    ''' <summary>
    ''' Splits duration seconds into whole minutes and a remainder: 125 gives 125/60 = 2.08,
    ''' truncated to 2, and 125 Mod 60 = 5, so "2 min. 5 seg."; below 60, e.g. 45, minutes is 0 and
    ''' only "45 seg." is returned.
    ''' </summary>
    Public ReadOnly Property v_duracion As String
        get
            Dim mins As Decimal = Math.Truncate(Me.duration / 60)

            If mins > 0 Then
                Return mins & " min. " & (Me.duration Mod 60) & " seg."
            Else
                Return Me.duration & " seg."
            End If
        End get
    End Property

    ''' <summary>
    ''' Maps the four disposition codes to Spanish labels; any other value, including the empty
    ''' default, gives an empty string. These are the same four codes FillListByFilter falls back to
    ''' when no result filter is passed.
    ''' </summary>
    public ReadOnly Property vDispositionEsp As String
        get
            Select Case Me.disposition
                Case "ANSWERED" : return "CONTESTADA"
                Case "NO ANSWER" : return "NO CONTESTADA"
                Case "FAILED" : return "HA FALLADO"
                Case "BUSY" : return "OCUPADO"
                Case Else : return ""
            End Select
        End get
    End Property

#Region "DataEntityManager"

    ''' <summary>
    ''' Table name used by every SELECT here and passed to each dbTABLAS call.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "cdr"
        End Get
    End Property
    ''' <summary>
    ''' Text from dbTABLAS.prefijo that every SELECT appends right after the table name.
    ''' </summary>
    Protected Shared ReadOnly Property prefijo As String
        Get
            Return dbTABLAS.prefijo(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Column list for every SELECT; CargarFila looks each of these up by name, so a column dropped
    ''' here makes its lookup there fail. Lookup is by name, so the order of the list doesn't
    ''' matter.
    ''' </summary>
    Protected Shared ReadOnly Property CAMPOS As String
        Get
            Return "calldate,src,dst,dcontext,channel,dstchannel,lastapp,lastdata," &
                   "duration,billsec,disposition,amaflags,accountcode,uniqueid,userfield,recordingfile,cnum," &
                   "cnam,outbound_cnum,outbound_cnam ,dst_cnam,did"
        End Get

    End Property

    ''' <summary>
    ''' Appends one new object per row to the caller's list, in row order; an empty table leaves the
    ''' list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of asterisk_cdr))
        If Dt.Rows.Count > 0 Then
            For Each _fl As DataRow In Dt.Rows
                Dim _O = New asterisk_cdr
                CargarFila(_fl, _O)
                Lista.Add(_O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes every property of O, replacing a NULL column with the property default: "" for text,
    ''' 0 for numbers and 1900-01-01 for calldate. Because every field is written, an object reused
    ''' for another row keeps nothing from the previous one.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As asterisk_cdr)
        If Fila("calldate") IsNot DBNull.Value Then
            ' calldate is read through its string form and Date.Parse rather than a direct cast.
            O.calldate = Date.Parse(Fila("calldate").ToString)
        Else
            O.calldate = CDate("1900-01-01 00:00:00")
        End If
        If Fila("src") IsNot DBNull.Value Then
            O.src = Fila("src")
        Else
            O.src = ""
        End If
        If Fila("dst") IsNot DBNull.Value Then
            O.dst = Fila("dst")
        Else
            O.dst = ""
        End If

        If Fila("dcontext") IsNot DBNull.Value Then
            O.dcontext = Fila("dcontext")
        Else
            O.dcontext = ""
        End If

        If Fila("channel") IsNot DBNull.Value Then
            O.channel = Fila("channel")
        Else
            O.channel = ""
        End If


        If Fila("dstchannel") IsNot DBNull.Value Then
            O.dstchannel = Fila("dstchannel")
        Else
            O.dstchannel = ""
        End If

        If Fila("lastapp") IsNot DBNull.Value Then
            O.lastapp = Fila("lastapp")
        Else
            O.lastapp = ""
        End If

        If Fila("lastdata") IsNot DBNull.Value Then
            O.lastdata = Fila("lastdata")
        Else
            O.lastdata = ""
        End If

        If Fila("duration") IsNot DBNull.Value Then
            O.duration = Fila("duration")
        Else
            O.duration = 0
        End If

        If Fila("billsec") IsNot DBNull.Value Then
            O.billsec = Fila("billsec")
        Else
            O.billsec = 0
        End If

        If Fila("disposition") IsNot DBNull.Value Then
            O.disposition = Fila("disposition")
        Else
            O.disposition = ""
        End If
        If Fila("accountcode") IsNot DBNull.Value Then
            O.accountcode = Fila("accountcode")
        Else
            O.accountcode = ""
        End If

        If Fila("amaflags") IsNot DBNull.Value Then
            O.amaflags = Fila("amaflags")
        Else
            O.amaflags = 0
        End If

        If Fila("uniqueid") IsNot DBNull.Value Then
            O.uniqueid = Fila("uniqueid")
        Else
            O.uniqueid = ""
        End If

        If Fila("userfield") IsNot DBNull.Value Then
            O.userfield = Fila("userfield")
        Else
            O.userfield = ""
        End If
        If Fila("recordingfile") IsNot DBNull.Value Then
            O.recordingfile = Fila("recordingfile")
        Else
            O.recordingfile = ""
        End If

        If Fila("cnum") IsNot DBNull.Value Then
            O.cnum = Fila("cnum")
        Else
            O.cnum = ""
        End If


        If Fila("cnam") IsNot DBNull.Value Then
            O.cnam = Fila("cnam")
        Else
            O.cnam = ""
        End If

        If Fila("outbound_cnum") IsNot DBNull.Value Then
            O.outbound_cnum = Fila("outbound_cnum")
        Else
            O.outbound_cnum = ""
        End If
        If Fila("outbound_cnam") IsNot DBNull.Value Then
            O.outbound_cnam = Fila("outbound_cnam")
        Else
            O.outbound_cnam = ""
        End If

        If Fila("dst_cnam") IsNot DBNull.Value Then
            O.dst_cnam = Fila("dst_cnam")
        Else
            O.dst_cnam = ""
        End If
        If Fila("did") IsNot DBNull.Value Then
            O.did = Fila("did")
        Else
            O.did = ""
        End If

    End Sub

    ''' <summary>
    ''' _uniqueid is the backing field of the uniqueid auto-property, so the value returned by
    ''' dbTABLAS.Insert becomes the object's uniqueid before being returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        _uniqueid = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return _uniqueid
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Keeps the current uniqueid when dbTABLAS.InsertUpdate returns 0 or less and stores the
    ''' returned number otherwise; either way the object's uniqueid is what comes back.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _n As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If _n > 0 Then
            Me.uniqueid = _n
        End If
        Return Me.uniqueid
    End Function

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' Loads every row of the table, with no filter and no limit.
    ''' </summary>
    Public Shared Function FillList() As List(Of asterisk_cdr)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of asterisk_cdr)()
            With cmd
                .CommandText = "Select " + CAMPOS + " FROM " + tabla + " " & prefijo
                ' MySqlDataAdapter.Fill opens the connection if it is closed and closes it again
                ' afterwards; a connection that is already open stays open.
                .Connection = ClsAsterisk.Instancia.getConn
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using

    End Function

    ''' <summary>
    ''' Returns the calls whose src equals extension exactly, sent as a VarChar(20) parameter rather
    ''' than concatenated into the SQL.
    ''' </summary>
    Public Shared Function FillListByExtension(ByVal extension As String) As List(Of asterisk_cdr)
        Dim _param As New MySqlParameter
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of asterisk_cdr)()
            With cmd
                .CommandText = "Select " + CAMPOS + " FROM " + tabla + " " & prefijo & vbCrLf
                .CommandText &= "WHERE src = ?src"
                .Parameters.Add("?src", MySqlDbType.VarChar, 20).Value = extension
                .Connection = ClsAsterisk.Instancia.getConn
                Dim Da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using

    End Function

    ''' <summary>
    ''' Returns at most 10 calls from the given extensions in a day range, optionally narrowed by
    ''' disposition. When no extension is left after the empty string is removed, no query runs and
    ''' an empty list is returned.
    ''' </summary>
    Public Shared Function FillListByFilter(ByVal desde As Date, ByVal hasta As Date, ByVal lst_ExtensionesIds As List(Of String), ByVal lst_ResultadoLlamada As List(Of String)) As List(Of asterisk_cdr)
        Dim _param As New MySqlParameter
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of asterisk_cdr)()
            ' List.Remove drops only the first empty string, so any further empty entries still
            ' become parameters.
            lst_ExtensionesIds.Remove("")

            If lst_ExtensionesIds.Count > 0 Then
                With cmd
                    Dim ExtString As String = ""
                    Dim ResultadoString As String = ""
                    If lst_ExtensionesIds IsNot Nothing AndAlso lst_ExtensionesIds.Count Then
                        Dim _i As Integer = 0
                        ' Builds one numbered placeholder per extension: ["101","102"] gives
                        ' "?ext0,?ext1," and the trailing comma is then cut, leaving
                        ' "?ext0,?ext1".
                        For Each _e As String In lst_ExtensionesIds
                            ExtString &= "?ext" & _i & ","
                            .Parameters.AddWithValue("?ext" & _i, _e)
                            _i += 1
                        Next
                        ExtString = ExtString.Remove(ExtString.Length - 1)
                    End If

                    If lst_ResultadoLlamada IsNot Nothing AndAlso lst_ResultadoLlamada.Count > 0 Then
                        Dim _j As Integer = 0
                        ' Same numbering scheme as the extensions, with the ?res prefix so the two
                        ' sets of parameter names cannot clash.
                        For Each _e As String In lst_ResultadoLlamada
                            ResultadoString &= "?res" & _j & ","
                            .Parameters.AddWithValue("?res" & _j, _e)
                            _j += 1
                        Next
                        ResultadoString = ResultadoString.Remove(ResultadoString.Length - 1)
                    Else
                        ' Without a result filter, the four known disposition codes go into the
                        ' SQL as literals instead of parameters.
                        ResultadoString = "'FAILED','ANSWERED','NO ANSWER','BUSY'"
                    End If

                    .CommandText = "Select " + CAMPOS + " FROM " + tabla + " " & prefijo
                    ' DATE() drops the time part of calldate, so the range is compared by day;
                    ' passing desde and hasta at midnight includes both end days in full.
                    .CommandText &= " WHERE DATE(calldate) BETWEEN ?desde And ?hasta "
                    .Parameters.Add("?desde", MySqlDbType.DateTime).Value = desde
                    .Parameters.Add("?hasta", MySqlDbType.DateTime).Value = hasta


                    If ExtString.Length Then
                        .CommandText &= " And src In (" & ExtString & ")"
                    End If

                    If ExtString.Length Then
                        .CommandText &= " And disposition In (" & ResultadoString & ")"
                    End If

                    ' LIMIT 10 is applied with no ORDER BY, so which ten matching rows come back
                    ' is left to the server.
                    .CommandText &= " LIMIT 10"

                    .Connection = ClsAsterisk.Instancia.getConn
                    Dim Da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    Da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using

    End Function

#End Region

End Class
