''' <summary>
''' Server date and time for the entities. The session already reads them from the database, so
''' these hand on ClsVariablesSesion's values.
''' </summary>
Public Class ClsMain
    Public Shared ReadOnly Property FechaHoy As Date
        Get
            Return ClsVariablesSesion.Instancia.FechaHoy
        End Get
    End Property
    Public Shared ReadOnly Property FechaHora As Date
        Get
            Return ClsVariablesSesion.Instancia.FechaHora
        End Get
    End Property
End Class
