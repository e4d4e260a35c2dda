' Declares delete, update and insert for a phone record, each taking a MySQL connection and an
' optional transaction to join.
Imports MySql.Data.MySqlClient

Public Interface ITelefono

    Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

    Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

    Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

End Interface
