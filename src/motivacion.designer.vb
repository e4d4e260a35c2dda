Imports MySql.Data
Imports MySql.Data.MySqlClient
Partial Public Class motivacion


    Public ReadOnly Property NombreFuente As String
        Get
            If Fuente.entidad_id = 0 Then
                Return Fuente.nombre
            Else
                Return Fuente.Entidad.vAyN
            End If
        End Get
    End Property
    Public ReadOnly Property vTipo As String
        Get
            Return Fuente.tipo
        End Get
    End Property
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property

    Public Property fecha_alta() As Date
        Get
            Return _fecha_alta
        End Get
        Set(ByVal value As Date)
            _fecha_alta = value
        End Set
    End Property

    Public Property entidad_id() As Integer
        Get
            Return _entidad_id
        End Get
        Set(ByVal value As Integer)
            _entidad_id = value
        End Set
    End Property

    Public Property fuente_id() As Integer
        Get
            Return _fuente_id
        End Get
        Set(ByVal value As Integer)
            _fuente_id = value
        End Set
    End Property

    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    Public Property Cliente() As cliente
        Get
            If Me._Cliente Is Nothing Then
                Me._Cliente = New cliente
                If _entidad_id > 0 Then Me._Cliente.FillBycliente(Me._entidad_id, ClsVariablesSesion.Instancia.getConn)
            End If

            Return Me._Cliente
        End Get
        Set(ByVal value As cliente)
            Me._Cliente = value
        End Set
    End Property
    Public Property Fuente() As fuente
        Get
            If Me._Fuente Is Nothing Then
                Me._Fuente = New fuente
                If _fuente_id > 0 Then Me._Fuente.FillByfuente(Me._fuente_id, ClsVariablesSesion.Instancia.getConn)
            End If

            Return Me._Fuente
        End Get
        Set(ByVal value As fuente)
            Me._Fuente = value
        End Set
    End Property

    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "m.id,m.fecha_alta,m.entidad_id,m.fuente_id"

        End Get
    End Property

    Public Sub New()
        MyBase.New()
        Me.id = 0
        Me.fecha_alta = CDate("1900-01-01 00:00:00")
        Me.entidad_id = 0
        Me.fuente_id = 0
    End Sub


End Class
