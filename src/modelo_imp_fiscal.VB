Imports MySql.Data.MySqlClient
Imports modData
Imports modFunciones
Public Class modelo_imp_fiscal

#Region "Propiedades"
    Public Property id As Integer 
    Public Property modelo As String 
    Public Property marca As String 
#End Region

#Region "Constructores"
    Sub New()
    End Sub
    
    Sub New(ByVal id As Integer, ByVal modelo As String, ByVal marca As String)
        Me.id = id
        Me.modelo = modelo
        Me.marca = marca
    End Sub
#End Region


End Class
