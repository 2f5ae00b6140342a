Imports System.Configuration
Imports Npgsql

''' <summary>Plain SQL for the rows that the shop's other tools write (images, feature values, reviews).</summary>
Public Module Sql

    ''' <summary>Runs text, whose @p1, @p2 ... take values in order.</summary>
    Public Sub Execute(ByVal text As String, ParamArray values As Object())
        Using connection As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("TeltaDex").ConnectionString)
            connection.Open()
            Using command As New NpgsqlCommand(text, connection)
                For i As Integer = 0 To values.Length - 1
                    command.Parameters.AddWithValue("p" & (i + 1), values(i))
                Next
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Module
