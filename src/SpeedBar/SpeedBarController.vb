' Reads and writes speed bar entries through stored procedures, using an Enterprise Library
' database created from the default configuration on each call. The full list is loaded once and
' built row by row by FillSpeedBarInfo. It is then kept in the ASP.NET cache under the key
' "SpeedBar", and later list calls are served from there until ClearSpeedbarCache removes the
' entry. Single reads and the add, update, quick update and delete calls go straight to the
' database and leave the cached list untouched, so a caller that changes data must clear the cache
' before the list will show the change.
Imports System
Imports System.Data
Imports System.Web
Imports Microsoft.VisualBasic
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TeltaDex.Common.Globals

Namespace SpeedBar

    Public Class SpeedBarController

        ''' <summary>
        ''' Created on the first read of Instance and returned to every later caller; it holds no
        ''' state, since every data method opens its own database and command.
        ''' </summary>
        Private Shared _Instance As SpeedBarController
        Public Shared ReadOnly Property Instance() As SpeedBarController
            Get
                If IsNothing(_Instance) Then
                    _Instance = New SpeedBarController
                End If

                Return _Instance
            End Get
        End Property

        ''' <summary>
        ''' Gets a list of SpeedBar
        ''' </summary>
        ''' <returns>A list of SpeedBarInfo objects filled with the retrieved data</returns>
        Public Shared Function GetSpeedBarList() As List(Of SpeedBarInfo)


            ' The cache holds a reference to the list, so every caller gets the same list object,
            ' and changing it in place changes what later callers see.
            Dim objSpeedBarList As List(Of SpeedBarInfo) = HttpContext.Current.Cache("SpeedBar")

            If IsNothing(objSpeedBarList) Then

                Dim db As Database
                db = DatabaseFactory.CreateDatabase()
                Dim dbCommand As DbCommand
                Dim sSQL As String

                ' The procedure takes no parameters, and each row it returns becomes one entry, in
                ' the order the rows are read.
                sSQL = "nsf_SpeedBar_GetSpeedBarList"
                dbCommand = db.GetStoredProcCommand(sSQL)

                objSpeedBarList = New List(Of SpeedBarInfo)


                Using dataReader As IDataReader = db.ExecuteReader(dbCommand)
                    Do While dataReader.Read()
                        objSpeedBarList.Add(FillSpeedBarInfo(dataReader))
                    Loop

                End Using
                ' Inserted with no expiration or dependency, so the entry lasts until
                ' ClearSpeedbarCache removes it or the cache evicts it; an empty list is cached
                ' too, so a table with no rows is not queried again.
                HttpContext.Current.Cache.Insert("SpeedBar", objSpeedBarList)
                Return objSpeedBarList
            Else
                Return objSpeedBarList
            End If

         
        End Function
        ''' <summary>
        ''' Clear SpeedBar Cache
        ''' </summary>
        Public Sub ClearSpeedbarCache()

            ' Once the entry is gone, the next GetSpeedBarList call reloads the list from the
            ' database.
            If Not IsNothing(HttpContext.Current.Cache("SpeedBar")) Then
                HttpContext.Current.Cache.Remove("SpeedBar")

            End If
        End Sub

        ''' <summary>
        ''' Retrieve information about a speedbar.
        ''' </summary>
        ''' <param name="speedBarID">The id of the speedBar.</param>
        ''' <returns>A SpeedBarInfo object filled with the retrieved data</returns>
        Public Function GetSpeedBar(ByVal speedBarID As Integer) As SpeedBarInfo
            Dim db As Database
            db = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand

            Dim sSQL As String = "nsf_SpeedBar_GetSpeedBar"
            dbCommand = db.GetStoredProcCommand(sSQL)
            ' Only the first row is used, and when no row comes back the method returns Nothing,
            ' so callers must check for it; returning from inside the Using block still disposes
            ' the reader.
            db.AddInParameter(dbCommand, "BarID", DbType.Int32, speedBarID)

            Using dr As IDataReader = db.ExecuteReader(dbCommand)
                If dr.Read() Then
                    Return FillSpeedBarInfo(dr)
                End If
            End Using

            Return Nothing
        End Function

        ''' <summary>
        ''' Creates a SpeedBar on the store
        ''' </summary>
        ''' <param name="speedBar">The SpeedBar to create</param>
        ''' <returns>the id of the new SpeedBar</returns>
        Public Function AddSpeedBar(ByVal speedBar As SpeedBarInfo) As Integer
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand
            Dim sSQL As String = "nsf_SpeedBar_AddSpeedBar"
            dbCommand = db.GetStoredProcCommand(sSQL)

            ' The new id comes from GetKeys before the insert and is sent as BarID, so the
            ' returned value is the one passed to the procedure, and any BarID already set on
            ' speedBar is ignored.
            Dim speedBarID As Integer = GetKeys("SpeedBarID", "")

            db.AddInParameter(dbCommand, "BarID", DbType.Int32, speedBarID)
            db.AddInParameter(dbCommand, "Title", DbType.String, speedBar.Title)
            db.AddInParameter(dbCommand, "URL", DbType.String, speedBar.URL)
            db.AddInParameter(dbCommand, "ToolTip", DbType.String, speedBar.ToolTip)
            db.AddInParameter(dbCommand, "ItemOrder", DbType.Int32, speedBar.ItemOrder)
            db.AddInParameter(dbCommand, "IsValid", DbType.Boolean, speedBar.IsValid)
            db.AddInParameter(dbCommand, "Css", DbType.String, speedBar.CSS)

            db.ExecuteNonQuery(dbCommand)

            Return speedBarID
        End Function

        ''' <summary>
        ''' Updates a SpeedBar.
        ''' </summary>
        ''' <param name="speedBar">The SpeedBar to update.</param>
        Public Sub UpdateSpeedBar(ByVal speedBar As SpeedBarInfo)
            Dim db As Database
            db = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand

            Dim sSQL As String = "nsf_SpeedBar_UpdateSpeedBar"

            dbCommand = db.GetStoredProcCommand(sSQL)
            ' Every column is sent from speedBar, matched by its BarID, so fields left unset on
            ' the object go to the procedure as they stand.
            db.AddInParameter(dbCommand, "BarID", DbType.Int32, speedBar.BarID)
            db.AddInParameter(dbCommand, "Title", DbType.String, speedBar.Title)
            db.AddInParameter(dbCommand, "URL", DbType.String, speedBar.URL)
            db.AddInParameter(dbCommand, "ToolTip", DbType.String, speedBar.ToolTip)
            db.AddInParameter(dbCommand, "ItemOrder", DbType.Int32, speedBar.ItemOrder)
            db.AddInParameter(dbCommand, "IsValid", DbType.Boolean, speedBar.IsValid)
            db.AddInParameter(dbCommand, "Css", DbType.String, speedBar.CSS)
            db.ExecuteNonQuery(dbCommand)
        End Sub

        ''' <summary>
        ''' Updates quick a SpeedBar.
        ''' </summary>
        ''' <param name="BarID">The id of the SpeedBar to update.</param>
        ''' <param name="itemOrder">The new item order.</param>
        ''' <param name="IsValid">Whether the SpeedBar is valid.</param>
        Public Sub UpdateSpeedBarQuick(BarID As Integer,itemOrder As Integer, IsValid As Boolean)
            Dim db As Database
            db = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand

            ' Sends only the id, order and IsValid flag, so an entry can be reordered or toggled
            ' without first loading a whole SpeedBarInfo.
            Dim sSQL As String = "nsf_SpeedBar_UpdateSpeedBarQuick"

            dbCommand = db.GetStoredProcCommand(sSQL)
            db.AddInParameter(dbCommand, "BarID", DbType.Int32, BarID)
            db.AddInParameter(dbCommand, "ItemOrder", DbType.Int32, itemOrder)
            db.AddInParameter(dbCommand, "IsValid", DbType.Boolean, IsValid)
            db.ExecuteNonQuery(dbCommand)
        End Sub


        ''' <summary>
        ''' Deletes a SpeedBar from the store.
        ''' </summary>
        Public Sub DeleteSpeedBar(ByVal speedBarID As Integer)

            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand

            Dim sSQL As String = "nsf_SpeedBar_DeleteSpeedBar"

            dbCommand = db.GetStoredProcCommand(sSQL)
            db.AddInParameter(dbCommand, "BarID", DbType.Int32, speedBarID)
            db.ExecuteNonQuery(dbCommand)

        End Sub

        ''' <summary>
        ''' The reader must already sit on a row after Read. Each column is converted with CInt,
        ''' CBool or CStr, so a NULL in any of them throws rather than giving a default.
        ''' </summary>
        Private Shared Function FillSpeedBarInfo(ByVal reader As IDataReader) As SpeedBarInfo
            Dim speedBar As New SpeedBarInfo

            speedBar.BarID = CInt(reader.Item("BarID"))
            speedBar.IsValid = CBool(reader.Item("IsValid"))
            speedBar.ItemOrder = CInt(reader.Item("ItemOrder"))
            speedBar.Title = CStr(reader.Item("Title"))
            speedBar.ToolTip = CStr(reader.Item("ToolTip"))            
            speedBar.URL = CStr(reader.Item("URL"))
            speedBar.CSS = CStr(reader.Item("css"))

            Return speedBar
        End Function

    End Class

End Namespace
