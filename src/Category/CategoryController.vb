' Manages product categories stored as a tree, where each row names its parent through
' CategoryFatherID and -1 is treated as the top level. Instance methods add, update and delete
' rows through stored procedures. Shared methods read the tree either straight from the database
' or from a DataTable that GetTreeTable keeps in the ASP.NET cache under "CategoryTable".
' GetCategoryName, GetCategoryFatherID, GetSubCategoryTable and GetNSubCatbyCategory all read that
' cached table, and nothing in this class removes the entry. GetCategoryDictionary builds full
' path names with one database call for each category visited.
Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Collections.Generic
Imports System.Text
Imports TeltaDex.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Web

Namespace Category
    Public Class CategoryController

        ''' <summary>
        ''' As with brands, the new key comes from Common.Globals.GetKeys, is sent as a string and
        ''' is returned; categoryInfo.CategoryID is not read. No parent check happens here, because
        ''' IsValidCategoryFatherID is a separate call.
        ''' </summary>
        Public Function AddCategory(ByVal categoryInfo As CategoryInfo) As Integer
            Dim db As Database = DatabaseFactory.CreateDatabase
            Dim spName As String
            spName = "nsf_Category_AddCategory"
            Dim cmd As DbCommand = db.GetStoredProcCommand(spName)
            Dim newKey As Integer = Common.Globals.GetKeys("CategoryID", "")
            db.AddInParameter(cmd, "@CategoryID", DbType.String, newKey.ToString)
            db.AddInParameter(cmd, "@CategoryName", DbType.String, categoryInfo.CategoryName)
            db.AddInParameter(cmd, "@CategoryFatherID", DbType.Int32, categoryInfo.CategoryFatherID)
            db.AddInParameter(cmd, "@Description", DbType.String, categoryInfo.Description)
            db.AddInParameter(cmd, "@ItemOrder", DbType.Int32, categoryInfo.ItemOrder)
            db.AddInParameter(cmd, "@ImagePath", DbType.String, categoryInfo.ImagePath)
            db.AddInParameter(cmd, "@IsValid", DbType.Boolean, categoryInfo.IsValid)
            db.AddInParameter(cmd, "@MetaDescription", DbType.String, categoryInfo.MetaDescription)
            db.AddInParameter(cmd, "@MetaKeywords", DbType.String, categoryInfo.MetaKeywords)
            db.ExecuteNonQuery(cmd)
            Return newKey
        End Function

        ''' <summary>
        ''' The id is sent as its decimal text, so 12 becomes "12".
        ''' </summary>
        Public Sub DeleteCategory(ByVal CategoryID As Integer)
            Dim db As Database = DatabaseFactory.CreateDatabase
            Dim spName As String
            spName = "nsf_Category_DeleteCategory"
            Dim cmd As DbCommand = db.GetStoredProcCommand(spName)
            db.AddInParameter(cmd, "@CategoryID", DbType.String, CategoryID.ToString)
            db.ExecuteNonQuery(cmd)
        End Sub

        ''' <summary>
        ''' Updates only the order and valid flag of one category, sending the id as text.
        ''' </summary>
        Public Sub UpdateCategoryQuick(ByVal categoryID As Integer, ByVal itemOrder As Integer, ByVal isValid As Boolean)
            Dim db As Database = DatabaseFactory.CreateDatabase
            Dim spName As String
            spName = "nsf_Category_UpdateCategoryQuick"
            Dim cmd As DbCommand = db.GetStoredProcCommand(spName)
            db.AddInParameter(cmd, "@CategoryID", DbType.String, categoryID.ToString)
            db.AddInParameter(cmd, "@ItemOrder", DbType.Int32, itemOrder)
            db.AddInParameter(cmd, "@IsValid", DbType.Boolean, isValid)
            db.ExecuteNonQuery(cmd)
        End Sub

        ''' <summary>
        ''' Sends every field of categoryInfo, including CategoryFatherID, and CategoryID selects
        ''' the row.
        ''' </summary>
        Public Sub UpdateCategory(ByVal categoryInfo As CategoryInfo)
            Dim db As Database = DatabaseFactory.CreateDatabase
            Dim spName As String
            spName = "nsf_Category_UpdateCategory"
            Dim cmd As DbCommand = db.GetStoredProcCommand(spName)
            db.AddInParameter(cmd, "@CategoryID", DbType.String, categoryInfo.CategoryID)
            db.AddInParameter(cmd, "@CategoryName", DbType.String, categoryInfo.CategoryName)
            db.AddInParameter(cmd, "@CategoryFatherID", DbType.Int32, categoryInfo.CategoryFatherID)
            db.AddInParameter(cmd, "@Description", DbType.String, categoryInfo.Description)
            db.AddInParameter(cmd, "@ItemOrder", DbType.Int32, categoryInfo.ItemOrder)
            db.AddInParameter(cmd, "@ImagePath", DbType.String, categoryInfo.ImagePath)
            db.AddInParameter(cmd, "@IsValid", DbType.Boolean, categoryInfo.IsValid)
            db.AddInParameter(cmd, "@MetaDescription", DbType.String, categoryInfo.MetaDescription)
            db.AddInParameter(cmd, "@MetaKeywords", DbType.String, categoryInfo.MetaKeywords)
            db.ExecuteNonQuery(cmd)
        End Sub

        ''' <summary>
        ''' Runs the single-category procedure for categoryID and returns False when any returned
        ''' row's CategoryID equals fatherCategoryID, otherwise True. For example, categoryID 5 with
        ''' fatherCategoryID 5 gives False, which rejects making a category its own parent, while 5
        ''' with 8 gives True. If no row comes back the result is also True.
        ''' </summary>
        Public Function IsValidCategoryFatherID(ByVal fatherCategoryID As Integer, ByVal categoryID As Integer) As Boolean
            Dim db As Database = DatabaseFactory.CreateDatabase
            Dim spName As String
            spName = "nsf_Category_GetCategory"
            Dim cmd As DbCommand = db.GetStoredProcCommand(spName)
            db.AddInParameter(cmd, "@CategoryID", DbType.String, categoryID)
            Using dr As IDataReader = db.ExecuteReader(cmd)
                Do While dr.Read()
                    If CInt(dr("CategoryID")) = fatherCategoryID Then Return False
                Loop
            End Using
            Return True
        End Function

#Region " Shared Members "

        Private Shared _Instance As CategoryController

        ''' <summary>
        ''' Creates the controller on first access and returns that same object afterwards.
        ''' </summary>
        Public Shared ReadOnly Property Instance() As CategoryController
            Get
                If IsNothing(_Instance) Then
                    _Instance = New CategoryController()
                End If
                Return _Instance
            End Get
        End Property

        Public Shared Function GetCategoryList() As DataSet
            ' Passes -2 to the overload; what that value selects is up to the procedure.
            Return GetCategoryList(-2)
        End Function

        ''' <summary>
        ''' Returns the procedure's whole result as a DataSet; GetTreeTable caches only its first
        ''' table.
        ''' </summary>
        Public Shared Function GetCategoryList(ByVal categoryFatherID As Integer) As DataSet
            Dim db As Database = DatabaseFactory.CreateDatabase
            Dim cmd As DbCommand = db.GetStoredProcCommand("nsf_Category_GetCategoryList")
            db.AddInParameter(cmd, "CategoryFatherID", DbType.Int32, categoryFatherID)
            Return db.ExecuteDataSet(cmd)
        End Function

        ''' <summary>
        ''' Builds the ids as ",3,7" and drops the leading comma to give "3,7". No rows gives "",
        ''' which keeps Substring away from an empty builder.
        ''' </summary>
        Public Shared Function GetCategoryChildList(ByVal categoryID As Integer) As String
            Dim db As Database = DatabaseFactory.CreateDatabase
            Dim cmd As DbCommand = db.GetStoredProcCommand("nsf_Category_GetCategoryChildList")
            db.AddInParameter(cmd, "@categoryID", DbType.Int32, categoryID)
            Dim strList As New StringBuilder

            Using dr As IDataReader = db.ExecuteReader(cmd)
                Do While dr.Read
                    strList.Append(String.Format(",{0}", dr("CategoryID").ToString))
                Loop
            End Using

            If strList.Length = 0 Then
                Return ""
            Else
                Return strList.ToString.Substring(1)
            End If
        End Function

        ''' <summary>
        ''' Starts the recursion at the top level -1 with an empty prefix and returns the filled
        ''' dictionary, keyed by category id, with "/"-joined path names as values.
        ''' </summary>
        Public Shared Function GetCategoryDictionary() As Dictionary(Of Integer, String)
            Dim d As New Dictionary(Of Integer, String)
            GetCategoryDictionary(d, -1, "")
            Return d
        End Function

        ''' <summary>
        ''' Returns the first row mapped by FillCategoryInfo, or Nothing when the procedure returns
        ''' no row.
        ''' </summary>
        Public Shared Function GetCategory(ByVal categoryID As Integer) As CategoryInfo
            Dim db As Database = DatabaseFactory.CreateDatabase
            Dim cmd As DbCommand = db.GetStoredProcCommand("nsf_Category_GetCategory")
            db.AddInParameter(cmd, "@CategoryID", DbType.Int32, categoryID)
            Using dr As IDataReader = db.ExecuteReader(cmd)
                Do While dr.Read()
                    Return FillCategoryInfo(dr)
                Loop
            End Using
            Return Nothing
        End Function

        ''' <summary>
        ''' Appends each returned ancestor name behind the prefix in strLI, in the procedure's row
        ''' order, and then removes only the first character. With names A and B the builder holds
        ''' the prefix before A and before B, and the result starts with "&gt; A".
        ''' </summary>
        Public Shared Function GetCategoryFullName(ByVal categoryID As Integer) As String
            Dim db As Database = DatabaseFactory.CreateDatabase
            Dim cmd As DbCommand = db.GetStoredProcCommand("nsf_Category_GetCategoryFatherList")
            db.AddInParameter(cmd, "@CategoryID", DbType.Int32, categoryID)
            Dim strList As New StringBuilder
            Dim strLI As String = "　> {0}"

            Using dr As IDataReader = db.ExecuteReader(cmd)
                Do While dr.Read
                    strList.Append(String.Format(strLI, dr("CategoryName")))
                Loop
            End Using

            Return strList.ToString.Substring(1)
        End Function

        ''' <summary>
        ''' The output always starts with a link to catID=-1, and for -1 nothing else is added.
        ''' Otherwise every ancestor row becomes a link, except the row whose id equals categoryID
        ''' when renderCurrentNodeAsLink is False; that row is appended as plain text after
        ''' "&amp;nbsp". For example, id 7 with False, and rows 3 then 7, gives the root link, a
        ''' link for 3 and then 7's name unlinked.
        ''' </summary>
        Public Shared Function GetCategoryMapPath(ByVal categoryID As Integer, _
                                                  ByVal renderCurrentNodeAsLink As Boolean) As String
            Dim CategoryInfo As New StringBuilder()
            CategoryInfo.Append(" <a href=Categories.aspx?catID=-1>主类别</a>")
            Dim nodeID As String
            Dim CategoryName As String
            If Not categoryID = -1 Then
                Dim db As Database = DatabaseFactory.CreateDatabase
                Dim cmd As DbCommand = db.GetStoredProcCommand("nsf_Category_GetCategoryFatherList")
                db.AddInParameter(cmd, "@CategoryID", DbType.Int32, categoryID)
                Dim li As String = " <a href=Categories.aspx?catID={0}>{1}</a>"
                Using dr As IDataReader = db.ExecuteReader(cmd)
                    Do While dr.Read()
                        ' nodeID is kept as text for the link and converted with CInt only for the
                        ' comparison.
                        nodeID = dr("CategoryID")
                        CategoryName = dr("CategoryName")
                        If CInt(nodeID) = categoryID AndAlso Not renderCurrentNodeAsLink Then
                            CategoryInfo.Append("&nbsp" & CategoryName)
                        Else
                            CategoryInfo.Append(String.Format(li, nodeID, CategoryName))
                        End If
                    Loop
                End Using
            End If
            Return CategoryInfo.ToString()
        End Function

        Public Shared Function GetNProductbyCategory(ByVal categoryId As Integer) As Integer
            Dim db As Database = DatabaseFactory.CreateDatabase
            Dim cmd As DbCommand = db.GetStoredProcCommand("nsf_Category_GetNProductbyCategory")
            db.AddInParameter(cmd, "@CategoryID", DbType.Int32, categoryId)
            ' The scalar is an Object and is converted implicitly to Integer on return.
            Return db.ExecuteScalar(cmd)
        End Function

        ''' <summary>
        ''' Counts the rows of the copied child table, so an id with no children gives 0.
        ''' </summary>
        Public Shared Function GetNSubCatbyCategory(ByVal categoryFatherID As Integer) As Integer
            Using tb As DataTable = GetSubCategoryTable(categoryFatherID)
                If Not IsNothing(tb) Then
                    Return tb.Rows.Count
                End If
            End Using
            Return 0
        End Function

        ''' <summary>
        ''' On a cache miss the method loads GetCategoryList() and inserts its first table with no
        ''' dependency or expiration argument, then returns it; later calls return the cached table.
        ''' Because of this, changes written through this controller show up here only after the
        ''' entry is gone.
        ''' </summary>
        Public Shared Function GetTreeTable() As DataTable
            Using dt As DataTable = HttpContext.Current.Cache("CategoryTable")
                If IsNothing(dt) Then
                    Using dataTB As DataTable = GetCategoryList.Tables(0)
                        HttpContext.Current.Cache.Insert("CategoryTable", dataTB)
                        Return dataTB
                    End Using
                Else
                    Return dt
                End If
            End Using
        End Function

        Public Shared Function GetCategoryName(ByVal categoryID As Integer) As String
            Using dataTB As DataTable = GetTreeTable()
                ' An id that is not in the cached table gives "".
                Dim rows() As DataRow = dataTB.Select(String.Format("[CategoryID]={0}", categoryID.ToString))
                If rows.Length > 0 Then
                    Return rows(0)("CategoryName")
                End If
                Return ""
            End Using
        End Function

        ''' <summary>
        ''' For -1 the method returns -1. An id missing from the cached table gives 0; otherwise the
        ''' row's CategoryFatherID is returned, so a category 7 under 3 gives 3.
        ''' </summary>
        Public Shared Function GetCategoryFatherID(ByVal categoryID As Integer) As Integer
            If categoryID = -1 Then
                Return -1
            Else
                Using dataTB As DataTable = GetTreeTable()
                    Dim rows() As DataRow = dataTB.Select(String.Format("[CategoryID]={0}", categoryID.ToString))
                    If rows.Length > 0 Then
                        Return rows(0)("CategoryFatherID")
                    End If
                    Return 0
                End Using
            End If
        End Function

        ''' <summary>
        ''' Select returns rows that still belong to the cached table, so they are copied with
        ''' ImportRow into a Clone, which has the same columns but no rows. Callers get a separate
        ''' table holding only the children of categoryFatherID, and no match gives an empty table.
        ''' </summary>
        Public Shared Function GetSubCategoryTable(ByVal categoryFatherID As Integer) As DataTable
            Using dataTB As DataTable = GetTreeTable()
                Dim rows() As DataRow = dataTB.Select(String.Format("[CategoryFatherID]={0}", categoryFatherID.ToString))
                Using dt As DataTable = dataTB.Clone()
                    For i As Integer = 0 To rows.Length - 1
                        dt.ImportRow(rows(i))
                    Next
                    Return dt
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Reads the children of categoryFatherID and, for each one, adds its id and path name and
        ''' then recurses into that child before reading the next row. The result is depth-first,
        ''' and each level's reader stays open while the deeper levels run. For example, A(1) with
        ''' child B(4) gives 1 mapped to "A" and 4 mapped to "A/B". Dictionary.Add throws if the
        ''' same id is met twice.
        ''' </summary>
        Private Shared Sub GetCategoryDictionary(ByRef cDictionary As Dictionary(Of Integer, String), ByVal categoryFatherID As Integer, _
        Optional ByVal categoryFatherName As String = Nothing)
            Dim db As Database = DatabaseFactory.CreateDatabase
            Dim spName As String
            spName = "nsf_Category_GetCategoryList"
            Dim cmd As DbCommand = db.GetStoredProcCommand(spName)
            db.AddInParameter(cmd, "CategoryFatherID", DbType.Int32, categoryFatherID)
            Using dr As IDataReader = db.ExecuteReader(cmd)
                Do While dr.Read
                    Dim categoryName As String = String.Empty
                    If Not categoryFatherID = -1 Then
                        categoryName = categoryFatherName & "/" & dr("CategoryName")
                    Else
                        categoryName = dr("CategoryName")
                    End If
                    Dim categoryId As Integer = dr("categoryID")
                    cDictionary.Add(categoryId, categoryName)
                    GetCategoryDictionary(cDictionary, categoryId, categoryName)
                Loop
            End Using
        End Sub

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Maps the current row by column name with implicit conversions. The reader must be
        ''' positioned by Read, and each column must hold a non-null value that converts to its
        ''' property type.
        ''' </summary>
        Private Shared Function FillCategoryInfo(ByVal dr As IDataReader) As CategoryInfo
            Dim info As New CategoryInfo()
            info.CategoryID = dr("CategoryID")
            info.CategoryFatherID = dr("CategoryFatherID")
            info.CategoryName = dr("CategoryName")
            info.ImagePath = dr("ImagePath")
            info.IsValid = dr("IsValid")
            info.ItemOrder = dr("ItemOrder")
            info.MetaDescription = dr("MetaDescription")
            info.MetaKeywords = dr("MetaKeywords")
            info.Description = dr("Description")
            Return info
        End Function

#End Region

    End Class
End Namespace
