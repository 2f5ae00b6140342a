Namespace Global.TeltaDex.Common
    ''' <summary>Shop-wide helpers that every controller shares.</summary>
    Public Class Globals

        ''' <summary>
        ''' The next key for keyName. The keys are kept in the database, one row a name, and raised
        ''' there in one statement, so they stay unique across runs and processes.
        ''' </summary>
        Public Shared Function GetKeys(ByVal keyName As String, ByVal keyGroup As String) As Integer
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_Globals_GetKeys")
            db.AddInParameter(dbCommand, "@KeyName", DbType.String, keyName)
            Return CInt(db.ExecuteScalar(dbCommand))
        End Function

    End Class
End Namespace
