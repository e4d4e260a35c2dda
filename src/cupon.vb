' Maps rows of the MySQL cupon table to cupon objects and writes them back. Reads run a SELECT,
' fill a DataTable and copy each row through CargarFila, which turns NULL columns into the same
' defaults the constructor sets. Writes open the connection if needed and use the caller's
' transaction when one is given, otherwise their own. The linked factura, contrato and cupon_pago
' records load lazily through the shared session connection on first access and are then cached on
' the instance.
Imports MySql.Data.MySqlClient

Public Class cupon

    Public Property id As Int32
    public Property fecha_alta As DateTime
    Public Property codigo As String
    Public Property contrato_id As Integer
    Public Property factura_id As Integer
    ''' <summary>
    ''' Not read or written by any SQL here; only Clone copies it, so it lives in memory alone.
    ''' </summary>
    Public Property EstadoFila As Char

    Private _Factura As factura
    ''' <summary>
    ''' Never returns Nothing: with factura_id 0 the getter caches an empty factura without
    ''' querying. The cached object is not refreshed if factura_id changes later.
    ''' </summary>
    Public Property Factura As factura
        Get
            If _Factura Is Nothing Then
                _Factura = New factura
                If _factura_id > 0 Then
                    _Factura.FillByfactura(_factura_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Factura
        End Get
        Set(value As factura)
            _Factura = value
        End Set
    End Property

    Private _Contrato As contrato
    ''' <summary>
    ''' Same lazy pattern as Factura, keyed on contrato_id, with an empty contrato when the id is 0.
    ''' </summary>
    Public Property Contrato As contrato
        Get
            If _Contrato Is Nothing Then
                _Contrato = New contrato
                If _contrato_id > 0 Then
                    _Contrato.FillBycontrato(_contrato_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Contrato
        End Get
        Set(value As contrato)
            _Contrato = value
        End Set
    End Property

    Private _lstCuponPago As List(Of cupon_pago)
    ''' <summary>
    ''' Loads by the id current at first access and keeps that list. Reading it before Insert sets
    ''' id caches the result for id 0.
    ''' </summary>
    Public Property lstCuponPago As List(Of cupon_pago)
        Get
            If _lstCuponPago Is Nothing Then
                _lstCuponPago = cupon_pago.FillListByCupon(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstCuponPago
        End Get
        Set(value As List(Of cupon_pago))
            _lstCuponPago = value
        End Set
    End Property

    ''' <summary>
    ''' Every column carries the alias c, so each query that uses this list must alias the table as
    ''' "cupon c". The trailing space keeps the following FROM separated.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "c.id,c.fecha_alta,c.codigo,c.contrato_id,c.factura_id "
        End Get
    End Property

    Sub New()

        ' Valores por defecto para los campos
        id = 0
        ' The string converts implicitly to DateTime, and this 1900 date serves as the "no date"
        ' value, matching what CargarFila assigns for a NULL column.
        fecha_alta = "1900-01-01 00:00:00"
        codigo = ""
        contrato_id = 0
        factura_id = 0
    End Sub

    ''' <summary>
    ''' Returns an empty list, not Nothing, when the table has no rows.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cupon)
        Using cmd = New MySqlCommand
            Dim _lista = New List(Of cupon)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM cupon c"
            cmd.Connection = _Conexion

            Dim Da = New MySqlDataAdapter(cmd)
            Dim Dt As DataTable = New DataTable
            Da.Fill(Dt)

            CargarLista(Dt, _lista)
            Return _lista

        End Using
    End Function

    Public Shared Function FillListByFactura(factura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cupon)
        Using cmd = New MySqlCommand
            Dim _lista = New List(Of cupon)

            cmd.CommandText = "SELECT " & CAMPOS & " FROM cupon c" & vbCrLf
            cmd.CommandText = cmd.CommandText & " WHERE factura_id = ?factura_id"

            cmd.Parameters.AddWithValue("?factura_id", factura_id)
            cmd.Connection = _Conexion

            Dim Da = New MySqlDataAdapter(cmd)
            Dim Dt As DataTable = New DataTable
            Da.Fill(Dt)

            CargarLista(Dt, _lista)
            Return _lista
        End Using

    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cupon))
        ' Each row becomes a new cupon appended in DataTable order. The list is filled in place,
        ' so existing entries stay.
        If Dt.Rows.Count > 0 Then
            For Each row As DataRow In Dt.Rows
                Dim O As New cupon
                CargarFila(row, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' NULL maps to the constructor's defaults (0, "", 1900 date), so an object read from a NULL
    ''' link keeps 0. Insert and Update then write that 0 back as NULL.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cupon)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CType(Fila("id"), Int32)
        Else
            O.id = 0
        End If
        If Fila("fecha_alta") IsNot DBNull.Value Then
            O.fecha_alta = DateTime.Parse(Fila("fecha_alta").ToString())
        Else
            O.fecha_alta = "1900-01-01 00:00:00"
        End If
        If Fila("codigo") IsNot DBNull.Value Then
            O.codigo = CType(Fila("codigo"), String)
        Else
            O.codigo = ""
        End If
        If Fila("contrato_id") IsNot DBNull.Value Then
            O.contrato_id = CType(Fila("contrato_id"), Integer)
        Else
            O.contrato_id = 0
        End If
        If Fila("factura_id") IsNot DBNull.Value Then
            O.factura_id = CType(Fila("factura_id"), Integer)
        Else
            O.factura_id = 0
        End If
    End Sub

    ''' <summary>
    ''' If no row matches, Me keeps whatever values it already had. Callers cannot tell "not found"
    ''' from the object's prior state except by checking id.
    ''' </summary>
    Public Sub FillBycupon(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM cupon c WHERE id=?id"
            Cmd.Connection = _Conexion
            'Parámetros
            Cmd.Parameters.AddWithValue("id", Id)

            'DataSet
            Dim Da = New MySqlDataAdapter(Cmd)
            Dim Dt As DataTable = New DataTable
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Copies the scalar fields only. The lazy Factura, Contrato and lstCuponPago caches are not
    ''' carried over, so the clone loads them again on first access.
    ''' </summary>
    Public Function Clone() As cupon
        Dim nuevo As New cupon
        nuevo.id = id
        nuevo.fecha_alta = fecha_alta
        nuevo.codigo = codigo
        nuevo.contrato_id = contrato_id
        nuevo.factura_id = factura_id
        nuevo.EstadoFila = EstadoFila
        Return nuevo
    End Function

    ''' <summary>
    ''' With no _tran, the method opens and finishes its own transaction. With one, it only enlists,
    ''' and commit or rollback is the caller's job, which lets several writes share one transaction.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim Par = New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As MySqlCommand = New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If

            cmd.Transaction = Tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "INSERT INTO cupon (fecha_alta,codigo,contrato_id,factura_id) VALUES (?fecha_alta,?codigo,?contrato_id,?factura_id)"

                Par = cmd.Parameters.Add("?fecha_alta", MySqlDbType.Date, 0)
                Par.Value = Me.fecha_alta
                Par = cmd.Parameters.Add("?codigo", MySqlDbType.VarChar, 20)
                Par.Value = Me.codigo
                Par = cmd.Parameters.Add("?contrato_id", MySqlDbType.UInt32, 5)
                ' For an Integer, comparing with Nothing is comparing with 0, so a zero id is sent
                ' as NULL rather than 0.
                If Me.contrato_id = Nothing Then
                    Par.Value = DBNull.Value
                Else
                    Par.Value = Me.contrato_id
                End If
                Par = cmd.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                If Me.factura_id = Nothing Then
                    Par.Value = DBNull.Value
                Else
                    Par.Value = Me.factura_id
                End If

                cmd.ExecuteNonQuery()
                ' Commits only the transaction it began. A caller-supplied one stays open.
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch Ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                ' Callers receive a plain Exception carrying only the original message, not the
                ' driver's exception type.
                Throw New Exception(Ex.Message)
            End Try
            ' The generated key is copied into id after the insert, so later Update or Delete
            ' calls on this object target the new row. Example: a fresh cupon with id 0 gets the
            ' id the driver reports.
            Me.id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Matches by Me.id and returns True whenever no exception occurs. The number of affected rows
    ''' is not checked, so an id with no row still returns True.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim Par = New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As MySqlCommand = New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If

            cmd.Transaction = Tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "UPDATE cupon SET fecha_alta=?fecha_alta,codigo=?codigo,contrato_id=?contrato_id,factura_id=?factura_id WHERE id=?id"

                Par = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                Par.Value = Me.id
                Par = cmd.Parameters.Add("?fecha_alta", MySqlDbType.Date, 0)
                Par.Value = Me.fecha_alta
                Par = cmd.Parameters.Add("?codigo", MySqlDbType.VarChar, 20)
                Par.Value = Me.codigo
                Par = cmd.Parameters.Add("?contrato_id", MySqlDbType.UInt32, 5)
                If Me.contrato_id = Nothing Then
                    Par.Value = DBNull.Value
                Else
                    Par.Value = Me.contrato_id
                End If
                Par = cmd.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                If Me.factura_id = Nothing Then
                    Par.Value = DBNull.Value
                Else
                    Par.Value = Me.factura_id
                End If

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch Ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(Ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserts the row, or updates it when the id (or another unique key) already exists. The id is
    ''' sent explicitly, so the same object can be saved repeatedly.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim Par = New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As MySqlCommand = New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If

            cmd.Transaction = Tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "INSERT INTO cupon (id,fecha_alta,codigo,contrato_id,factura_id) VALUES (?id,?fecha_alta,?codigo,?contrato_id,?factura_id)" & vbCrLf &
                                  " ON DUPLICATE KEY UPDATE fecha_alta=?fecha_alta,codigo=?codigo,contrato_id=?contrato_id,factura_id=?factura_id"

                Par = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' A zero id goes as NULL, leaving the key to the server instead of forcing 0.
                If Me.id = Nothing Then
                    Par.Value = DBNull.Value
                Else
                    Par.Value = Me.id
                End If
                Par = cmd.Parameters.Add("?fecha_alta", MySqlDbType.Date, 0)
                Par.Value = Me.fecha_alta
                Par = cmd.Parameters.Add("?codigo", MySqlDbType.VarChar, 20)
                Par.Value = Me.codigo
                Par = cmd.Parameters.Add("?contrato_id", MySqlDbType.UInt32, 5)
                If Me.contrato_id = Nothing Then
                    Par.Value = DBNull.Value
                Else
                    Par.Value = Me.contrato_id
                End If
                Par = cmd.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
                If Me.factura_id = Nothing Then
                    Par.Value = DBNull.Value
                Else
                    Par.Value = Me.factura_id
                End If

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch Ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(Ex.Message)
            End Try
            ' Only a nonzero reported id overwrites Me.id. Otherwise the existing id is kept and
            ' returned, for example 42 stays 42 after an update.
            If cmd.LastInsertedId <> 0 Then Me.id = cmd.LastInsertedId
            Return Me.id
        End Using
    End Function

    ''' <summary>
    ''' Uses the same transaction ownership rules as Insert. Returns True even when no row had that
    ''' id.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim Par = New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As MySqlCommand = New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If

            cmd.Transaction = Tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "DELETE FROM cupon WHERE id=?id"

                cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch Ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(Ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Despite the name, nothing is returned. Only the first matching row is copied into this
    ''' object, and with no match the object is left unchanged.
    ''' </summary>
    Public Sub FillListByContrato(contrato_id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            ' Spells out the columns without the c alias instead of using CAMPOS. The vbCrLf
            ' supplies the whitespace before WHERE.
            Cmd.CommandText = "SELECT id,fecha_alta,codigo,contrato_id,factura_id FROM cupon" & vbCrLf
            Cmd.CommandText = Cmd.CommandText & "WHERE contrato_id = ?contrato_id"
            Cmd.Parameters.AddWithValue("?contrato_id", contrato_id)

            Cmd.Connection = _Conexion
            Dim Da = New MySqlDataAdapter(Cmd)
            Dim Dt As DataTable = New DataTable
            Da.Fill(Dt)

            If Dt.Rows.Count > 0 Then
                Da.Fill(Dt)
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

End Class
