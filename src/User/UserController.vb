Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Web.Profile
Imports TeltaDex.Library.Role
Imports System.Web.Security

Namespace User
    ''' <summary>
    ''' Plain data holder for one member's profile row. Every string field starts as "", so a field
    ''' that was never set reads as empty rather than Nothing. The UserController methods fill it
    ''' from a reader and send it to stored procedures.
    ''' </summary>
    Public Class UserInfo

        ''' <summary>
        ''' Set only by FillUserInfo from the UserID column; AddUser never writes it back and
        ''' returns the new id to its caller instead.
        ''' </summary>
        Private _userid As Integer
        ''' <summary>
        ''' Stored as Int32 by AddUser but as the text of its integer value by UpdateUser, so both
        ''' forms must map to the same enum values in the database.
        ''' </summary>
        Private _usertype As UserType
        Private _username As String = ""
        Private _title As String = ""
        Private _shipname As String = ""
        ''' <summary>
        ''' Backs ShipCounTry; the readers and UpdateUser use the column or parameter "ShipCountry",
        ''' while AddUser sends "shipcounTry".
        ''' </summary>
        Private _shipcounTry As String = ""
        Private _shipstate As String = ""
        Private _shipcity As String = ""
        Private _shipaddress As String = ""
        Private _shippostalcode As String = ""
        Private _shipphone As String = ""
        Private _billingname As String = ""
        Private _billingcounTry As String = ""
        Private _billingstate As String = ""
        Private _billingcity As String = ""
        Private _billingaddress As String = ""
        Private _billingpostalcode As String = ""
        Private _billingphone As String = ""
        Private _email As String = ""
        Private _qq As String = ""
        Private _msn As String = ""
        Private _mobilephone As String = ""
        ''' <summary>
        ''' Has no initializer, so it stays DateTime.MinValue unless a caller sets it. FillUserInfo,
        ''' AddUser and UpdateUser neither read nor write it.
        ''' </summary>
        Private _LastActivityDate As DateTime

#Region "Properties"

        Public Property UserID() As Integer
            Get
                Return _userid
            End Get
            Set(ByVal value As Integer)
                _userid = value
            End Set
        End Property
        Public Property UserType() As UserType
            Get
                Return _usertype
            End Get
            Set(ByVal value As UserType)
                _usertype = value
            End Set
        End Property
        Public Property UserName() As String
            Get
                Return _username
            End Get
            Set(ByVal value As String)
                _username = value
            End Set
        End Property
        Public Property Title() As String
            Get
                Return _title
            End Get
            Set(ByVal value As String)
                _title = value
            End Set
        End Property
        Public Property ShipName() As String
            Get
                Return _shipname
            End Get
            Set(ByVal value As String)
                _shipname = value
            End Set
        End Property
        Public Property ShipCounTry() As String
            Get
                Return _shipcounTry
            End Get
            Set(ByVal value As String)
                _shipcounTry = value
            End Set
        End Property
        Public Property ShipState() As String
            Get
                Return _shipstate
            End Get
            Set(ByVal value As String)
                _shipstate = value
            End Set
        End Property
        Public Property ShipCity() As String
            Get
                Return _shipcity
            End Get
            Set(ByVal value As String)
                _shipcity = value
            End Set
        End Property
        Public Property ShipAddress() As String
            Get
                Return _shipaddress
            End Get
            Set(ByVal value As String)
                _shipaddress = value
            End Set
        End Property
        Public Property ShipPostalcode() As String
            Get
                Return _shippostalcode
            End Get
            Set(ByVal value As String)
                _shippostalcode = value
            End Set
        End Property
        Public Property ShipPhone() As String
            Get
                Return _shipphone
            End Get
            Set(ByVal value As String)
                _shipphone = value
            End Set
        End Property
        Public Property BillingName() As String
            Get
                Return _billingname
            End Get
            Set(ByVal value As String)
                _billingname = value
            End Set
        End Property
        Public Property BillingCounTry() As String
            Get
                Return _billingcounTry
            End Get
            Set(ByVal value As String)
                _billingcounTry = value
            End Set
        End Property
        Public Property BillingState() As String
            Get
                Return _billingstate
            End Get
            Set(ByVal value As String)
                _billingstate = value
            End Set
        End Property
        Public Property BillingCity() As String
            Get
                Return _billingcity
            End Get
            Set(ByVal value As String)
                _billingcity = value
            End Set
        End Property
        Public Property BillingAddress() As String
            Get
                Return _billingaddress
            End Get
            Set(ByVal value As String)
                _billingaddress = value
            End Set
        End Property
        Public Property BillingPostalCode() As String
            Get
                Return _billingpostalcode
            End Get
            Set(ByVal value As String)
                _billingpostalcode = value
            End Set
        End Property
        Public Property BillingPhone() As String
            Get
                Return _billingphone
            End Get
            Set(ByVal value As String)
                _billingphone = value
            End Set
        End Property
        Public Property Email() As String
            Get
                Return _email
            End Get
            Set(ByVal value As String)
                _email = value
            End Set
        End Property
        Public Property QQ() As String
            Get
                Return _qq
            End Get
            Set(ByVal value As String)
                _qq = value
            End Set
        End Property
        Public Property MSN() As String
            Get
                Return _msn
            End Get
            Set(ByVal value As String)
                _msn = value
            End Set
        End Property
        Public Property MobilePhone() As String
            Get
                Return _mobilephone
            End Get
            Set(ByVal value As String)
                _mobilephone = value
            End Set
        End Property
        ''' <summary>
        ''' UpdateUser stamps the Membership account's own LastActivityDate with Now and does not
        ''' copy this property, so the two values are independent.
        ''' </summary>
        Public Property LastActivityDate() As DateTime
            Get
                Return _LastActivityDate
            End Get
            Set(ByVal value As DateTime)
                _LastActivityDate = value
            End Set
        End Property
#End Region


    End Class
    ''' <summary>
    ''' Each method creates its own default Database through DatabaseFactory and runs one named
    ''' stored procedure, so no connection or state carries over between calls. The read methods map
    ''' rows with FillUserInfo, and the write methods also update the ASP.NET Membership and Profile
    ''' stores by UserName.
    ''' </summary>
    Public Class UserController
        ''' <summary>
        ''' Looks the user up by id and returns False if no row exists. For an Administrator the
        ''' deleteAdmin flag alone decides whether anything is removed. For example, an admin with
        ''' deleteAdmin False leaves deleted False, so nothing is touched and False comes back.
        ''' Otherwise the profile, the Membership account and then the database row are removed, in
        ''' that order.
        ''' </summary>
        Private Function DeleteUser(ByVal UserId As Integer, ByVal notify As Boolean, ByVal deleteAdmin As Boolean) As Boolean

            ' GetUser takes a string, so the id is converted here and turned back into an Int32
            ' parameter inside GetUser.
            Dim objUser As UserInfo = GetUser(CStr(UserId))
            Dim deleted As Boolean = True
            If objUser Is Nothing Then Return False

            ' Non-admin users keep deleted True and are always removed once found.
            If objUser.UserType = UserType.Administrator Then
                deleted = deleteAdmin
            End If

            If deleted Then
                Dim db As Database
                Dim cmd As DbCommand

                If notify Then
                End If


                ' Profile and Membership are removed first, keyed by UserName. If the stored
                ' procedure below throws, the exception reaches the caller after both are already
                ' gone. The True argument asks Membership to delete related data as well.
                ProfileManager.DeleteProfile(objUser.UserName)
                Membership.DeleteUser(objUser.UserName, True)

                db = DatabaseFactory.CreateDatabase()
                Dim sqlCommand As String
                sqlCommand = "nsf_User_DeleteUser"
                cmd = db.GetStoredProcCommand(sqlCommand)
                ' The id goes straight to the procedure here rather than objUser.UserID, so the
                ' row deleted is the one for the id requested.
                db.AddInParameter(cmd, "UserId", DbType.Int32, UserId)
                db.ExecuteNonQuery(cmd)
            End If
            Return deleted
        End Function
        ''' <summary>
        ''' Maps the reader's current row to a new UserInfo. The caller must already have called
        ''' Read and stays responsible for disposing the reader. Every string column goes through
        ''' ToString, so a DBNull value becomes "". UserID is parsed with Int32.Parse, which throws
        ''' on a null or non-numeric value.
        ''' </summary>
        Friend Function FillUserInfo(ByVal reader As IDataReader) As UserInfo
            Dim objUser As UserInfo = New UserInfo()
            objUser.UserID = Int32.Parse(reader("UserID").ToString())
            objUser.UserName = reader("UserName").ToString()

            ' The column text is converted to the enum through VB's string-to-number conversion,
            ' so the column must hold the numeric value, for example "2" gives UserType value 2.
            objUser.UserType = CType(reader("UserType").ToString(), UserType)

            objUser.Title = reader("Title").ToString()
            objUser.ShipName = reader("ShipName").ToString()
            ' The column is ShipCountry; the property keeps its own capitalization as ShipCounTry.
            objUser.ShipCounTry = reader("ShipCountry").ToString()
            objUser.ShipState = reader("ShipState").ToString()
            objUser.ShipCity = reader("ShipCity").ToString()
            objUser.ShipAddress = reader("ShipAddress").ToString()
            objUser.ShipPostalcode = reader("ShipPostalcode").ToString()

            objUser.ShipPhone = reader("ShipPhone").ToString()

            objUser.BillingName = reader("BillingName").ToString()
            objUser.BillingCounTry = reader("BillingCountry").ToString()
            objUser.BillingState = reader("BillingState").ToString()
            objUser.BillingCity = reader("BillingCity").ToString()
            objUser.BillingAddress = reader("BillingAddress").ToString()
            objUser.BillingPostalCode = reader("BillingPostalCode").ToString()
            objUser.BillingPhone = reader("BillingPhone").ToString()


            ' No column is read for LastActivityDate, so users built here always carry
            ' DateTime.MinValue in it.
            objUser.Email = reader("Email").ToString()
            objUser.QQ = reader("QQ").ToString()
            objUser.MSN = reader("MSN").ToString()
            objUser.MobilePhone = reader("MobilePhone").ToString()
            Return objUser
        End Function


        ''' <summary>
        ''' Inserts the profile row through nsf_User_AddUser and returns the id the procedure writes
        ''' to its output parameter. Any exception yields -1 and also deletes the Membership account
        ''' with the same UserName. A failed insert therefore also undoes an account created before
        ''' the call. objUser.UserID is ignored on input.
        ''' </summary>
        Public Function AddUser(ByVal objUser As UserInfo) As Integer
            ' -1 is the failure value; it is returned unchanged if the Try block never reaches the
            ' assignment below.
            Dim retUserID As Integer = -1

            Try
                '增添用户信息
                Dim db As Database
                Dim cmd As DbCommand

                db = DatabaseFactory.CreateDatabase()
                Dim sqlCommand As String
                sqlCommand = "nsf_User_AddUser"
                cmd = db.GetStoredProcCommand(sqlCommand)

                ' The enum is sent as its integer value.
                db.AddInParameter(cmd, "usertype", DbType.Int32, CInt(objUser.UserType))
                db.AddInParameter(cmd, "username", DbType.String, objUser.UserName)
                db.AddInParameter(cmd, "title", DbType.String, objUser.Title)
                db.AddInParameter(cmd, "shipname", DbType.String, objUser.ShipName)
                db.AddInParameter(cmd, "shipcounTry", DbType.String, objUser.ShipCounTry)
                db.AddInParameter(cmd, "shipstate", DbType.String, objUser.ShipState)
                db.AddInParameter(cmd, "shipcity", DbType.String, objUser.ShipCity)
                db.AddInParameter(cmd, "shipaddress", DbType.String, objUser.ShipAddress)
                db.AddInParameter(cmd, "shippostalcode", DbType.String, objUser.ShipPostalcode)
                db.AddInParameter(cmd, "shipphone", DbType.String, objUser.ShipPhone)
                db.AddInParameter(cmd, "billingname", DbType.String, objUser.BillingName)
                db.AddInParameter(cmd, "billingcounTry", DbType.String, objUser.BillingCounTry)
                db.AddInParameter(cmd, "billingstate", DbType.String, objUser.BillingState)
                db.AddInParameter(cmd, "billingcity", DbType.String, objUser.BillingCity)
                db.AddInParameter(cmd, "billingaddress", DbType.String, objUser.BillingAddress)
                db.AddInParameter(cmd, "billingpostalcode", DbType.String, objUser.BillingPostalCode)
                db.AddInParameter(cmd, "billingphone", DbType.String, objUser.BillingPhone)
                db.AddInParameter(cmd, "email", DbType.String, objUser.Email)
                db.AddInParameter(cmd, "qq", DbType.String, objUser.QQ)
                db.AddInParameter(cmd, "msn", DbType.String, objUser.MSN)
                db.AddInParameter(cmd, "mobilephone", DbType.String, objUser.MobilePhone)
                ' Output parameter that receives the new id after ExecuteNonQuery; it is read back
                ' below.
                db.AddOutParameter(cmd, "userid", DbType.Int32, 20)

                db.ExecuteNonQuery(cmd)
                ' If the output is DBNull or cannot convert, the cast throws and lands in the
                ' Catch, which also removes the Membership account.
                retUserID = CType(db.GetParameterValue(cmd, "userID"), Integer)

            Catch ex As Exception
                ' This runs for any exception in the Try block, including a failure while reading
                ' the output value after the row may already have been inserted.
                retUserID = -1
                '删除Membership
                Membership.DeleteUser(objUser.UserName)
            End Try
            Return retUserID
        End Function

        ''' <summary>
        ''' Public entry point that never sends notification and never deletes administrators. It
        ''' returns False both for a missing id and for an Administrator.
        ''' </summary>
        Public Function DeleteUser(ByVal UserId As Integer) As Boolean
            Return DeleteUser(UserId, False, False)
        End Function


        ''' <summary>
        ''' Prefixes the name, for example "alice" becomes "UserInfo|alice"; a Nothing name gives
        ''' "UserInfo|".
        ''' </summary>
        Public Function GetCacheKey(ByVal Username As String) As String
            Return "UserInfo|" + Username
        End Function


        ''' <summary>
        ''' Returns every row from nsf_User_GetAdmin as UserInfo objects. The list is empty, never
        ''' Nothing, when no rows come back.
        ''' </summary>
        Public Function GetAdmins() As List(Of UserInfo)
            Dim lstUser As List(Of UserInfo) = New List(Of UserInfo)()

            Dim db As Database
            Dim cmd As DbCommand


            db = DatabaseFactory.CreateDatabase()
            Dim sqlCommand As String
            sqlCommand = "nsf_User_GetAdmin"
            cmd = db.GetStoredProcCommand(sqlCommand)

            ' ExecuteReader runs before the Try block, so if it throws there is no reader to
            ' dispose.
            Dim reader As IDataReader = db.ExecuteReader(cmd)

            Try
                ' If FillUserInfo throws partway through, the Finally still disposes the reader
                ' and the partly built list is discarded.
                Do While reader.Read()
                    lstUser.Add(FillUserInfo(reader))
                Loop
                Return lstUser
            Finally
                If Not (reader Is Nothing) Then
                    reader.Dispose()
                End If
            End Try
        End Function


        ''' <summary>
        ''' Fetches one user by id and returns Nothing when no row matches. The id arrives as a
        ''' string and is bound as an Int32 parameter, so a non-numeric string cannot be converted
        ''' and the call fails.
        ''' </summary>
        Public Function GetUser(ByVal userID As String) As UserInfo

            Dim db As Database
            Dim cmd As DbCommand


            db = DatabaseFactory.CreateDatabase()
            Dim sqlCommand As String
            sqlCommand = "nsf_User_GetUser"
            cmd = db.GetStoredProcCommand(sqlCommand)

            db.AddInParameter(cmd, "@UserID", DbType.Int32, userID)
            Dim reader As IDataReader = db.ExecuteReader(cmd)

            Try
                Do While reader.Read()
                    ' Returning inside the loop maps only the first row; the Finally still runs
                    ' and disposes the reader.
                    Return FillUserInfo(reader)
                Loop
                Return Nothing
            Finally
                If Not (reader Is Nothing) Then
                    reader.Dispose()
                End If
            End Try
        End Function
        ''' <summary>
        ''' ExecuteScalar returns the first column of the first row. When there is no row it returns
        ''' Nothing, and the cast then yields Nothing.
        ''' </summary>
        Public Function GetUserName(ByVal userID As String) As String

            Dim db As Database
            Dim cmd As DbCommand

            db = DatabaseFactory.CreateDatabase()
            Dim sqlCommand As String
            sqlCommand = "nsf_User_GetUserName"
            cmd = db.GetStoredProcCommand(sqlCommand)

            db.AddInParameter(cmd, "@UserID", DbType.Int32, userID)
            Return CType(db.ExecuteScalar(cmd), String)
        End Function
        ''' <summary>
        ''' Same first-row-or-Nothing pattern as GetUser, keyed by the user name.
        ''' </summary>
        Public Function GetUserByUsername(ByVal Username As String) As UserInfo

            Dim db As Database
            Dim cmd As DbCommand


            db = DatabaseFactory.CreateDatabase()
            Dim sqlCommand As String
            sqlCommand = "nsf_User_GetUserByUserName"
            cmd = db.GetStoredProcCommand(sqlCommand)

            db.AddInParameter(cmd, "@Username", DbType.String, Username)
            Dim reader As IDataReader = db.ExecuteReader(cmd)

            Try
                Do While reader.Read()
                    Return FillUserInfo(reader)
                Loop
                Return Nothing
            Finally
                If Not (reader Is Nothing) Then
                    reader.Dispose()
                End If
            End Try
        End Function

#Region "获取会员列表"

        Public Function GetUsers(ByVal pageSize As Integer, ByVal pageIndex As Integer, Optional ByVal sqlWhere As String = "", Optional ByVal isDesc As Boolean = False) As List(Of UserInfo)
            Dim lstUser As List(Of UserInfo) = New List(Of UserInfo)()

            Dim db As Database
            Dim cmd As DbCommand


            db = DatabaseFactory.CreateDatabase()
            Dim sqlCommand As String
            sqlCommand = "nsf_User_GetUserListByPage"
            cmd = db.GetStoredProcCommand(sqlCommand)

            db.AddInParameter(cmd, "@pagesize", DbType.Int32, pageSize)
            db.AddInParameter(cmd, "@pageindex", DbType.Int32, pageIndex)
            db.AddInParameter(cmd, "@OrderType", DbType.[Boolean], isDesc)
            ' An empty filter is not sent at all, so the procedure falls back to its own default.
            ' Passing Nothing instead of "" throws here, because Length is read on a null
            ' reference.
            If sqlWhere.Length > 0 Then
                db.AddInParameter(cmd, "@SqlWhere", DbType.String, sqlWhere)
            End If


            Dim reader As IDataReader = db.ExecuteReader(cmd)

            Try
                Do While reader.Read()
                    lstUser.Add(FillUserInfo(reader))
                Loop
                Return lstUser
            Finally
                If Not (reader Is Nothing) Then
                    reader.Dispose()
                End If
            End Try
        End Function

#End Region

#Region "更新会员信息"

        ''' <summary>
        ''' Saves the profile fields by UserName rather than UserID. The command is built first;
        ''' then the Membership account's Email and LastActivityDate are updated, and only after
        ''' that does the stored procedure run. If the procedure fails, the Membership change has
        ''' already been saved.
        ''' </summary>
        Public Sub UpdateUser(ByVal objUser As UserInfo)
            Dim db As Database
            Dim cmd As DbCommand


            db = DatabaseFactory.CreateDatabase()
            Dim sqlCommand As String
            sqlCommand = "nsf_User_UpdateUser"
            cmd = db.GetStoredProcCommand(sqlCommand)

            db.AddInParameter(cmd, "UserName", DbType.String, objUser.UserName)
            ' Sent as the text of the enum's integer value, for example Administrator with value 1
            ' becomes "1".
            db.AddInParameter(cmd, "UserType", DbType.String, CInt(objUser.UserType).ToString())
            db.AddInParameter(cmd, "Title", DbType.String, objUser.Title)
            db.AddInParameter(cmd, "ShipName", DbType.String, objUser.ShipName)
            db.AddInParameter(cmd, "ShipCountry", DbType.String, objUser.ShipCounTry)
            db.AddInParameter(cmd, "ShipState", DbType.String, objUser.ShipState)
            db.AddInParameter(cmd, "ShipCity", DbType.String, objUser.ShipCity)
            db.AddInParameter(cmd, "ShipAddress", DbType.String, objUser.ShipAddress)
            db.AddInParameter(cmd, "ShipPostalcode", DbType.String, objUser.ShipPostalcode)
            db.AddInParameter(cmd, "ShipPhone", DbType.String, objUser.ShipPhone)
            db.AddInParameter(cmd, "BillingName", DbType.String, objUser.BillingName)
            db.AddInParameter(cmd, "BillingCountry", DbType.String, objUser.BillingCounTry)
            db.AddInParameter(cmd, "BillingState ", DbType.String, objUser.BillingState)
            db.AddInParameter(cmd, "BillingCity ", DbType.String, objUser.BillingCity)
            db.AddInParameter(cmd, "BillingAddress ", DbType.String, objUser.BillingAddress)
            db.AddInParameter(cmd, "BillingPostalCode ", DbType.String, objUser.BillingPostalCode)
            db.AddInParameter(cmd, "BillingPhone ", DbType.String, objUser.BillingPhone)
            db.AddInParameter(cmd, "Email", DbType.String, objUser.Email)
            db.AddInParameter(cmd, "QQ", DbType.String, objUser.QQ)
            db.AddInParameter(cmd, "MSN", DbType.String, objUser.MSN)
            db.AddInParameter(cmd, "MobilePhone", DbType.String, objUser.MobilePhone)


            ' Membership.GetUser returns Nothing for an unknown name, and the next line then
            ' throws before the database is touched.
            Dim objMembership As MembershipUser = Membership.GetUser(objUser.UserName)
            objMembership.Email = objUser.Email
            objMembership.LastActivityDate = Now()
            ' Membership is written before ExecuteNonQuery, so the email in Membership can differ
            ' from the profile row if the procedure then throws.
            Membership.UpdateUser(objMembership)
            db.ExecuteNonQuery(cmd)

        End Sub
#End Region

    End Class

End Namespace
