Imports System.Data.Common
Imports System.Text
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TeltaDex.Common
Imports TeltaDex.Library.Order
Imports TeltaDex.Common.Utility
Namespace Payment
	''' <summary>
	''' Data access and HTML helpers for payment methods. Each database call creates its own
	''' Database from DatabaseFactory, runs either a stored procedure or built SQL text, and maps
	''' the rows through FillPaymentMethodInfo. The gateway classes call WriteSendString to turn
	''' their fields into a page fragment that posts or redirects the browser.
	''' </summary>
	Public Class PaymentController
		Private Shared _Instance As PaymentController
		''' <summary>
		''' Lazily created shared instance. The constructor stays public, and PaymentService and
		''' pm99Bil create their own instances with New instead.
		''' </summary>
		Public Shared ReadOnly Property Instance() As PaymentController
			Get
				If IsNothing(_Instance) Then
					_Instance = New PaymentController
				End If
				Return _Instance
			End Get
		End Property
		''' <summary>
		''' 得到所以有效支付方式的列表
		''' </summary>
		Public Function GetPaymentMethodList() As List(Of PaymentMethodInfo)
			' Runs the list procedure with no filter parameter, so the procedure decides which
			' rows come back; an empty result gives an empty list, not Nothing.
			Dim db As Database = DatabaseFactory.CreateDatabase()
			Dim cmd As DbCommand = db.GetStoredProcCommand("nsf_Payment_GetPaymentMethodList")
			Dim payMethodList As List(Of PaymentMethodInfo) = New List(Of PaymentMethodInfo)
			Using reader As IDataReader = db.ExecuteReader(cmd)
				While reader.Read
					payMethodList.Add(FillPaymentMethodInfo(reader))
				End While
			End Using
			Return payMethodList
		End Function
		Public Function AddPaymentMethod(ByVal payMethod As PaymentMethodInfo) As Integer
			Dim db As Database = DatabaseFactory.CreateDatabase()
			Dim sp As String = "nsf_Payment_AddPaymentMethod"
			Dim cmd As DbCommand = db.GetStoredProcCommand(sp)
			'PaymentMethodID, PaymentGateway, paymentMethodName, MerchantID, MerchantKey, Currency, Button, IsValid, Description, Expressions 
			Dim PaymentMethodID As Integer = Globals.GetKeys("PaymentMethodID", "")
			' The new key comes from Globals.GetKeys, not from payMethod.PaymentMethodID, so any
			' ID already on the object is ignored; the caller gets the stored key from the return
			' value.
			db.AddInParameter(cmd, "@PaymentMethodID", DbType.Int32, PaymentMethodID)
			db.AddInParameter(cmd, "@PaymentGateway", DbType.Int32, payMethod.PaymentGateway)
			db.AddInParameter(cmd, "@paymentMethodName", DbType.String, payMethod.PaymentMethodName)
			db.AddInParameter(cmd, "@MerchantID", DbType.String, payMethod.MerchantID)
			db.AddInParameter(cmd, "@MerchantKey", DbType.String, payMethod.MerchantKey)
			db.AddInParameter(cmd, "@Currency", DbType.String, payMethod.Currency)
			db.AddInParameter(cmd, "@Button", DbType.Int32, payMethod.Button)
			db.AddInParameter(cmd, "@IsValid", DbType.Boolean, payMethod.IsValid)
			db.AddInParameter(cmd, "@Description", DbType.String, payMethod.Description)
			db.AddInParameter(cmd, "@Expressions", DbType.String, payMethod.Expressions)
			' ItemOrder is not passed here, so only UpdatePaymentMethodQuick sets it.
			db.ExecuteNonQuery(cmd)
			Return PaymentMethodID
		End Function
		''' <summary>
		''' Overwrites every stored column except ItemOrder with the object's values, keyed by
		''' payMethod.PaymentMethodID, so any field left blank on the object replaces the stored
		''' value.
		''' </summary>
		Public Sub UpdatePaymentMethod(ByVal payMethod As PaymentMethodInfo)
			Dim db As Database = DatabaseFactory.CreateDatabase()
			Dim sp As String = "nsf_Payment_UpdatePaymentMethod"
			Dim cmd As DbCommand = db.GetStoredProcCommand(sp)
			'@PaymentMethodID, @PaymentGateway, @paymentMethodName, @MerchantID, @MerchantKey, @Currency, @Button, @IsValid, @Description, @Expressions
			db.AddInParameter(cmd, "@PaymentMethodID", DbType.Int32, payMethod.PaymentMethodID)
			db.AddInParameter(cmd, "@PaymentGateway", DbType.Int32, payMethod.PaymentGateway)
			db.AddInParameter(cmd, "@paymentMethodName", DbType.String, payMethod.PaymentMethodName)
			db.AddInParameter(cmd, "@MerchantID", DbType.String, payMethod.MerchantID)
			db.AddInParameter(cmd, "@MerchantKey", DbType.String, payMethod.MerchantKey)
			db.AddInParameter(cmd, "@Currency", DbType.String, payMethod.Currency)
			db.AddInParameter(cmd, "@Button", DbType.Int32, payMethod.Button)
			db.AddInParameter(cmd, "@IsValid", DbType.Boolean, payMethod.IsValid)
			db.AddInParameter(cmd, "@Description", DbType.String, payMethod.Description)
			db.AddInParameter(cmd, "@Expressions", DbType.String, payMethod.Expressions)
			db.ExecuteNonQuery(cmd)
		End Sub
		Public Sub UpdatePaymentMethodQuick(ByVal paymentMethodID As Integer, ByVal isValid As Boolean, ByVal itemOrder As Integer)
			Dim strSql As New StringBuilder
			strSql.Append("UPDATE nsf_PaymentMethod SET ")
			' Builds the statement as text, with IsValid written as 1 or 0. For ID 3, valid True
			' and order 5, the text is UPDATE nsf_PaymentMethod SET  IsValid=1, ItemOrder=5  WHERE
			' PaymentMethodID=3.
			strSql.Append(String.Format(" IsValid={0},", IIf(isValid, 1, 0)))
			strSql.Append(String.Format(" ItemOrder={0} ", itemOrder.ToString))
			strSql.Append(String.Format(" WHERE PaymentMethodID={0}", paymentMethodID.ToString))
			Dim db As Database = DatabaseFactory.CreateDatabase()
			db.ExecuteNonQuery(CommandType.Text, strSql.ToString)
		End Sub
		Public Sub DeletePaymentMethod(ByVal paymentMethodID As Integer)
			' Deletes by key; an ID with no matching row affects nothing and raises no error.
			Dim strSql As String = String.Format("DELETE nsf_PaymentMethod WHERE PaymentMethodID={0} ", paymentMethodID.ToString)
			Dim db As Database = DatabaseFactory.CreateDatabase()
			db.ExecuteNonQuery(CommandType.Text, strSql)
		End Sub
		Public Function GetPaymentMethodList(ByVal PaymentMethodCollection As String()) As List(Of PaymentMethodInfo)
			Dim db As Database = DatabaseFactory.CreateDatabase()
			Dim cmd As DbCommand = db.GetStoredProcCommand("nsf_Payment_GetPaymentMethodList")
			Dim sb As New StringBuilder()
			' Keeps only entries that parse as integers, each prefixed with a comma; for
			' {"1","x","4"} the builder holds ",1,4".
			For Each str As String In PaymentMethodCollection
				Dim id As Integer
				If Integer.TryParse(str, id) Then
					sb.Append(String.Format(",{0}", id))
				End If
			Next
			' With no usable IDs, the database is not queried at all.
			If sb.Length = 0 Then Return New List(Of PaymentMethodInfo)
			' Substring(1) drops the leading comma, giving PaymentMethodID IN (1,4) for the
			' example above, which the procedure receives as the @strWhere text.
			Dim strWhere As String = String.Format("PaymentMethodID IN ({0})", sb.ToString.Substring(1))
			db.AddInParameter(cmd, "@strWhere", DbType.String, strWhere)
			Dim payMethodList As List(Of PaymentMethodInfo) = New List(Of PaymentMethodInfo)
			Using reader As IDataReader = db.ExecuteReader(cmd)
				While reader.Read
					payMethodList.Add(FillPaymentMethodInfo(reader))
				End While
			End Using
			Return payMethodList
		End Function
		Public Function GetPaymentMethodInfo(ByVal paymentMethodID As Integer) As PaymentMethodInfo
			Dim db As Database = DatabaseFactory.CreateDatabase()
			Dim cmd As DbCommand = db.GetStoredProcCommand("nsf_Payment_GetPaymentMethod")
			db.AddInParameter(cmd, "@PaymentMethodID", DbType.Int32, paymentMethodID)
			' Returns from inside the loop, so only the first row is mapped; when there is no row,
			' the method returns Nothing.
			Using reader As IDataReader = db.ExecuteReader(cmd)
				While reader.Read
					Return FillPaymentMethodInfo(reader)
				End While
			End Using
			Return Nothing
		End Function
		Public Function GetPaymentMethodInfo(ByVal paymentGateway As PaymentGateway) As PaymentMethodInfo
			Dim db As Database = DatabaseFactory.CreateDatabase()
			Dim cmd As DbCommand = db.GetStoredProcCommand("nsf_Payment_GetPaymentMethod")
			' Uses the same procedure as the ID overload but filters by gateway, passed as its
			' Int32 value; if several methods share a gateway, only the first row returned is
			' used.
			db.AddInParameter(cmd, "@PaymentGateway", DbType.Int32, CInt(paymentGateway))
			Using reader As IDataReader = db.ExecuteReader(cmd)
				While reader.Read
					Return FillPaymentMethodInfo(reader)
				End While
			End Using
			Return Nothing
		End Function
		Public Function WriteSendString(ByVal gatewayURL As String, ByVal parameterValues As Dictionary(Of String, String)) As String
			Dim html As StringBuilder = New StringBuilder
			html.Append(String.Format("<form name=""paymentpost"" method=""post"" action=""{0}"">", gatewayURL))
			' An empty dictionary yields an empty string, and the form opening already appended is
			' discarded.
			If parameterValues.Count = 0 Then
				Return ""
			End If
			For Each str As String In parameterValues.Keys
				' Values are HTML-encoded for the attribute, while keys and gatewayURL are
				' inserted as given; each key serves as both id and name.
				html.Append(String.Format("<input id=""{0}"" name=""{0}"" type=""hidden""  value=""{1}"">", str, System.Net.WebUtility.HtmlEncode(parameterValues(str))))
			Next
			html.Append("</form>")
			' The script submits the form by its name paymentpost, so the two must stay matched;
			' the form posts as soon as the fragment is rendered.
			html.Append("<script language=""JavaScript"">document.paymentpost.submit();</script>")
			Return html.ToString
		End Function
		Public Function WriteSendString(ByVal URL As String) As String
			' Redirect fragment: the URL is placed inside single quotes as given.
			Return String.Format("<script language='javascript'>location='{0}'</script>", URL)
		End Function
		''' <summary>
		''' Reads the current row by column name through the Utility getters and fills all eleven
		''' properties, so the caller must already have called Read; PaymentGateway is cast from its
		''' stored integer.
		''' </summary>
		Private Function FillPaymentMethodInfo(ByVal dr As IDataReader) As PaymentMethodInfo
			Dim item As PaymentMethodInfo = New PaymentMethodInfo
			item.Button = TeltaDex.Common.Utility.GetInt32(dr, "Button")
			item.Currency = TeltaDex.Common.Utility.GetString(dr, "Currency")
			item.Description = TeltaDex.Common.Utility.GetString(dr, "Description")
			item.Expressions = TeltaDex.Common.Utility.GetString(dr, "Expressions")
			item.IsValid = TeltaDex.Common.Utility.GetBoolean(dr, "IsValid")
			item.ItemOrder = TeltaDex.Common.Utility.GetInt32(dr, "ItemOrder")
			item.MerchantID = TeltaDex.Common.Utility.GetString(dr, "MerchantID")
			item.MerchantKey = TeltaDex.Common.Utility.GetString(dr, "MerchantKey")
			item.PaymentGateway = CType(TeltaDex.Common.Utility.GetInt32(dr, "PaymentGateway"), PaymentGateway)
			item.PaymentMethodID = TeltaDex.Common.Utility.GetInt32(dr, "PaymentMethodID")
			item.PaymentMethodName = TeltaDex.Common.Utility.GetString(dr, "PaymentMethodName")
			Return item
		End Function
	End Class
End Namespace
