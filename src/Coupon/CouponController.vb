' Adds, updates, deletes and reads coupon rows through stored procedures, one database call per
' public method. Each method opens the default Enterprise Library database, builds a
' stored-procedure command, binds CouponInfo values as typed parameters and runs it. Reads turn
' each returned row into a CouponInfo through FillCouponInfo. The controller keeps no state
' between calls. AddCoupon and UpdateCoupon bind the same twelve data fields after the ID, so a
' new CouponInfo field has to be added to both of them and to FillCouponInfo.
Imports System
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TeltaDex.Common

Namespace Coupon
    Public Class CouponController

        Public Function AddCoupon(CouponInfo As CouponInfo) As Integer
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_Coupon_AddCoupon")

            Dim CouponID As Integer

            ' The key is fetched before any parameter is bound. If the insert then throws, the
            ' fetched value is never returned.
            CouponID = Globals.GetKeys("CouponID", "")

            db.AddInParameter(dbCommand, "@CouponID", DbType.Int32, CouponID)
            db.AddInParameter(dbCommand, "@Amount", DbType.Decimal, CouponInfo.Amount)
            db.AddInParameter(dbCommand, "@CategoryID", DbType.Int32, CouponInfo.CategoryID)
            db.AddInParameter(dbCommand, "@Coupon", DbType.String, CouponInfo.Coupon)
            db.AddInParameter(dbCommand, "@CouponType", DbType.Int32, CouponInfo.CouponType)
            db.AddInParameter(dbCommand, "@Discount", DbType.Decimal, CouponInfo.Discount)
            db.AddInParameter(dbCommand, "@ExpireDate", DbType.Date, CouponInfo.ExpireDate)
            db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, CouponInfo.ProductID)
            db.AddInParameter(dbCommand, "@StartDate", DbType.Date, CouponInfo.StartDate)
            db.AddInParameter(dbCommand, "@Status", DbType.Int32, CouponInfo.Status)
            db.AddInParameter(dbCommand, "@Times", DbType.Int32, CouponInfo.Times)
            db.AddInParameter(dbCommand, "@TimesUsed", DbType.Int32, CouponInfo.TimesUsed)
            db.AddInParameter(dbCommand, "@WithSubCat", DbType.Boolean, CouponInfo.WithSubCat)

            db.ExecuteNonQuery(dbCommand)

            Return CouponID
        End Function

        ''' <summary>
        ''' The affected-row count from ExecuteNonQuery is discarded, so an ID with no matching row
        ''' raises no error here.
        ''' </summary>
        Public Sub DeleteCoupon(CouponID As Integer)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_Coupon_DeleteCoupon")
            db.AddInParameter(dbCommand, "@CouponID", DbType.Int32, CouponID)
            db.ExecuteNonQuery(dbCommand)
        End Sub

        ''' <summary>
        ''' Writes every field back to the row named by CouponInfo.CouponID, TimesUsed included. The
        ''' stored usage count becomes whatever the object holds.
        ''' </summary>
        Public Sub UpdateCoupon(CouponInfo As CouponInfo)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_Coupon_UpdateCoupon")
            db.AddInParameter(dbCommand, "@CouponID", DbType.Int32, CouponInfo.CouponID)
            db.AddInParameter(dbCommand, "@Amount", DbType.Decimal, CouponInfo.Amount)
            db.AddInParameter(dbCommand, "@CategoryID", DbType.Int32, CouponInfo.CategoryID)
            db.AddInParameter(dbCommand, "@Coupon", DbType.String, CouponInfo.Coupon)
            db.AddInParameter(dbCommand, "@CouponType", DbType.Int32, CouponInfo.CouponType)
            db.AddInParameter(dbCommand, "@Discount", DbType.Decimal, CouponInfo.Discount)
            db.AddInParameter(dbCommand, "@ExpireDate", DbType.Date, CouponInfo.ExpireDate)
            db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, CouponInfo.ProductID)
            db.AddInParameter(dbCommand, "@StartDate", DbType.Date, CouponInfo.StartDate)
            db.AddInParameter(dbCommand, "@Status", DbType.Int32, CouponInfo.Status)
            db.AddInParameter(dbCommand, "@Times", DbType.Int32, CouponInfo.Times)
            db.AddInParameter(dbCommand, "@TimesUsed", DbType.Int32, CouponInfo.TimesUsed)
            db.AddInParameter(dbCommand, "@WithSubCat", DbType.Boolean, CouponInfo.WithSubCat)
            db.ExecuteNonQuery(dbCommand)
        End Sub

        Public Function GetCoupon(CouponID As Integer) As List(Of CouponInfo)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_Coupon_GetCouponList")
            db.AddInParameter(dbCommand, "@CouponID", DbType.Int32, CouponID)
            Dim Coupons As List(Of CouponInfo) = New List(Of CouponInfo)()
            Using dr As IDataReader = db.ExecuteReader(dbCommand)
                While dr.Read()
                    Coupons.Add(FillCouponInfo(dr))
                End While
            End Using
            Return Coupons
        End Function

        ''' <summary>
        ''' Maps the row the reader is positioned on, so Read must already have returned True. Each
        ''' CType throws InvalidCastException on a NULL column, so the procedure must return values
        ''' for all of these columns.
        ''' </summary>
        Private Function FillCouponInfo(dr As IDataReader) As CouponInfo
            Dim CouponInfo As CouponInfo = New CouponInfo()
            CouponInfo.CouponID = CType(dr("CouponID"), Integer)
            CouponInfo.Amount = CType(dr("Amount"), Decimal)
            CouponInfo.CategoryID = CType(dr("CategoryID"), Integer)
            CouponInfo.Coupon = CType(dr("Coupon"), String)
            CouponInfo.CouponID = CType(dr("CouponID"), Integer)
            ' CouponType and Status arrive as stored numbers and are cast to their enums. A number
            ' with no named member still converts without error.
            CouponInfo.CouponType = CType(dr("CouponType"), CouponType)
            CouponInfo.Discount = CType(dr("Discount"), Decimal)
            CouponInfo.ExpireDate = CType(dr("ExpireDate"), DateTime)
            CouponInfo.ProductID = CType(dr("ProductID"), Integer)
            CouponInfo.StartDate = CType(dr("StartDate"), DateTime)
            CouponInfo.Status = CType(dr("Status"), CouponStatus)
            CouponInfo.Times = CType(dr("Times"), Integer)
            CouponInfo.TimesUsed = CType(dr("TimesUsed"), Integer)
            CouponInfo.WithSubCat = CType(dr("WithSubCat"), Boolean)
            Return CouponInfo
        End Function

    End Class
End Namespace
