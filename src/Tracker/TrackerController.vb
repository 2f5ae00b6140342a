Imports System
Imports System.Data
Imports System.Web
Imports Microsoft.VisualBasic
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TeltaDex.Common.Globals

Namespace Tracker
''' <summary>
''' The query methods return open data readers, and the caller must close or dispose them to release
''' the connection. The Add overloads that take a behavior need a current request with session
''' state.
''' </summary>
Public Class TrackerController

#Region " Constructors "

    Public Sub New()
    End Sub

#End Region

#Region " Methods "


    ''' <summary>
    ''' Gets TrackerInfo based on behavior id
    ''' </summary>
    ''' <param name="behaviorID">The id of the behavior</param>    
    ''' <returns>A DataReader object filled with the retrieved data</returns>
    Public Shared Function GetByBehaviorID(ByVal behaviorID As Integer) As System.Data.IDataReader
        ' The returned reader is still open, so read it inside a Using block.
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand = db.GetStoredProcCommand("NSF_Tracker_GetByBehaviorID")
        db.AddInParameter(dbCommand, "@behaviorID", DbType.Int32, behaviorID)        
        Return db.ExecuteReader(dbCommand)
    End Function
    ''' <summary>
    ''' Updates all unset tracking cookies from specified usersession with the given trackercookie value
    ''' </summary>
    ''' <param name="userName">The user name</param>
    ''' <param name="trackerCookie">The id of the tracker cookie</param>    
    Public Shared Sub SynchTrackingCookie(ByVal userName As String, ByVal trackerCookie As String)
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand = db.GetStoredProcCommand("NSF_Tracker_SynchTrackingCookie")
        db.AddInParameter(dbCommand, "@userName", DbType.String, userName)
        db.AddInParameter(dbCommand, "@trackerCookie", DbType.String, trackerCookie)
        db.ExecuteNonQuery(dbCommand)
    End Sub

    ''' <summary>
    ''' Gets the recently viewed products of a user
    ''' </summary>
    ''' <returns>A DataReader object filled with the retrieved data</returns>
    Public Shared Function GetRecentlyViewedProducts(ByVal username As String) As System.Data.IDataReader
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand = db.GetStoredProcCommand("NSF_Tracker_GetRecentlyViewedProducts")
        ' The parameter name differs in case from the one used in SynchTrackingCookie
        ' ("@userName"). Keep each name as the stored procedure declares it.
        db.AddInParameter(dbCommand, "@username", DbType.String, username)
        Return db.ExecuteReader(dbCommand)
    End Function


    ''' <summary>
    ''' Gets TrackerInfo based on behavior and product sku
    ''' </summary>
    ''' <param name="behaviorID">The id of the behavior</param>
    ''' <param name="sku">The sku of product</param>    
    ''' <returns>A DataReader object filled with the retrieved data</returns>
    Public Shared Function GetByProductAndBehavior(ByVal behaviorID As Integer, ByVal sku As String) As System.Data.IDataReader
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand = db.GetStoredProcCommand("NSF_Tracker_GetByProductAndBehavior")
        db.AddInParameter(dbCommand, "@behaviorID", DbType.Int32, behaviorID)
        db.AddInParameter(dbCommand, "@sku", DbType.String, sku)
        Return db.ExecuteReader(dbCommand)
    End Function

    ''' <summary>
    ''' Sets about a customer on Store
    ''' </summary>    
    ''' <param name="categoryID">The id of the category id to track.</param>
    Public Shared Sub Add(ByVal behavior As BehaviorType, ByVal categoryID As Integer, ByVal productID As String, ByVal searchString As String)
        ' Nothing passed for adID and promoID becomes 0 for these Integer parameters, so such rows
        ' record 0 for both.
        Add(behavior, categoryID, productID, searchString, Nothing, Nothing, String.Empty)
    End Sub
    ''' <summary>
    ''' Sets about a customer on Store
    ''' </summary>    
    ''' <param name="productID">The id of the product to track.</param>
    Public Shared Sub Add(ByVal behavior As BehaviorType, ByVal productID As String)
        ' Passing Nothing as categoryID gives 0, the same value an untouched TrackerInfo holds.
        Add(behavior, Nothing, productID, String.Empty, Nothing, Nothing, String.Empty)
    End Sub
    ''' <summary>
    ''' Sets about a customer on Store
    ''' </summary>    
    ''' <param name="categoryID">The id of the category id to track.</param>
    Public Shared Sub Add(ByVal behavior As BehaviorType, ByVal categoryID As Integer)
        Add(behavior, categoryID, String.Empty, String.Empty, Nothing, Nothing, String.Empty)
    End Sub
    ''' <summary>
    ''' Sets about a customer on Store
    ''' </summary>    
    Public Shared Sub Add(ByVal behavior As BehaviorType)
        Add(behavior, Nothing, String.Empty, String.Empty, Nothing, Nothing, String.Empty)
    End Sub

      ''' <summary>
    ''' Add trackking information
    ''' </summary>
    ''' <param name="track">Track information</param>
    Public Shared Function Add(ByVal track As TrackerInfo) As Integer
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand
        Dim sSQL As String = "nsf_Tracker_AddTracker"
        dbCommand = db.GetStoredProcCommand(sSQL)
        ' The key is taken from GetKeys before the insert, and the same value is returned to the
        ' caller.
        Dim trackID As Integer = GetKeys("TrackingID", "")
        db.AddInParameter(dbCommand, "TrackingID", DbType.Int32, trackID)
        db.AddInParameter(dbCommand, "UserName", DbType.String, track.UserName)
        db.AddInParameter(dbCommand, "AdID", DbType.Int32, track.AdID)
        db.AddInParameter(dbCommand, "PromoID", DbType.Int32, track.PromoID)
        db.AddInParameter(dbCommand, "ProductID", DbType.String, track.ProductID)
        db.AddInParameter(dbCommand, "CategoryID", DbType.Int32, track.CategoryID)
        db.AddInParameter(dbCommand, "PageURL", DbType.String, track.PageURL)
        ' The enum is sent as its integer value, which FillTrackerInfo converts back with CType.
        db.AddInParameter(dbCommand, "BehaviorID", DbType.Int32, CInt(track.Behavior))
        db.AddInParameter(dbCommand, "SearchString", DbType.String, track.SearchString)
        db.AddInParameter(dbCommand, "SessionID", DbType.String, track.SessionID)

        db.ExecuteNonQuery(dbCommand)

        Return trackID

    End Function

    ''' <summary>
    ''' Sets about a customer on Store
    ''' </summary>    
    ''' <param name="categoryID">The id of the category id to track.</param>
    Public Shared Sub Add(ByVal behavior As BehaviorType, ByVal categoryID As Integer, ByVal productID As String, ByVal searchString As String, ByVal adID As Integer, ByVal promoID As Integer, ByVal pageUrl As String)

        'get Information if not is present
        If pageUrl Is String.Empty Then pageUrl = HttpContext.Current.Request.Url.PathAndQuery
        ' Session is Nothing when session state is disabled for the page, and then this line
        ' throws. The user name comes from My.User.Name, the current request's principal.
        Dim sessionID As String = HttpContext.Current.Session.SessionID
        Dim track As TrackerInfo = New TrackerInfo
        track.Behavior = behavior
        track.CategoryID = categoryID
        track.ProductID = productID
        track.SearchString = searchString
        track.AdID = adID
        track.PromoID = promoID
        track.PageURL = pageUrl
        track.SessionID = sessionID
        track.UserName = My.User.Name

        ' Goes through Add(TrackerInfo), so every overload ends in the same insert and key
        ' allocation.
        Add(track)

    End Sub


    ''' <summary>
    ''' Every column listed below must exist in the reader. A DBNull in any of them makes the CInt,
    ''' CStr or CDate conversion throw InvalidCastException.
    ''' </summary>
    Friend Shared Function FillTrackerInfo(ByVal reader As IDataReader) As TrackerInfo

        Dim track As New TrackerInfo

        With track
            .TrackingID = CInt(reader!TrackingID)
            .UserName = CStr(reader!UserName)
            .AdID = CInt(reader!AdID)
            .PromoID = CInt(reader!PromoID)
            .ProductID = CStr(reader!ProductID)
            .CategoryID = CInt(reader!CategoryID)
            .PageURL = CStr(reader!PageURL)
            .Behavior = CType(CInt(reader!BehaviorID), BehaviorType)
            .SearchString = CStr(reader!SearchString)
            .SessionID = CStr(reader!SessionID)
            .CreatedOn = CDate(reader!CreatedOn)
        End With

        Return track
    End Function



#End Region

End Class

End Namespace
