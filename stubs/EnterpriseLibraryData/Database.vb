' Stand-in for Microsoft Enterprise Library Data (Microsoft.Practices.EnterpriseLibrary.Data), which no
' package registry here serves. It holds only the members the TeltaDex library calls and hands all work
' to the ADO.NET provider that the configured connection string names (DbProviderFactories), as
' Enterprise Library's generic database does. As SQL Server and its client did for the library, it
' ignores blanks at the ends of a parameter name and converts each value to its parameter's DbType.
Imports System.Configuration
Imports System.Data
Imports System.Data.Common

Namespace Global.Microsoft.Practices.EnterpriseLibrary.Data

    ''' <summary>Creates the default database that the dataConfiguration section names.</summary>
    Public NotInheritable Class DatabaseFactory

        Private Sub New()
        End Sub

        Public Shared Function CreateDatabase() As Database
            Dim section As Object = ConfigurationManager.GetSection("dataConfiguration")
            Dim name As String = Nothing
            ' The name is found only when the section reads as a Hashtable, as a
            ' DictionarySectionHandler gives; Enterprise Library reads its own typed
            ' dataConfiguration section instead.
            If TypeOf section Is Hashtable Then name = CStr(CType(section, Hashtable)("defaultDatabase"))
            Dim settings As ConnectionStringSettings = ConfigurationManager.ConnectionStrings(name)
            If settings Is Nothing Then
                Throw New ConfigurationErrorsException("The default database '" & name & "' has no connection string.")
            End If
            Return New Database(settings.ConnectionString, DbProviderFactories.GetFactory(settings.ProviderName))
        End Function

    End Class

    ''' <summary>A database reached through one ADO.NET provider and one connection string.</summary>
    Public Class Database

        Private ReadOnly _connectionString As String
        Private ReadOnly _factory As DbProviderFactory

        Public Sub New(ByVal connectionString As String, ByVal factory As DbProviderFactory)
            _connectionString = connectionString
            _factory = factory
        End Sub

        Public Function GetStoredProcCommand(ByVal storedProcedureName As String) As DbCommand
            Return CreateCommand(CommandType.StoredProcedure, storedProcedureName)
        End Function

        Public Function GetSqlStringCommand(ByVal query As String) As DbCommand
            Return CreateCommand(CommandType.Text, query)
        End Function

        Public Sub AddInParameter(ByVal command As DbCommand, ByVal name As String, ByVal dbType As DbType, ByVal value As Object)
            AddParameter(command, name, dbType, ParameterDirection.Input, ConvertValue(value, dbType))
        End Sub

        Public Sub AddOutParameter(ByVal command As DbCommand, ByVal name As String, ByVal dbType As DbType, ByVal size As Integer)
            AddParameter(command, name, dbType, ParameterDirection.Output, DBNull.Value).Size = size
        End Sub

        Public Function GetParameterValue(ByVal command As DbCommand, ByVal name As String) As Object
            Return command.Parameters(ParameterName(name)).Value
        End Function

        Public Function ExecuteReader(ByVal command As DbCommand) As IDataReader
            Open(command)
            Try
                Return command.ExecuteReader(CommandBehavior.CloseConnection)
            Catch
                command.Connection.Close()
                Throw
            End Try
        End Function

        Public Function ExecuteNonQuery(ByVal command As DbCommand) As Integer
            Using Open(command)
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteNonQuery(ByVal commandType As CommandType, ByVal commandText As String) As Integer
            Return ExecuteNonQuery(CreateCommand(commandType, commandText))
        End Function

        Public Function ExecuteScalar(ByVal command As DbCommand) As Object
            Using Open(command)
                Return command.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteDataSet(ByVal command As DbCommand) As DataSet
            Dim ds As New DataSet()
            Using Open(command)
                Using adapter As DbDataAdapter = _factory.CreateDataAdapter()
                    adapter.SelectCommand = command
                    adapter.Fill(ds)
                End Using
            End Using
            Return ds
        End Function

        Private Function CreateCommand(ByVal commandType As CommandType, ByVal commandText As String) As DbCommand
            Dim command As DbCommand = _factory.CreateCommand()
            command.CommandType = commandType
            command.CommandText = commandText
            Return command
        End Function

        Private Function Open(ByVal command As DbCommand) As DbConnection
            Dim connection As DbConnection = _factory.CreateConnection()
            connection.ConnectionString = _connectionString
            connection.Open()
            command.Connection = connection
            Return connection
        End Function

        Private Function AddParameter(ByVal command As DbCommand, ByVal name As String, ByVal dbType As DbType, ByVal direction As ParameterDirection, ByVal value As Object) As DbParameter
            Dim parameter As DbParameter = command.CreateParameter()
            parameter.ParameterName = ParameterName(name)
            parameter.DbType = dbType
            parameter.Direction = direction
            parameter.Value = value
            command.Parameters.Add(parameter)
            Return parameter
        End Function

        ''' <summary>The name the database sees: no '@', no blanks at the ends.</summary>
        Private Shared Function ParameterName(ByVal name As String) As String
            Return name.Trim().TrimStart("@"c).Trim()
        End Function

        Private Shared Function ConvertValue(ByVal value As Object, ByVal dbType As DbType) As Object
            If value Is Nothing OrElse value Is DBNull.Value Then Return DBNull.Value
            ' Enterprise Library hands the value to the provider as given, but here it is
            ' converted when added. Text that Convert cannot read throws at once, and 2.5 sent as
            ' Int32 becomes 2, because Convert rounds to even.
            Select Case dbType
                Case DbType.Int32 : Return Convert.ToInt32(value)
                Case DbType.Boolean : Return Convert.ToBoolean(value)
                Case DbType.Decimal, DbType.Currency : Return Convert.ToDecimal(value)
                Case DbType.Double : Return Convert.ToDouble(value)
                Case DbType.Date, DbType.DateTime : Return Convert.ToDateTime(value)
                Case DbType.String : Return Convert.ToString(value)
            End Select
            ' Any other DbType, such as Int64 or Guid, passes through unconverted.
            Return value
        End Function

    End Class

End Namespace
