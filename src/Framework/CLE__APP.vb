Namespace CLE__APP

    ''' <summary>The databases a statement may be meant for: here all of them are the one company database.</summary>
    Public Enum DBTIPO
        DBAZI
        BASEDAT
        QAPPLIC
        TESTI
    End Enum

    ''' <summary>The user working with the application.</summary>
    Public Class Utente
        Public Nome As String = Environment.UserName
    End Class

    ''' <summary>
    ''' The application object the data-access classes reach as oApp: who works, how many decimals,
    ''' and where the database is (provider name and connection string, by default from My.Settings).
    ''' </summary>
    Public Class Applicazione
        Public InfoError As String = "SytaVan"
        Public User As New Utente
        Public NDecPrzUn As Integer = My.Settings.NDecPrzUn
        Public NDecImporti As Integer = My.Settings.NDecImporti
        Public ProviderName As String = My.Settings.DbProviderName
        Public ConnectionString As String = My.Settings.DbConnectionString

        ''' <summary>The text to show for a message of the program: the given text itself.</summary>
        Public Function Tr(ByVal oCaller As Object, ByVal lCodice As Long, ByVal strTesto As String) As String
            Return strTesto
        End Function
    End Class

End Namespace
