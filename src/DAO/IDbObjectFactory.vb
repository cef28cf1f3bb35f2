Namespace DAO

  ''' <summary>
  ''' Lets data code create connection, command and parameter objects without naming a provider.
  ''' </summary>
  Public Interface IDbObjectFactory
    Function GetConnection() As IDbConnection
    Function GetParameter() As IDbDataParameter
    Function GetCommand() As IDbCommand
  End Interface
End Namespace
