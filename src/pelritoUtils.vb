''' <summary>
''' Gives the rest of the library its folder paths, settings lookup, a light record format, number
''' and date parsing, and file helpers. Every folder and file path is built from the directory of
''' the assembly that holds this module, so Forms, Desktop\Data, Desktop\ImageLibrary, Temp,
''' Config.TXT and Log.TXT all sit beside it. Records are brace-wrapped key:"value" pairs read by
''' one private scanner, which both field lookups share. Number and date parsing uses the invariant
''' culture and gives zero or the default date instead of throwing.
''' </summary>
Public Module pelritoUtils

    '--- Data folder: the folder that holds pelrito.dll, and the folders below it
    Public Function GetMyDaldarixFolder() As String
        ' Location is the loaded file of the assembly that defines this module, so moving that
        ' file moves every folder derived below.
        Return IO.Path.GetDirectoryName(GetType(pelritoUtils).Assembly.Location)
    End Function

    Public Function GetMyDaldarixFormsFolder() As String
        Return GetMyDaldarixFolder() & "\Forms"
    End Function

    Public Function GetMyDaldarixDesktopDataFolder() As String
        Return GetMyDaldarixFolder() & "\Desktop\Data"
    End Function

    Public Function GetMyDaldarixDesktopImageLibraryFolder() As String
        Return GetMyDaldarixFolder() & "\Desktop\ImageLibrary"
    End Function

    Public Function GetTempFolder() As String
        Dim sFolder As String = GetMyDaldarixFolder() & "\Temp"
        ' CreateDirectory does nothing when the folder exists, so callers can write into Temp at
        ' once; the other folder getters do not create their folders.
        IO.Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    Public Function GetFormFilePath(ByVal sForm As String) As String
        Return GetMyDaldarixFormsFolder() & "\" & sForm & ".JSN"
    End Function

    '--- Settings: lines of NAME,value
    Public Function GetSetting(ByVal sName As String, ByVal sCSVFilename As String, ByRef iRecord As Integer) As String
        ' Set to -1 first, so a missing file or name reports no row; on a match it holds the
        ' zero-based line index.
        iRecord = -1
        If Not IO.File.Exists(sCSVFilename) Then Return ""
        Dim sLines As String() = IO.File.ReadAllLines(sCSVFilename)
        For i As Integer = 0 To sLines.Length - 1
            Dim iComma As Integer = sLines(i).IndexOf(",")
            ' Only the first comma splits, so the line "NAME,a,b" gives "a,b". The name must match
            ' exactly, case and spaces included, and the first matching line wins over any later
            ' duplicate.
            If iComma > -1 AndAlso sLines(i).Substring(0, iComma) = sName Then
                iRecord = i
                Return sLines(i).Substring(iComma + 1)
            End If
        Next
        Return ""
    End Function

    Public Function GetConfigSetting(ByVal sName As String) As String
        Dim iRecord As Integer = -1
        Return GetSetting(sName, GetMyDaldarixFolder() & "\Config.TXT", iRecord)
    End Function

    '--- Records: {Key:"value",Key2:"value"}, with unquoted keys
    Public Function mkJSONpair(ByVal sName As String, ByVal sValue As String) As String
        ' ParseJSONpairs reads back exactly this shape, an unquoted key, a colon and a quoted
        ' value, with no escaping either way.
        Return sName & ":" & Chr(34) & sValue & Chr(34)
    End Function

    Private Function ParseJSONpairs(ByVal sJSON As String) As List(Of KeyValuePair(Of String, String))
        Dim lstPairs As New List(Of KeyValuePair(Of String, String))
        Dim iPos As Integer = 0
        Do
            ' Each pair is found by the next colon-quote. For {A:"1",B:"2"}, the first value runs
            ' from index 3 up to the next quote, then iPos moves past that quote, and the next key
            ' text is ",B".
            Dim iColon As Integer = sJSON.IndexOf(":" & Chr(34), iPos)
            If iColon = -1 Then Exit Do
            Dim iEnd As Integer = sJSON.IndexOf(Chr(34), iColon + 2)
            If iEnd = -1 Then Exit Do
            ' Trimming removes the brace, comma and spaces left over from the previous pair. The
            ' closing brace is never read, because no further colon-quote follows it.
            Dim sKey As String = sJSON.Substring(iPos, iColon - iPos).TrimStart("{"c, ","c, " "c)
            lstPairs.Add(New KeyValuePair(Of String, String)(sKey, sJSON.Substring(iColon + 2, iEnd - iColon - 2)))
            iPos = iEnd + 1
        Loop
        Return lstPairs
    End Function

    Public Function ExtractJSONfield(ByVal sName As String, ByVal sJSON As String) As String
        For Each pair As KeyValuePair(Of String, String) In ParseJSONpairs(sJSON)
            ' A missing key and an empty value both give "", and with duplicate keys the first one
            ' wins.
            If pair.Key = sName Then Return pair.Value
        Next
        Return ""
    End Function

    Public Function ExtractJSONFieldNames(ByVal sJSON As String) As List(Of String)
        Return ParseJSONpairs(sJSON).Select(Function(p) p.Key).ToList
    End Function

    '--- Text
    Public Function getCSVField(ByVal i As Integer, ByVal s As String, ByVal sSep As String) As String
        ' Empty fields are kept, so field 1 of "a,,b" is "". An index past the end gives "".
        Dim sFields As String() = s.Split(New String() {sSep}, StringSplitOptions.None)
        If i < sFields.Length Then Return sFields(i)
        Return ""
    End Function

    Public Function getCSVFieldI(ByVal i As Integer, ByVal s As String, ByVal sSep As String) As Integer
        Return ToInt(getCSVField(i, s, sSep))
    End Function

    Public Function getCSVFieldN(ByVal i As Integer, ByVal s As String, ByVal sSep As String) As Double
        Return ToDouble(getCSVField(i, s, sSep))
    End Function

    Public Function getCharCount(ByVal s As String, ByVal sChar As String) As Integer
        ' Counts by splitting: "x--y--" with "--" gives three pieces, so the count is 2.
        Return s.Split(New String() {sChar}, StringSplitOptions.None).Length - 1
    End Function

    Public Function isOdd(ByVal i As Integer) As Boolean
        Return i Mod 2 <> 0
    End Function

    Public Function ToInt(ByVal s As String) As Integer
        Dim i As Integer = 0
        ' The parse result is ignored, so text that is not a number, or is out of range, gives 0,
        ' the same as "0".
        Integer.TryParse(s, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, i)
        Return i
    End Function

    Public Function ToDouble(ByVal s As String, Optional ByVal DP As Integer = -1) As Double
        Dim d As Double = 0
        ' The decimal point is always ".", whatever the machine's locale. Math.Round rounds a
        ' midpoint to even, so "2.5" with DP 0 gives 2.
        Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d)
        If DP >= 0 Then d = Math.Round(d, DP)
        Return d
    End Function

    '--- Dates
    Public Function StandardDate(ByVal d As Date, ByVal bWithTime As Boolean) As String
        Return d.ToString(If(bWithTime, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"), Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function ToDate(ByVal s As String) As Date
        Dim d As Date
        ' Accepts only the two formats that StandardDate writes, so the two round-trip; any other
        ' text gives the default Date value.
        Date.TryParseExact(s, {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d)
        Return d
    End Function

    Public Function ShortReadableDate(ByVal d As Date) As String
        ' The month is an English three-letter abbreviation whatever the locale, so this text is
        ' for display and ToDate cannot read it back.
        Return d.ToString("dd-MMM-yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

    '--- Files
    Public Function DeleteFile(ByVal sPath As String) As Boolean
        ' Any exception is swallowed, and the result only says whether the file is gone
        ' afterwards, so a file that never existed counts as success.
        Try
            IO.File.Delete(sPath)
        Catch
        End Try
        Return Not IO.File.Exists(sPath)
    End Function

    Public Sub DeleteFiles(ByVal sFolder As String, ByVal sPattern As String)
        ' A missing folder is skipped silently, and a file that fails to delete does not stop the
        ' rest.
        If Not IO.Directory.Exists(sFolder) Then Exit Sub
        For Each sFile As String In IO.Directory.GetFiles(sFolder, sPattern)
            DeleteFile(sFile)
        Next
    End Sub

    Public Sub CopyFile(ByVal sFrom As String, ByVal sTo As String)
        ' Overwrite is on, so copying the same photo again replaces the earlier copy, as
        ' ExpandPathToJPG does.
        IO.File.Copy(sFrom, sTo, True)
    End Sub

    Public Sub WriteCompleteFile(ByVal sPath As String, ByVal sText As String)
        ' Creates the parent folder first, so writing into a folder that does not exist yet
        ' succeeds.
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sPath))
        IO.File.WriteAllText(sPath, sText)
    End Sub

    Public Function ReadCompleteFile(ByVal sPath As String) As String
        Return IO.File.ReadAllText(sPath)
    End Function

    Public Function ReadAllLines(ByVal sPath As String) As List(Of String)
        Return IO.File.ReadAllLines(sPath).ToList
    End Function

    Public Sub logtofile(ByVal sText As String)
        ' AppendAllText creates Log.TXT if it is missing, and each line starts with a StandardDate
        ' timestamp to the second.
        IO.File.AppendAllText(GetMyDaldarixFolder() & "\Log.TXT", StandardDate(Now, True) & " " & sText & Environment.NewLine)
    End Sub
End Module
