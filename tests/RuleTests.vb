''' <summary>The rules, branches and error paths that the jobs rest on.</summary>
Public Class RuleTests

    <Fact>
    Public Sub ExtractJSONfield_TakesExactlyTheKeyAsked()
        ' The keys include ones that begin or end like Name, one with a space, and one with ! and
        ' _.
        Dim sLine As String = "{FirstName:""Ann"",Name.JobCard:""Job"",Name:""Bob"",Pole Code:""PC 1"",RD8K!Depth_01:""0.5""},"

        ' Only the exact key matches. FirstName and Name.JobCard come earlier in the line, yet
        ' neither is taken for Name.
        Assert.Equal("Bob", pelritoUtils.ExtractJSONfield("Name", sLine))
        Assert.Equal("PC 1", pelritoUtils.ExtractJSONfield("Pole Code", sLine))
        Assert.Equal("0.5", pelritoUtils.ExtractJSONfield("RD8K!Depth_01", sLine))
        ' A key that is only a prefix of a real key gives "", the same result as an absent key.
        Assert.Equal("", pelritoUtils.ExtractJSONfield("Nam", sLine))
        ' The names come back in written order, keeping dots, spaces and ! as they stand.
        Assert.Equal({"FirstName", "Name.JobCard", "Name", "Pole Code", "RD8K!Depth_01"}, pelritoUtils.ExtractJSONFieldNames(sLine))
    End Sub

    <Fact>
    Public Sub GetSetting_FirstLineOfThatNameAndItsIndex()
        ' Each line is a name, a comma, then a value, and the value keeps everything after the
        ' first comma.
        Dim sFile As String = WriteFile(Path.Combine(OutFolder, "settings.TXT"), "EXPORT,1", "EXPORTPHOTO,a,b", "EXPORTPHOTO,c")
        Dim iRecord As Integer

        ' iRecord is the zero-based line index of the first match, here 1. The later EXPORTPHOTO
        ' line is never reached, and the EXPORT line does not match a longer name.
        Assert.Equal("a,b", pelritoUtils.GetSetting("EXPORTPHOTO", sFile, iRecord))
        Assert.Equal(1, iRecord)
        ' A prefix of a setting name matches nothing, giving "" and an index of -1.
        Assert.Equal("", pelritoUtils.GetSetting("EXPORTPHOT", sFile, iRecord))
        Assert.Equal(-1, iRecord)
        ' A missing file gives "" rather than throwing.
        Assert.Equal("", pelritoUtils.GetSetting("EXPORT", sFile & ".missing", iRecord))
    End Sub

    <Fact>
    Public Sub CalcChainageDownLine_ChainageAndSideOnABentLine()
        Dim lstLine As New List(Of pelritoMaths.Point3D)
        pelritoMaths.WKTtoPTS("LINESTRING (0 0, 100 0, 100 100)", lstLine)
        Dim dChainage, dShift As Double

        ' (101, 50) projects onto the second leg 50 past the bend, so the chainage is 100 + 50 =
        ' 150. It lies 1 to the right of the line's direction (+y), giving a shift of -1.
        pelritoMaths.CalcChainageDownLine(lstLine, New pelritoMaths.Point3D(101, 50, 0), dChainage, dShift)
        Assert.Equal({150.0, -1.0}, {dChainage, dShift})
        ' (40, 2) lies on the first leg at 40 and 2 to the left of travel along +x, giving a shift
        ' of +2.
        pelritoMaths.CalcChainageDownLine(lstLine, New pelritoMaths.Point3D(40, 2, 0), dChainage, dShift)
        Assert.Equal({40.0, 2.0}, {dChainage, dShift})
    End Sub

    <Fact>
    Public Sub FindPostCode_TiesKeepTheEarlierRowAndTheLastFileIsTriedFirst()
        Dim sFolder As String = Path.Combine(OutFolder, "PostCodeRules")
        WriteFile(Path.Combine(sFolder, "a.csv"), """AB1 1AA"",x,100,200", """AB1 1AB"",x,120,200", """AB1 1AC"",x,5000,5000")
        WriteFile(Path.Combine(sFolder, "b.csv"), """CD2 2CD"",x,700,200")
        Dim finder As New clsPostCodeFinder(sFolder)

        ' (110, 200) is 10 from both AB1 1AA and AB1 1AB, so the tie keeps the row that comes
        ' first.
        Assert.Equal("AB1 1AA", finder.FindPostCode(110, 200))
        ' b.csv holds the nearer row, but a row of the last file lies within 1000.
        Assert.Equal("AB1 1AB", finder.FindPostCode(700, 200))
        Assert.Equal("CD2 2CD", New clsPostCodeFinder(sFolder).FindPostCode(700, 200))
    End Sub

    <Fact>
    Public Sub ConvertJFLtoDOCX_RefusesANameThatClimbsOutOfTheExportFolder()
        ' Reports are named from the Name field. A Name that climbs with "../" must produce no
        ' file above Job_Files, yet the next record is still written.
        Reset("DOCXFILENAMEFIELD,Name")
        WriteDocx(Path.Combine(Templates, "Valve.docx"), P("Valve {Name}"))
        Dim sJFL As String = WriteFile(Path.Combine(OutFolder, "job.jfl"), JobHeader, "{_CLASS:""Valve"",_FOID:""V-1"",Name:""../Escaped""},", "{_CLASS:""Valve"",_FOID:""V-2"",Name:""Kept""},")

        NewConverter(New List(Of String)).ConvertJFLtoDOCX(sJFL, Path.Combine(OutFolder, "Job.docx"))

        Assert.False(File.Exists(Path.Combine(OutFolder, "Escaped.docx")))
        Assert.True(File.Exists(Path.Combine(JobFiles, "Kept.docx")))
    End Sub

    <Fact>
    Public Sub ConvertJFLtoDOCX_FolderWithAFieldTokenAndNameWithDate()
        Reset()
        WriteDocx(Path.Combine(Templates, "Valve.docx"), P("Valve {Name}"))
        ' The FOLDER path holds a {Site} token replaced for each record. DOCNAME joins Name, Site
        ' and the _EDITTED date with "_", and the date is written as day, short month name and
        ' year.
        WriteFile(Path.Combine(DataFolder, "Desktop", "Data", "K-DOCX.TXT"), "Valve-FOLDER," & Path.Combine(OutFolder, "Sites", "{Site}"), "Valve-DOCNAME,Name+Site+Date")
        Dim sJFL As String = WriteFile(Path.Combine(OutFolder, "job.jfl"), JobHeader, "{_CLASS:""Valve"",_FOID:""V-1"",Name:""First"",Site:""North"",_EDITTED:""2026-03-04 10:00:00""},")

        NewConverter(New List(Of String)).ConvertJFLtoDOCX(sJFL, Path.Combine(OutFolder, "Job.docx"))

        Assert.Equal("Valve First", DocxText(Path.Combine(OutFolder, "Sites", "North", "First_North_04-Mar-2026.docx")))
    End Sub

    <Fact>
    Public Sub ConvertJFLtoDOCX_PhotosLeftInTheLibraryWhenExportPhotoIsLibrary()
        ' With EXPORTPHOTO set to LIBRARY, Photo1 is a bare file name found in the image library.
        Reset("EXPORTPHOTO,LIBRARY")
        WriteDocx(Path.Combine(Templates, "Valve.docx"), P("{IMAGE:Photo1:2:}") & P("{IMAGE:LocationMapJPG#500:2:}"))
        SavePicture(Path.Combine(DataFolder, "Desktop", "ImageLibrary", "P1.JPG"))
        Dim sJFL As String = WriteFile(Path.Combine(OutFolder, "job.jfl"), JobHeader, "{_CLASS:""Valve"",_FOID:""V-1"",_GEOM:""POINT (1 2)"",Photo1:""P1.JPG""},")

        NewConverter(New List(Of String)).ConvertJFLtoDOCX(sJFL, Path.Combine(OutFolder, "Job.docx"))

        Assert.Equal("[picture]" & vbLf & "[picture]", DocxText(Path.Combine(JobFiles, "V-1.docx")))
        ' Both pictures are still embedded, but no JPG, photo or map, is left beside the report.
        Assert.Empty(Directory.GetFiles(JobFiles, "*.JPG"))
    End Sub

    <Fact>
    Public Sub ConvertJFLtoDOCX_WarnOverwriteAnsweredNoKeepsTheReport()
        ' DOCXWARNOVERWRITE makes the converter ask before replacing a report that already exists.
        Reset("DOCXWARNOVERWRITE,1")
        WriteDocx(Path.Combine(Templates, "Valve.docx"), P("Valve {Name}"))
        WriteDocx(Path.Combine(JobFiles, "V-1.docx"), P("Earlier report"))
        Dim sJFL As String = WriteFile(Path.Combine(OutFolder, "job.jfl"), JobHeader, "{_CLASS:""Valve"",_FOID:""V-1"",Name:""First""},")
        PressOnDialogs("No")

        NewConverter(New List(Of String)).ConvertJFLtoDOCX(sJFL, Path.Combine(OutFolder, "Job.docx"))

        Assert.Equal("Earlier report", DocxText(Path.Combine(JobFiles, "V-1.docx")))
    End Sub

    <Fact>
    Public Sub GenerateDOCX_BlankTemplateMissing()
        Reset()
        Dim sEmpty As String = Path.Combine(DataFolder, "Resources", "Empty.docx")
        ' Moving Empty.docx away forces GenerateDOCX to fail. The Finally block puts it back so
        ' that later tests still have it.
        File.Move(sEmpty, sEmpty & ".away")
        Try
            ' The buttons are pressed in order: Yes on the first dialog, then OK on the next.
            PressOnDialogs("Yes", "OK")
            Assert.False(NewConverter(New List(Of String)).GenerateDOCX(WriteFile(Path.Combine(DataFolder, "Forms", "Pole.JSN"), "{FieldName:""Height""}"), Path.Combine(OutFolder, "Pole.docx")))
        Finally
            File.Move(sEmpty & ".away", sEmpty)
        End Try
        ' A failed generation leaves no partial Pole.docx.
        Assert.False(File.Exists(Path.Combine(OutFolder, "Pole.docx")))
    End Sub

    <Fact>
    Public Sub ConvertJFLtoBRIRERACombined_NoHazardsIdentified()
        Reset()
        Dim sTemplate As String = Path.Combine(OutFolder, "Hazards.docx")
        Dim sTable As String = P("") & Tbl("Num|Code")
        WriteDocx(sTemplate, String.Concat(Enumerable.Repeat(sTable, 11)) & SectionEnd(False) & String.Concat(Enumerable.Repeat(sTable, 3)) & SectionEnd(False) & sTable & SectionEnd(False) & sTable)
        ' The job holds only a header line, with no hazard records, while the template keeps the
        ' four-section layout.
        Dim sJFL As String = WriteFile(Path.Combine(OutFolder, "hazards.jfl"), "{NAME:""MV Hazard Glen"",USER:""pat""},")

        NewConverter(New List(Of String)).ConvertJFLtoBRIRERACombined(sJFL, sTemplate, Path.Combine(OutFolder, "Final.docx"))

        ' With nothing to report, the whole document becomes the single line "No Hazards
        ' identified".
        Assert.Equal("No Hazards identified", DocxText(Path.Combine(OutFolder, "Final.docx")))
    End Sub
End Class
