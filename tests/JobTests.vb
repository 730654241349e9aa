''' <summary>One short test for each job of the library, run as the example runs it.</summary>
Public Class JobTests

    <Fact>
    Public Sub FeatureReports_OneFilledReportPerRecord()
        ' Reset with no lines clears the working folders and writes an empty Config.TXT. Every
        ' test therefore starts from the library's defaults, and no report left by an earlier test
        ' can satisfy an assertion here.
        Reset()
        WriteDocx(Path.Combine(Templates, "Valve.docx"), P("Valve {FOID} at {X} {POSTCODE}") & Tbl("Checked|{Checked}", "Photo|{IMAGE:Photo1:2:}", "Half|{IMAGE:Photo1:2:0.5:}", "Map|{IMAGE:LocationMapJPG#2500:2:}") & Tbl("{Missing}<DeleteTableIfBlank>"))
        ' K-DOCX.TXT maps class Valve to a document name built from the feature class and the Name
        ' field, joined by "+". That is why the reports come out as Valve_First.docx and
        ' Valve_Second.docx rather than under their FOIDs.
        WriteFile(Path.Combine(DataFolder, "Desktop", "Data", "K-DOCX.TXT"), "Valve-DOCNAME,Feature+Name")
        ' Each postcode row holds the quoted code, an ignored column, then X and Y. The first
        ' record at (101.5, 201) lies nearest AB1 1AA at (100, 200), and the second at (299, 401)
        ' lies nearest CD2 2CD at (300, 400).
        WriteFile(Path.Combine(DataFolder, "Desktop", "Data", "PostCodes", "a.csv"), """AB1 1AA"",x,100,200", """CD2 2CD"",x,300,400")
        SavePicture(Path.Combine(DataFolder, "Desktop", "ImageLibrary", "P1.JPG"))
        Dim sJFL As String = WriteFile(Path.Combine(OutFolder, "job.jfl"), JobHeader,
            "{_CLASS:""Valve"",_FOID:""V-1"",_GEOM:""POINT (101.5 201 3)"",Name:""First"",Checked:""Tick"",Photo1:""photos/P1.JPG""},",
            "{_CLASS:""Valve"",_FOID:""V-2"",_GEOM:""POINT (299 401 3)"",Name:""Second"",Checked:""No"",emailto:""a@b.example""},")
        Dim lstMaps As New List(Of String)

        ' The reports land in Job_Files, named after the output file, rather than in Job.docx
        ' itself; with no MasterTemplate.docx present they stay as separate files.
        Assert.True(NewConverter(lstMaps).ConvertJFLtoDOCX(sJFL, Path.Combine(OutFolder, "Job.docx")))

        ' {X} renders with three decimals, so 101.5 becomes 101.500. The value Tick becomes √,
        ' each image cell holds one picture, and {POSTCODE} gives the nearest row found in the
        ' PostCodes folder.
        Assert.Equal("Valve V-1 at 101.500 AB1 1AA" & vbLf & "Checked|√" & vbLf & "Photo|[picture]" & vbLf & "Half|[picture]" & vbLf & "Map|[picture]", DocxText(Path.Combine(JobFiles, "Valve_First.docx")))
        Using doc As WordprocessingDocument = WordprocessingDocument.Open(Path.Combine(JobFiles, "Valve_First.docx"), False)
            ' SavePicture writes 40 by 30 pictures, so an embedded image of 40 by 15, half the
            ' height, is expected for the Half token that carries 0.5.
            Assert.Contains(New Size(40, 15), doc.MainDocumentPart.ImageParts.Select(Function(part) New Bitmap(part.GetStream()).Size))
        End Using
        ' Only the start of the second report is pinned. A record with no photo leaves the Photo
        ' cell empty, and a value other than Tick is written as it stands.
        Assert.StartsWith("Valve V-2 at 299.000 CD2 2CD" & vbLf & "Checked|No" & vbLf & "Photo|" & vbLf, DocxText(Path.Combine(JobFiles, "Valve_Second.docx")))
        ' The map token makes one eRequestMap call per record, passing the record's geometry and
        ' the scale after "#". NewConverter's handler records those calls in order.
        Assert.Equal({"POINT (101.5 201 3) 1:2500", "POINT (299 401 3) 1:2500"}, lstMaps)
        Assert.True(File.Exists(Path.Combine(JobFiles, "P1.JPG")))
        ' Single fails unless exactly one .email file exists, so only the record with an emailto
        ' field may write one. The file starts with the address and ends with that record's report
        ' path.
        Dim sEmail As String = File.ReadAllText(Directory.GetFiles(Path.Combine(DataFolder, "Cache"), "*.email").Single)
        Assert.StartsWith("a@b.example", sEmail)
        Assert.EndsWith("Valve_Second.docx", sEmail)
    End Sub

    <Fact>
    Public Sub MasterDocument_HoldsEveryReport()
        Reset()
        WriteDocx(Path.Combine(Templates, "Valve.docx"), P("Valve {Name}"))
        ' With MasterTemplate.docx present, the reports are combined into Complete.docx, which
        ' opens with the master's own text.
        WriteDocx(Path.Combine(Templates, "MasterTemplate.docx"), P("Master"))
        Dim sJFL As String = WriteFile(Path.Combine(OutFolder, "job.jfl"), JobHeader, "{_CLASS:""Valve"",_FOID:""V-1"",Name:""First""},", "{_CLASS:""Valve"",_FOID:""V-2"",Name:""Second""},")

        NewConverter(New List(Of String)).ConvertJFLtoDOCX(sJFL, Path.Combine(OutFolder, "Job.docx"))

        ' The separate reports are removed once combined, leaving Complete.docx as the only .docx
        ' in Job_Files.
        Assert.Equal({"Complete.docx"}, Directory.GetFiles(JobFiles, "*.docx").Select(Function(f) Path.GetFileName(f)))
        ' The records follow the master in reverse of their order in the file: V-2 comes before
        ' V-1.
        Assert.Equal("Master" & vbLf & "Valve Second" & vbLf & "Valve First", DocxText(Path.Combine(JobFiles, "Complete.docx")))
    End Sub

    <Fact>
    Public Sub RelatedRecords_ParentsAndChildrenCarryEachOthersFields()
        ' DOCXCOMBINERELATIONS lets related records read each other's fields. The Pole form lists
        ' Stay as a child feature, and the Stay form's PoleID field is the one that ties each stay
        ' to P1.
        Reset("DOCXCOMBINERELATIONS,3")
        WriteFile(Path.Combine(DataFolder, "Forms", "Pole.JSN"), "{FormName:""Pole"",ChildFeatures:""Stay""}", "{FieldName:""Height""}")
        WriteFile(Path.Combine(DataFolder, "Forms", "Stay.JSN"), "{FormName:""Stay""}", "{FieldName:""PoleID"",default:""LASTPARENTID.TXT""}")
        ' In the parent, {Kind.Stay-1} and {Kind.Stay-2} take Kind from the first and second child
        ' stay in file order. {NAME.JobCard} takes NAME from the job header line.
        WriteDocx(Path.Combine(Templates, "Pole.docx"), P("{Height} {Kind.Stay-1} {Kind.Stay-2} {NAME.JobCard}"))
        WriteDocx(Path.Combine(Templates, "Stay.docx"), P("{Kind} on {Height.Pole}"))
        Dim sJFL As String = WriteFile(Path.Combine(OutFolder, "job.jfl"), JobHeader,
            "{_CLASS:""Pole"",_FOID:""P1"",Height:""12""},",
            "{_CLASS:""Stay"",_FOID:""S1"",PoleID:""P1"",Kind:""Down""},",
            "{_CLASS:""Stay"",_FOID:""S2"",PoleID:""P1"",Kind:""Fly""},")

        NewConverter(New List(Of String)).ConvertJFLtoDOCX(sJFL, Path.Combine(OutFolder, "Job.docx"))

        ' With no K-DOCX.TXT entry, each report is named by its FOID.
        Assert.Equal("12 Down Fly Job", DocxText(Path.Combine(JobFiles, "P1.docx")))
        ' The second stay is checked as well, to show that every child reads Height from its
        ' parent and not only the first child does.
        Assert.Equal("Fly on 12", DocxText(Path.Combine(JobFiles, "S2.docx")))
    End Sub

    <Fact>
    Public Sub SingleDocument_HoldsEveryRecordsFields()
        ' USESINGLEDOC fills the one Summary template for the whole job. In it, Valve!Name_01 and
        ' Valve!Name_02 address Name in the first and second Valve records.
        Reset("USESINGLEDOC,Summary")
        WriteDocx(Path.Combine(Templates, "Summary.docx"), P("{Valve!Name_01} and {Valve!Name_02} in {FOID}"))
        Dim sJFL As String = WriteFile(Path.Combine(OutFolder, "job.jfl"), JobHeader, "{_CLASS:""Valve"",_FOID:""V-1"",Name:""First""},", "{_CLASS:""Valve"",_FOID:""V-2"",Name:""Second""},")

        NewConverter(New List(Of String)).ConvertJFLtoDOCX(sJFL, Path.Combine(OutFolder, "Job.docx"))

        ' The lower-case "job" shows that both the output name and {FOID} come from the .jfl
        ' file's name, not from the NAME header "Job".
        Assert.Equal("First and Second in job", DocxText(Path.Combine(JobFiles, "job.docx")))
    End Sub

    <Fact>
    Public Sub LineWalking_AppendixAndTheThreeSummaries()
        Reset()
        WriteFile(Path.Combine(DataFolder, "Desktop", "Data", "K-DOCX.TXT"), "RD8K-DOCNAME,JobNo+_FOID", "MarkerPostCP-DOCNAME,JobNo+_FOID")
        WriteDocx(Path.Combine(Templates, "MasterTemplate.docx"), P("Master"))
        WriteDocx(Path.Combine(Templates, "RD8K.docx"), P("Reading {Depth}"))
        WriteDocx(Path.Combine(Templates, "MarkerPostCP.docx"), P("Post present {Present}"))
        WriteDocx(Path.Combine(Templates, "DepthOfCoverExceptionReport.docx"), Tbl("X|Y|Level|Depth|FOID|Map", "|||||"))
        WriteDocx(Path.Combine(Templates, "MarkerPostSummary.docx"), Tbl("Item|CP|M4|AMP|Other", "||||"))
        WriteDocx(Path.Combine(Templates, "MissingMarkerPostSummary.docx"), Tbl("X|Y|Class|FOID|Map", "||||"))
        ' This header names the LineWalks project, and the file is walk.jfl converted to
        ' Walk.docx, so the outputs go to Walk_Files. The MarkerPostM4 class has no template, so
        ' its records add no page of their own.
        Dim sJFL As String = WriteFile(Path.Combine(OutFolder, "walk.jfl"), "{NAME:""Walk"",PROJECT:""LineWalks""},",
            "{_CLASS:""RD8K"",_FOID:""W-R-1"",JobNo:""100"",_GEOM:""POINT (10 1)"",Depth:""0.9"",StripMapNo:""M1""},",
            "{_CLASS:""RD8K"",_FOID:""W-R-2"",JobNo:""200"",_GEOM:""POINT (20 1)"",Depth:""0.6"",StripMapNo:""M2""},",
            "{_CLASS:""RD8K"",_FOID:""W-R-3"",JobNo:""200"",_GEOM:""POINT (30 1)"",Depth:""0.59"",StripMapNo:""M2""},",
            "{_CLASS:""MarkerPostCP"",_FOID:""W-MP-4"",JobNo:""200"",_GEOM:""POINT (40 1)"",Present:""No"",PostCondition:""Poor"",StripMapNo:""M2""},",
            "{_CLASS:""MarkerPostM4"",_FOID:""W-MP-5"",_GEOM:""POINT (50 1)"",Present:""Yes"",PostCondition:""Poor"",PlateCondition:""Poor""},",
            "{_CLASS:""MarkerPostM4"",_FOID:""W-MP-6"",_GEOM:""POINT (60 1)"",PostVisibility:""Good""},")

        NewConverter(New List(Of String)).ConvertJFLtoDOCX(sJFL, Path.Combine(OutFolder, "Walk.docx"))

        Dim sFiles As String = Path.Combine(OutFolder, "Walk_Files")
        ' The JobNo 100 reading follows the master directly, while the JobNo 200 records come
        ' after an "Appendix - 200" line. Within that appendix the marker post comes before the
        ' two readings.
        Assert.Equal("Master" & vbLf & "Reading 0.9" & vbLf & "Appendix - 200" & vbLf & "Post present No" & vbLf & "Reading 0.6" & vbLf & "Reading 0.59", DocxText(Path.Combine(sFiles, "Complete.docx")))
        ' Depth 0.9 is not listed, 0.6 is listed as a Warning and 0.59 as an Alert. X and Y get
        ' one decimal, FOID keeps only the part after the last dash (W-R-2 gives 2), and Map comes
        ' from StripMapNo.
        Assert.Equal("X|Y|Level|Depth|FOID|Map" & vbLf & "20.0|1.0|Warning|0.6|2|M2" & vbLf & "30.0|1.0|Alert|0.59|3|M2", DocxText(Path.Combine(sFiles, "DepthOfCoverExceptionReport.docx")))
        ' Traced from the records: W-MP-4, the CP post with Present No, counts as missing. W-MP-5,
        ' an M4 post, counts for poor post and plate condition and for action. The M4 total of 2
        ' takes in W-MP-6 as well.
        Assert.Equal("Item|CP|M4|AMP|Other" & vbLf & "Post Missing|1|0|0|0" & vbLf & "Poor Post Condition|0|1|0|0" & vbLf & "Poor Post Verticality|0|0|0|0" & vbLf & "Poor Post Visibility|0|0|0|0" & vbLf &
                     "Poor Plate Condition|0|1|0|0" & vbLf & "Total Requiring Action|0|1|0|0" & vbLf & "Total Number of Posts|0|2|0|0", DocxText(Path.Combine(sFiles, "MarkerPostSummary.docx")))
        ' Only the post with Present "No" is listed, with one-decimal coordinates and the tail of
        ' its FOID.
        Assert.Equal("X|Y|Class|FOID|Map" & vbLf & "40.0|1.0|MarkerPostCP|4|M2", DocxText(Path.Combine(sFiles, "MissingMarkerPostSummary.docx")))
    End Sub

    <Fact>
    Public Sub TitleBlock_JobTimesMapAndProfile()
        Reset()
        ' Print.JPG is placed in the temp folder before the call. The title block is expected to
        ' end with two pictures.
        SavePicture(Path.Combine(pelritoUtils.GetTempFolder(), "Print.JPG"))
        Dim sJFL As String = WriteFile(Path.Combine(OutFolder, "line.jfl"), JobHeader,
            "{_CLASS:""RD8K"",_GEOM:""POINT (0 0)"",Depth:""1.1"",_EDITTED:""2026-01-02 10:00:00""},",
            "{_CLASS:""RD8K"",_GEOM:""POINT (50 0)"",Depth:""0.7"",_EDITTED:""2026-01-01 09:00:00""},",
            "{_CLASS:""RD8K"",_GEOM:""POINT (90 0)"",Depth:""0.5"",_EDITTED:""2026-01-03 11:00:00""},")

        ' ProduceTitleBlock takes the output path first and the .jfl second, the reverse of
        ' ConvertJFLtoDOCX.
        Assert.True(NewConverter(New List(Of String)).ProduceTitleBlock(Path.Combine(OutFolder, "Title.docx"), sJFL))

        Dim sText As String = DocxText(Path.Combine(OutFolder, "Title.docx"))
        ' The job name "line" comes from the .jfl file's name, and the printed date is today's
        ' date.
        Assert.StartsWith("Job: line" & vbLf & "Printed: " & Now.ToString("yyyy-MM-dd"), sText)
        ' The first and last points are the earliest and latest _EDITTED values, not the first and
        ' last lines: the second record is earliest and the third is latest.
        Assert.EndsWith("First point: 2026-01-01 09:00:00" & vbLf & "Last point: 2026-01-03 11:00:00" & vbLf & "[picture]" & vbLf & "[picture]", sText)
    End Sub

    <Fact>
    Public Sub TemplateFromForm_ARowForEachField()
        Reset()
        ' The form's first line gives FormName, and each later line describes one field.
        ' FieldDesc, where given, labels the row instead of the field name.
        Dim sForm As String = WriteFile(Path.Combine(DataFolder, "Forms", "Pole.JSN"), "{FormName:""Pole""}", "{FieldName:""Height"",FieldDesc:""Pole height""}", "{FieldName:""Photo1"",FieldType:""Photo""}")
        ' The buttons are queued before the call, because the dialog blocks until the timer
        ' presses Yes.
        PressOnDialogs("Yes")

        Assert.True(NewConverter(New List(Of String)).GenerateDOCX(sForm, Path.Combine(OutFolder, "Pole.docx")))

        ' Each field becomes a label|token row, and a Photo field gets an image token. A Location
        ' row with a map token is appended, and the document ends on an empty paragraph.
        Assert.Equal("Pole" & vbLf & "Pole height|{Height}" & vbLf & "Photo1|{IMAGE:Photo1:5:}" & vbLf & "Location|{IMAGE:LocationMapJPG#3:5:}" & vbLf, DocxText(Path.Combine(OutFolder, "Pole.docx")))
    End Sub

    <Fact>
    Public Sub HazardReport_FilledTablesHeaderAndPdf()
        Reset()
        Dim sTemplate As String = Path.Combine(OutFolder, "Hazards.docx")
        Dim sTable As String = P("Heading") & Tbl("Num|Code|Urgency|X|Y", "||||") & P("")
        ' The body has four sections holding 11, 3, 1 and 1 tables. Only the first section refers
        ' to the header, whose tokens are filled from the job header line.
        WriteDocx(sTemplate, P("") & String.Concat(Enumerable.Repeat(sTable, 11)) & SectionEnd(True) & P("EO") & String.Concat(Enumerable.Repeat(sTable, 3)) & SectionEnd(False) &
                  P("Timber") & sTable & SectionEnd(False) & P("Scantrepo") & sTable, Tbl("Order {PatrolOrderNum}|Job {JobName}|By {Patroller}|Has {REPORTSUM}"))
        ' JobDefaults holds "+"-separated key=value pairs, and PatrolID feeds {PatrolOrderNum}.
        ' The code fields hold "code|description", but only the part before "|" appears in the
        ' report. Each child record links to H1 through HazardID.
        Dim sJFL As String = WriteFile(Path.Combine(OutFolder, "hazards.jfl"), "{NAME:""MV Hazard Glen"",USER:""pat"",JobDefaults:""a=1+b=2+c=3+PatrolID=P77""},",
            "{_CLASS:""BRIRERA Hazard"",_FOID:""H1"",HazardCode:""HC|Hazard code"",UrgencyCode:""U1|Urgent""},",
            "{_CLASS:""Broken Stay"",_FOID:""S1"",HazardID:""H1"",HazardNum:""7"",_GEOM:""POINT (100.4 200.6)""},",
            "{_CLASS:""Broken Stay"",_FOID:""S2"",HazardID:""H1"",HazardNum:""8"",_GEOM:""POINT (101 201)""},",
            "{_CLASS:""Dangerous Timber"",_FOID:""T1"",HazardID:""H1"",HazardNum:""9"",_GEOM:""POINT (5 6)""},")
        Dim sFinal As String = Path.Combine(OutFolder, "Final.docx")

        Assert.True(NewConverter(New List(Of String)).ConvertJFLtoBRIRERACombined(sJFL, sTemplate, sFinal))

        Dim headings = Function(iCount As Integer) String.Concat(Enumerable.Repeat("Heading" & vbLf, iCount))
        ' Broken Stay rows fill the third table of the first section, rounded to whole numbers
        ' (100.4 gives 100, 200.6 gives 201), and Dangerous Timber fills the Timber table. Tables
        ' left empty keep only their heading, and the EO and Scantrepo sections do not appear.
        Assert.Equal("header:Order P77Job GlenBy patHas Crew, Timber" & vbLf & headings(3) & "Num|Code|Urgency|X|Y" & vbLf & "7|HC|U1|100|201" & vbLf & "8|HC|U1|101|201" & vbLf & "" & vbLf &
                     headings(8) & "Timber" & vbLf & headings(1) & "Num|Code|Urgency|X|Y" & vbLf & "9|HC|U1|5|6" & vbLf, DocxText(sFinal))
        ' A Final.PDF is written beside Final.docx, with each row drawn as text whose cells are
        ' joined by " | ".
        Assert.Contains("(7 | HC | U1 | 100 | 201) Tj", File.ReadAllText(Path.Combine(OutFolder, "Final.PDF")))
    End Sub

    <Fact>
    Public Sub NearestPostcode_OverTheFolderFiles()
        Dim sFolder As String = Path.Combine(OutFolder, "PostCodes")
        WriteFile(Path.Combine(sFolder, "a.csv"), """AB1 1AA"",x,100,200", """AB1 1AB"",x,300,400")
        WriteFile(Path.Combine(sFolder, "b.csv"), """CD2 2CD"",x,110,210")
        WriteFile(Path.Combine(sFolder, "c.csv"))

        ' The point (108, 208) is about 2.8 from CD2 2CD in b.csv but about 11.3 from AB1 1AA. An
        ' empty c.csv does not stop the search.
        Assert.Equal("CD2 2CD", New clsPostCodeFinder(sFolder).FindPostCode(108, 208))
    End Sub

    <Fact>
    Public Sub DepthProfile_GroundLineAlongThePipe()
        Reset()
        ' The pipe bends at (100, 0), and the readings are listed out of chainage order.
        Dim sJFL As String = WriteFile(Path.Combine(OutFolder, "line.jfl"), JobHeader,
            "{_CLASS:""PIPE"",_GEOM:""LINESTRING (0 0, 100 0, 100 100)""},",
            "{_CLASS:""RD8K"",_GEOM:""POINT (101 50)"",Depth:""0""},",
            "{_CLASS:""RD8K"",_GEOM:""POINT (50 -2)"",Depth:""0.65""},",
            "{_CLASS:""RD8K"",_GEOM:""POINT (10 1)"",Depth:""1.3""},")
        Dim sJPG As String = Path.Combine(OutFolder, "profile.jpg")

        Assert.True(New clsProfileGraph().GenProfile(sJFL, sJPG, 600, 300))
        ' A file with one reading and no PIPE line makes GenProfile return False.
        Assert.False(New clsProfileGraph().GenProfile(WriteFile(Path.Combine(OutFolder, "one.jfl"), JobHeader, "{_CLASS:""RD8K"",_GEOM:""POINT (10 1)"",Depth:""1.3""},"), Path.Combine(OutFolder, "one.jpg"), 600, 300))

        ' Chainages 10, 50 and 150 lie at x 170, 244 and 430; depths 1.3, 0.65 and 0 at y 50, 150 and 250.
        Using bmp As New Bitmap(New MemoryStream(File.ReadAllBytes(sJPG)))
            Assert.Equal(New Size(600, 300), bmp.Size)
            For Each pt As Point In {New Point(172, 51), New Point(244, 150), New Point(428, 249)}
                ' The red and green limits allow for JPEG blurring the line's colour; the points
                ' sit within two pixels of the computed positions.
                Assert.True(bmp.GetPixel(pt.X, pt.Y).R > 120 AndAlso bmp.GetPixel(pt.X, pt.Y).G < 90, "ground line at " & pt.ToString)
            Next
            ' A point between the line's vertices but away from it stays the white background.
            Assert.Equal(Color.White.ToArgb, bmp.GetPixel(244, 110).ToArgb)
        End Using
    End Sub
End Class
