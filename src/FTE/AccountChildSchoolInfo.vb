' Carries an account ID, an account key and a child-school ID together as one serializable object.
' It is filled either through the three-argument constructor or through the properties after the
' empty one.
Namespace FTE

	<Serializable()> Public NotInheritable Class AccountChildSchoolInfo

		Sub New()
		End Sub

		''' <summary>
		''' Copies the arguments into the fields as given, with no checks, so a Nothing accountKey
		''' is kept.
		''' </summary>
		Sub New(accountID As Integer, accountKey As String, childSchoolID As Integer)
			_accountID = accountID
			_accountKey = accountKey
			_childSchoolID = childSchoolID
		End Sub

		Private _accountID As Integer
		Private _accountKey As String
		Private _childSchoolID As Integer

		Public Property AccountID As Integer
			Get
				Return _accountID
			End Get
			Set(value As Integer)
				_accountID = value
			End Set
		End Property

		Public Property AccountKey As String
			Get
				Return _accountKey
			End Get
			Set(value As String)
				_accountKey = value
			End Set
		End Property

		Public Property ChildSchoolID As Integer
			Get
				Return _childSchoolID
			End Get
			Set(value As Integer)
				_childSchoolID = value
			End Set
		End Property

	End Class

End Namespace
