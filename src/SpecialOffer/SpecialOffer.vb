' Reads and writes special offers and their product, bonus-price and amount rows through stored
' procedures, using an Enterprise Library Database object created fresh inside each database
' method. Each such method builds a stored-procedure command and binds its inputs as typed
' parameters. It then either executes the command or maps each result row into an Info object
' through the private Fill helpers in the View region. The GetSpecialOfferList overloads all
' funnel into the (whereString, top) version. GetAvailableSpecialOfferString returns comma-joined
' offer IDs in the form the String() overload of GetSpecialOfferList splits back into a list. The
' controller keeps no state between calls, so its methods can be called in any order.
Imports System.Text
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TeltaDex.Common

Namespace SpecialOffer
    ''' <summary>
    ''' Has no fields: the instance methods use no instance state, so any new instance behaves the
    ''' same as any other.
    ''' </summary>
    Public Class SpecialOfferController

        ''' <summary>
        ''' Returns the single scalar the procedure yields, converted with CInt. A query that
        ''' produces no row gives Nothing, which CInt turns into 0, while a database NULL makes the
        ''' conversion throw.
        ''' </summary>
        Public Function GetGetNSpecialOffer() As Integer
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_SpecialOffer_GetNSpecialOffer")
            Return CInt(db.ExecuteScalar(dbCommand))
        End Function
        Public Function CreateSpecialOffer(ByVal title As String) As Integer
            ' The new ID comes from Globals.GetKeys before the insert, and that same value is sent
            ' as @OfferID and returned, so the caller gets the key without reading it back from
            ' the database.
            Dim iOfferID As Integer = Globals.GetKeys("OfferID", "")
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_SpecialOffer_AddSpecialOffer")
            db.AddInParameter(dbCommand, "@OfferID", DbType.Int32, iOfferID)
            db.AddInParameter(dbCommand, "@Title", DbType.String, title)
            db.ExecuteNonQuery(dbCommand)
            Return iOfferID

        End Function
        ''' <summary>
        ''' Returns the offer built from the first row only: the Return inside the loop leaves at
        ''' once, and the Using still disposes the reader. With no row the loop never runs and the
        ''' result is Nothing, so callers must check for it.
        ''' </summary>
        Public Shared Function GetSpecialOffer(ByVal offerID As Integer) As SpecialOfferInfo
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_SpecialOffer_GetSpecialOffer")
            db.AddInParameter(dbCommand, "@OfferID", DbType.Int32, offerID)
            Using dr As IDataReader = db.ExecuteReader(dbCommand)
                While dr.Read
                    Return FillSpecialOfferInfo(dr)
                End While
                Return Nothing
            End Using
        End Function


        ''' <summary>
        ''' An empty filter and a top of 0 make the core overload leave both optional parameters
        ''' off, so the procedure runs with neither a filter nor a limit.
        ''' </summary>
        Public Shared Function GetSpecialOfferList() As List(Of SpecialOfferInfo)
            Return GetSpecialOfferList("", 0)
        End Function

        Public Shared Function GetSpecialOfferList(ByVal IsOnlyAvailable As Boolean) As List(Of SpecialOfferInfo)
            ' The enum is cast to Integer before formatting, so the filter text holds the member's
            ' number rather than its name.
            Dim str As String = String.Format("Status={0}", CInt(SpecialOfferStatus.Available).ToString)
            Return GetSpecialOfferList(str, 0)
        End Function
        ''' <summary>
        '''   获取优惠列表
        ''' </summary>
        Public Shared Function GetSpecialOfferList(ByVal IsOnlyAvailable As Boolean, ByVal top As Integer) As List(Of SpecialOfferInfo)
            ' Builds the same Available-status filter as the one-argument overload and passes top
            ' through as the row limit.
            Dim str As String = String.Format("Status={0}", CInt(SpecialOfferStatus.Available).ToString)
            Return GetSpecialOfferList(str, top)
        End Function


        ''' <summary>
        '''   获取优惠集合 数组型新
        ''' </summary>
        Public Shared Function GetSpecialOfferList(ByVal offerIDStringArray As String()) As List(Of SpecialOfferInfo)
            ' Collects distinct numeric tokens from every comma-separated entry. Empty entries are
            ' skipped and tokens that fail Integer.TryParse are dropped, but each kept value is
            ' the token text as written, not the parsed number.
            Dim offerIDs As New ArrayList
            For Each offerIDString As String In offerIDStringArray
                If offerIDString.Length > 0 Then
                    Dim idList As String() = offerIDString.Split(","c)
                    For Each param As String In idList
                        Dim parsedID As Integer
                        ' Duplicates are tested on the string, so the first occurrence wins and
                        ' the order of first appearance is kept. Example: {"3,5", "", "5,x"} keeps
                        ' 3 and 5, because x fails parsing and the second 5 is already present.
                        If Integer.TryParse(param, parsedID) AndAlso Not offerIDs.Contains(param) Then offerIDs.Add(param)
                    Next
                End If
            Next

            ' Each ID is prefixed with a comma, and the first comma is cut off below, giving a
            ' plain list such as 3,5.
            Dim offerIDText As New StringBuilder
            For Each strMember As String In offerIDs
                offerIDText.Append(String.Format(",{0}", strMember))
            Next
            ' When no valid ID was found, the method returns Nothing rather than an empty list,
            ' and the database is not queried.
            If offerIDText.Length = 0 Then Return Nothing
            ' For the example above this builds OfferID IN (3,5), which is sent as the filter with
            ' no row limit.
            Dim whereText As String = String.Format("OfferID IN ({0})", offerIDText.ToString.Substring(1))
            Return GetSpecialOfferList(whereText, 0)

        End Function
        ''' <summary>
        '''   获取优惠集合
        ''' </summary>
        Public Shared Function GetSpecialOfferList(ByVal whereString As String, ByVal top As Integer) As List(Of SpecialOfferInfo)
            ' This is the core list query that every other overload calls. whereString is passed
            ' through as text for the procedure to apply, and both inputs are optional.
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_SpecialOffer_GetSpecialOfferList")
            ' An empty filter, or a top of zero or less, leaves that parameter off the command
            ' entirely.
            If whereString.Length > 0 Then db.AddInParameter(dbCommand, "@WhereString", DbType.String, whereString)
            If top > 0 Then db.AddInParameter(dbCommand, "@Top", DbType.Int32, top)
            Dim SOCollection As New List(Of SpecialOfferInfo)
            ' The Using closes the reader even if a Fill helper throws partway through the loop.
            Using dr As IDataReader = db.ExecuteReader(dbCommand)
                While dr.Read()
                    SOCollection.Add(FillSpecialOfferInfo(dr))
                End While
            End Using
            ' Returns an empty list, not Nothing, when no row matches.
            Return SOCollection
        End Function
        ''' <summary>
        ''' 更新优惠的条件和奖励
        ''' </summary>
        ''' <param name="offerID">优惠ID</param>
        ''' <param name="conditionType">条件类型</param>
        ''' <param name="BonusType">奖励类型</param>
        Public Sub UpdateSpecailOfferType(ByVal offerID As Integer, ByVal conditionType As Integer, ByVal BonusType As Integer)
            ' Sends both type codes in one call; the string-keyed overload below sets only one of
            ' them.
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_SpecialOffer_UpdateSpecialType")
            db.AddInParameter(dbCommand, "@OfferID", DbType.Int32, offerID)
            db.AddInParameter(dbCommand, "@ConditionType", DbType.Int32, conditionType)
            db.AddInParameter(dbCommand, "@BonusType", DbType.Int32, BonusType)
            db.ExecuteNonQuery(dbCommand)
        End Sub
        Public Sub UpdateSpecailOfferType(ByVal offerID As Integer, ByVal Type As String, ByVal TypeValue As Integer)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_SpecialOffer_UpdateSpecialType")
            db.AddInParameter(dbCommand, "@OfferID", DbType.Int32, offerID)
            ' The match ignores case, so "c" or "C" sets @ConditionType, and any other text sets
            ' @BonusType. Only one type parameter is bound per call: for example, (7, "c", 2)
            ' sends @OfferID=7 and @ConditionType=2.
            If Type.ToUpper = "C" Then
                db.AddInParameter(dbCommand, "@ConditionType", DbType.Int32, TypeValue)
            Else
                db.AddInParameter(dbCommand, "@BonusType", DbType.Int32, TypeValue)
            End If
            db.ExecuteNonQuery(dbCommand)
        End Sub
        ''' <summary>
        ''' Sends only the offer ID; the procedure alone decides what the status becomes.
        ''' </summary>
        Public Sub UpdateSpecialStatus(ByVal offerID As Integer)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_SpecialOffer_UpdateSpecialStatus")
            db.AddInParameter(dbCommand, "@OfferID", DbType.Int32, offerID)
            db.ExecuteNonQuery(dbCommand)
        End Sub
        ''' <summary>
        ''' 更新优惠的Promo
        ''' </summary>
        ''' <param name="offerID"></param>
        ''' <param name="ShortPromoImage"></param>
        ''' <param name="ShortPromoText"></param>
        ''' <param name="DetailedPromo"></param>
        Public Sub UpdateSpecialOfferPromo(ByVal offerID As Integer, ByVal ShortPromoImage As String, _
          ByVal ShortPromoText As String, ByVal DetailedPromo As String)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_SpecialOffer_UpdateSpecialOfferPromo")
            db.AddInParameter(dbCommand, "@OfferID", DbType.Int32, offerID)
            ' The texts are bound as parameters and sent as typed.
            db.AddInParameter(dbCommand, "@ShortPromoImage", DbType.String, ShortPromoImage)
            db.AddInParameter(dbCommand, "@ShortPromoText", DbType.String, ShortPromoText)
            db.AddInParameter(dbCommand, "@DetailedPromo", DbType.String, DetailedPromo)
            db.ExecuteNonQuery(dbCommand)
        End Sub
        ''' <summary>
        ''' 更新优惠
        ''' </summary>
        ''' <param name="offerID"></param>
        ''' <param name="isValid"></param>
        ''' <param name="title"></param>
        ''' <param name="isDisplayShortPromo"></param>
        ''' <param name="startDate"></param>
        ''' <param name="endDate"></param>
        Public Sub UpdateSpecialOffer(ByVal offerID As Integer, ByVal isValid As Boolean, _
          ByVal title As String, ByVal isDisplayShortPromo As String, ByVal startDate As Date, ByVal endDate As Date)
            ' Updates the offer's main fields in one procedure call, with both dates optional.
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_SpecialOffer_UpdateSpecialOffer")
            db.AddInParameter(dbCommand, "@OfferID", DbType.Int32, offerID)
            db.AddInParameter(dbCommand, "@IsValid", DbType.Boolean, isValid)
            ' The title is sent as typed, as CreateSpecialOffer sends it.
            db.AddInParameter(dbCommand, "@Title", DbType.String, title)
            db.AddInParameter(dbCommand, "@IsDisplayShortPromo", DbType.Boolean, isDisplayShortPromo)
            ' Date.MinValue, the value of an unset Date, stands for no date here. The parameter is
            ' then left off, so the procedure runs without it.
            If Date.Compare(startDate, Date.MinValue) <> 0 Then db.AddInParameter(dbCommand, "@StartDate", DbType.Date, startDate)
            If Date.Compare(endDate, Date.MinValue) <> 0 Then db.AddInParameter(dbCommand, "@EndDate", DbType.Date, endDate)
            db.ExecuteNonQuery(dbCommand)
        End Sub

        ''' <summary>
        ''' Rows are selected by offer ID together with the Type text and Type2 code. The result is
        ''' an empty list, never Nothing, when nothing matches.
        ''' </summary>
        Public Shared Function GetSpecialOfferProductsList(ByVal offerID As Integer, ByVal type As String, ByVal type2 As Integer) As List(Of SpecialOfferProductsInfo)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_SpecialOffer_GetSpecialOfferProductsList")
            db.AddInParameter(dbCommand, "@OfferID", DbType.Int32, offerID)
            db.AddInParameter(dbCommand, "@Type", DbType.String, type)
            db.AddInParameter(dbCommand, "@Type2", DbType.Int32, type2)
            Dim list As New List(Of SpecialOfferProductsInfo)
            Using dr As IDataReader = db.ExecuteReader(dbCommand)
                While dr.Read
                    list.Add(FillSpecialOfferProductsInfo(dr))
                End While
                Return list
            End Using

        End Function
        ''' <summary>
        ''' Binds the same six fields as AddSpecialOfferProducts, so both procedures receive an
        ''' identical parameter set built from one SpecialOfferProductsInfo.
        ''' </summary>
        Public Sub UpdateSpecailOfferProducts(ByVal product As SpecialOfferProductsInfo)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_SpecialOffer_UpdateSpecialOfferProducts")
            db.AddInParameter(dbCommand, "@OfferID", DbType.Int32, product.OfferID)
            db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, product.ProductID)
            db.AddInParameter(dbCommand, "@CategoryID", DbType.Int32, product.CategoryID)
            db.AddInParameter(dbCommand, "@Type", DbType.String, product.Type)
            db.AddInParameter(dbCommand, "@Quantity", DbType.Int32, product.Quantity)
            db.AddInParameter(dbCommand, "@Type2", DbType.Int32, product.Type2)
            db.ExecuteNonQuery(dbCommand)
        End Sub

        ''' <summary>
        ''' Identifies the row by offer, product, category, Type and Type2, which are the same
        ''' values the add and update methods send, minus Quantity.
        ''' </summary>
        Public Sub DeleteSpecialOfferProducts(ByVal offerID As Integer, ByVal productID As Integer, ByVal categoryID As Integer, ByVal type As String, ByVal type2 As Integer)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_SpecialOffer_DeleteSpecialOfferProducts")
            db.AddInParameter(dbCommand, "@OfferID", DbType.Int32, offerID)
            db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, productID)
            db.AddInParameter(dbCommand, "@CategoryID", DbType.Int32, categoryID)
            db.AddInParameter(dbCommand, "@Type", DbType.String, type)
            db.AddInParameter(dbCommand, "@Type2", DbType.Int32, type2)
            db.ExecuteNonQuery(dbCommand)
        End Sub

        Public Sub AddSpecialOfferProducts(ByVal product As SpecialOfferProductsInfo)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_SpecialOffer_AddSpecialOffersProducts")
            db.AddInParameter(dbCommand, "@OfferID", DbType.Int32, product.OfferID)
            db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, product.ProductID)
            db.AddInParameter(dbCommand, "@CategoryID", DbType.Int32, product.CategoryID)
            db.AddInParameter(dbCommand, "@Type", DbType.String, product.Type)
            db.AddInParameter(dbCommand, "@Quantity", DbType.Int32, product.Quantity)
            db.AddInParameter(dbCommand, "@Type2", DbType.Int32, product.Type2)
            db.ExecuteNonQuery(dbCommand)
        End Sub
        ''' <summary>
        ''' 获取奖励商品集合
        ''' </summary>
        ''' <param name="offerID">优惠ID</param>
        Public Function GetSpecialOfferBonusPriceList(ByVal offerID As Integer) As List(Of SpecialOfferBonusPriceInfo)
            ' Each row is mapped through FillSpecialOfferBonusPrice. That mapper also carries the
            ' product name and price columns, which the add and update methods do not send.
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_SpecialOffer_GetSpecailOffersBonusPriceList")
            db.AddInParameter(dbCommand, "@OfferID", DbType.Int32, offerID)
            Dim list As New List(Of SpecialOfferBonusPriceInfo)
            Using dr As IDataReader = db.ExecuteReader(dbCommand)
                While dr.Read
                    list.Add(FillSpecialOfferBonusPrice(dr))
                End While
                Return list
            End Using
        End Function

        ''' <summary>
        ''' Binds offer ID, product ID, bonus type and adjusted price, the same four values
        ''' AddSpecailOffersBonusPrice sends.
        ''' </summary>
        Public Sub UpdateSpecailOffersBonusPrice(ByVal product As SpecialOfferBonusPriceInfo)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_SpecialOffer_UpdateSpecailOffersBonusPrice")
            db.AddInParameter(dbCommand, "@OfferID", DbType.Int32, product.OfferID)
            db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, product.ProductID)
            db.AddInParameter(dbCommand, "@BounsType", DbType.Int32, product.BounsType)
            db.AddInParameter(dbCommand, "@AdjustPrice", DbType.Decimal, product.AdjustPrice)
            db.ExecuteNonQuery(dbCommand)
        End Sub
        ''' <summary>
        ''' Removes one bonus-price row, picked by offer ID and product ID only.
        ''' </summary>
        Public Sub DeleteSpecailOffersBonusPrice(ByVal offerID As Integer, ByVal productID As Integer)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_SpecialOffer_DeleteSpecailOffersBonusPrice")
            db.AddInParameter(dbCommand, "@OfferID", DbType.Int32, offerID)
            db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, productID)
            db.ExecuteNonQuery(dbCommand)
        End Sub
        ''' <summary>
        ''' Deletes by offer ID alone in a single procedure call.
        ''' </summary>
        Public Sub DeleteSpecialOffer(ByVal offerID As Integer)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_SpecialOffer_DeleteSpecialOffer")
            db.AddInParameter(dbCommand, "@OfferID", DbType.Int32, offerID)
            db.ExecuteNonQuery(dbCommand)
        End Sub
        Public Sub AddSpecailOffersBonusPrice(ByVal product As SpecialOfferBonusPriceInfo)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_SpecialOffer_AddSpecailOffersBonusPrice")
            db.AddInParameter(dbCommand, "@OfferID", DbType.Int32, product.OfferID)
            db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, product.ProductID)
            db.AddInParameter(dbCommand, "@BounsType", DbType.Int32, product.BounsType)
            db.AddInParameter(dbCommand, "@AdjustPrice", DbType.Decimal, product.AdjustPrice)
            db.ExecuteNonQuery(dbCommand)
        End Sub
        ''' <summary>
        ''' Like GetSpecialOffer, returns the first matching row, or Nothing when the procedure
        ''' yields none. The lookup keys are offer ID, Type and Type2.
        ''' </summary>
        Public Function GetSpecialOfferAmount(ByVal offerID As Integer, ByVal type As String, ByVal type2 As Integer) As SpecialOfferAmountInfo
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_SpecialOffer_GetSpecialOffersAmount")
            db.AddInParameter(dbCommand, "@OfferID", DbType.Int32, offerID)
            db.AddInParameter(dbCommand, "@Type", DbType.String, type)
            db.AddInParameter(dbCommand, "@Type2", DbType.Int32, type2)
            Using dr As IDataReader = db.ExecuteReader(dbCommand)
                While dr.Read
                    Return FillSpecialOfferAmount(dr)
                End While
                Return Nothing
            End Using
        End Function


        ''' <summary>
        ''' Writes all seven amount fields through the add procedure. Type and Type2 tie the row to
        ''' the same keys GetSpecialOfferAmount reads by.
        ''' </summary>
        Public Sub SaveSpecailOffersAmount(ByVal Amount As SpecialOfferAmountInfo)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_SpecialOffer_AddSpecialOffersAmount")
            db.AddInParameter(dbCommand, "@OfferID", DbType.Int32, Amount.OfferID)
            db.AddInParameter(dbCommand, "@MinAmount", DbType.Currency, Amount.MinAmount)
            db.AddInParameter(dbCommand, "@MaxAomount", DbType.Decimal, Amount.MaxAomount)
            db.AddInParameter(dbCommand, "@DisCountType", DbType.Int32, Amount.DisCountType)
            db.AddInParameter(dbCommand, "@DiscountExceed", DbType.Decimal, Amount.DiscountExceed)
            db.AddInParameter(dbCommand, "@Type", DbType.String, Amount.Type)
            db.AddInParameter(dbCommand, "@Type2", DbType.Int32, Amount.Type2)
            db.ExecuteNonQuery(dbCommand)
        End Sub

#Region "View"
        ''' <summary>
        ''' Maps one reader row to an offer, reading every column by name, so the procedure's result
        ''' must include them all. The EndDate column goes to the EndData property.
        ''' </summary>
        Private Shared Function FillSpecialOfferInfo(ByVal dr As IDataReader) As SpecialOfferInfo
            Dim so As New SpecialOfferInfo
            so.ConditionType = CType(Utility.GetInt32(dr, "ConditionType"), ConditionType)
            ' CType from Integer to an enum does not check that the number is a defined member, so
            ' an unknown code passes through as a bare number.
            so.BonusType = CType(Utility.GetInt32(dr, "BonusType"), BonusType)
            so.CouponID = Utility.GetInt32(dr, "CouponID")
            so.Detailedpromo = Utility.GetString(dr, "Detailedpromo")
            so.EndData = Utility.GetDateTime(dr, "EndDate")
            so.IsDispalyShortPromo = Utility.GetBoolean(dr, "IsDisplayShortPromo")
            so.IsValid = Utility.GetBoolean(dr, "IsValid")
            so.OfferID = Utility.GetInt32(dr, "OfferID")
            so.ShortPromoImage = Utility.GetString(dr, "ShortPromoImage")
            so.ShortPromoText = Utility.GetString(dr, "ShortPromoText")
            so.StartDate = Utility.GetDateTime(dr, "StartDate")
            so.Status = CType(Utility.GetInt32(dr, "Status"), SpecialOfferStatus)
            so.Title = Utility.GetString(dr, "Title")
            Return so
        End Function

        ''' <summary>
        ''' Reads CategoryName and ProductName as well as the key fields, so the products list
        ''' procedure must return those columns too.
        ''' </summary>
        Private Shared Function FillSpecialOfferProductsInfo(ByVal dr As IDataReader) As SpecialOfferProductsInfo
            Dim product As New SpecialOfferProductsInfo
            product.CategoryID = Utility.GetInt32(dr, "CategoryID")
            product.CategoryName = Utility.GetString(dr, "CategoryName")
            product.OfferID = Utility.GetInt32(dr, "OfferID")
            product.ProductID = Utility.GetInt32(dr, "ProductID")
            product.ProductName = Utility.GetString(dr, "ProductName")
            product.Quantity = Utility.GetInt32(dr, "Quantity")
            product.Type = Utility.GetString(dr, "Type")
            ' Type2 is read as text and converted with CInt, so the column must hold numeric text.
            ' The amount mapper reads the same field directly as Int32.
            product.Type2 = CInt(Utility.GetString(dr, "Type2"))
            Return product
        End Function

        ''' <summary>
        ''' An instance method, unlike the two above, used only by GetSpecialOfferAmount.
        ''' DisCountType is read as Int32 and cast to DiscountType.
        ''' </summary>
        Private Function FillSpecialOfferAmount(ByVal dr As IDataReader) As SpecialOfferAmountInfo
            Dim Amount As New SpecialOfferAmountInfo
            Amount.OfferID = Utility.GetInt32(dr, "OfferID")
            Amount.DiscountExceed = Utility.GetDecimal(dr, "DiscountExceed")
            Amount.DisCountType = CType(Utility.GetInt32(dr, "DisCountType"), DiscountType)
            Amount.MaxAomount = Utility.GetDecimal(dr, "MaxAomount")
            Amount.MinAmount = Utility.GetDecimal(dr, "MinAmount")
            Amount.Type = Utility.GetString(dr, "Type")
            Amount.Type2 = Utility.GetInt32(dr, "Type2")
            Return Amount
        End Function

        ''' <summary>
        ''' Builds a bonus-price row. Price is only read here and is never bound by the add or
        ''' update methods, which send AdjustPrice instead.
        ''' </summary>
        Private Function FillSpecialOfferBonusPrice(ByVal dr As IDataReader) As SpecialOfferBonusPriceInfo
            Dim price As New SpecialOfferBonusPriceInfo
            price.OfferID = Utility.GetInt32(dr, "OfferID")
            price.ProductID = Utility.GetInt32(dr, "ProductID")
            price.BounsType = CType(Utility.GetInt32(dr, "BounsType"), BonusType)
            price.ProductName = Utility.GetString(dr, "ProductName")
            price.Price = Utility.GetDecimal(dr, "Price")
            price.AdjustPrice = Utility.GetDecimal(dr, "AdjustPrice")
            Return price
        End Function
#End Region

        ''' <summary>
        ''' Collects the first column of every row returned for the given amount and joins them with
        ''' commas. For example, rows 4 and 9 give 4,9, and with no row the result is an empty
        ''' string.
        ''' </summary>
        Public Shared Function GetAvailableSpecialOfferString(ByVal miniAmount As Decimal) As String
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_SpecialOffer_GetAvailableSpecialOfferAmountList")
            db.AddInParameter(dbCommand, "@MiniAmount", DbType.Decimal, miniAmount)
            Dim Soffers As New StringBuilder
            Using dr As IDataReader = db.ExecuteReader(dbCommand)
                While dr.Read
                    Soffers.Append(String.Format(",{0}", dr(0).ToString))
                End While

                ' The empty check keeps Substring(1) from running on an empty string, where it
                ' would throw. Otherwise it cuts the leading comma added by the first Append.
                If Soffers.Length = 0 Then
                    Return ""
                End If
                Return Soffers.ToString.Substring(1)
            End Using
        End Function
        ''' <summary>
        ''' Gives the same comma-joined result as the amount overload. The lookup is by category
        ''' when type is "c" in any case and by product otherwise, and only one of the two
        ''' parameters is bound.
        ''' </summary>
        Public Shared Function GetAvailableSpecialOfferString(ByVal value As Integer, ByVal type As String) As String
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_SpecialOffer_GetAvailableSpecialOfferProdutsList")
            If type.ToLower = "c" Then
                db.AddInParameter(dbCommand, "@CategoryID", DbType.Int32, value)
            Else
                db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, value)
            End If

            Dim Soffers As New StringBuilder
            Using dr As IDataReader = db.ExecuteReader(dbCommand)
                While dr.Read
                    Soffers.Append(String.Format(",{0}", dr(0).ToString))
                End While

                If Soffers.Length = 0 Then
                    Return ""
                End If
                Return Soffers.ToString.Substring(1)
            End Using
        End Function

    End Class
    ''' <summary>
    ''' Property bag for one offer row as FillSpecialOfferInfo fills it. The setters store values
    ''' without any checks.
    ''' </summary>
    Public Class SpecialOfferInfo
        Private _offerid As Integer
        Private _title As String
        Private _conditiontype As ConditionType
        Private _BonusType As BonusType
        Private _shortpromoimage As String
        Private _shortpromotext As String
        Private _detailedpromo As String
        Private _isvalid As Boolean
        Private _isdisplayshortpromo As Boolean
        Private _startdate As DateTime
        Private _enddate As DateTime
        Private _status As SpecialOfferStatus
        Private _couponID As Integer
        Private _isoncebonus As Boolean
        Private _ProductsCollection As List(Of SpecialOfferProductsInfo)

        Public Property OfferID() As Integer
            Get
                Return Me._offerid
            End Get
            Set(ByVal value As Integer)
                Me._offerid = value
            End Set
        End Property
        Public Property Title() As String
            Get
                Return Me._title
            End Get
            Set(ByVal value As String)
                Me._title = value
            End Set
        End Property
        Public Property ConditionType() As ConditionType
            Get
                Return Me._conditiontype
            End Get
            Set(ByVal value As ConditionType)
                Me._conditiontype = value
            End Set
        End Property
        Public Property BonusType() As BonusType
            Get
                Return Me._BonusType
            End Get
            Set(ByVal value As BonusType)
                Me._BonusType = value
            End Set
        End Property
        Public Property ShortPromoImage() As String
            Get
                Return Me._shortpromoimage
            End Get
            Set(ByVal value As String)
                Me._shortpromoimage = value
            End Set
        End Property
        Public Property ShortPromoText() As String
            Get
                Return Me._shortpromotext
            End Get
            Set(ByVal value As String)
                Me._shortpromotext = value
            End Set
        End Property
        Public Property Detailedpromo() As String
            Get
                Return Me._detailedpromo
            End Get
            Set(ByVal value As String)
                Me._detailedpromo = value
            End Set
        End Property
        Public Property IsValid() As Boolean
            Get
                Return Me._isvalid
            End Get
            Set(ByVal value As Boolean)
                Me._isvalid = value
            End Set
        End Property
        Public Property IsDispalyShortPromo() As Boolean
            Get
                Return Me._isdisplayshortpromo
            End Get
            Set(ByVal value As Boolean)
                Me._isdisplayshortpromo = value
            End Set
        End Property
        Public Property StartDate() As DateTime
            Get
                Return Me._startdate
            End Get
            Set(ByVal value As DateTime)
                Me._startdate = value
            End Set
        End Property
        Public Property EndData() As DateTime
            Get
                Return Me._enddate
            End Get
            Set(ByVal value As DateTime)
                Me._enddate = value
            End Set
        End Property
        Public Property Status() As SpecialOfferStatus
            Get
                Return Me._status
            End Get
            Set(ByVal value As SpecialOfferStatus)
                Me._status = value
            End Set
        End Property
        Public Property CouponID() As Integer
            Get
                Return Me._couponID
            End Get
            Set(ByVal value As Integer)
                Me._couponID = value
            End Set
        End Property
        Public Property IsOnceBonus() As Boolean
            Get
                Return Me._isoncebonus
            End Get
            Set(ByVal value As Boolean)
                Me._isoncebonus = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Pairs an offer ID with a membership ID, plus a separate row ID.
    ''' </summary>
    Public Class SpecialOfferMemberShipInfo
        Private _id As Integer
        Private _offerid As Integer
        Private _membershipid As Integer
        Public Property ID() As Integer
            Get
                Return Me._id
            End Get
            Set(ByVal value As Integer)
                Me._id = value
            End Set
        End Property
        Public Property OfferID() As Integer
            Get
                Return Me._offerid
            End Get
            Set(ByVal value As Integer)
                Me._offerid = value
            End Set
        End Property
        Public Property MemberShipID() As Integer
            Get
                Return Me._membershipid
            End Get
            Set(ByVal value As Integer)
                Me._membershipid = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Marked Serializable so instances can pass through .NET serialization. The controller fills
    ''' it from product rows and reads it back for the add and update calls.
    ''' </summary>
    <Serializable()> Public Class SpecialOfferProductsInfo
        Private _id As Integer
        Private _offerid As Integer
        Private _productid As Integer
        Private _categoryid As Integer
        Private _type As String
        Private _type2 As Integer
        Private _quantity As Integer

        Private _ProductName As String
        Private _CategoryName As String
        ''' <summary>
        ''' Sets every field that the add and update methods send, sets both names to empty strings,
        ''' and leaves ID at 0.
        ''' </summary>
        Public Sub New(ByVal offerID As Integer, ByVal productID As Integer, ByVal categoryID As Integer, ByVal type As String, ByVal type2 As Integer, ByVal quantity As Integer)
            _offerid = offerID
            _productid = productID
            _categoryid = categoryID
            _type = type
            _quantity = quantity
            _ProductName = ""
            _CategoryName = ""
            _type2 = type2
        End Sub
        ''' <summary>
        ''' Used by FillSpecialOfferProductsInfo, which sets every property except ID, so ID stays 0
        ''' on mapped rows.
        ''' </summary>
        Public Sub New()
        End Sub
        Public Property ID() As Integer
            Get
                Return Me._id
            End Get
            Set(ByVal value As Integer)
                Me._id = value
            End Set
        End Property
        Public Property OfferID() As Integer
            Get
                Return Me._offerid
            End Get
            Set(ByVal value As Integer)
                Me._offerid = value
            End Set
        End Property
        Public Property ProductID() As Integer
            Get
                Return Me._productid
            End Get
            Set(ByVal value As Integer)
                Me._productid = value
            End Set
        End Property
        Public Property CategoryID() As Integer
            Get
                Return Me._categoryid
            End Get
            Set(ByVal value As Integer)
                Me._categoryid = value
            End Set
        End Property
        Public Property Type() As String
            Get
                Return Me._type
            End Get
            Set(ByVal value As String)
                Me._type = value
            End Set
        End Property
        Public Property Quantity() As Integer
            Get
                Return Me._quantity
            End Get
            Set(ByVal value As Integer)
                Me._quantity = value
            End Set
        End Property
        Public Property ProductName() As String
            Get
                Return Me._ProductName
            End Get
            Set(ByVal value As String)
                Me._ProductName = value
            End Set
        End Property
        Public Property CategoryName() As String
            Get
                Return Me._CategoryName
            End Get
            Set(ByVal value As String)
                Me._CategoryName = value
            End Set
        End Property
        Public Property Type2() As Integer
            Get
                Return Me._type2
            End Get
            Set(ByVal value As Integer)
                Me._type2 = value
            End Set
        End Property
    End Class

End Namespace
