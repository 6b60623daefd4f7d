' Runs a named external query from a small form, either producing a results file locally and
' optionally zipping and uploading it by FTP to a recipient folder, or, for names starting with
' "Retrieve", downloading a zip from that folder and turning it into a CSV data source. A run
' starts in btnRun_Click, pressed by the user or fired by TimerStart, which Form1_Load arms when a
' query name comes from the command line or saved settings. RunQueryScript picks the receive path
' or the send path. Every step reports progress through lblStatus. The query, the recipient and
' both checkboxes are saved to config settings on each run and read back at load.
Imports System.IO

Public Class frmExternalQueryRunner
    ''' <summary>
    ''' The Refresh is needed because the whole run happens on the UI thread, so the label would not
    ''' repaint otherwise. The one-second pause is added to every message: a successful send to a
    ''' recipient shows seven captions, so it takes at least seven seconds longer.
    ''' </summary>
    Private Sub SetStatusCaption(ByVal sText As String)
        lblStatus.Text = sText
        lblStatus.Refresh()
        pauseForSecs(1.0#)
    End Sub

    ''' <summary>
    ''' Handles both the progress and the error events of the FTP object. It does not pause, so
    ''' frequent transfer messages do not slow the transfer.
    ''' </summary>
    Private Sub FTPProgrss(ByVal sMsg As String)
        lblStatus.Text = sMsg
        lblStatus.Refresh()
    End Sub

    ''' <summary>
    ''' Only a .CSV target is converted. For any other extension the result stays False and no
    ''' output file is written.
    ''' </summary>
    Private Function ConvertToFinalFormat(ByVal sJFL As String, ByVal sRESULTS As String) As Boolean
        ConvertToFinalFormat = False

        Dim oConverter As New JFLtoASCII
        Select Case Path.GetExtension(sRESULTS).ToUpper
            Case ".CSV"
                ConvertToFinalFormat = oConverter.ConvertJFLtoCSV(sJFL, sRESULTS, False, False, False, "")
        End Select

        oConverter = Nothing
    End Function
    ''' <summary>
    ''' The query always writes a JFL file beside the requested path, for example "C:\LV\Out.CSV"
    ''' gives "C:\LV\Out.JFL", which is then converted. The returned value is PerformQuery's count,
    ''' and callers treat a negative count as failure. The conversion result does not affect the
    ''' return value.
    ''' </summary>
    Private Function RunQuery(ByVal sQueryname As String, ByVal sRESULTS As String) As Integer
        Dim oExternalData As New pelritoExternalData.DesktopExternalDataSource
        Dim sJFLresults As String

        sJFLresults = Path.ChangeExtension(sRESULTS, ".JFL")
        RunQuery = oExternalData.PerformQuery(sQueryname, New List(Of String), sJFLresults)
        If Path.GetExtension(sRESULTS).ToUpper <> ".JFL" Then ConvertToFinalFormat(sJFLresults, sRESULTS)
    End Function

    ''' <summary>
    ''' Puts the file at the archive root. Any exception from the zip library is reported as False
    ''' rather than thrown.
    ''' </summary>
    Private Function ZipFile(ByVal sJFL As String, ByVal sZIP As String) As Boolean
        Try
            Dim zip As New Ionic.Zip.ZipFile(sZIP)
            zip.AddFile(sJFL, "\")
            zip.Save()
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Extracts into the folder that holds the zip, overwriting existing files. Every entry is
    ''' checked first, so one bad entry means nothing is extracted.
    ''' </summary>
    Private Function UnZipFile(ByVal sZIP As String) As Boolean
        Try
            Using zip As New Ionic.Zip.ZipFile(sZIP)
                Dim sBase As String = Path.GetFullPath(Path.GetDirectoryName(sZIP))
                ' The trailing separator stops a sibling folder from passing the prefix test, for
                ' example "C:\LiveView2\x" would otherwise match base "C:\LiveView".
                If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then sBase &= Path.DirectorySeparatorChar
                For Each oEntry As Ionic.Zip.ZipEntry In zip
                    Dim sTarget As String = Path.GetFullPath(Path.Combine(sBase, oEntry.FileName))
                    ' An entry such as "..\x.JFL" resolves outside the base folder and makes the
                    ' whole unzip fail.
                    If Not sTarget.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then Return False
                Next
                zip.ExtractAll(Path.GetDirectoryName(sZIP), Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
            End Using
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The remote path is the recipient folder plus the zip's file name, joined with a backslash.
    ''' For example, recipient "abc" and "...\ExternalQuery.ZIP" give "abc\ExternalQuery.ZIP".
    ''' Connection details must be loaded from settings before connect.
    ''' </summary>
    Private Function FTPsend(ByVal sZIP As String, ByVal sRecipient As String) As Boolean
        Dim oFTP As New pelritoFTP

        oFTP.ReadConfigFromSettings()
        AddHandler oFTP.eProgressMessage, AddressOf FTPProgrss
        AddHandler oFTP.eErrorMessage, AddressOf FTPProgrss

        If Not oFTP.connect(True) Then Return False
        If Not oFTP.SendToFTP(sZIP, sRecipient & "\" & Path.GetFileName(sZIP), False) Then Return False

        RemoveHandler oFTP.eProgressMessage, AddressOf FTPProgrss
        RemoveHandler oFTP.eErrorMessage, AddressOf FTPProgrss

        Return True
    End Function

    ''' <summary>
    ''' Converts only a .CSV source, passing "Remote" to the converter. It then deletes the source
    ''' file whatever its extension.
    ''' </summary>
    Private Sub ConvertToJFL(ByVal sCSV As String, ByVal sJFL As String)
        Dim oConverter As New JFLtoASCII

        Select Case Path.GetExtension(sCSV).ToUpper
            Case ".CSV"
                oConverter.ConvertCSVtoJFL(sCSV, sJFL, "Remote")
        End Select
        DeleteFile(sCSV)
    End Sub
    ''' <summary>
    ''' Builds the remote name the same way FTPsend does, so a file uploaded for a recipient is
    ''' fetched back from the same path into the local sZIP.
    ''' </summary>
    Private Function FTPdownload(ByVal sZIP As String, ByVal sRecipient As String) As Boolean
        Dim oFTP As New pelritoFTP
        Dim sRemoteFile As String

        oFTP.ReadConfigFromSettings()
        AddHandler oFTP.eProgressMessage, AddressOf FTPProgrss
        AddHandler oFTP.eErrorMessage, AddressOf FTPProgrss

        If Not oFTP.connect(True) Then Return False
        sRemoteFile = sRecipient & "\" & Path.GetFileName(sZIP)
        If Not oFTP.RetrieveFromFTP(sRemoteFile, sZIP, False) Then Return False

        RemoveHandler oFTP.eProgressMessage, AddressOf FTPProgrss
        RemoveHandler oFTP.eErrorMessage, AddressOf FTPProgrss


        Return True
    End Function

    ''' <summary>
    ''' A file counts as current only if it exists, is at least 1000 bytes and was last written
    ''' within the period. "day" means the same calendar date, and "month" means the same month and
    ''' year. Any other period string gives False. For example, a file written 31 January and
    ''' checked on 1 February with "month" is not current.
    ''' </summary>
    Private Function isFileCurrent(ByVal sFile As String, ByVal sAllowedAge As String) As Boolean
        Dim dLastModTime As DateTime

        If Not File.Exists(sFile) Then Return False
        'If the file size is approximately zero, we must download (was most likely an interrupted download)
        If GetFileLength(sFile) < 1000 Then Return False

        dLastModTime = File.GetLastWriteTime(sFile)
        Select Case sAllowedAge
            Case "day"
                If dLastModTime.Date = Now.Date Then Return True
            Case "month"
                If dLastModTime.Month = Now.Month AndAlso dLastModTime.Year = Now.Year Then Return True
        End Select

        Return False
    End Function


    ''' <summary>
    ''' Results go to ExternalQuery.JFL in the LiveView data folder unless the query text names its
    ''' own results file. The results are zipped and uploaded only when a recipient is given.
    ''' </summary>
    Private Function RunQueryScriptSend(ByVal sQueryName As String, ByVal sRecipient As String) As Boolean
        Dim sFOLDER As String
        Dim sRESULTS As String
        Dim sZIP As String
        Dim nResults As Integer

        sFOLDER = GetMyDaldarixDesktopDataFolder() & "\LiveView"
        Directory.CreateDirectory(sFOLDER)
        sRESULTS = sFOLDER & "\ExternalQuery.JFL"
        sZIP = sFOLDER & "\ExternalQuery.ZIP"

        lnkAbort.Visible = False
        ' "Q1,Out.CSV" becomes query "Q1", results "LiveView\Out.CSV" and zip "LiveView\Out.ZIP".
        ' Fields after the second comma are ignored.
        If getCharCount(sQueryName, ",") > 0 Then       'If user pasted a command with a Results file in it, use that results file in the output file so it is echoed back to them on return
            Dim sResultsFile As String
            sResultsFile = getCSVField(1, sQueryName, ",")
            sQueryName = getCSVField(0, sQueryName, ",")
            sRESULTS = sFOLDER & "\" & sResultsFile
            sZIP = Path.ChangeExtension(sRESULTS, ".ZIP")
        End If

        ' Old outputs are removed before the query runs, so a failed run cannot leave a stale zip
        ' or results file to be uploaded. Failing to delete stops the run.
        If Not DeleteFile(sZIP) Then
            SetStatusCaption("Unable to clear results zip file")
            Return False
        End If

        If Not DeleteFile(sRESULTS) Then
            SetStatusCaption("Unable to clear results file")
            Return False
        End If

        SetStatusCaption("Starting Query...")
        nResults = RunQuery(sQueryName, sRESULTS)

        ' Only a negative count is a failure. Zero results still carry on to zip and upload.
        If nResults < 0 Then
            SetStatusCaption("Query Failed")
            Return False
        Else
            SetStatusCaption(nResults & " results OK")
        End If

        ' An empty recipient makes this a local-only run that stops after the query.
        If sRecipient <> "" Then
            SetStatusCaption("Zipping...")
            If Not ZipFile(sRESULTS, sZIP) Then
                SetStatusCaption("Failed to Zip")
                Return False
            Else
                SetStatusCaption("Zipped OK")
            End If

            SetStatusCaption("Uploading To " & sRecipient & "...")
            If Not FTPsend(sZIP, sRecipient) Then
                SetStatusCaption("Failed to upload")
                Return False
            End If
            SetStatusCaption("Query uploaded sucessfully")
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds a CSV beside the zip from the JFL of the same base name, for example "History.ZIP" is
    ''' read as "History.JFL" and written as "History.CSV". It returns silently if that JFL is
    ''' absent.
    ''' </summary>
    Private Sub QuickJFLToCSV(ByVal sLocalFile As String)
        Dim sJFLFile As String
        Dim sCSVFile As String
        Dim oReader As StreamReader
        Dim oWriter As StreamWriter
        Dim sBuffer As String
        Dim sHeader As String
        Dim sClass As String
        Dim dDATAREC As pelritoMaths.dPT3d
        Dim sOutRec As String
        Dim sFieldname As String
        Dim oJSONfields As List(Of String)

        sJFLFile = Path.ChangeExtension(sLocalFile, ".JFL")
        If Not File.Exists(sJFLFile) Then Exit Sub

        SetStatusCaption("Preparing DataSource")

        sCSVFile = Path.ChangeExtension(sLocalFile, ".CSV")
        oReader = New StreamReader(sJFLFile)
        oWriter = New StreamWriter(sCSVFile)

        sHeader = ""
        oJSONfields = Nothing

        ' Lines without _CLASS are skipped. The header and field list come from the first classed
        ' line, and every later line is written against that same field list. For example, fields
        ' _CLASS,_FOID,_GEOM,Name,Size give the header "FOID,X,Y,Name,Size".
        Do
            sBuffer = oReader.ReadLine
            If sBuffer Is Nothing Then Exit Do

            sClass = ExtractJSONfield("_CLASS", sBuffer)
            If sClass <> "" Then
                If sHeader = "" Then
                    sHeader = "FOID,X,Y,"
                    oJSONfields = ExtractJSONFieldNames(sBuffer)

                    For Each sFieldname In oJSONfields
                        If sFieldname.StartsWith("_") Then Continue For
                        sHeader &= sFieldname & ","
                    Next

                    sHeader = sHeader.Trim(",")

                    oWriter.WriteLine(sHeader)
                End If

                ' X and Y come from the _GEOM value and are written with three decimals. Field
                ' values are written unquoted.
                dDATAREC = New pelritoMaths.dPT3d(ExtractJSONfield("_GEOM", sBuffer))
                sOutRec = ExtractJSONfield("_FOID", sBuffer) & "," & dDATAREC.X.ToString("0.000") & "," & dDATAREC.Y.ToString("0.000") & ","
                For Each sFieldname In oJSONfields
                    If sFieldname.StartsWith("_") Then Continue For

                    sOutRec &= ExtractJSONfield(sFieldname, sBuffer) & ","
                Next

                sOutRec = sOutRec.Trim(",")
                oWriter.WriteLine(sOutRec)
            End If
        Loop

        oReader.Close()
        oWriter.Close()

        SetStatusCaption("DataSource OK")
    End Sub

    ''' <summary>
    ''' Copies each downloaded file into the LiveView folder when its length differs from the copy
    ''' already there and it is not empty. A file of the same length is treated as unchanged and
    ''' skipped. Only zips are unzipped and converted, and the first unzip failure stops the
    ''' remaining files.
    ''' </summary>
    Private Function ProcessDownloadedFiles()
        Dim aFiles() As String
        Dim sDownloadFolder As String
        Dim sViewFolder As String
        Dim sDownloadedFile As String
        Dim sFinalfile As String

        'Moves the downloaded files to the desktop directories and converts them if nexessary
        sDownloadFolder = Path.GetDirectoryName(GetMyMappingDeskTopFolder()) & "\LiveViewDownload"
        sViewFolder = GetMyDaldarixDesktopDataFolder() & "\LiveView"
        Directory.CreateDirectory(sViewFolder)

        aFiles = Directory.GetFiles(sDownloadFolder)

        For Each sDownloadedFile In aFiles
            sFinalfile = sViewFolder & "\" & Path.GetFileName(sDownloadedFile)

            If GetFileLength(sFinalfile) <> GetFileLength(sDownloadedFile) And GetFileLength(sDownloadedFile) > 0 Then
                CopyFile(sDownloadedFile, sFinalfile)

                If Path.GetExtension(sFinalfile).ToUpper = ".ZIP" Then
                    SetStatusCaption("Unzipping...")
                    If Not UnZipFile(sFinalfile) Then
                        SetStatusCaption("Failed to unzip")
                        Return False
                    End If
                    SetStatusCaption("Unzipped OK")

                    QuickJFLToCSV(sFinalfile)
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Downloads into the LiveViewDownload folder. ProcessDownloadedFiles, called afterwards, moves
    ''' the file on.
    ''' </summary>
    Private Function RunQueryScriptRecieve(ByVal sQueryName As String, ByVal sRecipient As String) As Boolean
        Dim sDownloadFolder As String
        Dim sFinalfile As String
        Dim bFileOK As Boolean

        sDownloadFolder = Path.GetDirectoryName(GetMyMappingDeskTopFolder()) & "\LiveViewDownload"
        Directory.CreateDirectory(sDownloadFolder)
        sFinalfile = sDownloadFolder & "\ExternalQuery.ZIP"
        bFileOK = False

        ' Substring(9) drops the nine-character "Retrieve|" prefix, so "Retrieve|History.zip"
        ' becomes "History.zip". "Retrieve|a" is only 10 characters long and falls back to
        ' ExternalQuery.ZIP.
        If sQueryName.Length > 10 Then
            sFinalfile = sDownloadFolder & "\" & sQueryName.Substring(9)
        End If

        'If teh user says it to check age, and if the file has already today, then don't bother actually downloading it again
        If chkAgeCheck.Checked AndAlso isFileCurrent(sFinalfile, "day") Then
            bFileOK = True
        End If

        If Not bFileOK Then
            SetStatusCaption("Starting Download...")
            If Not FTPdownload(sFinalfile, sRecipient) Then
                SetStatusCaption("Failed to download")
                Return False
            End If
            SetStatusCaption("Downloaded OK")
        End If


        SetStatusCaption("Download Complete")
        Return True


    End Function

    ''' <summary>
    ''' The "Retrieve" prefix test is case-sensitive, and every other name is sent. btnRun_Click
    ''' does not check the result, and the Run button is hidden only after success.
    ''' </summary>
    Private Function RunQueryScript(ByVal sQueryName As String, ByVal sRecipient As String) As Boolean
        lnkAbort.Visible = False

        If sQueryName.StartsWith("Retrieve") Then
            If Not RunQueryScriptRecieve(sQueryName, sRecipient) Then Return False
            ' The monthly history zip is fetched before ProcessDownloadedFiles, so it is copied
            ' and converted in the same pass.
            If (txtRecipient.Text.ToLower = "surrey") And chkAgeCheck.Checked Then DoHistoryDownloadIfNeeded()
            If Not ProcessDownloadedFiles() Then Return False
        Else
            If Not RunQueryScriptSend(sQueryName, sRecipient) Then Return False

        End If

        SetStatusCaption("Procedure Complete")
        btnRun.Visible = False

        Return True
    End Function

    ''' <summary>
    ''' History.ZIP is downloaded again only when the local copy was not written this calendar
    ''' month. Download failure is not reported to the caller.
    ''' </summary>
    Private Sub DoHistoryDownloadIfNeeded()
        Dim sDownloadFolder As String
        Dim sFinalfile As String

        sDownloadFolder = Path.GetDirectoryName(GetMyMappingDeskTopFolder()) & "\LiveViewDownload"
        sFinalfile = sDownloadFolder & "\History.ZIP"

        If isFileCurrent(sFinalfile, "month") Then Exit Sub
        RunQueryScriptRecieve("Retrieve|History.zip", txtRecipient.Text)
    End Sub
    ''' <summary>
    ''' Checkboxes are stored as "1" or "0", matching the values Form1_Load tests for.
    ''' </summary>
    Private Sub SaveQueryState()
        SetConfigSetting("AUTOQUERY", txtQueryName.Text)
        SetConfigSetting("AUTOQUERYRECIP", txtRecipient.Text)
        If chkLaunch.Checked Then
            SetConfigSetting("AUTOQUERYLAUNCH", "1")
        Else
            SetConfigSetting("AUTOQUERYLAUNCH", "0")
        End If
        If chkAgeCheck.Checked Then
            SetConfigSetting("AUTOQUERYAGECHECK", "1")
        Else
            SetConfigSetting("AUTOQUERYAGECHECK", "0")
        End If

    End Sub
    ''' <summary>
    ''' The button and the timer are disabled so a timer tick cannot start a second run during this
    ''' synchronous one. When the launch box is ticked, the desktop application is started and the
    ''' form closes whatever the query outcome.
    ''' </summary>
    Private Sub btnRun_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRun.Click
        Dim sExe As String

        btnRun.Enabled = False
        TimerStart.Enabled = False
        SaveQueryState()
        RunQueryScript(txtQueryName.Text, txtRecipient.Text)
        btnRun.Enabled = True

        If chkLaunch.Checked Then
            sExe = getAppPath() & "\K-Desktop.exe"
            StartNewApp(sExe, "", True, False)
            Close()
        End If
    End Sub

    ''' <summary>
    ''' A command line of the form "Query|Recipient" takes priority over saved settings. Any
    ''' non-empty query name then arms the auto-start timer.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sCommand As String

        sCommand = Command()

        If sCommand <> "" Then       'If it is seeing a command run a query, then run it
            txtQueryName.Text = getCSVField(0, sCommand, "|")
            txtRecipient.Text = getCSVField(1, sCommand, "|")
        Else                        'otherwise load it from settings, in case we are in AutoRun mode
            txtQueryName.Text = GetConfigSetting("AUTOQUERY")
            txtRecipient.Text = GetConfigSetting("AUTOQUERYRECIP")

        End If

        If GetConfigSetting("AUTOQUERYLAUNCH") = "1" Then
            chkLaunch.Checked = True
        Else
            chkLaunch.Checked = False
        End If

        If GetConfigSetting("AUTOQUERYAGECHECK") = "1" Then
            chkAgeCheck.Checked = True
        Else
            chkAgeCheck.Checked = False
        End If

        If txtQueryName.Text <> "" Then
            TimerStart.Enabled = True
            lblStatus.Text = "5secs to Launch"
        End If

    End Sub

    ''' <summary>
    ''' The timer stops itself first, so it fires only once. The click handler ignores its
    ''' arguments, so Nothing is passed.
    ''' </summary>
    Private Sub TimerStart_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerStart.Tick
        TimerStart.Enabled = False
        btnRun_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' This only cancels a pending auto-start. RunQueryScript hides the link once a run has begun.
    ''' </summary>
    Private Sub lnkAbort_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkAbort.LinkClicked
        lnkAbort.Visible = False
        lblStatus.Text = "Aborted"
        TimerStart.Enabled = False
    End Sub

    ''' <summary>
    ''' These empty handlers do nothing. The label, the launch box and the query text are read only
    ''' when a run starts.
    ''' </summary>
    Private Sub lblStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblStatus.Click

    End Sub

    Private Sub chkLaunch_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkLaunch.CheckedChanged

    End Sub

    Private Sub txtQueryName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtQueryName.TextChanged

    End Sub
End Class
