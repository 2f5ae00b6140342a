' Wraps the shipping stored procedures for three record kinds (regions, methods and expressions)
' and for a table linking a shipping method to region and expressions pairs. Each public method
' opens the default configured database through DatabaseFactory, builds a stored-procedure
' command, binds parameters, and then either runs the command or reads its rows. The reading
' methods pass each row to one of the private Fill functions, which map columns onto the info
' classes. List methods collect every row, and single-item methods return the first row or
' Nothing. The add methods draw a new key from Globals.GetKeys, pass it to the procedure and
' return it, and no state is kept between calls.
Imports System
Imports System.Data
Imports System.Collections.Generic
Imports System.Text
Imports TeltaDex.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common

Namespace Shipping
 
 ''' <summary>
 ''' Has no fields, so any instance works the same, and every call creates its own Database object
 ''' and command.
 ''' </summary>
 Public Class ShippingController

  ''' <summary>
  ''' Returns every row of the region list procedure in reader order; an empty result gives an empty
  ''' list, not Nothing.
  ''' </summary>
  Public Function GetShippingRegionList() As List(Of ShippingRegionInfo)
   Dim db As Database = DatabaseFactory.CreateDatabase()
   Dim Cmd As DbCommand = db.GetStoredProcCommand("nsf_Shipping_GetShippingRegionList")
   Dim dataList As New List(Of ShippingRegionInfo)

   ' The Using block disposes the reader both when all rows have been read and when an exception
   ' leaves the loop.
   Using dr As IDataReader = db.ExecuteReader(Cmd)
    While dr.Read()
     dataList.Add(FillShippingRegionInfo(dr))
    End While
   End Using
   Return dataList
  End Function

  ''' <summary>
  ''' Returns the first row the procedure gives for the ID, or Nothing when there is none, so
  ''' callers must check for Nothing.
  ''' </summary>
  Public Function GetShippingRegion(ShippingRegionID As Integer) As ShippingRegionInfo
   Dim db As Database = DatabaseFactory.CreateDatabase()
   Dim Cmd As DbCommand = db.GetStoredProcCommand("nsf_Shipping_GetShippingRegion")
   db.AddInParameter(Cmd, "@ShippingRegionID", DbType.Int32, ShippingRegionID)

   Using dr As IDataReader = db.ExecuteReader(Cmd)
    While dr.Read()
     ' Returning from inside the loop still runs the Using disposal; any further rows are ignored.
     Return FillShippingRegionInfo(dr)
    End While
   End Using
   Return Nothing
  End Function

  Public Function AddShippingRegion(regioninfo As ShippingRegionInfo) As Integer
   Dim db As Database = DatabaseFactory.CreateDatabase()
   Dim Cmd As DbCommand = db.GetStoredProcCommand("nsf_Shipping_AddShippingRegion")
   ' The key is drawn before the insert, so the procedure receives the ID instead of generating
   ' it; if ExecuteNonQuery throws, the drawn key is never returned to the caller.
   Dim NewkeysID As Integer = Globals.GetKeys("ShippingRegionID", "")
   db.AddInParameter(Cmd, "@ShippingRegionID", DbType.Int32, NewkeysID)
   db.AddInParameter(Cmd, "@Name", DbType.String, regioninfo.Name)
   db.AddInParameter(Cmd, "@RegionDescription", DbType.String, regioninfo.RegionDescription)
   db.AddInParameter(Cmd, "@IsValid", DbType.Boolean, regioninfo.IsValid)
   db.ExecuteNonQuery(Cmd)
   Return NewkeysID
  End Function

  ''' <summary>
  ''' The row count from ExecuteNonQuery is discarded, so the caller cannot tell whether any row
  ''' matched the ID.
  ''' </summary>
  Public Sub DeleteShippingRegion(shippingRegionID As Integer)
   Dim db As Database = DatabaseFactory.CreateDatabase()
   Dim Cmd As DbCommand = db.GetStoredProcCommand("nsf_Shipping_DeleteShippingRegion")
   db.AddInParameter(Cmd, "@ShippingRegionID", DbType.Int32, shippingRegionID)
   db.ExecuteNonQuery(Cmd)
  End Sub

  ''' <summary>
  ''' Sends only the ID and the validity flag, so a caller can toggle a region without loading the
  ''' full record.
  ''' </summary>
  Public Sub UpdateShippingRegionQuick(shippingRegionID As Integer, isValid As Boolean)
   Dim db As Database = DatabaseFactory.CreateDatabase()
   Dim Cmd As DbCommand = db.GetStoredProcCommand("nsf_Shipping_UpdateShippingRegionQuick")
   db.AddInParameter(Cmd, "@ShippingRegionID", DbType.Int32, shippingRegionID)
   db.AddInParameter(Cmd, "@IsValid", DbType.Boolean, isValid)
   db.ExecuteNonQuery(Cmd)
  End Sub

  ''' <summary>
  ''' Sends every editable field as it stands on the object, and the ID selects the row.
  ''' </summary>
  Public Sub UpdateShippingRegion(shippingRegion As ShippingRegionInfo)
   Dim db As Database = DatabaseFactory.CreateDatabase()
   Dim Cmd As DbCommand = db.GetStoredProcCommand("nsf_Shipping_UpdateShippingRegion")
   db.AddInParameter(Cmd, "@ShippingRegionID", DbType.Int32, shippingRegion.ShippingRegionID)
   db.AddInParameter(Cmd, "@Name", DbType.String, shippingRegion.Name)
   db.AddInParameter(Cmd, "@RegionDescription", DbType.String, shippingRegion.RegionDescription)
   db.AddInParameter(Cmd, "@IsValid", DbType.Boolean, shippingRegion.IsValid)
   db.ExecuteNonQuery(Cmd)
  End Sub

  ''' <summary>
  ''' Filters methods by region; the ID is wrapped in percent signs and bound as a string, not an
  ''' integer, so 7 is sent as "%7%".
  ''' </summary>
  Public Function GetShippingMethodList(regionID As Integer) As List(Of ShippingMethodInfo)
   Dim db As Database = DatabaseFactory.CreateDatabase()
   Dim Cmd As DbCommand = db.GetStoredProcCommand("nsf_Shipping_GetShippingMethodList")
   Dim regionIDstr As String = String.Format("%{0}%", regionID.ToString())
   db.AddInParameter(Cmd, "@ShippingRegionID", DbType.String, regionIDstr)
   Dim dataList As New List(Of ShippingMethodInfo)


   Using dr As IDataReader = db.ExecuteReader(Cmd)
    While dr.Read()
     dataList.Add(FillShippingMethodInfo(dr))
    End While
   End Using
   Return dataList
  End Function

  Public Function GetShippingMethodList() As List(Of ShippingMethodInfo)
   Dim db As Database = DatabaseFactory.CreateDatabase()
   Dim Cmd As DbCommand = db.GetStoredProcCommand("nsf_Shipping_GetShippingMethodList")
   Dim dataList As New List(Of ShippingMethodInfo)


   Using dr As IDataReader = db.ExecuteReader(Cmd)
    While dr.Read()
     dataList.Add(FillShippingMethodInfo(dr))
    End While
   End Using
   Return dataList
  End Function

  ''' <summary>
  ''' Same first-row-or-Nothing pattern as GetShippingRegion, mapped through FillShippingMethodInfo.
  ''' </summary>
  Public Function GetShippingMethod(ShippingMethodID As Integer) As ShippingMethodInfo
   Dim db As Database = DatabaseFactory.CreateDatabase()
   Dim Cmd As DbCommand = db.GetStoredProcCommand("nsf_Shipping_GetShippingMethod")
   db.AddInParameter(Cmd, "@ShippingMethodID", DbType.Int32, ShippingMethodID)
   Using dr As IDataReader = db.ExecuteReader(Cmd)
    While dr.Read()
     Return FillShippingMethodInfo(dr)
    End While
   End Using
   Return Nothing
  End Function

  ''' <summary>
  ''' Binds the same twelve fields as UpdateShippingMethod, but with a newly drawn key in place of
  ''' the object's ShippingMethodID, which is ignored here.
  ''' </summary>
  Public Function AddShippingMethod(ShippingMethod As ShippingMethodInfo) As Integer
   Dim db As Database = DatabaseFactory.CreateDatabase()
   Dim Cmd As DbCommand = db.GetStoredProcCommand("nsf_Shipping_AddShippingMethod")
   Dim NewkeysID As Integer = Globals.GetKeys("ShippingMethodID", "")
   db.AddInParameter(Cmd, "@ShippingMethodID", DbType.Int32, NewkeysID)
   db.AddInParameter(Cmd, "@ShippingMethodName", DbType.String, ShippingMethod.ShippingMethodName)
   ' The comma-delimited ID strings are sent exactly as stored, so values set through
   ' ShippingRegionCollection or PaymentMethodCollection are written in the ",a,b," form.
   db.AddInParameter(Cmd, "@ShippingRegionIDs", DbType.String, ShippingMethod.ShippingRegionIDs)
   db.AddInParameter(Cmd, "@PaymentMethodIDs", DbType.String, ShippingMethod.PaymentMethodIDs)
   db.AddInParameter(Cmd, "@ShippingPrice", DbType.Decimal, ShippingMethod.ShippingPrice)
   db.AddInParameter(Cmd, "@ShippingMethodDescription", DbType.String, ShippingMethod.ShippingMethodDescription)
   db.AddInParameter(Cmd, "@ShippingMethodFeeType", DbType.Int32, ShippingMethod.ShippingMethodFeeType)
   db.AddInParameter(Cmd, "@IsInsurance", DbType.Boolean, ShippingMethod.IsInsurance)
   db.AddInParameter(Cmd, "@IsValid", DbType.Boolean, ShippingMethod.IsValid)
   db.AddInParameter(Cmd, "@ItemOrder", DbType.Int32, ShippingMethod.ItemOrder)
   db.AddInParameter(Cmd, "@InsuranceFeeRate", DbType.Decimal, ShippingMethod.InsuranceFeeRate)
   db.AddInParameter(Cmd, "@MiniInsuranceFee", DbType.Decimal, ShippingMethod.MiniInsuranceFee)
   ' The enum is converted to its underlying integer for the Int32 parameter, and
   ' FillShippingMethodInfo converts it back.
   db.AddInParameter(Cmd, "@ShippingType", DbType.Int32, CInt(ShippingMethod.ShippingType))
   db.ExecuteNonQuery(Cmd)
   Return NewkeysID
  End Function

  ''' <summary>
  ''' Overwrites all twelve fields of the method whose ShippingMethodID the object carries.
  ''' </summary>
  Public Sub UpdateShippingMethod(ShippingMethod As ShippingMethodInfo)
   Dim db As Database = DatabaseFactory.CreateDatabase()
   Dim Cmd As DbCommand = db.GetStoredProcCommand("nsf_Shipping_UpdateShippingMethod")
   db.AddInParameter(Cmd, "@ShippingMethodID", DbType.Int32, ShippingMethod.ShippingMethodID)
   db.AddInParameter(Cmd, "@ShippingMethodName", DbType.String, ShippingMethod.ShippingMethodName)
   db.AddInParameter(Cmd, "@ShippingRegionIDs", DbType.String, ShippingMethod.ShippingRegionIDs)
   db.AddInParameter(Cmd, "@PaymentMethodIDs", DbType.String, ShippingMethod.PaymentMethodIDs)
   db.AddInParameter(Cmd, "@ShippingPrice", DbType.Decimal, ShippingMethod.ShippingPrice)
   db.AddInParameter(Cmd, "@ShippingMethodDescription", DbType.String, ShippingMethod.ShippingMethodDescription)
   db.AddInParameter(Cmd, "@ShippingMethodFeeType", DbType.Int32, ShippingMethod.ShippingMethodFeeType)
   db.AddInParameter(Cmd, "@IsInsurance", DbType.Boolean, ShippingMethod.IsInsurance)
   db.AddInParameter(Cmd, "@IsValid", DbType.Boolean, ShippingMethod.IsValid)
   db.AddInParameter(Cmd, "@ItemOrder", DbType.Int32, ShippingMethod.ItemOrder)
   db.AddInParameter(Cmd, "@InsuranceFeeRate", DbType.Decimal, ShippingMethod.InsuranceFeeRate)
   db.AddInParameter(Cmd, "@MiniInsuranceFee", DbType.Decimal, ShippingMethod.MiniInsuranceFee)
   db.AddInParameter(Cmd, "@ShippingType", DbType.Int32, CInt(ShippingMethod.ShippingType))
   db.ExecuteNonQuery(Cmd)
  End Sub

  Public Sub DeleteShippingMethod(ShippingMethodID As Integer)
   Dim db As Database = DatabaseFactory.CreateDatabase()
   Dim Cmd As DbCommand = db.GetStoredProcCommand("nsf_Shipping_DeleteShippingMethod")
   db.AddInParameter(Cmd, "@ShippingMethodID", DbType.Int32, ShippingMethodID)
   db.ExecuteNonQuery(Cmd)
  End Sub

  ''' <summary>
  ''' Sends only order and validity, for list screens that reorder or toggle methods without the
  ''' full record.
  ''' </summary>
  Public Sub UpdateShippingMethodQuick(ShippingMethodID As Integer, ItemOrder As Integer, isValid As Boolean)
   Dim db As Database = DatabaseFactory.CreateDatabase()
   Dim Cmd As DbCommand = db.GetStoredProcCommand("nsf_Shipping_UpdateShippingMethodQuick")
   db.AddInParameter(Cmd, "@ShippingMethodID", DbType.Int32, ShippingMethodID)
   db.AddInParameter(Cmd, "@IsValid", DbType.Boolean, isValid)
   db.AddInParameter(Cmd, "@ItemOrder", DbType.Int32, ItemOrder)
   db.ExecuteNonQuery(Cmd)
  End Sub

  ''' <summary>
  ''' Removes every region and expressions pair stored for the method; AddShippingRegionExpressions
  ''' adds pairs one at a time.
  ''' </summary>
  Public Sub DeleteShippingRegionExpressions(shippingMethodID As Integer)
   Dim db As Database = DatabaseFactory.CreateDatabase()
   Dim Cmd As DbCommand = db.GetStoredProcCommand("nsf_Shipping_DeleteShippingRegionExpressions")
   db.AddInParameter(Cmd, "@ShippingMethodID", DbType.Int32, shippingMethodID)
   db.ExecuteNonQuery(Cmd)
  End Sub

  Public Sub AddShippingRegionExpressions(shippingMethodID As Integer, RegionID As Integer, paymentID As Integer)
   Dim db As Database = DatabaseFactory.CreateDatabase()
   Dim Cmd As DbCommand = db.GetStoredProcCommand("nsf_Shipping_AddShippingRegionExpressions")
   db.AddInParameter(Cmd, "@ShippingMethodID", DbType.Int32, shippingMethodID)
   db.AddInParameter(Cmd, "@ShippingRegionID", DbType.Int32, RegionID)
   db.AddInParameter(Cmd, "@ShippingExpressionsID", DbType.Int32, paymentID)
   db.ExecuteNonQuery(Cmd)
  End Sub

  ''' <summary>
  ''' Maps each region ID to its expressions ID for the method. Dictionary.Add throws
  ''' ArgumentException if the procedure returns the same region ID twice, so at most one pair per
  ''' region is expected.
  ''' </summary>
  Public Function GetShippingRegionExpressionsList(ShippingMethodID As Integer) As Dictionary(Of Integer, Integer)
   Dim db As Database = DatabaseFactory.CreateDatabase()
   Dim Cmd As DbCommand = db.GetStoredProcCommand("nsf_Shipping_GetShippingRegionExpressionsList")
   db.AddInParameter(Cmd, "@ShippingMethodID", DbType.Int32, ShippingMethodID)
   Dim tmpDic As New Dictionary(Of Integer, Integer)
   Using dr As IDataReader = db.ExecuteReader(Cmd)
    While dr.Read()
     tmpDic.Add(Utility.GetInt32(dr, "ShippingRegionID"), Utility.GetInt32(dr, "ShippingExpressionsID"))
    End While
   End Using
   Return tmpDic
  End Function

  ''' <summary>
  ''' Returns every expressions row in reader order, or an empty list when there are none.
  ''' </summary>
  Public Function GetShippingExpressionsList() As List(Of ShippingExpressionsInfo)
   Dim db As Database = DatabaseFactory.CreateDatabase()
   Dim Cmd As DbCommand = db.GetStoredProcCommand("nsf_Shipping_GetShippingExpressionsList")
   Dim dataList As New List(Of ShippingExpressionsInfo)


   Using dr As IDataReader = db.ExecuteReader(Cmd)
    While dr.Read()
     dataList.Add(FillShippingExpressionsInfo(dr))
    End While
   End Using
   Return dataList
  End Function

  ''' <summary>
  ''' First row for the ID, or Nothing when the procedure returns no rows.
  ''' </summary>
  Public Function GetShippingExpressions(ShippingExpressionsID As Integer) As ShippingExpressionsInfo
   Dim db As Database = DatabaseFactory.CreateDatabase()
   Dim Cmd As DbCommand = db.GetStoredProcCommand("nsf_Shipping_GetShippingExpressions")
   db.AddInParameter(Cmd, "@ShippingExpressionsID", DbType.Int32, ShippingExpressionsID)
   Using dr As IDataReader = db.ExecuteReader(Cmd)
    While dr.Read()
     Return FillShippingExpressionsInfo(dr)
    End While
   End Using
   Return Nothing
  End Function

  Public Function AddShippingExpressions(expressionsInfo As ShippingExpressionsInfo) As Integer
   Dim db As Database = DatabaseFactory.CreateDatabase()
   Dim Cmd As DbCommand = db.GetStoredProcCommand("nsf_Shipping_AddShippingExpressions")
   ' Same key-before-insert pattern as AddShippingRegion, using the "ShippingExpressionsID" key
   ' name.
   Dim NewkeysID As Integer = Globals.GetKeys("ShippingExpressionsID", "")
   db.AddInParameter(Cmd, "@ShippingExpressionsID", DbType.Int32, NewkeysID)
   db.AddInParameter(Cmd, "@ExpressionsDescription", DbType.String, expressionsInfo.ExpressionsDescription)
   db.AddInParameter(Cmd, "@Expressions", DbType.String, expressionsInfo.Expressions)
   db.AddInParameter(Cmd, "@IsValid", DbType.Boolean, expressionsInfo.IsValid)
   db.ExecuteNonQuery(Cmd)
   Return NewkeysID
  End Function

  Public Sub DeleteShippingExpressions(shippingExpressionsID As Integer)
   Dim db As Database = DatabaseFactory.CreateDatabase()
   Dim Cmd As DbCommand = db.GetStoredProcCommand("nsf_Shipping_DeleteShippingExpressions")
   db.AddInParameter(Cmd, "@ShippingExpressionsID", DbType.Int32, shippingExpressionsID)
   db.ExecuteNonQuery(Cmd)
  End Sub

  Public Sub UpdateShippingExpressionsQuick(shippingRegionID As Integer, isValid As Boolean)
   Dim db As Database = DatabaseFactory.CreateDatabase()
   Dim Cmd As DbCommand = db.GetStoredProcCommand("nsf_Shipping_UpdateShippingExpressionsQuick")
   db.AddInParameter(Cmd, "@ShippingExpressionsID", DbType.Int32, shippingRegionID)
   db.AddInParameter(Cmd, "@IsValid", DbType.Boolean, isValid)
   db.ExecuteNonQuery(Cmd)
  End Sub

  ''' <summary>
  ''' Writes description, expression text and validity for the row selected by the object's
  ''' ShippingExpressionsID.
  ''' </summary>
  Public Sub UpdateShippingExpressions(shippingExpressions As ShippingExpressionsInfo)
   Dim db As Database = DatabaseFactory.CreateDatabase()
   Dim Cmd As DbCommand = db.GetStoredProcCommand("nsf_Shipping_UpdateShippingExpressions")
   db.AddInParameter(Cmd, "@ShippingExpressionsID", DbType.Int32, shippingExpressions.ShippingExpressionsID)
   db.AddInParameter(Cmd, "@ExpressionsDescription", DbType.String, shippingExpressions.ExpressionsDescription)
   db.AddInParameter(Cmd, "@Expressions", DbType.String, shippingExpressions.Expressions)
   db.AddInParameter(Cmd, "@IsValid", DbType.Boolean, shippingExpressions.IsValid)
   db.ExecuteNonQuery(Cmd)
  End Sub

#Region "private function"

  ''' <summary>
  ''' Reads columns by name from the reader's current row, so the column order in the procedure's
  ''' result does not matter.
  ''' </summary>
  Private Function FillShippingRegionInfo(dr As IDataReader) As ShippingRegionInfo
   Dim DataInfo As New ShippingRegionInfo
   DataInfo.IsValid = Utility.GetBoolean(dr, "IsValid")
   DataInfo.Name = Utility.GetString(dr, "Name")
   DataInfo.RegionDescription = Utility.GetString(dr, "RegionDescription")
   DataInfo.ShippingRegionID = Utility.GetInt32(dr, "ShippingRegionID")
   Return DataInfo
  End Function

  ''' <summary>
  ''' ShippingExpressionsID is not filled here, so objects returned by the method read calls keep
  ''' its default of 0.
  ''' </summary>
  Private Function FillShippingMethodInfo(dr As IDataReader) As ShippingMethodInfo
   Dim DataInfo As New ShippingMethodInfo
   ' Unlike the other columns, the ID is read through the indexer and CInt, not a Utility helper,
   ' so a DBNull value here throws InvalidCastException.
   DataInfo.ShippingMethodID = CInt(dr("ShippingMethodID"))
   DataInfo.InsuranceFeeRate = Utility.GetDecimal(dr, "InsuranceFeeRate")
   DataInfo.IsInsurance = Utility.GetBoolean(dr, "IsInsurance")
   DataInfo.IsValid = Utility.GetBoolean(dr, "IsValid")
   DataInfo.ItemOrder = Utility.GetInt32(dr, "ItemOrder")
   DataInfo.MiniInsuranceFee = Utility.GetDecimal(dr, "MiniInsuranceFee")
   DataInfo.ShippingMethodDescription = Utility.GetString(dr, "ShippingMethodDescription")
   DataInfo.ShippingMethodFeeType = Utility.GetInt32(dr, "ShippingMethodFeeType")
   DataInfo.ShippingMethodName = Utility.GetString(dr, "ShippingMethodName")
   DataInfo.ShippingPrice = Utility.GetDecimal(dr, "ShippingPrice")
   DataInfo.ShippingRegionIDs = Utility.GetString(dr, "ShippingRegionIDs")
   DataInfo.PaymentMethodIDs = Utility.GetString(dr, "PaymentMethodIDs")
   ' CType accepts any integer for the enum, including values that match no named member.
   DataInfo.ShippingType = CType(Utility.GetInt32(dr, "ShippingType"), ShippingType)
   Return DataInfo
  End Function

  ''' <summary>
  ''' Maps the four expressions columns onto a new ShippingExpressionsInfo.
  ''' </summary>
  Private Function FillShippingExpressionsInfo(dr As IDataReader) As ShippingExpressionsInfo
   Dim DataInfo As New ShippingExpressionsInfo
   DataInfo.Expressions = Utility.GetString(dr, "Expressions")
   DataInfo.ExpressionsDescription = Utility.GetString(dr, "ExpressionsDescription")
   DataInfo.ShippingExpressionsID = Utility.GetInt32(dr, "ShippingExpressionsID")
   DataInfo.IsValid = Utility.GetBoolean(dr, "IsValid")
   Return DataInfo
  End Function
#End Region
 End Class
End Namespace
