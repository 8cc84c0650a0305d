Namespace def

    ''' <summary>
    ''' What the export reads as globals: the settings and the connection string.
    ''' </summary>
    Public Module Globals

        Public gConfig As MarcoPoloSettings
        Public gCxString As String

        ''' <summary>
        ''' Loads MarcoPoloExport.xml, shipped beside the exe, into gConfig and gCxString.
        ''' </summary>
        Public Sub LoadSettings()
            Using strm = File.OpenRead(Path.Combine(AppContext.BaseDirectory, "MarcoPoloExport.xml"))
                gConfig = CType(New XmlSerializer(GetType(MarcoPoloSettings)).Deserialize(strm), MarcoPoloSettings)
            End Using
            gCxString = gConfig.ConnectionString
        End Sub

    End Module

    Public Class MarcoPoloSettings
        Public DaysToGenerate As Integer
        Public FTPDoTransfer As Boolean
        Public FTPServer As String
        Public FTPUser As String
        Public FTPPassword As String
        Public FTPFolder As String
        Public ConnectionString As String
    End Class

End Namespace
