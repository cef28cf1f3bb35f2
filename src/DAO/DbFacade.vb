' Wraps ADO.NET access behind an IDbObjectFactory, so the same calls work with whichever provider
' the factory creates. GetCommand builds a command bound to a new connection carrying the stored
' connection string, and AddParameter attaches values. The execute and wrap methods open the
' command's connection, run the command and close the connection in a Finally block. The wrap
' methods turn each result row into a new object by reflection, matching columns to properties by
' name, by ColumnAttribute, or by a "::"-separated path into nested objects.
Imports System.Data
Imports System.Reflection

Namespace DAO
    Public Class DbFacade
		Public Property ConnectionString() As String
			Get
				Return _ConnectionString
			End Get
			Set(ByVal value As String)
				_ConnectionString = Value
			End Set
		End Property
		Private _ConnectionString As String

		''' <summary>
		''' Source of every connection, command and parameter; replacing it through DbObjectFactory
		''' affects only objects created afterwards.
		''' </summary>
		Private _Factory As IDbObjectFactory

		Public Sub New(ByVal ConnectionString As String, ByVal Factory As IDbObjectFactory)
			Me.ConnectionString = ConnectionString
			_Factory = Factory
		End Sub

		Public Function GetCommand(ByVal CommandText As String) As IDbCommand
			' Every command gets its own unopened connection; the execute and wrap methods open it
			' for one call and close it again.
			Dim cmd As IDbCommand = _Factory.GetCommand()
			cmd.CommandText = CommandText
			cmd.Connection = _Factory.GetConnection()
			cmd.Connection.ConnectionString = ConnectionString
			Return cmd
		End Function

		Public Function GetCommand(ByVal CommandText As String, ByVal Type As CommandType) As IDbCommand
			Dim cmd As IDbCommand = GetCommand(CommandText)
			cmd.CommandType = Type
			Return cmd
		End Function

		Public Sub AddParameter(ByVal Cmd As IDbCommand, ByVal ParamName As String, ByVal ParamValue As Object, Optional ByVal Direction As System.Data.ParameterDirection = System.Data.ParameterDirection.Input)
            ' Providers whose parameter collection has AddWithValue add the value that way, and
            ' Direction is not applied on this path.
            Dim mi As MethodInfo = Cmd.Parameters.GetType().GetMethod("AddWithValue")

            If Not mi Is Nothing Then
                mi.Invoke(Cmd.Parameters, New Object() {ParamName, ParamValue})
            Else
                Dim p As IDbDataParameter = _Factory.GetParameter()

                ' Only the listed CLR types get an explicit DbType; any other value, such as
                ' DBNull.Value, keeps the provider's default.
                If ParamValue.GetType() Is GetType(Int16) Then
                    p.DbType = DbType.Int16
                ElseIf ParamValue.GetType() Is GetType(Int32) Then
                    p.DbType = DbType.Int32
                ElseIf ParamValue.GetType() Is GetType(Int64) Then
                    p.DbType = DbType.Int64
                ElseIf ParamValue.GetType() Is GetType(String) Then
                    p.DbType = DbType.String
                ElseIf ParamValue.GetType() Is GetType(DateTime) Then
                    p.DbType = DbType.DateTime
                ElseIf ParamValue.GetType() Is GetType(Single) Then
                    p.DbType = DbType.Single
                ElseIf ParamValue.GetType() Is GetType(Decimal) Then
                    p.DbType = DbType.Decimal
                ElseIf ParamValue.GetType() Is GetType(Boolean) Then
                    p.DbType = DbType.Boolean
                End If

                p.ParameterName = ParamName
                p.Value = ParamValue
                p.Direction = Direction

                Cmd.Parameters.Add(p)
            End If
		End Sub

		Public Function ExecuteScalar(ByVal Cmd As IDbCommand) As Object
			Try
				' Finally closes the connection even when execution throws, so a command can be
				' executed again.
				Cmd.Connection.Open()
				Return Cmd.ExecuteScalar()
			Finally
				Cmd.Connection.Close()
			End Try
		End Function

		Public Sub WrapList(ByVal ListToFill As IList, ByVal Cmd As IDbCommand)
            ' The element type comes from the list's Item property, so a List(Of Cliente) fills
            ' Cliente objects, while an untyped ArrayList reports Object.
            Dim PropertyType As Type = ListToFill.GetType().GetProperty("Item").PropertyType

            Try
                Cmd.Connection.Open()
                ' The reader is disposed before Finally closes the connection.
                Using reader As IDataReader = Cmd.ExecuteReader()
                    While reader.Read()
                        ListToFill.Add(WrapObject(PropertyType, reader))
                    End While
                End Using
            Finally
                Cmd.Connection.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Reads only the first row; further rows are ignored, and no rows returns Nothing.
        ''' </summary>
        Public Function WrapObject(ByVal ObjType As Type, ByVal Cmd As IDbCommand) As Object
            Dim obj As Object = Nothing

            Try
                Cmd.Connection.Open()
                Using reader As IDataReader = Cmd.ExecuteReader()
                    If reader.Read() Then
                        obj = WrapObject(ObjType, reader)
                    End If
                End Using
            Finally
                Cmd.Connection.Close()
            End Try

            Return obj
        End Function

		Public Sub ExecuteNonQuery(ByVal Cmd As IDbCommand)
			Try
				Cmd.Connection.Open()
				Cmd.ExecuteNonQuery()
			Finally
				Cmd.Connection.Close()
			End Try
		End Sub

		''' <summary>
		''' ObjType needs a public parameterless constructor. Columns that match no writable
		''' property are skipped, and so are NULL values, which leave the property at its default.
		''' </summary>
		Private Function WrapObject(ByVal ObjType As Type, ByVal Reader As IDataReader) As Object

			' The instance is created by full name from the type's own assembly.
			Dim obj As Object = Assembly.GetAssembly(ObjType).CreateInstance(ObjType.FullName)

            Dim idx As Integer
			For idx = 0 To Reader.FieldCount - 1
                ' Names without "::" map to a property of the row object itself.
                If Reader.GetName(idx).IndexOf("::") < 0 Then
                    ' An exact-name property is tried first, so ColumnAttribute is searched only
                    ' when none exists.
                    Dim propInfo As PropertyInfo = ObjType.GetProperty(Reader.GetName(idx))

                    If propInfo Is Nothing Then
                        Dim pis() As PropertyInfo = ObjType.GetProperties()

                        Dim idxPi As Integer
                        For idxPi = 0 To pis.Length - 1
                            Dim custAtts() As Object = pis(idxPi).GetCustomAttributes(GetType(ColumnAttribute), False)

                            ' Names are compared case-sensitively, and if several properties carry
                            ' the same name, the last one found wins.
                            For Each custAtt As ColumnAttribute In custAtts
                                Dim coluna As String = Reader.GetName(idx)
                                If Not custAtt.Name Is Nothing AndAlso custAtt.Name.Equals(coluna) Then
                                    propInfo = pis(idxPi)
                                End If
                            Next
                        Next
                    End If

                    If (Not propInfo Is Nothing) AndAlso propInfo.CanWrite AndAlso Not Reader.IsDBNull(idx) Then
                        If Not propInfo.PropertyType.IsEnum Then
                            ' The value is converted to the column's own type, not the property's,
                            ' so the property must accept that type; enum properties receive the
                            ' value as Int32.
                            propInfo.SetValue(obj, Convert.ChangeType(Reader(idx), Reader.GetFieldType(idx)), Nothing)
                        Else
                            propInfo.SetValue(obj, Convert.ChangeType(Reader(idx), TypeCode.Int32), Nothing)
                        End If
                    End If
                Else
                    ' Splitting on ':' leaves an empty entry for each "::", so "Endereco::Cidade"
                    ' gives {"Endereco", "", "Cidade"}; the empty name finds no property and is
                    ' passed over.
                    Dim colunas() As String = Reader.GetName(idx).Split(":"c)

                    Dim o As Object = obj

                    Dim idxCol As Integer
                    For idxCol = 0 To colunas.Length - 2
                        Dim pi As PropertyInfo = o.GetType().GetProperty(colunas(idxCol))
                        If (Not pi Is Nothing) Then
                            Dim valObj As Object = pi.GetValue(o, Nothing)

                            ' A parent left as Nothing is created and assigned, so nested values
                            ' can be filled on a fresh object.
                            If valObj Is Nothing Then
                                valObj = Assembly.GetAssembly(pi.PropertyType).CreateInstance(pi.PropertyType.FullName)
                                pi.SetValue(o, valObj, Nothing)
                            End If

                            ' A segment that matches no property leaves o unchanged, and the walk
                            ' continues from the current object.
                            o = valObj
                        End If
                    Next

                    Dim piColuna As PropertyInfo = o.GetType().GetProperty(colunas(colunas.Length - 1))

                    ' The last segment names the property to set, under the same NULL, writability
                    ' and enum rules as top-level columns.
                    If (Not piColuna Is Nothing) AndAlso piColuna.CanWrite AndAlso Not Reader.IsDBNull(idx) Then
                        If Not piColuna.PropertyType.IsEnum Then
                            piColuna.SetValue(o, Convert.ChangeType(Reader(idx), Reader.GetFieldType(idx)), Nothing)
                        Else
                            piColuna.SetValue(o, Convert.ChangeType(Reader(idx), TypeCode.Int32), Nothing)
                        End If
                    End If
                End If
            Next

			Return obj
		End Function

		''' <summary>
		''' Replaces the factory used by later GetCommand and AddParameter calls.
		''' </summary>
		Public Property DbObjectFactory() As IDbObjectFactory
			Get
				Return _Factory
			End Get
			Set(ByVal value As IDbObjectFactory)
				_Factory = value
			End Set
		End Property
	End Class
End Namespace
