' Lists, reads, adds, updates and deletes currency rows through stored procedures, and each public
' method opens the default database and runs one command. Rows become CurrencyInfo objects through
' the shared FillCurrencyInfo, which is Friend so other code in the assembly can map currency rows
' from its own readers. A shared instance is exposed through Instance, but the class can also be
' created directly because it keeps no per-call state.
Imports System
Imports System.Data
Imports System.Data.Common
Imports TeltaDex.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data

Namespace Currency
    Public Class CurrencyController
        ''' <summary>
        ''' Set on the first read of Instance and kept for the life of the AppDomain.
        ''' </summary>
        Private Shared _Instance As CurrencyController

#Region "public method"
        ''' <summary>
        ''' Creates the shared controller the first time it is read and returns that same object
        ''' afterwards.
        ''' </summary>
        Public Shared ReadOnly Property Instance() As CurrencyController
            Get
                If IsNothing(_Instance) Then
                    _Instance = New CurrencyController()
                End If
                Return _Instance
            End Get
        End Property

        ''' <summary>
        ''' List the currencys 
        ''' </summary>
        ''' <returns>List CurrencyInfo</returns>
        Public Function GetCurrencyList() As List(Of CurrencyInfo)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim cmd As DbCommand = db.GetStoredProcCommand("nsf_Currency_GetCurrencyList")

            Dim currencyList As List(Of CurrencyInfo) = New List(Of CurrencyInfo)
            ' Each row becomes one CurrencyInfo in the order the procedure returns them. No rows
            ' gives an empty list.
            Using dr As IDataReader = db.ExecuteReader(cmd)
                While dr.Read()
                    currencyList.Add(FillCurrencyInfo(dr))
                End While
            End Using
            Return currencyList
        End Function

        ''' <summary>
        ''' Get CurrencyInfo by CurrencyInfo ID
        ''' </summary>
        ''' <returns>CurrencyInfo</returns>
        Public Function GetCurrencyInfo(CurrencyID As Integer) As CurrencyInfo
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim cmd As DbCommand = db.GetStoredProcCommand("nsf_Currency_GetCurrency")
            db.AddInParameter(cmd, "@CurrencyID", DbType.Int32, CurrencyID)
            ' Only the first row is mapped. The Return inside the loop leaves the method and the
            ' Using block disposes the reader. With no rows the loop never runs and Nothing is
            ' returned.
            Using dr As IDataReader = db.ExecuteReader(cmd)
                While dr.Read()
                    Return CurrencyController.FillCurrencyInfo(dr)
                End While
            End Using
            Return Nothing
        End Function

        ''' <summary>
        ''' add Currency in table Currency
        ''' </summary>
        ''' <returns>int:currencyID</returns>
        Public Function AddCurrency(Currency As CurrencyInfo) As Integer
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_Currency_AddCurrency")

            Dim currencyID As Integer
            currencyID = Globals.GetKeys("CurrencyID", "")
            db.AddInParameter(dbCommand, "CurrencyID", DbType.Int32, currencyID)
            db.AddInParameter(dbCommand, "Description", DbType.String, Currency.Description)
            db.AddInParameter(dbCommand, "Code", DbType.String, Currency.Code)
            db.ExecuteNonQuery(dbCommand)
            Return currencyID
        End Function

        ''' <summary>
        ''' updata currency
        ''' </summary>
        Public Sub UpdateCurrency(Currency As CurrencyInfo)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_Currency_UpdateCurrency")

            db.AddInParameter(dbCommand, "CurrencyID", DbType.Int32, Currency.CurrencyID)
            db.AddInParameter(dbCommand, "Code", DbType.String, Currency.Code)
            db.AddInParameter(dbCommand, "Description", DbType.String, Currency.Description)
            db.ExecuteNonQuery(dbCommand)
        End Sub

        ''' <summary>
        ''' delete currency by id 
        ''' </summary>
        Public Sub DeleteCurrency(CurrencyID As Integer)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_Currency_DeleteCurrency")
            db.AddInParameter(dbCommand, "CurrencyID", DbType.Int32, CurrencyID)
            db.ExecuteNonQuery(dbCommand)
        End Sub
#End Region

#Region "internal method"
        ''' <summary>
        ''' fill currencyInfo
        ''' </summary>
        ''' <returns>currency</returns>
        Friend Shared Function FillCurrencyInfo(reader As IDataReader) As CurrencyInfo
            Dim currency As CurrencyInfo = New CurrencyInfo()
            currency.CurrencyID = CType(reader("CurrencyID"), Integer)
            currency.Code = reader("Code").ToString()
            currency.Description = reader("Description").ToString()
            Return currency
        End Function
#End Region
    End Class
End Namespace
