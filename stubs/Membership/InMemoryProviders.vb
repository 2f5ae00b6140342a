' Stand-in for the ASP.NET Membership and Profile providers, whose defaults need SQL Server. A host
' configures these two in its config (system.web/membership and system.web/profile); they keep users
' and profile values in memory for the life of the application. Only what UserController and a
' host's sign-up call is written. Callers get copies, so only UpdateUser changes a stored user. The
' required settings properties return fixed values (no password retrieval or reset, no question and
' answer, hashed passwords of at least one character); the other members throw NotSupportedException.
Imports System.Configuration
Imports System.Web.Profile
Imports System.Web.Security

Public Class InMemoryMembershipProvider
    Inherits MembershipProvider

    Private ReadOnly _users As New Dictionary(Of String, MembershipUser)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The password and answer are never kept, and no argument is checked. A null username makes
    ''' the dictionary throw ArgumentNullException, where SqlMembershipProvider returns status
    ''' InvalidUserName.
    ''' </summary>
    Public Overrides Function CreateUser(ByVal username As String, ByVal password As String, ByVal email As String, ByVal passwordQuestion As String,
                                         ByVal passwordAnswer As String, ByVal isApproved As Boolean, ByVal providerUserKey As Object,
                                         ByRef status As MembershipCreateStatus) As MembershipUser
        SyncLock _users
            If _users.ContainsKey(username) Then
                status = MembershipCreateStatus.DuplicateUserName
                Return Nothing
            End If
            Dim now As DateTime = DateTime.Now
            Dim user As New MembershipUser(Name, username, If(providerUserKey, Guid.NewGuid()), email, passwordQuestion, Nothing, isApproved, False,
                                           now, now, now, now, DateTime.MinValue)
            _users(username) = user
            status = MembershipCreateStatus.Success
            Return Copy(user)
        End SyncLock
    End Function

    ''' <summary>
    ''' userIsOnline is ignored, so LastActivityDate stays as stored; SqlMembershipProvider updates
    ''' it when the flag is True.
    ''' </summary>
    Public Overloads Overrides Function GetUser(ByVal username As String, ByVal userIsOnline As Boolean) As MembershipUser
        SyncLock _users
            Dim user As MembershipUser = Nothing
            If Not _users.TryGetValue(username, user) Then Return Nothing
            Return Copy(user)
        End SyncLock
    End Function

    ''' <summary>
    ''' Every value of the given user is stored, while SqlMembershipProvider writes only the email,
    ''' comment, approval, and last login and activity dates.
    ''' </summary>
    Public Overrides Sub UpdateUser(ByVal user As MembershipUser)
        SyncLock _users
            If Not _users.ContainsKey(user.UserName) Then Throw New Provider.ProviderException("No user " & user.UserName)
            _users(user.UserName) = Copy(user)
        End SyncLock
    End Sub

    ' A new MembershipUser with the given user's values.
    Private Shared Function Copy(ByVal user As MembershipUser) As MembershipUser
        Return New MembershipUser(user.ProviderName, user.UserName, user.ProviderUserKey, user.Email, user.PasswordQuestion, user.Comment,
                                  user.IsApproved, user.IsLockedOut, user.CreationDate, user.LastLoginDate, user.LastActivityDate,
                                  user.LastPasswordChangedDate, user.LastLockoutDate)
    End Function

    ''' <summary>
    ''' deleteAllRelatedData is ignored, so the user's entry in InMemoryProfileProvider stays;
    ''' SqlMembershipProvider with True also removes related data such as the profile.
    ''' </summary>
    Public Overrides Function DeleteUser(ByVal username As String, ByVal deleteAllRelatedData As Boolean) As Boolean
        SyncLock _users
            Return _users.Remove(username)
        End SyncLock
    End Function

    Public Overrides Property ApplicationName As String = "/"

#Region " Not used by the library "
    Public Overrides ReadOnly Property EnablePasswordRetrieval As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property EnablePasswordReset As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property RequiresQuestionAndAnswer As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property MaxInvalidPasswordAttempts As Integer
        Get
            Return 5
        End Get
    End Property
    Public Overrides ReadOnly Property PasswordAttemptWindow As Integer
        Get
            Return 10
        End Get
    End Property
    Public Overrides ReadOnly Property RequiresUniqueEmail As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property PasswordFormat As MembershipPasswordFormat
        Get
            ' Hashed is only reported; CreateUser keeps no password in any form.
            Return MembershipPasswordFormat.Hashed
        End Get
    End Property
    Public Overrides ReadOnly Property MinRequiredPasswordLength As Integer
        Get
            ' SqlMembershipProvider defaults to 7 here and to 1 below; nothing in this stub checks
            ' a password against either value.
            Return 1
        End Get
    End Property
    Public Overrides ReadOnly Property MinRequiredNonAlphanumericCharacters As Integer
        Get
            Return 0
        End Get
    End Property
    Public Overrides ReadOnly Property PasswordStrengthRegularExpression As String
        Get
            Return ""
        End Get
    End Property
    Public Overrides Function ChangePasswordQuestionAndAnswer(ByVal username As String, ByVal password As String, ByVal newPasswordQuestion As String, ByVal newPasswordAnswer As String) As Boolean
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetPassword(ByVal username As String, ByVal answer As String) As String
        Throw New NotSupportedException()
    End Function
    Public Overrides Function ChangePassword(ByVal username As String, ByVal oldPassword As String, ByVal newPassword As String) As Boolean
        Throw New NotSupportedException()
    End Function
    Public Overrides Function ResetPassword(ByVal username As String, ByVal answer As String) As String
        Throw New NotSupportedException()
    End Function
    Public Overrides Function ValidateUser(ByVal username As String, ByVal password As String) As Boolean
        Throw New NotSupportedException()
    End Function
    Public Overrides Function UnlockUser(ByVal userName As String) As Boolean
        Throw New NotSupportedException()
    End Function
    Public Overloads Overrides Function GetUser(ByVal providerUserKey As Object, ByVal userIsOnline As Boolean) As MembershipUser
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetUserNameByEmail(ByVal email As String) As String
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetAllUsers(ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetNumberOfUsersOnline() As Integer
        Throw New NotSupportedException()
    End Function
    Public Overrides Function FindUsersByName(ByVal usernameToMatch As String, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection
        Throw New NotSupportedException()
    End Function
    Public Overrides Function FindUsersByEmail(ByVal emailToMatch As String, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection
        Throw New NotSupportedException()
    End Function
#End Region

End Class

Public Class InMemoryProfileProvider
    Inherits ProfileProvider

    Private ReadOnly _profiles As New Dictionary(Of String, Dictionary(Of String, Object))(StringComparer.OrdinalIgnoreCase)

    Public Overrides Property ApplicationName As String = "/"

    Public Overrides Function GetPropertyValues(ByVal context As SettingsContext, ByVal collection As SettingsPropertyCollection) As SettingsPropertyValueCollection
        Dim values As New SettingsPropertyValueCollection()
        Dim stored As Dictionary(Of String, Object) = Nothing
        SyncLock _profiles
            _profiles.TryGetValue(CStr(context("UserName")), stored)
        End SyncLock
        For Each setting As SettingsProperty In collection
            Dim value As New SettingsPropertyValue(setting)
            If stored IsNot Nothing AndAlso stored.ContainsKey(setting.Name) Then value.PropertyValue = stored(setting.Name)
            values.Add(value)
        Next
        Return values
    End Function

    Public Overrides Sub SetPropertyValues(ByVal context As SettingsContext, ByVal collection As SettingsPropertyValueCollection)
        SyncLock _profiles
            Dim userName As String = CStr(context("UserName"))
            If Not _profiles.ContainsKey(userName) Then _profiles(userName) = New Dictionary(Of String, Object)
            For Each value As SettingsPropertyValue In collection
                ' The value object itself is kept, not a serialized copy as the SQL profile
                ' provider stores, so changing a mutable value later also changes what is stored,
                ' without a save.
                _profiles(userName)(value.Name) = value.PropertyValue
            Next
        End SyncLock
    End Sub

    Public Overloads Overrides Function DeleteProfiles(ByVal usernames As String()) As Integer
        Dim deleted As Integer = 0
        SyncLock _profiles
            For Each userName As String In usernames
                If _profiles.Remove(userName) Then deleted += 1
            Next
        End SyncLock
        Return deleted
    End Function

#Region " Not used by the library "
    Public Overloads Overrides Function DeleteProfiles(ByVal profiles As ProfileInfoCollection) As Integer
        Throw New NotSupportedException()
    End Function
    Public Overrides Function DeleteInactiveProfiles(ByVal authenticationOption As ProfileAuthenticationOption, ByVal userInactiveSinceDate As DateTime) As Integer
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetNumberOfInactiveProfiles(ByVal authenticationOption As ProfileAuthenticationOption, ByVal userInactiveSinceDate As DateTime) As Integer
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetAllProfiles(ByVal authenticationOption As ProfileAuthenticationOption, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As ProfileInfoCollection
        Throw New NotSupportedException()
    End Function
    Public Overrides Function GetAllInactiveProfiles(ByVal authenticationOption As ProfileAuthenticationOption, ByVal userInactiveSinceDate As DateTime, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As ProfileInfoCollection
        Throw New NotSupportedException()
    End Function
    Public Overrides Function FindProfilesByUserName(ByVal authenticationOption As ProfileAuthenticationOption, ByVal usernameToMatch As String, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As ProfileInfoCollection
        Throw New NotSupportedException()
    End Function
    Public Overrides Function FindInactiveProfilesByUserName(ByVal authenticationOption As ProfileAuthenticationOption, ByVal usernameToMatch As String, ByVal userInactiveSinceDate As DateTime, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As ProfileInfoCollection
        Throw New NotSupportedException()
    End Function
#End Region

End Class
