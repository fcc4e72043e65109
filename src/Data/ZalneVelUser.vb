' Holds one user record (title, person id, identifier, username, group id and active flag) plus
' name parts used to build display names, and saves it through the G_ZalneVelUser stored
' procedures via the EditableDataType overrides. Insert, update and delete each open a
' SqlDataAccessLayer on the passed transaction, begin a transaction, and commit only if nothing
' threw first; update and delete treat zero affected rows as DBConcurrencyException. Read fills
' the object from a single row through the property setters, and the name parts come only from
' that read, since insert and update never send them. GetZalnevelUserId resolves a username to a
' key or -1, and SSN_Key is a separate value type bundling four fields.
Imports System.Data.Sqlclient
Imports System.Web.Security
Imports System.ComponentModel
Imports CorporateV10.Support
Imports CorporateV10.DataAccess

Namespace Data

    <Serializable>
    Public NotInheritable Class ZalneVelUser
        Inherits CorporateV10.Support.EditableDataType

#Region " Constructors "

        Public Sub New()
        End Sub

#End Region ' Constructors

#Region " Properties "

        <DefaultValue(GetType(Integer), "0")> _
        Public Overrides Property PrimaryKey() As Integer
            Get
                Return Me.ZalneVelUserId
            End Get
            Set(ByVal value As Integer)
                ' Setting the key goes through ZalneVelUserId, so the key's change notice and
                ' new-flag rule apply here too.
                Me.ZalneVelUserId = value
            End Set
        End Property

        Private _zalneVelUserId As Integer
        <DefaultValue(GetType(Integer), "0")> _
        Public Property ZalneVelUserId() As Integer
            Get
                Return _zalneVelUserId
            End Get

            Set(ByVal value As Integer)
                ' Same-value assignments do nothing: With {.PrimaryKey = 0} on a new object leaves
                ' it new, while any nonzero key calls SetNewFlag(False).
                If (value.Equals(_zalneVelUserId) = False) Then
                    _zalneVelUserId = value
                    Me.NotifyPropertyChanged("ZalneVelUserId")

                    Me.SetNewFlag(False)
                End If
            End Set
        End Property

        Private _title As String
        ''' <summary>
        ''' The length limit is declared as metadata; this setter checks only for Nothing and
        ''' compares case-sensitively, so "Admin" replacing "admin" counts as a change.
        ''' </summary>
        <RestrictStringLength(200)>
        Public Property Title() As String
            Get
                Return _title
            End Get

            Set(ByVal value As String)
                ' Nothing throws ArgumentNullException, so an empty string is the way to clear the
                ' title.
                If (value Is Nothing) Then
                    Throw New ArgumentNullException()
                End If

                If (value.Equals(_title) = False) Then
                    _title = value
                    Me.NotifyPropertyChanged("Title")
                End If
            End Set
        End Property

        Private _personId As Integer
        Public Property PersonId() As Integer
            Get
                Return _personId
            End Get

            Set(ByVal value As Integer)
                ' There is no equality check, so every assignment, even of the same id, raises a
                ' notice.
                _personId = value
                Me.NotifyPropertyChanged("PersonId")
            End Set
        End Property

        Private _identifier As String
        <RestrictStringLength(20)>
        Public Property Identifier() As String
            Get
                Return _identifier
            End Get

            Set(ByVal value As String)
                If (value Is Nothing) Then
                    Throw New ArgumentNullException()
                End If

                If (value.Equals(_identifier) = False) Then
                    _identifier = value
                    Me.NotifyPropertyChanged("Identifier")
                End If
            End Set
        End Property

        Private _username As String
        ''' <summary>
        ''' Username is stored as given, not trimmed or lowercased, even though GetZalnevelUserId
        ''' looks names up trimmed and lowercased.
        ''' </summary>
        <RestrictStringLength(225)>
        Public Property Username() As String
            Get
                Return _username
            End Get

            Set(ByVal value As String)
                If (value Is Nothing) Then
                    Throw New ArgumentNullException()
                End If

                If (value.Equals(_username) = False) Then
                    _username = value
                    Me.NotifyPropertyChanged("Username")
                End If
            End Set
        End Property

        Private _userGroupTId As Integer
        <DefaultValue(GetType(Integer), "0")> _
        Public Property UserGroupTId() As Integer
            Get
                Return _userGroupTId
            End Get

            Set(ByVal value As Integer)
                If (value.Equals(_userGroupTId) = False) Then
                    _userGroupTId = value
                    Me.NotifyPropertyChanged("UserGroupTId")
                End If
            End Set
        End Property

        Private _isActive As Boolean
        <DefaultValue(GetType(Boolean), "False")>
        Public Property IsActive() As Boolean
            Get
                Return _isActive
            End Get
            Set(ByVal value As Boolean)
                If (value.Equals(_isActive) = False) Then
                    _isActive = value
                    Me.NotifyPropertyChanged("IsActive")
                End If
            End Set
        End Property

        ' Read only.
        Public ReadOnly Property Name() As String
            Get
                ' VB & turns a Nothing part into "", so FirstName "Ann", no middle initial and
                ' LastName "Lee" give "Ann Lee", and MiddleInit "B" gives "Ann B Lee".
                If (String.IsNullOrEmpty(_middleInit)) Then
                    Return _firstName & " " & _lastName
                Else
                    Return _firstName & " " & _middleInit & " " & _lastName
                End If
            End Get
        End Property

        Public ReadOnly Property FullNameLastFirst() As String
            Get
                ' The same inputs give "Lee, Ann" or "Lee, Ann B".
                If (String.IsNullOrEmpty(_middleInit) = True) Then
                    Return _lastName & ", " & _firstName
                Else
                    Return _lastName & ", " & _firstName & " " & _middleInit
                End If
            End Get
        End Property

        Public ReadOnly Property Initials() As String
            Get
                ' Substring(0, 1) needs a first and last name of at least one character, and an
                ' unset or empty one throws; "Ann", "B", "Lee" gives "ABL", with the whole middle
                ' initial appended.
                If (String.IsNullOrEmpty(_middleInit)) Then
                    Return _firstName.Substring(0, 1) & _lastName.Substring(0, 1)
                Else
                    Return _firstName.Substring(0, 1) & _middleInit & _lastName.Substring(0, 1)
                End If
            End Get
        End Property

        Private _firstName As String
        Public Property FirstName() As String
            Get
                Return _firstName
            End Get

            Set(ByVal value As String)
                ' Value.Trim throws on Nothing, and the setter raises notices for Name and
                ' Initials on every assignment, changed or not.
                _firstName = Value.Trim
                Me.NotifyPropertyChanged("Name")
                Me.NotifyPropertyChanged("Initials")
            End Set
        End Property

        Private _middleInit As String
        Public Property MiddleInit() As String
            Get
                Return _middleInit
            End Get

            Set(ByVal value As String)
                ' Trimming means " " stores "", which Name, FullNameLastFirst and Initials treat
                ' as no middle initial.
                _middleInit = Value.Trim
                Me.NotifyPropertyChanged("Name")
                Me.NotifyPropertyChanged("Initials")
            End Set
        End Property

        Private _lastName As String
        Public Property LastName() As String
            Get
                Return _lastName
            End Get

            Set(ByVal value As String)
                _lastName = Value.Trim
                Me.NotifyPropertyChanged("Name")
                Me.NotifyPropertyChanged("Initials")
            End Set
        End Property

        ''' <summary>
        ''' Starts at the same tick count that CustomPayPeriod.StartDate keeps out of SortDate; it
        ''' is Friend so assembly code can set it, and nothing in this class changes it.
        ''' </summary>
        Friend _lockedOutUntil As Date = New Date(599266080000000000)
        ' Read only.
        Public ReadOnly Property LockedOutUntil As Date
            Get
                Return _lockedOutUntil
            End Get
        End Property

#End Region ' Properties

#Region " Shared Methods "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Load the ZalnevelUserID based on the specified Username.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Shared Function GetZalnevelUserId(ByVal username As String) As Integer
            ' Both Nothing and "" raise ArgumentNullException; a whitespace-only name passes this
            ' check, trims to "" and skips the query.
            If (String.IsNullOrEmpty(username)) Then Throw New ArgumentNullException("username")

            ' - Remove leading and trailing spaces and ensure lowercase.
            username = username.Trim.ToLower

            ' - A temp fix to clean up the issue of everyone creating new usernames as "ADMIN" instead of selecting "admin" from the drop down list.
            If (username <> String.Empty) Then
                ' The trimmed, lowercased name is looked up, so " ADMIN " finds "admin".
                Using dal As New SqlDataAccessLayer()
                    dal.CreateConnection(DatabaseHelper.GetConnectionString)
                    dal.Query = "G_ZalnevelUser_GetSpecificUsersZalnevelUserId"

                    dal.AddParameter("@Username", username)

                    Using reader As SqlDataReader = dal.ExecuteReader()
                        ' Only the first column of the first row is used; returning inside the
                        ' Using blocks still disposes the reader and the data layer.
                        If (reader.Read()) Then Return reader.GetInt32(0)
                    End Using '  reader
                End Using ' dal
            End If

            ' -1 covers both an unmatched name and a whitespace-only one, so callers must test for
            ' it rather than treat it as a key.
            Return -1 ' Default if an invalid username is entered.
        End Function ' GetZalneVelUserId

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Load the ZalneVelUser object based on the specified primary key.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Shared Overloads Function Load(ByVal zalnevelUserID As Integer) As ZalneVelUser
            ' The initializer sets the key through PrimaryKey before Load runs, so a nonzero id
            ' also clears the new flag.
            Dim obj As New ZalneVelUser() With {.PrimaryKey = zalnevelUserID}
            obj.Load()

            Return obj
        End Function ' Load

#End Region ' Shared Methods

#Region " Data Methods "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Deletes an existing record within the database based on the current primary key
        ''' property within the object.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Protected Overrides Sub InternalDelete(ByVal existingTransaction As SqlTransaction)
            Using dal As New SqlDataAccessLayer
                dal.CreateConnection(DatabaseHelper.GetConnectionString, existingTransaction)
                ' The transaction begins before the query is set; a throw from ExecuteNonQuery or
                ' the row check skips CommitTransaction.
                dal.BeginTransaction()

                dal.Query = "G_ZalneVelUser_Delete"

                dal.AddParameter("@ZalneVelUserID", Me.ZalneVelUserId)

                ' Zero rows deleted, as when the key matches no record, becomes
                ' DBConcurrencyException.
                If (dal.ExecuteNonQuery = 0) Then Throw New DBConcurrencyException
                dal.CommitTransaction()
            End Using ' dal
        End Sub ' DataDelete


        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Inserts a new record into the database.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Protected Overrides Sub InternalInsert(ByVal existingTransaction As SqlTransaction)
            Using dal As New SqlDataAccessLayer
                dal.CreateConnection(DatabaseHelper.GetConnectionString(), existingTransaction)
                dal.BeginTransaction()

                dal.Query = "G_ZalneVelUser_Insert"

                ' Insert sends no key and none of the name parts; the procedure's scalar result
                ' becomes the key.
                dal.AddParameter("@Title", Me.Title)
                dal.AddParameter("@PersonId", Me.PersonId)
                dal.AddParameter("@Identifier", Me.Identifier)
                dal.AddParameter("@UserName", Me.Username)
                dal.AddParameter("@UserGroupTId", Me.UserGroupTId)
                dal.AddParameter("@IsActive", Me.IsActive)

                ' Assigned through the setter, so the object raises a key notice and stops
                ' counting as new before the commit; if ExecuteScalarInt throws, the key keeps its
                ' old value.
                Me.ZalneVelUserId = dal.ExecuteScalarInt()

                dal.CommitTransaction()
            End Using ' dal
        End Sub ' DataInsert

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Loads the current object values from the database, based on the primary key
        ''' within the object.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Protected Overrides Sub InternalRead()
            Using dal As New SqlDataAccessLayer
                dal.CreateConnection(DatabaseHelper.GetConnectionString)
                dal.Query = "G_ZalneVelUser_Read"

                dal.AddParameter("@ZalneVelUserID", Me.ZalneVelUserId)

                Using table As DataTable = dal.ExecuteDataTable
                    ' Exactly one row is required; no row or several leave the object untouched
                    ' without error.
                    If (table Is Nothing = False AndAlso table.Rows.Count = 1) Then ' Load object data.

                        ' Each assignment runs its setter, so notices fire, Nothing checks apply
                        ' and the name parts are trimmed; the key itself is not reassigned.
                        Title = table.Rows(0).Item("Title")
                        PersonId = table.Rows(0).Item("PersonID")
                        Identifier = table.Rows(0).Item("Identifier")
                        Username = table.Rows(0).Item("UserName")
                        UserGroupTId = table.Rows(0).Item("UserGroupTID")
                        IsActive = table.Rows(0).Item("IsActive")
                        FirstName = table.Rows(0).Item("FirstName")
                        MiddleInit = table.Rows(0).Item("MiddleInit")
                        LastName = table.Rows(0).Item("LastName")

                    End If ' table
                End Using ' table
            End Using ' dal
        End Sub ' DataRead

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Updates an existing record within the database based on the current primary key
        ''' property within the object.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Protected Overrides Sub InternalUpdate(ByVal existingTransaction As SqlTransaction)
            ' LoadedData must be a ZalneVelUser or CType throws; its six fields go as @original
            ' parameters alongside the current values, and the name parts are not sent.
            Dim commandData As ZalneVelUser = CType(Me.LoadedData, ZalneVelUser)

            Using dal As New SqlDataAccessLayer()
                dal.CreateConnection(DatabaseHelper.GetConnectionString, existingTransaction)
                dal.BeginTransaction()

                dal.Query = "G_ZalneVelUser_Update"

                dal.AddParameter("@ZalneVelUserId", Me.ZalneVelUserId)
                dal.AddParameter("@Title", Me.Title)
                dal.AddParameter("@PersonId", Me.PersonId)
                dal.AddParameter("@Identifier", Me.Identifier)
                dal.AddParameter("@UserName", Me.Username)
                dal.AddParameter("@UserGroupTId", Me.UserGroupTId)
                dal.AddParameter("@IsActive", Me.IsActive)

                dal.AddParameter("@originalTitle", commandData.Title)
                dal.AddParameter("@originalPersonId", commandData.PersonId)
                dal.AddParameter("@originalIdentifier", commandData.Identifier)
                dal.AddParameter("@originalUserName", commandData.Username)
                dal.AddParameter("@originalUserGroupTId", commandData.UserGroupTId)
                dal.AddParameter("@originalIsActive", commandData.IsActive)

                ' Zero affected rows becomes DBConcurrencyException, thrown before
                ' CommitTransaction can run.
                If (dal.ExecuteNonQuery = 0) Then Throw New DBConcurrencyException
                dal.CommitTransaction()
            End Using ' dal
        End Sub ' DataUpdate

#End Region ' Data Methods

#Region " Support Methods "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Restore the objects original values.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Protected Overrides Sub RestoreOriginalValues(ByVal obj As Object)
            If (obj Is Nothing = False) Then

                If TypeOf obj Is ZalneVelUser = False Then
                    Throw New InvalidCastException
                End If

                Dim commandData As ZalneVelUser = CType(obj, ZalneVelUser)

                ' Direct field writes skip the setters: no notices, no new-flag change, and the
                ' name fields and _lockedOutUntil keep this object's current values.
                Me._zalneVelUserId = commandData._zalneVelUserId
                Me._title = commandData._title
                Me._personId = commandData._personId
                Me._identifier = commandData._identifier
                Me._username = commandData._username
                Me._userGroupTId = commandData._userGroupTId
                Me._isActive = commandData._isActive

                ' Carries over the source's loaded snapshot, so a later InternalUpdate sends that
                ' snapshot's originals.
                Me.StoreLoadedData(commandData._originallyLoadedData)

            End If
        End Sub ' RestoreOriginalValues

#End Region ' Support Methods

#Region " Overriding "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Determines whether two instances are equal.
        ''' </summary>
        ''' <param name="obj"> 
        ''' <param>An <see cref="Object"/>, to compare with this instance of <see cref="ZalneVelUser"/>.</param>
        ''' </param>
        ''' -----------------------------------------------------------------------------
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            ' Nothing and any other type give False. The VB = operator treats Nothing and "" as
            ' equal, so an unset Title matches an empty one. Name fields are not compared.
            If (obj Is Nothing) Then
                Return False
            End If

            If TypeOf obj Is ZalneVelUser = False Then
                Return False
            End If

            Dim compare As ZalneVelUser = CType(obj, ZalneVelUser)

            Return (Me.ZalneVelUserId = compare.ZalneVelUserId) AndAlso _
                   (Me.Title = compare.Title) AndAlso _
                   (Me.PersonId = compare.PersonId) AndAlso _
                   (Me.Identifier = compare.Identifier) AndAlso _
                   (Me.Username = compare.Username) AndAlso _
                   (Me.UserGroupTId = compare.UserGroupTId) AndAlso _
                   (Me.IsActive = compare.IsActive)
        End Function ' Equals

#End Region ' Overriding

    End Class ' ZalneVelUser

    ''' <summary>
    ''' Being a Structure, assigning it to another variable copies all four fields, and setting a
    ''' property on the copy leaves the original unchanged.
    ''' </summary>
    Public Structure SSN_Key
        Private _ssn As String
        Private _key As String
        Private _name As String
        Private _schoolId As Integer

        ''' <summary>
        ''' The second parameter, value, is stored as Key; the parameterless default leaves all
        ''' three strings Nothing and SchoolId 0.
        ''' </summary>
        Public Sub New(ByVal ssn As String, ByVal value As String, ByVal name As String, ByVal schoolId As Integer)
            _ssn = ssn
            _key = value
            _name = name
            _schoolId = schoolId
        End Sub

        ''' <summary>
        ''' The properties are plain get and set with no validation or change notices.
        ''' </summary>
        Public Property Name As String
            Set
                _name = Value
            End Set
            Get
                Return _name
            End Get
        End Property

        Public Property SchoolId As Integer
            Set
                _schoolId = Value
            End Set
            Get
                Return _schoolId
            End Get
        End Property

        Public Property SSN As String
            Set
                _ssn = Value
            End Set
            Get
                Return _ssn
            End Get
        End Property

        Public Property Key As String
            Set
                _key = Value
            End Set
            Get
                Return _key
            End Get
        End Property

    End Structure

End Namespace
