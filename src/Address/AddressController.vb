' Stores and retrieves a user's postal addresses through stored procedures, and renders an address
' as plain text or as an HTML table. AddressController builds each command on a fresh Database,
' sends AddressInfo properties as parameters, and maps result rows back with FillAddressInfo.
' Adding an address flagged as default takes two steps: the insert, then SetDefaultAddress with
' the id just generated. AddressInfo carries the data and formats it, encoding each value before
' it goes into HTML.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data
Imports System.Data.Common
Imports System.Collections.Generic
Imports System.Text

Namespace Address

Public Class AddressController

    ''' <summary>
    ''' Has no access modifier, so it is Public by default. It returns every address the procedure
    ''' yields for the user name, or an empty list when there are none.
    ''' </summary>
    Function GetAddressList(ByVal UserName As String) As List(Of AddressInfo)
        Dim db As Database = DatabaseFactory.CreateDatabase
        Dim dbcmd As DbCommand = db.GetStoredProcCommand("nsf_Address_GetAddressList")
        db.AddInParameter(dbcmd, "@UserName", DbType.String, UserName)

        Dim results As New List(Of AddressInfo)
        Using reader As IDataReader = db.ExecuteReader(dbcmd)

            While reader.Read
                results.Add(FillAddressInfo(reader))
            End While

        End Using

        Return results
    End Function
    ''' <summary>
    ''' 获取地址
    ''' </summary>
    ''' <param name="AddressID">地址编号</param>
    ''' <returns></returns>
    Public Function GetAddress(ByVal AddressID As Integer) As AddressInfo
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim cmd As DbCommand = db.GetStoredProcCommand("nsf_Address_GetAddress")
        db.AddInParameter(cmd, "@AddressID", DbType.Int32, AddressID)
        ' Only the first row is used because the loop returns at once; an unknown id yields
        ' Nothing.
        Using reader As IDataReader = db.ExecuteReader(cmd)
            While reader.Read
                Return FillAddressInfo(reader)
            End While
        End Using

        Return Nothing
    End Function
    ''' <summary>
    ''' 添加地址
    ''' </summary>
    ''' <param name="objAddress">地址的数据实体</param>
    Public Sub AddAddress(ByVal objAddress As AddressInfo)
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim cmd As DbCommand = db.GetStoredProcCommand("nsf_Address_AddAddress")
        ' The new key is drawn from Globals.GetKeys before the insert so the same value can be
        ' handed to SetDefaultAddress below. The method does not return it to the caller.
        Dim id As Integer = TeltaDex.Common.Globals.GetKeys("AddressID", "")
        db.AddInParameter(cmd, "AddressID", DbType.Int32, id)
        db.AddInParameter(cmd, "UserName", DbType.String, objAddress.UserName)
        db.AddInParameter(cmd, "FirstName", DbType.String, objAddress.FirstName)
        db.AddInParameter(cmd, "LastName", DbType.String, objAddress.LastName)
        db.AddInParameter(cmd, "Address1", DbType.String, objAddress.Address1)
        db.AddInParameter(cmd, "Address2", DbType.String, objAddress.Address2)
        db.AddInParameter(cmd, "Area", DbType.String, objAddress.Area)
        ' AreaID is sent as a string, the same type that GetAreaString in AreaController emits for
        ' area ids.
        db.AddInParameter(cmd, "AreaID", DbType.String, objAddress.AreaID)
        db.AddInParameter(cmd, "City", DbType.String, objAddress.City)
        db.AddInParameter(cmd, "Province", DbType.String, objAddress.Province)
        db.AddInParameter(cmd, "Zip", DbType.String, objAddress.Zip)
        db.AddInParameter(cmd, "Country", DbType.String, objAddress.Country)
        db.AddInParameter(cmd, "Phone", DbType.String, objAddress.Phone)
        db.AddInParameter(cmd, "MobilePhone", DbType.String, objAddress.MobilePhone)
        db.AddInParameter(cmd, "IsDefault", DbType.Boolean, objAddress.IsDefault)

        db.ExecuteNonQuery(cmd)

        ' Runs only after ExecuteNonQuery, so the new row already exists when it is made the
        ' default. It is a second, separate command keyed on the generated id and the owner's user
        ' name.
        If objAddress.IsDefault Then
            SetDefaultAddress(id, objAddress.UserName)
        End If
    End Sub

    ''' <summary>
    ''' 删除一个地址
    ''' </summary>
    ''' <param name="addressID">地址编号</param>
    Public Sub DeleteAddress(ByVal addressID As Integer)
        ' Deletes by id alone; the owner's user name is not part of this call.
        Dim db As Database = DatabaseFactory.CreateDatabase
        Dim dbCmd As DbCommand
        dbCmd = db.GetStoredProcCommand("nsf_Address_DeleteAddress")
        db.AddInParameter(dbCmd, "AddressID", DbType.Int32, addressID)

        db.ExecuteNonQuery(dbCmd)
    End Sub
    ''' <summary>
    ''' 设置默认地址
    ''' </summary>
    ''' <param name="addressID">地址编号</param>
    Public Sub SetDefaultAddress(ByVal addressID As Integer, ByVal userName As String)
        Dim db As Database = DatabaseFactory.CreateDatabase
        Dim dbCmd As DbCommand
        dbCmd = db.GetStoredProcCommand("nsf_Address_SetDefaultAddress")
        db.AddInParameter(dbCmd, "AddressID", DbType.Int32, addressID)
        db.AddInParameter(dbCmd, "UserName", DbType.String, userName)

        db.ExecuteNonQuery(dbCmd)
    End Sub

    ''' <summary>
    ''' 更新地址
    ''' </summary>
    ''' <param name="objAddress">地址的数据实体</param>
    Public Sub UpdateAddress(ByVal objAddress As AddressInfo)
        Dim db As Database = DatabaseFactory.CreateDatabase
        Dim dbCmd As DbCommand
        dbCmd = db.GetStoredProcCommand("nsf_Address_UpdateAddress")

        ' UserName is not among these parameters. Unlike AddAddress, no SetDefaultAddress call
        ' follows, even when IsDefault is true.
        db.AddInParameter(dbCmd, "AddressID", DbType.Int32, objAddress.AddressID)
        db.AddInParameter(dbCmd, "FirstName", DbType.String, objAddress.FirstName)
        db.AddInParameter(dbCmd, "LastName", DbType.String, objAddress.LastName)
        db.AddInParameter(dbCmd, "Address1", DbType.String, objAddress.Address1)
        db.AddInParameter(dbCmd, "Address2", DbType.String, objAddress.Address2)
        db.AddInParameter(dbCmd, "Area", DbType.String, objAddress.Area)
        db.AddInParameter(dbCmd, "AreaID", DbType.String, objAddress.AreaID)
        db.AddInParameter(dbCmd, "City", DbType.String, objAddress.City)
        db.AddInParameter(dbCmd, "Province", DbType.String, objAddress.Province)
        db.AddInParameter(dbCmd, "Zip", DbType.String, objAddress.Zip)
        db.AddInParameter(dbCmd, "Country", DbType.String, objAddress.Country)
        db.AddInParameter(dbCmd, "Phone", DbType.String, objAddress.Phone)
        db.AddInParameter(dbCmd, "MobilePhone", DbType.String, objAddress.MobilePhone)
        db.AddInParameter(dbCmd, "IsDefault", DbType.Boolean, objAddress.IsDefault)
        db.ExecuteNonQuery(dbCmd)
    End Sub

    ''' <summary>
    ''' Every column is read through ToString, so a DBNull becomes an empty string. AddressID and
    ''' IsDefault then rely on Visual Basic's implicit conversion of that text back to Integer and
    ''' Boolean; for example, the text "True" becomes True.
    ''' </summary>
    Friend Function FillAddressInfo(ByVal reader As IDataReader) As AddressInfo
        Dim objAddress As New AddressInfo
        objAddress.AddressID = reader("AddressID").ToString
        objAddress.UserName = reader("UserName").ToString
        objAddress.Address1 = reader("Address1").ToString
        objAddress.Address2 = reader("Address2").ToString
        objAddress.AddressID = reader("AddressID").ToString
        objAddress.Area = reader("Area").ToString
        objAddress.AreaID = reader("AreaID").ToString
        objAddress.City = reader("City").ToString
        objAddress.Country = reader("Country").ToString
        objAddress.FirstName = reader("FirstName").ToString
        objAddress.LastName = reader("LastName").ToString
        objAddress.MobilePhone = reader("MobilePhone").ToString
        objAddress.Phone = reader("Phone").ToString
        objAddress.Province = reader("Province").ToString
        objAddress.Zip = reader("Zip").ToString
        objAddress.IsDefault = reader("IsDefault").ToString
        Return objAddress
    End Function

End Class
<Serializable()> Public Class AddressInfo

    ''' <summary>
    ''' Sets LastName, Address2 and AreaID to empty strings, so a new unfilled instance holds empty
    ''' text there rather than Nothing. The other string fields start as Nothing.
    ''' </summary>
    Public Sub New()
        _LastName = ""
        _Address2 = ""
        _areaID = ""
    End Sub

    Private _AddressID As Integer
    Private _UserName As String
    Private _FirstName As String
    Private _LastName As String
    Private _Address1 As String
    Private _Address2 As String
    Private _City As String
    Private _Province As String
    Private _Zip As String
    Private _area As String
    Private _Country As String
    Private _Phone As String
    Private _MobilePhone As String
    Private _IsDefault As Boolean
    Private _regionID As Integer
    Private _areaID As String
    ''' <summary>
    ''' Returns the HTML table from ToHtmlString, not the plain text from ToString, so binding to it
    ''' yields markup.
    ''' </summary>
    Public ReadOnly Property FullAddress() As String
        Get
            Return ToHtmlString()
        End Get
    End Property

    Public Property AddressID() As Integer
        Get
            Return _AddressID
        End Get
        Set(ByVal value As Integer)
            _AddressID = value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return _UserName
        End Get
        Set(ByVal value As String)
            _UserName = value
        End Set
    End Property

    Public Property FirstName() As String
        Get
            Return _FirstName
        End Get
        Set(ByVal value As String)
            _FirstName = value
        End Set
    End Property

    Public Property LastName() As String
        Get
            Return _LastName
        End Get
        Set(ByVal value As String)
            _LastName = value
        End Set
    End Property

    Public Property Address1() As String
        Get
            Return _Address1
        End Get
        Set(ByVal value As String)
            _Address1 = value
        End Set
    End Property

    Public Property Address2() As String
        Get
            Return _Address2
        End Get
        Set(ByVal value As String)
            _Address2 = value
        End Set
    End Property

    Public Property City() As String
        Get
            Return _City
        End Get
        Set(ByVal value As String)
            _City = value
        End Set
    End Property

    Public Property Province() As String
        Get
            Return _Province
        End Get
        Set(ByVal value As String)
            _Province = value
        End Set
    End Property


    Public Property Area() As String
        Get
            Return _area
        End Get
        Set(ByVal value As String)
            _area = value
        End Set
    End Property
    Public Property Zip() As String
        Get
            Return _Zip
        End Get
        Set(ByVal value As String)
            _Zip = value
        End Set
    End Property

    Public Property Country() As String
        Get
            Return _Country
        End Get
        Set(ByVal value As String)
            _Country = value
        End Set
    End Property

    Public Property Phone() As String
        Get
            Return _Phone
        End Get
        Set(ByVal value As String)
            _Phone = value
        End Set
    End Property

    Public Property MobilePhone() As String
        Get
            Return _MobilePhone
        End Get
        Set(ByVal value As String)
            _MobilePhone = value
        End Set
    End Property

    Public Property IsDefault() As Boolean
        Get
            Return _IsDefault
        End Get
        Set(ByVal value As Boolean)
            _IsDefault = value
        End Set
    End Property

    Public Property RegionID() As Integer
        Get
            Return _regionID
        End Get
        Set(ByVal value As Integer)
            _regionID = value
        End Set
    End Property
    Public Property AreaID() As String
        Get
            Return _areaID
        End Get
        Set(ByVal value As String)
            _areaID = value
        End Set
    End Property

    ''' <summary>
    ''' Builds three lines, or four when Address2 is not empty: the name, Address1, the optional
    ''' Address2, then city, province, zip and country. For example, City X, Province Y, Zip 100000
    ''' and Country Z give the last line "X, Y  100000 Z", with two spaces before the zip. Values
    ''' are not HTML-encoded here.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim s As String

        s = FirstName + " " + LastName + vbCrLf
        s += Address1 + vbCrLf
        ' String.IsNullOrEmpty covers both Nothing and "", so an address created by the
        ' constructor omits this line.
        If Not String.IsNullOrEmpty(Address2) Then
            s += Address2 + vbCrLf
        End If

        s += City + ", " + Province + "  " + Zip + " " + Country
        Return s
    End Function

    Public Function ToHtmlString() As String
        Dim stb As New StringBuilder
        stb.Append("<table>")
        ' Each value passes through HtmlText before it is placed in the markup, so a character
        ' such as < in a name cannot open a tag.
        stb.Append(String.Format("<tr><td>姓名:<b>{0} {1}</b></td></tr><tr><td>地址:{2} </td></tr>", HtmlText(FirstName), HtmlText(LastName), HtmlText(Address1)))
        If Not String.IsNullOrEmpty(Address2) Then
            stb.Append(String.Format("<tr><td>地址2:{0}</td></tr>", HtmlText(Address2)))
        End If
        stb.Append("<tr><td>邮政编码:" + HtmlText(Zip) + "</td></tr>")
        ' Lists Province first, then City and Area, whereas ToString puts City before Province.
        stb.Append(String.Format("<tr><td>地区:{0},{1},{2}</td></tr>", HtmlText(Province), HtmlText(City), HtmlText(Area)))
        ' This row is always emitted, and it holds an empty cell when both phone numbers are
        ' empty. Phone is followed by two spaces to separate it from the mobile number.
        stb.Append("<tr><td>")
        If Not String.IsNullOrEmpty(Phone) Then
            stb.Append(String.Format("电话:{0}  ", HtmlText(Phone)))
        End If
        If Not String.IsNullOrEmpty(MobilePhone) Then
            stb.Append(String.Format("手机:{0}", HtmlText(MobilePhone)))
        End If
        stb.Append("</td></tr>")
        stb.Append("</table>")

        Return stb.ToString
    End Function

    ''' <summary>
    ''' Replaces &amp; first, so the ampersands in entities added by the later replacements are not
    ''' encoded a second time; for example, a&lt;b&amp;c becomes a&amp;lt;b&amp;amp;c. Nothing
    ''' yields an empty string.
    ''' </summary>
    Private Shared Function HtmlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&#39;")
    End Function

End Class
End Namespace
