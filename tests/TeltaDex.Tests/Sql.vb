Imports System.Configuration
Imports Npgsql

''' <summary>Plain SQL for the rows that the shop's other tools write (images, feature values, reviews).</summary>
Public Module Sql

    ''' <summary>Runs text, whose @p1, @p2 ... take values in order, and returns the first value it selects.</summary>
    Public Function Execute(ByVal text As String, ParamArray values As Object()) As Object
        Using connection As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("TeltaDex").ConnectionString)
            connection.Open()
            Using command As New NpgsqlCommand(text, connection)
                For i As Integer = 0 To values.Length - 1
                    command.Parameters.AddWithValue("p" & (i + 1), values(i))
                Next
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

End Module
