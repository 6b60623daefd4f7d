Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>Converts JFL files (one JSON record a line) to and from CSV files with a FOID,X,Y,... header.</summary>
Public Class JFLtoASCII
    ''' <param name="bIncludeZ">adds a Z column after Y</param>
    ''' <param name="bQuoteValues">puts each value in double quotes</param>
    ''' <param name="bIncludeClass">adds a CLASS column with each record's _CLASS</param>
    ''' <param name="sOnlyClass">when not "", writes only the records of that class</param>
    Public Function ConvertJFLtoCSV(ByVal sJFL As String, ByVal sCSV As String, ByVal bIncludeZ As Boolean, ByVal bQuoteValues As Boolean, ByVal bIncludeClass As Boolean, ByVal sOnlyClass As String) As Boolean
        ' The whole file is read before anything is written, because the header needs every field
        ' name that appears in any kept record.
        Dim oRecords As New List(Of JObject)
        Dim oFields As New List(Of String)

        Try
            For Each sLine As String In File.ReadAllLines(sJFL)
                ' Unparseable lines and lines with no or empty _CLASS give "" here and are
                ' skipped, so they never reach JObject.Parse below.
                Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
                If sClass = "" OrElse (sOnlyClass <> "" AndAlso sClass <> sOnlyClass) Then Continue For
                Dim oRecord As JObject = JObject.Parse(sLine)
                oRecords.Add(oRecord)
                For Each oProperty As JProperty In oRecord.Properties()
                    ' Names starting with "_" are left out because FOID, X, Y and CLASS come from
                    ' them; other names are kept in the order first seen across all records.
                    If Not oProperty.Name.StartsWith("_") AndAlso Not oFields.Contains(oProperty.Name) Then oFields.Add(oProperty.Name)
                Next
            Next

            Using oWriter As New StreamWriter(sCSV)
                Dim oColumns As New List(Of String)({"FOID", "X", "Y"})
                If bIncludeZ Then oColumns.Add("Z")
                If bIncludeClass Then oColumns.Add("CLASS")
                ' With no Z or CLASS and fields name and kind, the header is "FOID,X,Y,name,kind".
                oWriter.WriteLine(String.Join(",", oColumns.Concat(oFields)))

                For Each oRecord As JObject In oRecords
                    ' A missing or short _GEOM gives 0 for each absent part.
                    Dim dPoint As New pelritoMaths.dPT3d(oRecord.Value(Of String)("_GEOM"))
                    ' Coordinates always get three decimals, so 1.5 becomes "1.500".
                    Dim oValues As New List(Of String)({oRecord.Value(Of String)("_FOID"), dPoint.X.ToString("0.000"), dPoint.Y.ToString("0.000")})
                    If bIncludeZ Then oValues.Add(dPoint.Z.ToString("0.000"))
                    If bIncludeClass Then oValues.Add(oRecord.Value(Of String)("_CLASS"))
                    ' A record without a field gives Nothing, which & "" turns into "", so every
                    ' row has as many values as the header.
                    oValues.AddRange(oFields.Select(Function(sField) oRecord.Value(Of String)(sField) & ""))
                    ' Quoting applies to every value of the row, coordinates included, but never
                    ' to the header.
                    If bQuoteValues Then oValues = oValues.Select(Function(sValue) """" & sValue & """").ToList()
                    oWriter.WriteLine(String.Join(",", oValues))
                Next
            End Using
        Catch
            ' Any read, parse or write error returns False, and a CSV already started may then
            ' hold only part of the rows.
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Columns are taken by position: 0 is FOID, 1 and 2 are X and Y, Z is always 0, and only
    ''' header names from the fourth column on become properties; a file with no lines throws on
    ''' aLines(0).
    ''' </summary>
    Public Sub ConvertCSVtoJFL(ByVal sCSV As String, ByVal sJFL As String, ByVal sClassName As String)
        Dim aLines() As String = File.ReadAllLines(sCSV)
        Dim aHeader() As String = Split(aLines(0), ",")

        Using oWriter As New StreamWriter(sJFL)
            For Each sLine As String In aLines.Skip(1)
                Dim oRecord As New JObject(New JProperty("_CLASS", sClassName), New JProperty("_FOID", getCSVField(0, sLine, ",")))
                oRecord("_GEOM") = getCSVField(1, sLine, ",") & "," & getCSVField(2, sLine, ",") & ",0"
                For n As Integer = 3 To aHeader.Length - 1
                    oRecord(aHeader(n)) = getCSVField(n, sLine, ",")
                Next
                oWriter.WriteLine(oRecord.ToString(Formatting.None))
            Next
        End Using
    End Sub
End Class
