' Adds two things to cfg_Configuracion. The first is a shared setting for the replaceable mail
' text, read and written through modFunciones.Parametro with a resource value as its default. The
' second is a loader that returns the first stored configuration, or inserts and returns a new one
' with id 1 when the table is empty.
Imports MySql.Data.MySqlClient
Imports modFunciones.dbTABLAS
Imports modFunciones.FuncUtiles
Imports modRecursos

Partial Public Class cfg_Configuracion
    Public Shared Property Param_MAIL_TEXTO_REEMPLAZABLE_DEFECTO As String
        Get
            Return modFunciones.Parametro.GetValor("MAIL TEXTO REEMPLAZABLE", recurso.EMAIL_TEXTO_REEMPLAZABLE)
        End Get
        Set(value As String)
            modFunciones.Parametro.SetValor("MAIL TEXTO REEMPLAZABLE", value)
        End Set
    End Property

    Public Shared Function GetConfiguracion(ByRef _Conexion As MySqlConnection) As cfg_Configuracion
        Dim cfg_config = cfg_Configuracion.FillList(_Conexion)

        If cfg_config.Count = 0 Then
            Dim cfg As New cfg_Configuracion
            cfg.id = 1
            cfg.Insert(_Conexion)
            Return cfg
        Else
            Return cfg_config.First
        End If


    End Function

End Class
