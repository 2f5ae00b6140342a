Imports TeltaDex.Library
Imports System.Xml
Imports System.Reflection
Imports System.Web
Imports System.Configuration

Namespace Global.TeltaDex.Common
''' <summary>
''' Settings map one-to-one onto this class's public properties by name, both when read from the XML
''' file and when written back.
''' </summary>
Public Class ShopSetting

#Region " Singleton Instance "

    Private Shared _Instance As ShopSetting

    ''' <summary>
    ''' The first call builds and loads the shared object, and later calls return that same object.
    ''' Setter changes are seen by every caller but reach the file only through Save.
    ''' </summary>
    Public Shared ReadOnly Property Instance() As ShopSetting
        Get
            SyncLock GetType(ShopSetting)
                If IsNothing(ShopSetting._Instance) Then
                    ShopSetting._Instance = New ShopSetting()
                End If
            End SyncLock

            Return ShopSetting._Instance
        End Get
    End Property

    ''' <summary>
    ''' The constructor is public, so New ShopSetting() reads the file again into a separate copy
    ''' that is not shared through Instance.
    ''' </summary>
    Public Sub New()
        Me.Load()
    End Sub

#End Region

#Region " Private members "

    '鎴愬憳
    Private _ShopName As String
    Private _CompanyName As String
    Private _WebSiteURL As String
    Private _WebsiteTitle As String
    Private _LinkPerson As String
    Private _Telphone As String
    Private _MobilePhone As String
    Private _Email As String
    Private _PostCode As String
    Private _Address As String


    '鐧惧ケ鎿嶄綔
    Private _SpecialPrice_Display As Integer
    Private _FeatureProduct_Display As Integer
    Private _Product_Search_Results_Per_Page_Display As Integer
    Private _HotSale_Display As Integer
    Private _NewProduct_Display As Integer
    Private _ThumbnailImage_Width As Integer
    Private _ThumbnailImage_Height As Integer
    Private _LargeImage_Width As Integer
    Private _LargeImage_Height As Integer
    Private _ThumbnailImage_Default As String
    Private _LargeImage_Default As String

    'SEO淇℃伅
    Private _META_DESCRIPTION As String
    Private _META_KEYWORDS As String


#End Region

#Region " Properties "

#Region "    01 --  瀹㈡埛鍩烘湰璧勬枡"

    Public Property ShopName() As String
        Get
            Return Me._ShopName
        End Get
        Set(ByVal value As String)
            Me._ShopName = value
        End Set
    End Property

    Public Property CompanyName() As String
        Get
            Return Me._CompanyName
        End Get
        Set(ByVal value As String)
            Me._CompanyName = value
        End Set
    End Property

    Public Property WebSiteURL() As String
        Get
            Return Me._WebSiteURL
        End Get
        Set(ByVal value As String)
            Me._WebSiteURL = value
        End Set
    End Property

    Public Property WebsiteTitle() As String
        Get
            Return Me._WebsiteTitle
        End Get
        Set(ByVal value As String)
            Me._WebsiteTitle = value
        End Set
    End Property

    Public Property LinkPerson() As String
        Get
            Return Me._LinkPerson
        End Get
        Set(ByVal value As String)
            Me._LinkPerson = value
        End Set
    End Property

    Public Property Telphone() As String
        Get
            Return Me._Telphone
        End Get
        Set(ByVal value As String)
            Me._Telphone = value
        End Set
    End Property

    Public Property MobilePhone() As String
        Get
            Return Me._MobilePhone
        End Get
        Set(ByVal value As String)
            Me._MobilePhone = value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return Me._Email
        End Get
        Set(ByVal value As String)
            Me._Email = value
        End Set
    End Property

    Public Property PostCode() As String
        Get
            Return Me._PostCode
        End Get
        Set(ByVal value As String)
            Me._PostCode = value
        End Set
    End Property

    Public Property Address() As String
        Get
            Return Me._Address
        End Get
        Set(ByVal value As String)
            Me._Address = value
        End Set
    End Property

    Public Property SpecialPrice_Display() As Integer
        Get
            Return Me._SpecialPrice_Display
        End Get
        Set(ByVal value As Integer)
            Me._SpecialPrice_Display = value
        End Set
    End Property

    Public Property FeatureProduct_Display() As Integer
        Get
            Return Me._FeatureProduct_Display
        End Get
        Set(ByVal value As Integer)
            Me._FeatureProduct_Display = value
        End Set
    End Property

    Public Property Product_Search_Results_Per_Page_Display() As Integer
        Get
            Return Me._Product_Search_Results_Per_Page_Display
        End Get
        Set(ByVal value As Integer)
            Me._Product_Search_Results_Per_Page_Display = value
        End Set
    End Property

    Public Property HotSale_Display() As Integer
        Get
            Return Me._HotSale_Display
        End Get
        Set(ByVal value As Integer)
            Me._HotSale_Display = value
        End Set
    End Property

    Public Property NewProduct_Display() As Integer
        Get
            Return Me._NewProduct_Display
        End Get
        Set(ByVal value As Integer)
            Me._NewProduct_Display = value
        End Set
    End Property

    Public Property ThumbnailImage_Width() As Integer
        Get
            Return Me._ThumbnailImage_Width
        End Get
        Set(ByVal value As Integer)
            Me._ThumbnailImage_Width = value
        End Set
    End Property

    Public Property ThumbnailImage_Height() As Integer
        Get
            Return Me._ThumbnailImage_Height
        End Get
        Set(ByVal value As Integer)
            Me._ThumbnailImage_Height = value
        End Set
    End Property

    Public Property LargeImage_Width() As Integer
        Get
            Return Me._LargeImage_Width
        End Get
        Set(ByVal value As Integer)
            Me._LargeImage_Width = value
        End Set
    End Property

    Public Property LargeImage_Height() As Integer
        Get
            Return Me._LargeImage_Height
        End Get
        Set(ByVal value As Integer)
            Me._LargeImage_Height = value
        End Set
    End Property

    Public Property ThumbnailImage_Default() As String
        Get
            Return Me._ThumbnailImage_Default
        End Get
        Set(ByVal value As String)
            Me._ThumbnailImage_Default = value
        End Set
    End Property

    Public Property LargeImage_Default() As String
        Get
            Return Me._LargeImage_Default
        End Get
        Set(ByVal value As String)
            Me._LargeImage_Default = value
        End Set
    End Property

    Public Property META_DESCRIPTION() As String
        Get
            Return Me._META_DESCRIPTION
        End Get
        Set(ByVal value As String)
            Me._META_DESCRIPTION = value
        End Set
    End Property

    Public Property META_KEYWORDS() As String
        Get
            Return Me._META_KEYWORDS
        End Get
        Set(ByVal value As String)
            Me._META_KEYWORDS = value
        End Set
    End Property

#End Region

#End Region

#Region " Private methods "

    Private Sub Load()

        ' This needs HttpContext.Current, so the first load has to happen during a web request.
        ' The AppSettings key "SettingsFile" gives a virtual path that MapPath turns into a disk
        ' path.
        Dim filePath As String = HttpContext.Current.Server.MapPath(ConfigurationManager.AppSettings.Item("SettingsFile"))
        Dim myType As Type = Me.GetType()
        'XML鏂囨。瀵硅薄
        Dim xmlDoc As New XmlDocument()
        ' With no resolver, DTDs or entities the file refers to elsewhere are not fetched during
        ' the load.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.Load(filePath)

        'Iterate through all elements in the settings file that are children of the <settings> node
        '杩唬blogsettings.xml涓俊鎭猍setting>鐨勫瓙鑺傜偣
        Dim xn As XmlNode
        ' The root element must be named exactly "settings"; otherwise SelectSingleNode returns
        ' Nothing and this line throws.
        Dim nodes As IEnumerator = xmlDoc.SelectSingleNode("settings").ChildNodes.GetEnumerator()
        While nodes.MoveNext()
            xn = CType(nodes.Current, XmlNode)
            Dim name As String = xn.Name
            Dim value As String = xn.InnerText

            'Check whether current node is a property of the ShopSetting class
            '妫€鏌ュ綋鍓嶈妭鐐规槸鍚︽槸BlogSettings绫荤殑涓€涓睘鎬?
            Dim propInfo As PropertyInfo
            Dim i As Integer = 0
            While i < myType.GetProperties().Length
                propInfo = myType.GetProperties()(i)

                'Found a match
                '鎵惧埌鍖归厤椤?
                If propInfo.Name.Equals(name, StringComparison.OrdinalIgnoreCase) Then
                    '璁剧疆瀵硅薄灞炴€у€?
                    Select Case (propInfo.PropertyType.ToString())

                        Case "System.String"
                            propInfo.SetValue(Me, value, Nothing)
                            ' Exit While leaves only the property scan, so the next element is
                            ' read next.
                            Exit While
                        Case "System.Int32"
                            ' Empty or non-numeric text throws here and aborts the whole load.
                            propInfo.SetValue(Me, Int32.Parse(value), Nothing)
                            Exit While
                        Case "System.DateTime"
                            propInfo.SetValue(Me, DateTime.Parse(value), Nothing)
                            Exit While
                        Case "System.Double"
                            propInfo.SetValue(Me, Double.Parse(value), Nothing)
                            Exit While
                        Case "System.Int64"
                            propInfo.SetValue(Me, Int64.Parse(value), Nothing)
                            Exit While
                        Case "System.Boolean"
                            propInfo.SetValue(Me, Boolean.Parse(value), Nothing)
                            Exit While
                        Case Else
                            ' Reaching this branch means the file has an element named like a
                            ' property of an unsupported type, for example an "instance" element
                            ' matching the Instance property; loading then fails instead of
                            ' skipping it.
                            Throw New InvalidCastException("The BlogSettings does not allow properties of type '" & propInfo.PropertyType.ToString() & "'")
                    End Select
                End If
                i = i + 1
            End While
        End While
    End Sub

#End Region

#Region " Public methods "

    ''' <summary>
    ''' This writes every public property except Instance as an indented &lt;settings&gt; child,
    ''' named with the property's own casing.
    ''' </summary>
    Public Sub Save()

        Dim filePath As String = HttpContext.Current.Server.MapPath(ConfigurationManager.AppSettings.Item("SettingsFile"))
        Dim myType As Type = Me.GetType()

        Dim settings As New XmlWriterSettings()
        settings.Indent = True

        ' XmlWriter.Create replaces the existing file. Only public properties are written, so an
        ' element the file held with no matching property is lost on save.
        Using writer As XmlWriter = XmlWriter.Create(filePath, settings)

            writer.WriteStartElement("settings")
            Dim i As Integer = 0
            While i < myType.GetProperties().Length
                Dim propInfo As PropertyInfo = myType.GetProperties()(i)

                'Do not write out the Instance property
                If propInfo.Name <> "Instance" Then
                    Dim propValue As Object = propInfo.GetValue(Me, Nothing)
                    ' A string property still holding Nothing is written as an empty element. It
                    ' reads back as "" rather than Nothing.
                    If propValue Is Nothing Then
                        writer.WriteElementString(propInfo.Name, String.Empty)
                    Else
                        writer.WriteElementString(propInfo.Name, propValue.ToString())
                    End If
                End If
                i = i + 1
            End While
            writer.WriteEndElement()
        End Using
    End Sub

#End Region

End Class
End Namespace
