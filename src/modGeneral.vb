Imports System.IO
Imports Newtonsoft.Json.Linq

Module modGeneral
    ''' <summary>
    ''' Waits without freezing the window by pumping messages every 20 ms; the pause can run a
    ''' little past dSecs because the last sleep is not shortened.
    ''' </summary>
    Public Sub pauseForSecs(ByVal dSecs As Double)
        Dim dUntil As DateTime = Now.AddSeconds(dSecs)
        Do While Now < dUntil
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>True when the file is gone afterwards, also when it was never there.</summary>
    Public Function DeleteFile(ByVal sFile As String) As Boolean
        Try
            ' Errors such as a locked file are swallowed; the existence check below decides the
            ' result.
            File.Delete(sFile)
        Catch
        End Try
        Return Not File.Exists(sFile)
    End Function

    Public Sub CopyFile(ByVal sFrom As String, ByVal sTo As String)
        ' An existing target file is overwritten.
        File.Copy(sFrom, sTo, True)
    End Sub

    Public Function GetFileLength(ByVal sFile As String) As Long
        ' A missing file reports 0, the same as an empty one.
        If Not File.Exists(sFile) Then Return 0
        Return New FileInfo(sFile).Length
    End Function

    Public Function GetMyDaldarixDesktopDataFolder() As String
        ' The folder is not created here; SetConfigSetting creates it before writing.
        Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Daldarix\Desktop Data"
    End Function

    Public Function GetMyMappingDeskTopFolder() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Daldarix\Mapping Desktop"
    End Function

    Public Function getCharCount(ByVal sText As String, ByVal sChar As String) As Integer
        ' Counts removed characters, so a one-character sChar gives its count, but "abab" with
        ' "ab" gives 4, not 2.
        Return sText.Length - sText.Replace(sChar, "").Length
    End Function

    ''' <summary>Field nField, counting from 0, of a delimited string; "" when there is no such field.</summary>
    Public Function getCSVField(ByVal nField As Integer, ByVal sText As String, ByVal sDelimiter As String) As String
        ' Split keeps empty fields, so "1.5,,0" has field 1 equal to "" and "1.5,2.5" has no field
        ' 2.
        Dim aFields() As String = Split(sText, sDelimiter)
        If nField >= aFields.Length Then Return ""
        Return aFields(nField)
    End Function

    ''' <summary>A JFL line's field as text; "" when the line has no such field or holds no JSON object.</summary>
    Public Function ExtractJSONfield(ByVal sField As String, ByVal sLine As String) As String
        Try
            ' & "" turns a missing field's Nothing into ""; non-string values such as numbers come
            ' back as their text.
            Return JObject.Parse(sLine).Value(Of String)(sField) & ""
        Catch
            Return ""
        End Try
    End Function

    Public Function ExtractJSONFieldNames(ByVal sLine As String) As List(Of String)
        ' Unlike ExtractJSONfield this throws on a line that is not a JSON object, and the list
        ' includes the underscore names.
        Return JObject.Parse(sLine).Properties().Select(Function(oProperty) oProperty.Name).ToList()
    End Function

    ''' <summary>The settings file: one KEY=VALUE line a setting.</summary>
    Private Function ConfigFile() As String
        Return GetMyDaldarixDesktopDataFolder() & "\telveNix.cfg"
    End Function

    Public Function GetConfigSetting(ByVal sKey As String) As String
        If Not File.Exists(ConfigFile()) Then Return ""
        For Each sLine As String In File.ReadAllLines(ConfigFile())
            ' Keys match case-sensitively and the first matching line wins; the value is the rest
            ' of the line, so "EXTERNALDATA=DSN=x" gives "DSN=x".
            If sLine.StartsWith(sKey & "=") Then Return sLine.Substring(sKey.Length + 1)
        Next
        Return ""
    End Function

    Public Sub SetConfigSetting(ByVal sKey As String, ByVal sValue As String)
        Dim oLines As New List(Of String)

        If File.Exists(ConfigFile()) Then oLines.AddRange(File.ReadAllLines(ConfigFile()))
        ' Removing every line of the key before appending leaves exactly one, now at the end of
        ' the file.
        oLines.RemoveAll(Function(sLine) sLine.StartsWith(sKey & "="))
        oLines.Add(sKey & "=" & sValue)
        ' The folder may not exist yet on a first run.
        Directory.CreateDirectory(GetMyDaldarixDesktopDataFolder())
        File.WriteAllLines(ConfigFile(), oLines)
    End Sub

    ''' <summary>The folder that holds the running telveNix.exe.</summary>
    Public Function getAppPath() As String
        ' BaseDirectory ends with a separator; trimming it lets callers append "\" and a file
        ' name.
        Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
    End Function

    Public Sub StartNewApp(ByVal sExe As String, ByVal sArguments As String, ByVal bNormalWindow As Boolean, ByVal bWaitForExit As Boolean)
        Dim oInfo As New ProcessStartInfo(sExe, sArguments)

        If Not bNormalWindow Then oInfo.WindowStyle = ProcessWindowStyle.Minimized
        Dim oProcess As Process = Process.Start(oInfo)
        ' Blocks the caller, and its window, until the started program exits.
        If bWaitForExit Then oProcess.WaitForExit()
    End Sub
End Module
