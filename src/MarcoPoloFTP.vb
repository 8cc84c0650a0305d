Imports MarcoPoloExport.def

Public Class MarcoPoloFTP

    ''' <summary>
    ''' Sends each file, under its own name, to the FTP server and folder of the settings. The result
    ''' names each file sent or gives the server's error; False when any file failed.
    ''' </summary>
    Public Shared Function Upload(files As List(Of String), ByRef result As String) As Boolean

        Dim r As Boolean = True

        result = ""
        For Each fileName In files
            Try
                Dim request = CType(WebRequest.Create(String.Format("ftp://{0}/{1}/{2}", gConfig.FTPServer, gConfig.FTPFolder, Path.GetFileName(fileName))), FtpWebRequest)
                request.Method = WebRequestMethods.Ftp.UploadFile
                request.Credentials = New NetworkCredential(gConfig.FTPUser, gConfig.FTPPassword)
                Using strmOut = request.GetRequestStream, strmIn = File.OpenRead(fileName)
                    strmIn.CopyTo(strmOut)
                End Using
                request.GetResponse.Close()
                result &= String.Format("{0} envoyé{1}", Path.GetFileName(fileName), vbCrLf)
            Catch ex As Exception
                result &= String.Format("{0}: {1}{2}", Path.GetFileName(fileName), ex.Message, vbCrLf)
                r = False
            End Try
        Next

        Return r

    End Function

End Class
