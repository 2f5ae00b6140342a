Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common

Imports Microsoft.Practices.EnterpriseLibrary.Data
Namespace WantBuy
    ''' <summary>
    ''' Data holder for one want-buy record, filled by FillWantBuyInfo. Its string fields have no
    ''' initializer, so they are Nothing until set.
    ''' </summary>
    Public Class WantBuyInfo
        Private _wantbuyid As Integer
        Private _productname As String
        Private _url As String
        Private _feature As String
        Private _comment As String
        ''' <summary>
        ''' Holds the want-buy kind; GetChineseWantBuyType turns it into a display label.
        ''' </summary>
        Private _type As WantBuyType
        Private _username As String
        Private _wantbuyNumber As String
        ''' <summary>
        ''' Reuses the order status enum from the Order namespace; AddWantBuy always starts it at
        ''' Created.
        ''' </summary>
        Private _orderStatus As Order.OrderStatus
        Private _updateDate As Date
        ''' <summary>
        ''' Stored as a plain integer; none of this code checks that the address exists.
        ''' </summary>
        Private _addressID As Integer

        Public Property WantBuyID() As Integer
            Get
                Return _wantbuyid
            End Get
            Set(ByVal value As Integer)
                _wantbuyid = value
            End Set
        End Property
        Public Property ProductName() As String
            Get
                Return _productname
            End Get
            Set(ByVal value As String)
                _productname = value
            End Set
        End Property
        Public Property URL() As String
            Get
                Return _url
            End Get
            Set(ByVal value As String)
                _url = value
            End Set
        End Property
        Public Property Feature() As String
            Get
                Return _feature
            End Get
            Set(ByVal value As String)
                _feature = value
            End Set
        End Property
        Public Property Comment() As String
            Get
                Return _comment
            End Get
            Set(ByVal value As String)
                _comment = value
            End Set
        End Property
        Public Property Type() As WantBuyType
            Get
                Return _type
            End Get
            Set(ByVal value As WantBuyType)
                _type = value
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
        Public Property WantBuyNumber() As String
            Get
                Return _wantbuyNumber
            End Get
            Set(ByVal value As String)
                _wantbuyNumber = value
            End Set
        End Property
        Public Property OrderStatus() As Order.OrderStatus
            Get
                Return _orderStatus
            End Get
            Set(ByVal value As Order.OrderStatus)
                _orderStatus = value
            End Set
        End Property
        Public Property UpdateDate() As Date
            Get
                Return _updateDate
            End Get
            Set(ByVal value As Date)
                _updateDate = value
            End Set
        End Property
        Public Property AddressID() As Integer
            Get
                Return _addressID
            End Get
            Set(ByVal value As Integer)
                _addressID = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Exposes a lazily created shared instance, but the class also has a public default
    ''' constructor, so callers may create their own. The only shared state is the Random used for
    ''' want-buy numbers. Each data method opens its own default Database and runs one stored
    ''' procedure.
    ''' </summary>
    Public Class WantBuyController
        Shared _Instance As WantBuyController
        Public Shared ReadOnly Property Instance() As WantBuyController
            Get
                ' The first read of Instance creates the controller, and later reads return that
                ' same object.
                If IsNothing(_Instance) Then
                    _Instance = New WantBuyController()
                End If
                Return _Instance
            End Get
        End Property
        ''' <summary>
        ''' Returns a fixed label for each of the two named WantBuyType values and "" for any other
        ''' value.
        ''' </summary>
        Public Function GetChineseWantBuyType(ByVal status As WantBuyType) As String
            Dim chineseStatus As String = ""
            Select Case status
                Case WantBuyType.拍购
                    chineseStatus = "拍购单"
                Case WantBuyType.代购
                    chineseStatus = "代购单"

            End Select
            Return chineseStatus
        End Function
#Region "殖入拍购"
        ''' <summary>
        ''' Takes a new id from Common.Globals.GetKeys and inserts the record with a freshly
        ''' generated number and status Created. It returns that id, or -1 if anything throws,
        ''' including the key lookup. The id is obtained before the insert, so a failed insert still
        ''' returns -1 rather than the unused id.
        ''' </summary>
        Public Function AddWantBuy(ByVal userName As String, ByVal productName As String, ByVal url As String, ByVal type As WantBuyType, ByVal feature As String, ByVal comment As String, ByVal addressID As Integer) As Integer
            Try
                Dim db As Database
                Dim cmd As DbCommand


                db = DatabaseFactory.CreateDatabase()
                Dim sqlCommand As String
                sqlCommand = "nsf_WantBuy_AddWantBuy"
                cmd = db.GetStoredProcCommand(sqlCommand)
                Dim wantBuyID As Integer = Common.Globals.GetKeys("WantBuyID", "")
                db.AddInParameter(cmd, "@WantBuyID", DbType.Int32, wantBuyID)
                db.AddInParameter(cmd, "@ProductName", DbType.String, productName)
                db.AddInParameter(cmd, "@URL", DbType.String, url)
                db.AddInParameter(cmd, "@Feature", DbType.String, feature)
                db.AddInParameter(cmd, "@Comment", DbType.String, comment)
                db.AddInParameter(cmd, "@Type", DbType.Int32, CInt(type))
                db.AddInParameter(cmd, "@UserName", DbType.String, userName)
                ' Each call generates a new number; see GetWantBuyNumber for its format.
                db.AddInParameter(cmd, "@WantBuyNumber", DbType.String, GetWantBuyNumber())
                db.AddInParameter(cmd, "@OrderStatus", DbType.Int32, CInt(Order.OrderStatus.Created))
                db.AddInParameter(cmd, "@AddressID", DbType.Int32, addressID)
                db.ExecuteNonQuery(cmd)
                Return wantBuyID
            Catch ex As Exception
                Return -1
            End Try

        End Function
#End Region
#Region "更新订单状态"
        ''' <summary>
        ''' Changes only the status of one want-buy. It returns "" on success and the exception's
        ''' message on failure, so callers test for an empty string rather than catching.
        ''' </summary>
        Public Function UpdateWantBuyOrderStatus(ByVal wantBuyID As Integer, ByVal OrderStatus As Order.OrderStatus) As String
            Try
                Dim db As Database
                Dim cmd As DbCommand


                db = DatabaseFactory.CreateDatabase()
                Dim sqlCommand As String
                sqlCommand = "nsf_WantBuy_UpdateOrderStatus"
                cmd = db.GetStoredProcCommand(sqlCommand)
                ' The integer id and status are sent with a Double parameter type.
                db.AddInParameter(cmd, "@WantBuyID", DbType.Double, wantBuyID)
                db.AddInParameter(cmd, "@OrderStatus", DbType.Double, CInt(OrderStatus))
                db.ExecuteNonQuery(cmd)
                Return ""
            Catch ex As Exception
                Return ex.Message
            End Try

        End Function
#End Region
#Region "更新吋"
        ''' <summary>
        ''' Rewrites the editable fields of one want-buy; the user name, number and status are left
        ''' as they are. Like the status update, it reports failure as the exception message and
        ''' success as "".
        ''' </summary>
        Public Function UpdateWantBuy(ByVal wantbuyid As Integer, ByVal productName As String, ByVal url As String, ByVal type As WantBuyType, ByVal feature As String, ByVal comment As String, ByVal addressID As Integer) As String
            Try
                Dim db As Database
                Dim cmd As DbCommand


                db = DatabaseFactory.CreateDatabase()
                Dim sqlCommand As String
                sqlCommand = "nsf_WantBuy_UpdateWantBuy"
                cmd = db.GetStoredProcCommand(sqlCommand)


                db.AddInParameter(cmd, "@WantBuyID", DbType.Int32, wantbuyid)
                db.AddInParameter(cmd, "@ProductName", DbType.String, productName)
                db.AddInParameter(cmd, "@URL", DbType.String, url)
                db.AddInParameter(cmd, "@Feature", DbType.String, feature)
                db.AddInParameter(cmd, "@Comment", DbType.String, comment)
                db.AddInParameter(cmd, "@Type", DbType.Int32, CInt(type))
                db.AddInParameter(cmd, "@AddressID", DbType.Int32, addressID)
                db.ExecuteNonQuery(cmd)
                Return ""
            Catch ex As Exception
                Return ex.Message
            End Try

        End Function
#End Region
#Region "刪除单个畬"
        ''' <summary>
        ''' Unlike the update methods, this has no Try block, so any database error reaches the
        ''' caller.
        ''' </summary>
        Public Sub DeleteWantBuy(ByVal wantBuyID As Integer)
            Dim db As Database
            Dim cmd As DbCommand

            db = DatabaseFactory.CreateDatabase()
            Dim sqlCommand As String
            sqlCommand = "nsf_WantBuy_DeleteWantBuy"
            cmd = db.GetStoredProcCommand(sqlCommand)

            db.AddInParameter(cmd, "@wantBuyID", DbType.Int32, wantBuyID)

            db.ExecuteNonQuery(cmd)

        End Sub
#End Region
#Region "获取畬列表数量"
        Public Function GetWantBuyListNumber(ByVal sqlWhere As String) As Integer
            Dim db As Database
            Dim cmd As DbCommand

            db = DatabaseFactory.CreateDatabase()
            Dim sqlCommand As String
            sqlCommand = "nsf_WantBuy_GetWantBuyList"
            cmd = db.GetStoredProcCommand(sqlCommand)
            db.AddInParameter(cmd, "@IsCount", DbType.Boolean, True)
            If sqlWhere.Length > 0 Then
                db.AddInParameter(cmd, "@SqlWhere", DbType.String, sqlWhere)
            End If
            Return CType(db.ExecuteScalar(cmd), Integer)
        End Function
#End Region
#Region "获取吋列表"

        ''' <summary>
        ''' Returns one page of want-buys. isDesc defaults to True here, whereas GetUsers defaults
        ''' to False. The reader is disposed in Finally even if mapping a row throws.
        ''' </summary>
        Public Function GetWantBuyList(ByVal pageSize As Integer, ByVal pageIndex As Integer, Optional ByVal sqlWhere As String = "", Optional ByVal isDesc As Boolean = True) As List(Of WantBuyInfo)
            Dim lstWantBuy As List(Of WantBuyInfo) = New List(Of WantBuyInfo)()
            Dim db As Database
            Dim cmd As DbCommand
            db = DatabaseFactory.CreateDatabase()
            Dim sqlCommand As String
            sqlCommand = "nsf_WantBuy_GetWantBuyList"
            cmd = db.GetStoredProcCommand(sqlCommand)
            db.AddInParameter(cmd, "@pagesize", DbType.Int32, pageSize)
            db.AddInParameter(cmd, "@pageindex", DbType.Int32, pageIndex)
            db.AddInParameter(cmd, "@OrderType", DbType.[Boolean], isDesc)
            If sqlWhere.Length > 0 Then
                db.AddInParameter(cmd, "@SqlWhere", DbType.String, sqlWhere)
            End If
            Dim reader As IDataReader = db.ExecuteReader(cmd)
            Try
                Do While reader.Read()
                    lstWantBuy.Add(FillWantBuyInfo(reader))
                Loop
                Return lstWantBuy
            Finally
                If Not (reader Is Nothing) Then
                    reader.Dispose()
                End If
            End Try
        End Function
#End Region
#Region "获取单个藏"
        ''' <summary>
        ''' Returns the first matching want-buy, or Nothing when the reader has no rows.
        ''' </summary>
        Public Function GetWantBuy(ByVal wantBuyID As Integer) As WantBuyInfo
            Dim db As Database
            Dim cmd As DbCommand

            db = DatabaseFactory.CreateDatabase()
            Dim sqlCommand As String
            sqlCommand = "nsf_WantBuy_GetWantBuy"
            cmd = db.GetStoredProcCommand(sqlCommand)
            db.AddInParameter(cmd, "@wantBuyID", DbType.Int32, wantBuyID)


            Dim reader As IDataReader = db.ExecuteReader(cmd)

            Try
                Do While reader.Read()
                    ' Returning inside the loop maps only the first row, and the Finally disposes
                    ' the reader before the value leaves.
                    Return FillWantBuyInfo(reader)
                Loop
            Finally
                If Not (reader Is Nothing) Then
                    reader.Dispose()
                End If
            End Try
            Return Nothing
        End Function
#End Region
#Region "获取订单号码"

        ''' <summary>
        ''' Shared by every controller instance, so concurrent calls reach the same generator; the
        ''' SyncLock below keeps them from using it at the same time.
        ''' </summary>
        Private Shared ReadOnly ran As Random = New Random()
        Private Function GetWantBuyNumber() As String
            ' One shared generator, so wants added in the same tick get different numbers.
            SyncLock ran
                ' Fourteen timestamp digits followed by Next(0, 9999), which yields 0 to 9998,
                ' padded by "####0000" to at least four digits. For example, 37 becomes "0037", so
                ' every number is 18 characters long.
                Return Now.ToString("yyyyMMddHHmmss") + ran.Next(0, 9999).ToString("####0000")
            End SyncLock
        End Function
#End Region

#Region "逻辑杼"
        ''' <summary>
        ''' Copies columns into a new WantBuyInfo by implicit conversion from each column's Object
        ''' to the property type. A column that cannot convert to its property's type makes the
        ''' assignment throw. The caller must already have advanced the reader.
        ''' </summary>
        Private Function FillWantBuyInfo(ByVal dr As IDataReader) As WantBuyInfo
            Dim WantBuy As WantBuyInfo = New WantBuyInfo()
            WantBuy.WantBuyNumber = dr("wantBuyNumber")
            WantBuy.UserName = dr("UserName")
            WantBuy.Comment = dr("Comment")
            WantBuy.Feature = dr("Feature")
            WantBuy.ProductName = dr("ProductName")
            ' The column value is turned into text and parsed as an integer, then stored as the
            ' WantBuyType with that value.
            WantBuy.Type = Integer.Parse(dr("Type"))
            WantBuy.URL = dr("URL")
            WantBuy.WantBuyID = dr("WantBuyID")
            ' The column's numeric value is converted directly to the OrderStatus enum.
            WantBuy.OrderStatus = dr("OrderStatus")
            WantBuy.UpdateDate = dr("UpdateDate")
            WantBuy.AddressID = dr("AddressID")
            Return WantBuy
        End Function
#End Region

    End Class
End Namespace
