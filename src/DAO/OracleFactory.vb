Imports System.Data
Imports System.Data.OracleClient

Namespace DAO
    ''' <summary>
    ''' Code written against IDbObjectFactory gets System.Data.OracleClient objects through this
    ''' class, and every call returns a fresh instance.
    ''' </summary>
    Public Class OracleFactory
        Implements IDbObjectFactory
		''' <summary>
		''' Supplies System.Data.OracleClient objects. DbFacade fills in the connection string on
		''' each command.
		''' </summary>
		Public Function GetConnection() As System.Data.IDbConnection Implements IDbObjectFactory.GetConnection
			' The connection comes back closed, so the caller must open and dispose it.
			Return New OracleConnection()
		End Function

        Public Function GetCommand() As System.Data.IDbCommand Implements IDbObjectFactory.GetCommand
            ' The command has no connection or text yet.
            Return New OracleCommand()
        End Function

        Public Function GetParameter() As System.Data.IDbDataParameter Implements IDbObjectFactory.GetParameter
            ' Name, type and value are left unset.
            Return New OracleParameter()
        End Function
    End Class
End Namespace
