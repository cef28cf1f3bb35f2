' Supplies MySQL connections, commands and parameters to DbFacade through IDbObjectFactory; each
' call returns a new instance with nothing set, and DbFacade fills in the command text and
' connection string.
Imports System.Data
Imports MySql.Data.MySqlClient

Namespace DAO
    Public Class MySqlFactory
        Implements IDbObjectFactory

        Public Function GetConnection() As System.Data.IDbConnection Implements IDbObjectFactory.GetConnection
            Return New MySqlConnection()
        End Function

        Public Function GetCommand() As System.Data.IDbCommand Implements IDbObjectFactory.GetCommand
            Return New MySqlCommand()
        End Function

        Public Function GetParameter() As System.Data.IDbDataParameter Implements IDbObjectFactory.GetParameter
            Return New MySqlParameter()
        End Function
    End Class
End Namespace
