Imports System.Data.Odbc
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace pelritoExternalData
    ''' <summary>Runs the named queries of the Queries folder on the ODBC database of the EXTERNALDATA setting.</summary>
    Public Class DesktopExternalDataSource
        ''' <summary>
        ''' Writes one JFL record a row and returns the number of records; -1 when the query file is
        ''' missing, -2 when the connection or the SQL fails.
        ''' </summary>
        Public Function PerformQuery(ByVal sQueryName As String, ByVal oParameters As List(Of String), ByVal sJFLfile As String) As Integer
            ' The query name maps straight to a file name, so "Assets" reads Queries\Assets.SQL
            ' under the desktop data folder.
            Dim sSQLfile As String = GetMyDaldarixDesktopDataFolder() & "\Queries\" & sQueryName & ".SQL"
            Dim nRecords As Integer = 0

            ' A missing file returns -1 before any connection is tried, so the JFL file is left
            ' untouched.
            If Not File.Exists(sSQLfile) Then Return -1
            Try
                ' The EXTERNALDATA setting is used whole as the ODBC connection string; any
                ' failure from here on, including opening or writing the output file, returns -2.
                Using oConnection As New OdbcConnection(GetConfigSetting("EXTERNALDATA")), oCommand As New OdbcCommand(File.ReadAllText(sSQLfile), oConnection)
                    For Each sValue As String In oParameters
                        ' ODBC binds "?" markers by position, so the list order must match the
                        ' order of the markers in the SQL text.
                        oCommand.Parameters.AddWithValue("?", sValue)
                    Next
                    oConnection.Open()
                    ' The writer is created only after ExecuteReader succeeds, so SQL that fails
                    ' does not create or empty the JFL file.
                    Using oReader As OdbcDataReader = oCommand.ExecuteReader(), oWriter As New StreamWriter(sJFLfile)
                        Do While oReader.Read()
                            ' Adding _FOID and _GEOM up front keeps them second and third in every
                            ' line, since later assignment only changes their values.
                            Dim oRecord As New JObject(New JProperty("_CLASS", sQueryName), New JProperty("_FOID", ""), New JProperty("_GEOM", ""))
                            Dim aXYZ() As String = {"0", "0", "0"}
                            For n As Integer = 0 To oReader.FieldCount - 1
                                ' Invariant culture keeps the decimal point, so 1.5 stays "1.5"
                                ' and the comma-joined _GEOM still splits into three parts.
                                Dim sText As String = Convert.ToString(oReader.GetValue(n), Globalization.CultureInfo.InvariantCulture)
                                ' Only FOID, X, Y and Z match in any case; other columns keep the
                                ' name the driver reports, and a later column with the same name
                                ' overwrites an earlier one.
                                Select Case oReader.GetName(n).ToUpper
                                    Case "FOID" : oRecord("_FOID") = sText
                                    Case "X" : aXYZ(0) = sText
                                    Case "Y" : aXYZ(1) = sText
                                    Case "Z" : aXYZ(2) = sText
                                    Case Else : oRecord(oReader.GetName(n)) = sText
                                End Select
                            Next
                            ' Coordinates a row lacks stay "0", so X=1.5 and Y=2.5 with no Z give
                            ' "1.5,2.5,0".
                            oRecord("_GEOM") = String.Join(",", aXYZ)
                            oWriter.WriteLine(oRecord.ToString(Formatting.None))
                            nRecords += 1
                        Loop
                    End Using
                End Using
            Catch
                Return -2
            End Try
            Return nRecords
        End Function
    End Class
End Namespace
