' Attribute that links a property to a result column with a different name; DbFacade consults it
' only when no property has the column's exact name.
Namespace DAO
	Public Class ColumnAttribute
		Inherits Attribute

		Private _Name As String
		Public Property Name() As String
			Get
				Return _Name
			End Get
			Set(ByVal value As String)
				_Name = value
			End Set
		End Property

	End Class
End Namespace
