''' <summary>
''' Drives frmExternalQueryRunner as a user does. tests/run.sh gives these tests a fresh home folder
''' with the settings file, the Assets query (three rows) and an FTP server whose root is ftp/.
''' </summary>
Public Class FormTests
    ''' <summary>
    ''' Every path below derives from the documents folder, so the tests touch only the home folder
    ''' set up for them.
    ''' </summary>
    Private ReadOnly sHome As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
    Private ReadOnly sLiveView As String = sHome & "/Daldarix/Desktop Data/LiveView/"
    Private ReadOnly sDownload As String = sHome & "/Daldarix/LiveViewDownload/"
    Private ReadOnly sServer As String = sHome & "/ftp/surrey/"
    ''' <summary>
    ''' BareStartRepeatsSavedRun counts this log's lines to tell how many launches have happened.
    ''' </summary>
    Private ReadOnly sLog As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "K-Desktop.log")
    Private oStatuses As New List(Of String)

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with empty LiveView,
    ''' download and server folders and no log.
    ''' </summary>
    Public Sub New()
        For Each sFolder In {sLiveView, sDownload, sServer}
            If Directory.Exists(sFolder) Then Directory.Delete(sFolder, True)
            Directory.CreateDirectory(sFolder)
        Next
        File.Delete(sLog)
    End Sub

    Private Function NewForm() As frmExternalQueryRunner
        Dim oForm As New frmExternalQueryRunner
        ' Every status change is recorded in order, so tests can check messages shown before the
        ' last one.
        AddHandler oForm.lblStatus.TextChanged, Sub() oStatuses.Add(oForm.lblStatus.Text)
        oForm.Show()
        Return oForm
    End Function

    ''' <summary>Fills the boxes, ticks the ticks and clicks Run; returns the last status.</summary>
    Private Function Run(ByVal sQuery As String, ByVal sRecipient As String, Optional ByVal bAgeCheck As Boolean = False, Optional ByVal bLaunch As Boolean = False) As String
        Dim oForm As frmExternalQueryRunner = NewForm()
        oForm.txtQueryName.Text = sQuery
        oForm.txtRecipient.Text = sRecipient
        oForm.chkAgeCheck.Checked = bAgeCheck
        oForm.chkLaunch.Checked = bLaunch
        ' Cleared after Show, so the countdown text shown on loading is not counted as part of the
        ' run.
        oStatuses.Clear()
        oForm.btnRun.PerformClick()
        ' The form may close itself during the run; then only the recorded status is checked.
        If Not oForm.IsDisposed Then
            ' The Run button is hidden exactly when the run ends with "Procedure Complete".
            Assert.Equal(oStatuses.Last = "Procedure Complete", Not oForm.btnRun.Visible)
            oForm.Close()
        End If
        Return oStatuses.Last
    End Function

    Private Sub MakeZip(ByVal sZip As String, ByVal sEntry As String, ByVal nRecords As Integer)
        Using oZip As New Ionic.Zip.ZipFile(sZip)
            oZip.CompressionLevel = Ionic.Zlib.CompressionLevel.None
            ' Record n has FOID "Rn", _GEOM "n,2.5,0" and a random note, joined by line feeds and
            ' stored uncompressed; with 2 records, R2 becomes "R2,2.000,2.500," and its note in
            ' CSV.
            oZip.AddEntry(sEntry, String.Join(vbLf, Enumerable.Range(1, nRecords).Select(Function(n) "{""_CLASS"":""Remote"",""_FOID"":""R" & n & """,""_GEOM"":""" & n & ",2.5,0"",""note"":""" & Guid.NewGuid().ToString() & """}")))
            oZip.Save()
        End Using
    End Sub

    Private Function CSVLines(ByVal sFile As String) As String()
        Return File.ReadAllLines(sLiveView & sFile)
    End Function

    <Fact>
    Public Sub LocalRunWritesJFL()
        Assert.Equal("Procedure Complete", Run("Assets", ""))
        Assert.Contains("3 results OK", oStatuses)
        Dim aLines() As String = File.ReadAllLines(sLiveView & "ExternalQuery.JFL")
        Assert.Equal(3, aLines.Length)
        ' The line keeps _CLASS, _FOID and _GEOM first, followed by the query's other columns in
        ' their order.
        Assert.Equal("{""_CLASS"":""Assets"",""_FOID"":""A1"",""_GEOM"":""1.5,2.5,0"",""name"":""Pump"",""kind"":""water""}", aLines(0))
    End Sub

    <Fact>
    Public Sub CSVTargetIsConverted()
        ' A comma after the query name names a CSV target: the JFL goes to Assets.JFL and is then
        ' converted without Z or CLASS columns.
        Assert.Equal("Procedure Complete", Run("Assets,Assets.CSV", ""))
        Assert.Equal(3, File.ReadAllLines(sLiveView & "Assets.JFL").Length)
        Assert.Equal({"FOID,X,Y,name,kind", "A1,1.500,2.500,Pump,water", "A2,3.000,4.000,Valve,gas", "A3,5.000,6.000,Hydrant,water"}, CSVLines("Assets.CSV"))
    End Sub

    <Fact>
    Public Sub FailedQueriesShowQueryFailed()
        ' A missing query file and SQL the database rejects end in the same status.
        Assert.Equal("Query Failed", Run("NoSuchQuery", ""))
        File.WriteAllText(sHome & "/Daldarix/Desktop Data/Queries/Broken.SQL", "SELECT nothing FROM nowhere")
        Assert.Equal("Query Failed", Run("Broken", ""))
    End Sub

    <Fact>
    Public Sub SendUploadsZip()
        Assert.Equal("Procedure Complete", Run("Assets", "surrey"))
        Assert.Contains("Query uploaded sucessfully", oStatuses)
        Using oZip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(sServer & "ExternalQuery.ZIP")
            ' The uploaded zip holds the JFL and nothing else.
            Assert.Equal({"ExternalQuery.JFL"}, oZip.EntryFileNames.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub RetrieveWritesCSV()
        ' Removing LiveView checks that a retrieve recreates it.
        Directory.Delete(sLiveView, True)
        MakeZip(sServer & "ExternalQuery.ZIP", "ExternalQuery.JFL", 2)
        Assert.Equal("Procedure Complete", Run("Retrieve", "surrey"))
        Assert.True(File.Exists(sDownload & "ExternalQuery.ZIP"))
        Dim aLines() As String = CSVLines("ExternalQuery.CSV")
        ' One header line plus the two records of the zip.
        Assert.Equal(3, aLines.Length)
        Assert.Equal("FOID,X,Y,note", aLines(0))
        Assert.StartsWith("R2,2.000,2.500,", aLines(2))
    End Sub

    <Fact>
    Public Sub RetrieveFailures()
        ' A name after "|" selects the remote file, and one the server does not hold ends the run
        ' at the download.
        Assert.Equal("Failed to download", Run("Retrieve|Other.zip", "surrey"))
        Using oZip As New Ionic.Zip.ZipFile(sServer & "ExternalQuery.ZIP")
            oZip.AddEntry("ExternalQuery.JFL", "{}")
            ' An entry whose path leaves the target folder makes the whole unzip fail, so not even
            ' the other entry is written.
            oZip.AddEntry("../Escaped.JFL", "{}")
            oZip.Save()
        End Using
        Assert.Equal("Failed to unzip", Run("Retrieve", "surrey"))
        Assert.False(File.Exists(sLiveView & "ExternalQuery.JFL"))
        Assert.False(File.Exists(sLiveView & "../Escaped.JFL"))
    End Sub

    <Fact>
    Public Sub AbortStopsCountdown()
        Dim oForm As frmExternalQueryRunner = NewForm()
        Assert.True(oForm.TimerStart.Enabled)
        Assert.Equal("5secs to Launch", oForm.lblStatus.Text)
        ' LinkLabel has no PerformClick, so the protected OnLinkClicked is invoked by reflection
        ' with the first link to act as a click.
        oForm.lnkAbort.GetType().GetMethod("OnLinkClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oForm.lnkAbort, {New LinkLabelLinkClickedEventArgs(oForm.lnkAbort.Links(0))})
        Assert.False(oForm.TimerStart.Enabled)
        Assert.Equal("Aborted", oForm.lblStatus.Text)
        oForm.Close()
    End Sub

    ''' <summary>
    ''' A run of "Retrieve" for surrey with both ticks takes today's download without fetching it,
    ''' fetches History.zip, and launches the desktop program; a bare start then repeats it.
    ''' </summary>
    <Fact>
    Public Sub BareStartRepeatsSavedRun()
        ' Only the download folder holds an ExternalQuery.ZIP, with 40 records, so 41 CSV lines
        ' below can come only from that local copy; the server holds History.zip with 2.
        MakeZip(sDownload & "ExternalQuery.ZIP", "ExternalQuery.JFL", 40)
        MakeZip(sServer & "History.zip", "History.JFL", 2)
        For nStart As Integer = 1 To 2
            If nStart = 1 Then
                Assert.Equal("Procedure Complete", Run("Retrieve", "surrey", True, True))
            Else
                Directory.Delete(sLiveView, True)
                Directory.CreateDirectory(sLiveView)
                ' The second start runs telveNix.exe under mono with no arguments and must finish
                ' within 60 seconds.
                Dim oProcess As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "telveNix.exe") & """") With {.UseShellExecute = False})
                Assert.True(oProcess.WaitForExit(60000))
            End If
            ' 41 is the header plus the 40 local records; 3 is the header plus History's 2
            ' records.
            Assert.Equal(41, CSVLines("ExternalQuery.CSV").Length)
            Assert.Equal(3, CSVLines("History.CSV").Length)
            ' The launched program writes the log on its own schedule, so this polls up to 50
            ' times at 100 ms for one line per start so far.
            For n As Integer = 1 To 50
                If File.Exists(sLog) AndAlso File.ReadAllLines(sLog).Length = nStart Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.Equal(nStart, File.ReadAllLines(sLog).Length)
        Next
    End Sub
End Class
