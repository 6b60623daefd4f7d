Imports System.IO
Imports System.Net

''' <summary>Sends and fetches files on the FTP server of the FTPHOST, FTPPORT, FTPUSER and FTPPASSWORD settings.</summary>
Public Class pelritoFTP
    ''' <summary>
    ''' Status and errors leave the class only through these events; the public methods catch every
    ''' exception and return False instead.
    ''' </summary>
    Public Event eProgressMessage(ByVal sMsg As String)
    Public Event eErrorMessage(ByVal sMsg As String)

    Private sHost As String
    Private sPort As String
    Private sUser As String
    Private sPassword As String
    ''' <summary>
    ''' Passive mode is the default until connect sets it.
    ''' </summary>
    Private bPassive As Boolean = True

    ''' <summary>
    ''' Must run before connect or any transfer, since the request address and login come only from
    ''' these fields.
    ''' </summary>
    Public Sub ReadConfigFromSettings()
        sHost = GetConfigSetting("FTPHOST")
        sPort = GetConfigSetting("FTPPORT")
        sUser = GetConfigSetting("FTPUSER")
        sPassword = GetConfigSetting("FTPPASSWORD")
    End Sub

    Private Function NewRequest(ByVal sRemoteFile As String, ByVal sMethod As String, ByVal bAsciiMode As Boolean) As FtpWebRequest
        Dim oRequest As FtpWebRequest = WebRequest.Create("ftp://" & sHost & If(sPort = "", "", ":" & sPort) & "/" & sRemoteFile)

        oRequest.Method = sMethod
        oRequest.Credentials = New NetworkCredential(sUser, sPassword)
        oRequest.UsePassive = bPassive
        ' ASCII mode turns off binary transfers; each request carries its own settings, so no
        ' connection state is kept between calls.
        oRequest.UseBinary = Not bAsciiMode
        Return oRequest
    End Function

    ''' <summary>Checks that the server answers and takes the login; bPassiveMode selects passive transfers.</summary>
    Public Function connect(ByVal bPassiveMode As Boolean) As Boolean
        bPassive = bPassiveMode
        Try
            RaiseEvent eProgressMessage("Connecting to " & sHost & "...")
            ' Asking for the working directory at the root is enough to test that the server
            ' answers and accepts the login; the response is closed at once.
            NewRequest("", WebRequestMethods.Ftp.PrintWorkingDirectory, False).GetResponse().Close()
        Catch ex As Exception
            RaiseEvent eErrorMessage("Unable to connect: " & ex.Message)
            Return False
        End Try
        Return True
    End Function

    Public Function SendToFTP(ByVal sLocalFile As String, ByVal sRemoteFile As String, ByVal bAsciiMode As Boolean) As Boolean
        Try
            Dim oRequest As FtpWebRequest = NewRequest(sRemoteFile, WebRequestMethods.Ftp.UploadFile, bAsciiMode)
            ' The request stream must be closed, at the end of this Using, before GetResponse,
            ' which finishes the upload and surfaces the server's reply.
            Using oSource As Stream = File.OpenRead(sLocalFile), oTarget As Stream = oRequest.GetRequestStream()
                CopyWithProgress(oSource, oTarget, "Uploaded ")
            End Using
            oRequest.GetResponse().Close()
        Catch ex As Exception
            RaiseEvent eErrorMessage("Upload failed: " & ex.Message)
            Return False
        End Try
        Return True
    End Function

    Public Function RetrieveFromFTP(ByVal sRemoteFile As String, ByVal sLocalFile As String, ByVal bAsciiMode As Boolean) As Boolean
        Try
            ' If the server refuses the file, GetResponse throws before File.Create runs, so an
            ' existing local file is left as it was; otherwise it is overwritten.
            Using oResponse As WebResponse = NewRequest(sRemoteFile, WebRequestMethods.Ftp.DownloadFile, bAsciiMode).GetResponse(),
                  oSource As Stream = oResponse.GetResponseStream(), oTarget As Stream = File.Create(sLocalFile)
                CopyWithProgress(oSource, oTarget, "Downloaded ")
            End Using
        Catch ex As Exception
            RaiseEvent eErrorMessage("Download failed: " & ex.Message)
            Return False
        End Try
        Return True
    End Function

    Private Sub CopyWithProgress(ByVal oSource As Stream, ByVal oTarget As Stream, ByVal sAction As String)
        ' The upper bound 65535 gives a buffer of 65536 bytes.
        Dim aBuffer(65535) As Byte
        Dim nRead As Integer
        Dim nTotal As Long

        Do
            nRead = oSource.Read(aBuffer, 0, aBuffer.Length)
            If nRead <= 0 Then Exit Do
            oTarget.Write(aBuffer, 0, nRead)
            nTotal += nRead
            ' One event per block with the running total, so 100000 bytes report 65536 and then
            ' 100000 when each read fills the buffer.
            RaiseEvent eProgressMessage(sAction & nTotal & " bytes")
        Loop
    End Sub
End Class
