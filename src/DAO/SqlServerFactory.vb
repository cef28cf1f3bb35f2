' Implements IDbObjectFactory for SQL Server: each call returns a new, unconfigured SqlClient
' object, so callers set the connection string, command text, connection and parameter values
' themselves.
Imports System.Data.SqlClient

Namespace DAO

Public Class SqlServerFactory
    Implements IDbObjectFactory

    Public Function GetCommand() As System.Data.IDbCommand Implements IDbObjectFactory.GetCommand
        Return New SqlClient.SqlCommand
    End Function

    Public Function GetConnection() As System.Data.IDbConnection Implements IDbObjectFactory.GetConnection
        Return New SqlClient.SqlConnection
    End Function

    Public Function GetParameter() As System.Data.IDbDataParameter Implements IDbObjectFactory.GetParameter
        Return New SqlClient.SqlParameter
    End Function
  End Class
End Namespace
