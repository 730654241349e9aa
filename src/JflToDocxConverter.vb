Imports pelrito.pelritoUtils
Imports pelrito.pelritoMaths
Imports pelrito.ExportHelper
Imports System.IO
Imports pelrito.clsPostCodeFinder
Imports Spire.Doc
Imports Spire.Doc.Interface
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports Spire.Doc.Documents
Imports Spire.Doc.Fields


Public Class JflToDocxConverter
    ''' <summary>
    ''' Raised synchronously with a geometry string (or "MAINTAIN"), a map scale and the JPG path to
    ''' write. UpDateParagraphText checks File.Exists on that path right after raising, so a handler
    ''' must have written the image before returning or the paragraph is left blank.
    ''' </summary>
    Event eRequestMap(ByVal sGEOM As String, ByVal iScale As Integer, ByVal sJPG As String)
    ''' <summary>
    ''' Shared helper whose JPG options are reloaded for each record's export folder before that
    ''' record's photos are handled.
    ''' </summary>
    Dim _myExportHelper As New ExportHelper
    ''' <summary>
    ''' Stays Nothing unless ConvertJFLtoDOCX finds a postcode folder; LookUpPostcode returns an
    ''' empty string while it is Nothing.
    ''' </summary>
    Dim _myPostCoder As clsPostCodeFinder
    Dim _sSource As String = ""
    ''' <summary>
    ''' When True, a {FOID} token is cut to one dash-separated part. It is set from the
    ''' DXFLINEWALKING setting or when the job header names the "LineWalks" project.
    ''' </summary>
    Dim _gLineWalking As Boolean = False
    ''' <summary>
    ''' Project name taken from the job header line. FindDOCXTemplate searches that project's
    ''' template subfolder first, so it only affects records read after the header.
    ''' </summary>
    Dim _sProject As String = ""
    ''' <summary>
    ''' Export folder of the record currently being converted. LocationMapJPG images are written
    ''' here, and IsInsideFolder checks against it.
    ''' </summary>
    Dim _sExportFolder As String = ""
    ''' <summary>
    ''' Job file used by the ProfileJPG image token; ProduceTitleBlock sets it before filling its
    ''' template.
    ''' </summary>
    Dim _SourceJFL As String = ""
    ''' <summary>
    ''' Enables the overwrite prompt per document and the compile prompt at the end of
    ''' ConvertJFLtoDOCX.
    ''' </summary>
    Dim _bAllowUserInteract As Boolean = False

    ''' <summary>
    ''' Returns the X, Y or Z of a POINT WKT geometry formatted to three decimals, for example
    ''' "12.300". Any other geometry type or field name gives an empty string.
    ''' </summary>
    Private Shared Function GetFromGeometry(ByVal sFieldName As String, ByVal sGEOM As String)
        Dim myPTln As New Point3D
        If sGEOM.StartsWith("POINT") Then
            myPTln = WKTtoPT(sGEOM)
            If sFieldName = "X" Then Return myPTln.X.ToString("0.000")
            If sFieldName = "Y" Then Return myPTln.Y.ToString("0.000")
            If sFieldName = "Z" Then Return myPTln.Z.ToString("0.000")
        End If
        Return ""
    End Function
    ''' <summary>
    ''' The base folder gets exactly one trailing separator, so a sibling folder sharing a prefix
    ''' does not pass. For example, base "C:\Out" becomes "C:\Out\", which "C:\Output\a.docx" does
    ''' not start with. An empty folder is treated as the drive root. Comparison ignores case.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal sFolder As String, ByVal sPath As String) As Boolean
        ' GetFullPath resolves ".." segments in both paths before the prefix test, so a name such
        ' as "..\x" lands outside the base and fails.
        Dim sBase As String = Path.GetFullPath(If(sFolder = "", "\", sFolder)).TrimEnd("\"c, "/"c) & Path.DirectorySeparatorChar
        Return Path.GetFullPath(sPath).StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Converts the WKT geometry to a point and asks the postcode finder for the postcode at that
    ''' X/Y.
    ''' </summary>
    Private Function LookUpPostcode(ByVal sGEOM As String) As String
        If _myPostCoder Is Nothing Then Return ""
        Dim myPTln As Point3D = WKTtoPT(sGEOM)
        Return _myPostCoder.FindPostCode(myPTln.X, myPTln.Y)
    End Function
    ''' <summary>
    ''' Returns a Bitmap copy that does not depend on the file or the stream. The bytes are read in
    ''' one call, so no file handle stays open and the image file can be replaced or deleted
    ''' afterwards.
    ''' </summary>
    Private Function LoadImageFromFileNoLocking(ByVal path As String) As Image

        Dim bytes As Byte() = File.ReadAllBytes(path)

        Using ms As New MemoryStream(bytes)
            Using img As Image = Image.FromStream(ms)
                ' Image.FromStream needs its stream for the image's lifetime. Copying into a new
                ' Bitmap lets both Using blocks dispose the stream and the decoded image safely.
                Return New Bitmap(img)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Fills one template paragraph from a record's JSON in place. A paragraph containing "{IMAGE"
    ''' is replaced whole by a picture, using tokens of the form {IMAGE:type:height:ratio}. Any
    ''' other paragraph has each {Label} token replaced by the record's value. Callers ignore the
    ''' return value and read the paragraph back.
    ''' </summary>
    Private Function UpDateParagraphText(ByVal myPara As Spire.Doc.Documents.Paragraph, ByVal sJSON As String) As String
        Dim sText As String = myPara.Text

        ' Paragraphs without a brace are left untouched.
        If Not sText.Contains("{") Then Return sText
        Debug.Print(sText)
        ' Defaults: height 200 points and ratio 1, meaning no crop or stretch.
        If sText.Contains("{IMAGE") Then
            Dim iNewPhotoHeight As Integer = 200
            Dim iNewPhotoWidth As Integer = 48
            Dim dImageRatio As Double = 1
            ' The part after the first colon names the image. For "{IMAGE:Photo1:5:}" it is
            ' "Photo1", which is then looked up as a JSON field holding the file name; for
            ' "{IMAGE:LocationMapJPG#3:5:}" it is "LocationMapJPG#3".
            Dim sImgType As String = getCSVField(1, sText, ":").trim
            Dim sImagefilenameOnly As String = ExtractJSONfield(sImgType, sJSON)
            ' Values stored as forward-slash paths are reduced to the bare file name, so only the
            ' image library or source folder is searched.
            If sImagefilenameOnly.contains("/") Then sImagefilenameOnly = System.IO.Path.GetFileName(sImagefilenameOnly)
            ' The image library folder is tried first. The source file's folder is used only when
            ' the file is not in the library and a source path is set.
            Dim sImageFilename As String = GetMyDaldarixDesktopImageLibraryFolder() & "\" & sImagefilenameOnly
            If Not File.Exists(sImageFilename) And Not _sSource = "" Then sImageFilename = System.IO.Path.GetDirectoryName(_sSource) & "\" & sImagefilenameOnly
            ' These special types ignore the field lookup above and point to images produced
            ' elsewhere: MapJPG always uses Print.JPG in the temp folder.
            If sImgType = "MapJPG" Then sImageFilename = GetTempFolder() & "\Print.JPG"
            If sImgType = "ProfileJPG" Then
                Dim myGraph As New clsProfileGraph
                sImageFilename = GetTempFolder() & "\Profile.JPG"

                ' Renders the elevation profile of the loaded job into a 3000 by 800 image. If
                ' that fails, the user is told, and the File.Exists check below decides what
                ' happens next.
                If Not myGraph.GenProfile(_SourceJFL, sImageFilename, 3000, 800) Then
                    MsgBox("Problem")
                End If

            End If
            ' The scale follows "#": "LocationMapJPG#3" gives 3. The image for record FOID "P17"
            ' becomes "P17-3-Map.JPG" in the current export folder.
            If sImgType.StartsWith("LocationMapJPG") Then
                Dim iMapScale As Integer = getCSVFieldI(1, sImgType, "#")
                sImageFilename = _sExportFolder & "\" & ExtractJSONfield("_FOID", sJSON) & "-" & iMapScale.ToString & "-Map.JPG"
                ' The file name is built from the record's FOID. If it resolves outside the export
                ' folder, the name is cleared, no map is requested, and the paragraph ends up
                ' blank.
                If IsInsideFolder(_sExportFolder, sImageFilename) Then
                    RaiseEvent eRequestMap(ExtractJSONfield("_GEOM", sJSON), iMapScale, sImageFilename)
                Else
                    sImageFilename = ""
                End If
            End If

            ' Fixed-print maps go to the temp folder, and the handler receives "MAINTAIN" in place
            ' of the record geometry.
            If sImgType.StartsWith("PrintFixedJPG") Then
                Dim iMapScale As Integer = getCSVFieldI(1, sImgType, "#")
                sImageFilename = GetTempFolder() & "\Print-" & iMapScale.ToString & "-Map.JPG"
                RaiseEvent eRequestMap("MAINTAIN", iMapScale, sImageFilename)
            End If

            ' A missing image, including a cleared or never-written map, still blanks the
            ' paragraph so the raw token never reaches the document.
            If File.Exists(sImageFilename) Then
                ' Height and ratio are read only when enough colons exist. "{IMAGE:Photo1:5:}" has
                ' three colons, so the height is 5 and the ratio stays 1.
                If getCharCount(sText, ":") > 2 Then iNewPhotoHeight = getCSVFieldI(2, sText, ":")
                If getCharCount(sText, ":") > 3 Then dImageRatio = getCSVFieldN(3, sText, ":")
                ' Small heights are treated as units of 50 points: 5 becomes 250 and 10 becomes
                ' 500, while 11 or more is used as points directly.
                If Not iNewPhotoHeight > 10 Then iNewPhotoHeight = iNewPhotoHeight * 50
                ' The token text is cleared first so the appended picture is the paragraph's only
                ' visible content.
                myPara.Text = ""

                Dim bytes As Byte() = File.ReadAllBytes(sImageFilename)

                ' A ratio other than 1 changes only the canvas height. The picture is drawn at its
                ' original size, so the result is a crop or a padded extension, not a scale. For
                ' example, a 1000x800 photo with ratio 0.5 becomes 1000x400, keeping the top half.
                If Not dImageRatio = 1 Then
                    Dim sourceImage As Image = LoadImageFromFileNoLocking(sImageFilename)
                    ' New height = original height × ratio, rounded by Convert.ToInt32. For
                    ' example, 800 × 1.25 gives 1000.
                    Dim myNewBitMap As New Bitmap(sourceImage.Width, Convert.ToInt32(sourceImage.Height * dImageRatio))
                    Dim g As Graphics = Graphics.FromImage(myNewBitMap)
                    ' Drawn at the top-left corner at full original size; anything below the new
                    ' height is cut off.
                    g.DrawImage(sourceImage, 0, 0, sourceImage.Width, sourceImage.Height)
                    g.Dispose()
                    sourceImage.Dispose()
                    Using ms As New MemoryStream
                        myNewBitMap.Save(ms, ImageFormat.Jpeg)
                        bytes = ms.ToArray
                    End Using
                    myNewBitMap.Dispose()
                End If

                ' The picture is inserted from bytes, so the source file is not held open by the
                ' document.
                Dim pic As DocPicture = myPara.AppendPicture(bytes)
                ' The aspect ratio is taken before resizing so the width follows the new height. A
                ' 1200x900 picture at height 250 gets width 333.3.
                Dim ratio As Double = (pic.Width / pic.Height)
                pic.Height = iNewPhotoHeight
                pic.Width = iNewPhotoHeight * ratio
                bytes = Nothing
            Else
                ' Missing images leave an empty paragraph rather than the token text.
                myPara.Text = ""
            End If


            sText = ""
        Else
            Dim bDoBarCode As Boolean = False
            ' Replaces the first remaining {Label} on each pass and rescans from the start. The
            ' loop ends when no opening or closing brace is left. For example, "Pole {REF} at {X}"
            ' takes two passes.
            Do Until False
                Dim iStart As Integer = sText.IndexOf("{")
                ' When no "{" remains, iStart is -1 and the search starts at index 0; the test on
                ' the next line then exits.
                Dim iEnd As Integer = sText.IndexOf("}", iStart + 1)
                If iStart = -1 Or iEnd = -1 Then Exit Do
                Dim sLabel As String = sText.Substring(iStart + 1, iEnd - iStart - 1)
                Dim sFieldValue As String = ExtractJSONfield(sLabel, sJSON)
                ' Coded values stored as "code|description" keep only the part before the pipe, so
                ' "A1|Broken" prints "A1".
                If sFieldValue.Contains("|") Then sFieldValue = getCSVField(0, sFieldValue, "|")


                ' X, Y and Z come from the point geometry, not from fields of those names.
                ' Non-point geometry prints empty.
                If sLabel = "X" Or sLabel = "Y" Or sLabel = "Z" Then
                    sFieldValue = GetFromGeometry(sLabel, ExtractJSONfield("_GEOM", sJSON))
                End If

                ' {FOID} reads the internal _FOID. In line-walking mode only the third
                ' dash-separated part is kept, so "JOB-12-0045" prints "0045".
                If sLabel = "FOID" Then
                    sFieldValue = ExtractJSONfield("_FOID", sJSON)
                    If _gLineWalking Then sFieldValue = getCSVField(2, sFieldValue, "-")
                End If

                ' Any value exactly "Tick" prints as a check mark.
                If sFieldValue = "Tick" Then sFieldValue = "√"
                ' {POSTCODE} is looked up from the geometry each time and is empty when no
                ' postcode finder exists.
                If sLabel = "POSTCODE" Then sFieldValue = LookUpPostcode(ExtractJSONfield("_GEOM", sJSON))
                ' Splices the value in place of the braces and label; any text on either side is
                ' kept.
                sText = sText.Substring(0, iStart) & sFieldValue & sText.Substring(iEnd + 1)
            Loop

            myPara.Text = sText
            If bDoBarCode Then myPara.ApplyStyle(BuiltinStyle.ListBullet2)
        End If
    End Function

    ''' <summary>
    ''' Scans every line of a job file. It reports the earliest and latest _EDITTED dates as
    ''' formatted strings, plus the first POINT geometry found. If the file does not exist, all
    ''' three ByRef outputs keep whatever the caller passed in.
    ''' </summary>
    Private Sub ExtractJobSummary(ByVal sJFL As String, ByRef sFirstPoint As String, ByRef sLastPoint As String, ByRef sFirstGeom As String)
        ' The reader is opened here and closed after the loop.
        If Not File.Exists(sJFL) Then Exit Sub
        Dim sr As StreamReader = New StreamReader(sJFL)
        ' Sentinel bounds: the earliest starts far in the future and the latest far in the past,
        ' so the first real date replaces both. With no dated lines, the sentinels themselves are
        ' returned formatted.
        Dim earlyDate As Date = DateSerial(2099, 1, 1)
        Dim lateDate As Date = DateSerial(2000, 1, 1)
        Do While sr.Peek <> -1
            Dim sLine As String = sr.ReadLine()
            Dim sDate As String = ExtractJSONfield("_EDITTED", sLine)
            Dim dDate As Date
            If Not sDate = "" Then
                dDate = ToDate(sDate)
                If dDate < earlyDate Then earlyDate = dDate
                If dDate > lateDate Then lateDate = dDate
            End If
            Dim sGEOM As String = ExtractJSONfield("_GEOM", sLine)
            ' Only the first POINT is kept, and only if the caller passed an empty string; a
            ' non-empty incoming value is never replaced.
            If sGEOM.StartsWith("POINT") And sFirstGeom = "" Then sFirstGeom = sGEOM
        Loop
        sr.Close()
        ' Both bounds are formatted with StandardDate using its True option.
        sFirstPoint = StandardDate(earlyDate, True)
        sLastPoint = StandardDate(lateDate, True)
    End Sub

    ''' <summary>
    ''' Loads a template, fills its body paragraphs and then every paragraph inside its body tables
    ''' from one record's JSON, removes flagged tables, and saves to sDOCX. Only tables directly in
    ''' each section body are visited here; header and footer tables are handled by
    ''' ConvertSingleLineJSONtoHeader.
    ''' </summary>
    Private Sub ConvertSingleLineJSONtoDOCX(ByVal sJSON As String, ByVal sTemplate As String, ByVal sDOCX As String, ByVal bProcessPhotos As Boolean)

        Dim mydoc = New Document()
        ' The target is deleted before loading and again before saving. The save only happens if
        ' the second delete succeeds.
        DeleteFile(sDOCX)
        mydoc.LoadFromFile(sTemplate)

        For Each section As Section In mydoc.Sections

            'Get every paragraph in a section
            For Each par As Paragraph In section.Paragraphs
                Dim sText As String = par.Text
                Debug.Print(sText)
                ' UpDateParagraphText edits the paragraph in place; its return value is not needed
                ' here.
                If sText.Contains("{") Then UpDateParagraphText(par, sJSON)
            Next

            ' Indexes of tables to drop. Tables cannot be removed while the For Each over
            ' section.Tables is running.
            Dim lsHit As New List(Of Integer)
            Dim iTableCount = 0
            For Each table As Table In section.Tables
                Dim bKillTable As Boolean = False
                For Each row As TableRow In table.Rows

                    For Each cell As TableCell In row.Cells
                        For Each par As Paragraph In cell.Paragraphs
                            Dim sText As String = par.Text
                            Debug.Print(sText)

                            If sText.Contains("{") Then
                                UpDateParagraphText(par, sJSON)
                                Dim sNewText As String = par.Text
                                ' A cell can carry the marker <DeleteTableIfBlank> after a field
                                ' token. If the field is empty, only the marker is left and the
                                ' whole table is removed. Otherwise the marker is stripped and the
                                ' text kept. For example, "{Notes}<DeleteTableIfBlank>" with empty
                                ' Notes removes the table.
                                If sNewText.Contains("<DeleteTableIfBlank>") Then
                                    ' Only an exact match counts; any leftover text, even a space,
                                    ' keeps the table.
                                    If sNewText = "<DeleteTableIfBlank>" Then
                                        bKillTable = True
                                    Else
                                        par.Text = sNewText.Replace("<DeleteTableIfBlank>", "")

                                    End If

                                End If
                            End If
                        Next

                    Next
                Next
                ' iTableCount is the table's position in section.Tables, matching the index
                ' RemoveAt expects below.
                If bKillTable Then lsHit.Add(iTableCount)

                iTableCount += 1
            Next

            ' Removes from the highest index down so earlier removals do not shift later ones. For
            ' hits [1, 3], table 3 is removed before table 1.
            For i As Integer = lsHit.Count - 1 To 0 Step -1
                section.Tables.RemoveAt(lsHit(i))
            Next
        Next


        Directory.CreateDirectory(Path.GetDirectoryName(sDOCX))
        ' The folder is created before the delete and save. If the old file cannot be deleted,
        ' nothing is written and the user is told.
        If DeleteFile(sDOCX) Then
            mydoc.SaveToFile(sDOCX)
        Else
            MsgBox("Unable to clear file." & Environment.NewLine & sDOCX)
        End If
        mydoc.Close()
        mydoc.Dispose()
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Fills tokens found in tables inside each section's headers and footers, then saves to sDOCX.
    ''' Body text, body tables, and paragraphs outside header tables are not visited, and no IMAGE
    ''' or table-removal handling applies beyond what UpDateParagraphText does.
    ''' </summary>
    Private Sub ConvertSingleLineJSONtoHeader(ByVal sJSON As String, ByVal sTemplate As String, ByVal sDOCX As String)

        Dim mydoc = New Document()

        mydoc.LoadFromFile(sTemplate)

        For Each section As Section In mydoc.Sections
            ' Each header and footer of every section is visited, so a token repeated across
            ' sections is filled in each.
            For Each head As HeaderFooter In section.HeadersFooters
                For Each table As Table In head.Tables
                    For Each row As TableRow In table.Rows

                        For Each cell As TableCell In row.Cells
                            For Each par As Paragraph In cell.Paragraphs
                                Dim sText As String = par.Text
                                Debug.Print(sText)
                                If sText.Contains("{") Then UpDateParagraphText(par, sJSON)
                            Next
                        Next
                    Next
                Next
            Next


        Next


        Directory.CreateDirectory(Path.GetDirectoryName(sDOCX))
        ' Saves over sDOCX without deleting it first. ExtractBRIRERAJobHeaderAsTable passes a copy
        ' as the template so source and target differ.
        mydoc.SaveToFile(sDOCX)
    End Sub

    ''' <summary>
    ''' Builds a print title block. A synthetic record is assembled from the job summary, the load
    ''' time and the job name, and then fed through the normal template filler into sDOCX. Returns
    ''' False only when the Print.docx resource is missing.
    ''' </summary>
    Public Function ProduceTitleBlock(ByVal sDOCX As String, ByVal sLoadedJFL As String) As Boolean
        Dim strTemplate As String = GetMyDaldarixFolder() & "\Resources\Print.docx"
        Dim sFirstPoint As String = ""
        Dim sLastPoint As String = ""
        Dim sFirstGeom As String = ""
        ' Set before filling so a ProfileJPG token in the template can draw the loaded job's
        ' profile.
        _SourceJFL = sLoadedJFL
        ExtractJobSummary(sLoadedJFL, sFirstPoint, sLastPoint, sFirstGeom)
        ' The job summary has already been read even when the template turns out to be missing.
        If File.Exists(strTemplate) Then
            Dim sJSON As String = ""
            ' Pairs are joined with commas and no enclosing braces; this string is only read back
            ' through ExtractJSONfield by the template filler.
            sJSON &= ExportHelper.mkJSONpair("_GEOM", sFirstGeom) & ","
            ' The MapJPG value is not used as a file name, because the MapJPG image branch always
            ' points at Print.JPG in the temp folder.
            sJSON &= ExportHelper.mkJSONpair("MapJPG", "Print.JPG") & ","
            sJSON &= ExportHelper.mkJSONpair("JOBLOADED", System.IO.Path.GetFileNameWithoutExtension(sLoadedJFL)) & ","
            sJSON &= ExportHelper.mkJSONpair("TIMENOW", pelritoUtils.StandardDate(Now, True)) & ","
            sJSON &= ExportHelper.mkJSONpair("FIRSTPOINT", sFirstPoint) & ","
            sJSON &= ExportHelper.mkJSONpair("LASTPOINT", sLastPoint)
            ConvertSingleLineJSONtoDOCX(sJSON, strTemplate, sDOCX, True)
            Return True
        End If

        Return False
    End Function
    ''' <summary>
    ''' Handles photos for an exported record according to the EXPORTPHOTO setting.
    ''' </summary>
    Private Sub CopyAnyPhotos(ByVal sJSON As String, ByVal sTargetFolder As String)
        Dim sExportSetting As String = pelritoUtils.GetConfigSetting("EXPORTPHOTO")

        ' In LIBRARY mode, every JPG in the document's folder is deleted, since photos are
        ' referenced from the library instead of shipped.
        If sExportSetting = "LIBRARY" Then
            DeleteFiles(sTargetFolder, "*.JPG") 'NO need to ship any photos as already in library
        Else
            For Each sFieldName As String In ExtractJSONFieldNames(sJSON)
                Dim sField As String = ExtractJSONfield(sFieldName, sJSON)
                ' IndexOf greater than 0 means ".JPG" must appear after the first character, in
                ' any letter case, for the value to be treated as a photo.
                If sField.ToUpper.IndexOf(".JPG") > 0 Then 'PHOTO FOUND
                    sField = _myExportHelper.ExpandPathToJPG(sField)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Picks the template for a record class: the first .docx whose name contains the class,
    ''' searched in the project's template folder and then in the root Templates folder. Class
    ''' "Valve" matches "Valve.docx" or "Old Valve Form.docx". Returns an empty string when nothing
    ''' matches; the caller's File.Exists test then skips the record.
    ''' </summary>
    Private Function FindDOCXTemplate(ByVal sCLASS As String) As String
        'In each DOCFILE folder look for all DOCX templates that have filename containing class
        Dim docxFiles As String() = Nothing
        ' Stays 0 when no project is set or the project folder is absent, which triggers the root
        ' search.
        Dim iDocxFilesCount As Integer = 0
        'FIrst search project folders
        If Not _sProject = "" Then
            Dim sTemplateFolder As String = GetMyDaldarixFormsFolder() & "\Templates\" & _sProject
            If Directory.Exists(sTemplateFolder) Then
                ' Directory.GetFiles does not guarantee order, so with several matching names
                ' which one is chosen is not fixed.
                docxFiles = Directory.GetFiles(sTemplateFolder, "*" & sCLASS & "*.docx")
                iDocxFilesCount = docxFiles.Count
            End If

        End If

        'If none in project folders search root forms
        If iDocxFilesCount = 0 Then
            ' Root templates are searched only when the project folder gave no match.
            Dim sTemplateFolder As String = GetMyDaldarixFormsFolder() & "\Templates"
            If Directory.Exists(sTemplateFolder) Then
                docxFiles = Directory.GetFiles(sTemplateFolder, "*" & sCLASS & "*.docx")
                iDocxFilesCount = docxFiles.Count
            End If
        End If

        If iDocxFilesCount <= 0 Then ' nothing found, exit
            Return ""
        End If
        Return docxFiles(0)

    End Function

    ''' <summary>
    ''' Reads per-class overrides from a settings file in the desktop data folder. Key
    ''' "&lt;class&gt;-FOLDER" replaces the export folder, and "&lt;class&gt;-DOCNAME" replaces the
    ''' file-name field. An empty or missing setting leaves the caller's value unchanged.
    ''' </summary>
    Private Sub OverrideSpecificSettings(ByVal sClass As String, ByRef sExportFolder As String, ByRef sNewDOCXFilenameField As String)
        'Possible location of settings
        Dim sOverrideFile As String = GetMyDaldarixDesktopDataFolder() & "\K-DOCX.TXT"

        'Check if export folder override
        Dim scsvFieldName As String = sClass & "-FOLDER"
        Dim sCSVFilename As String = sOverrideFile
        Dim iCSVrecord As Integer = -1
        ' For class "Pole", the key looked up is "Pole-FOLDER".
        Dim sFolderSetting As String = pelritoUtils.GetSetting(scsvFieldName, sCSVFilename, iCSVrecord)
        If Not sFolderSetting = "" Then sExportFolder = sFolderSetting

        'Check if NEW FILENAME FIELD OVERRIDE EXISTS
        scsvFieldName = sClass & "-DOCNAME"
        sCSVFilename = sOverrideFile
        iCSVrecord = -1
        Dim sDOCXFieldName As String = pelritoUtils.GetSetting(scsvFieldName, sCSVFilename, iCSVrecord)
        ' The same file is read again for "<class>-DOCNAME", with the record index reset to -1 as
        ' before.
        If Not sDOCXFieldName = "" Then sNewDOCXFilenameField = sDOCXFieldName


    End Sub

    ''' <summary>
    ''' Converts a stored edit date into the short readable form used as a file-name suffix.
    ''' </summary>
    Private Function sNiceEditedDate(ByVal sDate As String) As String
        Dim dDATE As Date = ToDate(sDate)
        Return ShortReadableDate(dDATE)
    End Function
    ''' <summary>
    ''' Builds a file name from one field, or from several fields joined with "+". Values are joined
    ''' with underscores and outer underscores trimmed. "Site+Ref" with Site "A" and Ref "7" gives
    ''' "A_7"; with Ref empty it gives "A". An empty middle value leaves a double underscore.
    ''' </summary>
    Private Function GenSpecificFileName(ByVal sFilenameField As String, ByVal sJSN As String) As String
        'Split in JSN
        If Not sFilenameField.Contains("+") Then
            Dim sField As String = ExtractJSONfield(sFilenameField, sJSN)
            Return sField
        Else
            Dim sOut As String = ""
            ' Field names are taken exactly as split, so spaces around "+" become part of the
            ' name.
            For Each sFieldToSplit As String In sFilenameField.Split("+")
                Dim sField As String = ExtractJSONfield(sFieldToSplit, sJSN)
                sOut &= sField & "_"
            Next
            ' Trim removes underscores only at the ends, including any that came from empty first
            ' or last fields.
            Return sOut.Trim("_"c)
        End If

    End Function
    ''' <summary>
    ''' Substitutes one {Field} token in a folder setting with the record's value. The closing brace
    ''' is turned into an opening one so both braces split the string. Text before the token is
    ''' kept, but anything after the closing brace is not. "C:\Out\{SITE}" with SITE "North" gives
    ''' "C:\Out\North".
    ''' </summary>
    Private Function ReplaceFieldToken(ByVal sSPECIFICExportFolder As String, ByVal sJSN As String) As String
        sSPECIFICExportFolder = sSPECIFICExportFolder.Replace("}", "{")


        Dim sField As String = getCSVField(1, sSPECIFICExportFolder, "{") 'FOLDER {NAME} would be NAME

        Dim sBase As String = getCSVField(0, sSPECIFICExportFolder, "{")
        Dim sVal As String = ExtractJSONfield(sField, sJSN)
        Dim sOut As String = sBase & sVal
        Return sOut
    End Function

    ''' <summary>
    ''' When the record has an "emailto" value, an .email request file is written to the cache
    ''' folder. Its first line is the recipient list, then a fixed title line, a fixed message line,
    ''' and the document path. Records without recipients produce no file.
    ''' </summary>
    Private Sub ExtractAnyEmails(ByVal sJSN As String, ByVal sNewDOCX As String)
        Dim sEmailList As String = ExtractJSONfield("emailto", sJSN)
        If sEmailList = "" Then Exit Sub
        ' The current tick count names the file, so requests made in sequence get different names.
        Dim sFilename As String = GetMyDaldarixFolder() & "\Cache\" & DateTime.Now.Ticks.ToString & ".email"

        WriteCompleteFile(sFilename, sEmailList & Environment.NewLine & "K-Console Report" & Environment.NewLine & "You have been selected to receive the following attached report by a K-Mobile user" & Environment.NewLine & sNewDOCX)
    End Sub
    ''' <summary>
    ''' Flattens every record of a job into one record of the given class, so a single document can
    ''' show them all. Each field is renamed "&lt;Class&gt;!&lt;Field&gt;_&lt;NN&gt;", where NN
    ''' counts records of that class. The output file holds the job's first line followed by the
    ''' combined record in braces.
    ''' </summary>
    Private Function CombineToSingleRecord(ByVal sJFL As String, ByVal sSingleFormToCreate As String) As String
        Dim sNewJFL As String = GetTempFolder() & "\SingleLine.JFL"
        Dim sJSOn As String = ""
        Dim sLines() As String = System.IO.File.ReadAllLines(sJFL)
        Dim myEX As ExportHelper = New ExportHelper
        Dim myClasses As List(Of ExportHelper.ClassSummaryType) = myEX.ExtractClassList(sJFL)
        Dim sFirstLine As String = ""
        ' The combined record takes the chosen class, and its _FOID is the job file name without
        ' extension.
        sJSOn &= pelritoUtils.mkJSONpair("_CLASS", sSingleFormToCreate) & ","
        sJSOn &= pelritoUtils.mkJSONpair("_FOID", System.IO.Path.GetFileNameWithoutExtension(sJFL)) & ","
        For Each [myClass] As ExportHelper.ClassSummaryType In myClasses
            Dim iRecodCount As Integer = 0
            For Each sLine As String In sLines
                ' The first line of the file is kept whatever it holds, so the job header read
                ' later by ConvertJFLtoDOCX survives the flattening.
                If sFirstLine = "" Then sFirstLine = sLine
                Dim sCLASS As String = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
                If sCLASS = [myClass].sClass Then
                    iRecodCount += 1
                    Dim myFieldList As List(Of String) = ExtractJSONFieldNames(sLine)
                    For Each sFieldToiterate As String In myFieldList
                        ' For the second "Pole" record, field "Height" becomes "Pole!Height_02";
                        ' the two-digit count restarts for each class.
                        sJSOn &= pelritoUtils.mkJSONpair(sCLASS & "!" & sFieldToiterate & "_" & iRecodCount.ToString("00"), ExtractJSONfield(sFieldToiterate, sLine)) & ","
                    Next
                End If
            Next
        Next

        ' Written to a fixed temp file name, so each call replaces the previous one.
        WriteCompleteFile(sNewJFL, sFirstLine & Environment.NewLine & "{" & sJSOn & "}")
        Return sNewJFL

    End Function

    ''' <summary>
    ''' Returns the child form names listed in a form definition's ChildFeatures, split on commas
    ''' exactly as stored. An absent file or empty field gives an empty list.
    ''' </summary>
    Private Function GetFormChildrenList(ByVal sForm As String) As List(Of String)
        Dim lout As New List(Of String)
        Dim sFormPath As String = pelritoUtils.GetFormFilePath(sForm)
        If Not System.IO.File.Exists(sFormPath) Then Return lout
        Dim sForm1line As String = ReadCompleteFile(sFormPath)
        Dim sChildList As String = ExtractJSONfield("ChildFeatures", sForm1line)
        If sChildList = "" Then Return lout
        ' No trimming is done, so "A, B" yields "A" and " B".
        lout = sChildList.Split(",").ToList
        Return lout
    End Function
    ''' <summary>
    ''' Finds every form in the forms folder whose ChildFeatures list names sChildForm, returning
    ''' their file names without extension. Matching is exact and case-sensitive against each
    ''' comma-separated item.
    ''' </summary>
    Private Function GetFormParentList(ByVal sChildForm As String) As List(Of String)
        Dim lout As New List(Of String)
        Dim sFormFiles As String() = System.IO.Directory.GetFiles(pelritoUtils.GetMyDaldarixFormsFolder, "*.JSN")

        For Each sFormFile As String In sFormFiles
            Dim sForm1line As String = ReadCompleteFile(sFormFile)
            Dim sChildList As String = ExtractJSONfield("ChildFeatures", sForm1line)
            ' Contains on the split array compares whole items, so child "Cable" does not match
            ' "Cables".
            If sChildList.Split(",").Contains(sChildForm) Then
                lout.Add(System.IO.Path.GetFileNameWithoutExtension(sFormFile))
            End If
        Next

        Return lout
    End Function

    ''' <summary>
    ''' Finds the field in a child form that holds the parent's id. It returns the FieldName of the
    ''' first definition line whose "default" is "&lt;Parent&gt;.TXT" (compared in upper case) or
    ''' "LASTPARENTID.TXT". Returns an empty string when the form file or such a line is missing.
    ''' </summary>
    Private Function GetFormJoinField(ByVal sChildClass As String, ByVal sParentClass As String) As String
        Dim sOuT As String = ""
        Dim sFilepath As String = pelritoUtils.GetFormFilePath(sChildClass)
        sParentClass = sParentClass.ToUpper
        If Not System.IO.File.Exists(sFilepath) Then Return ""
        Dim sLines As String() = System.IO.File.ReadAllLines(sFilepath)
        For Each sline As String In sLines
            ' Lines whose default does not mention ".TXT" are skipped.
            Dim sParentType As String = ExtractJSONfield("default", sline).ToUpper
            If Not sParentType.Contains(".TXT") Then Continue For
            ' A LASTPARENTID default matches whatever parent class is asked for, so it can answer
            ' for every parent.
            If sParentType.Replace(".TXT", "") = sParentClass Or sParentType = "LASTPARENTID.TXT" Then
                sOuT = ExtractJSONfield("FieldName", sline)
                Return sOuT
            End If
        Next

        Return ""

    End Function

    ''' <summary>
    ''' Same search as GetFormJoinField, but only an exact "&lt;Parent&gt;.TXT" default matches;
    ''' there is no LASTPARENTID fallback.
    ''' </summary>
    Private Function FindParentIDFieldName(ByVal sChildClass As String, ByVal sParentClass As String) As String
        Dim sOuT As String = ""
        Dim sFilepath As String = pelritoUtils.GetFormFilePath(sChildClass)
        sParentClass = sParentClass.ToUpper
        If Not System.IO.File.Exists(sFilepath) Then Return ""
        Dim sLines As String() = System.IO.File.ReadAllLines(sFilepath)
        For Each sline As String In sLines
            Dim sParentType As String = ExtractJSONfield("default", sline).ToUpper
            If Not sParentType.Contains(".TXT") Then Continue For
            If sParentType.Replace(".TXT", "") = sParentClass Then
                sOuT = ExtractJSONfield("FieldName", sline)
                Return sOuT
            End If
        Next

        Return ""

    End Function
    ''' <summary>
    ''' Appends another record's fields to a line with their key names tagged. Text
    ''' ".&lt;prefix&gt;" and then "-&lt;suffix&gt;" is inserted before every colon that is followed
    ''' by a double quote in the added record. Prefix "Cable" with suffix "2" inserts ".Cable-2";
    ''' prefix "JobCard" with no suffix inserts ".JobCard". Returns the joined text; neither input
    ''' variable is changed.
    ''' </summary>
    Private Function ConsumeChild(ByVal sParentLine As String, ByVal sChildLine As String, ByVal sPrefix As String, ByVal sSuffix As String)
        ' Every "}," pair is removed from the receiving line before the comma and added fields are
        ' appended.
        Dim sOut As String = sParentLine.Replace("},", "")
        ' All opening braces in the added record are removed, including any inside its values.
        sChildLine = sChildLine.Replace("{", "")
        Dim sAdd As String = ""
        If Not sPrefix = "" Then sAdd &= "." & sPrefix
        If Not sSuffix = "" Then sAdd &= "-" & sSuffix
        ' The insertion applies to every colon-quote pair in the added record, wherever it occurs.
        sChildLine = sChildLine.Replace(":" & Chr(34), sAdd & ":" & Chr(34))

        sOut &= "," & sChildLine
        Return sOut
    End Function

    ''' <summary>
    ''' Writes a copy of a job file to the temp folder with related records merged into each line.
    ''' Mode 1 pulls matching child records into each parent, mode 2 pulls each record's parents
    ''' into it, and mode 3 does both. Every non-blank line also gets the job header's fields,
    ''' tagged ".JobCard", exactly once. Lines are matched against the original file contents, not
    ''' the merged ones.
    ''' </summary>
    Private Function CombineRelations(ByVal sJFL As String, ByVal iCombineParentAndChilds As Integer) As String
        '1=ADDCHILdRecords

        Dim sNewJFL As String = GetTempFolder() & "\TMP-" & System.IO.Path.GetFileName(sJFL)
        ' The whole file is read up front, so each record can scan every other record.
        Dim sLines() As String = System.IO.File.ReadAllLines(sJFL)
        Dim sw As StreamWriter = New StreamWriter(sNewJFL)
        Dim sJOBFirstLine As String = ""
        For Each sLine As String In sLines
            Dim bHit As Boolean = False
            ' Blank lines are dropped from the output.
            If sLine.Trim = "" Then Continue For
            ' The first non-blank line is treated as the job header; it is also written out and,
            ' having no class, gets itself appended as JobCard fields.
            If sJOBFirstLine = "" Then sJOBFirstLine = sLine
            Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
            If Not sClass = "" Then 'we have an actual record
                ' Children are found by scanning all lines for any class whose form has a join
                ' field for this parent and whose join value equals this parent's _FOID. They are
                ' tagged with their class and a running count, so the second match of class
                ' "Cable" becomes ".Cable-2".
                If iCombineParentAndChilds = 1 Or iCombineParentAndChilds = 3 Then 'add children

                    Dim sParentCLass As String = sClass
                    Dim myChildFormList As List(Of String) = GetFormChildrenList(sParentCLass)
                    If myChildFormList.Count > 0 Then 'no child form, no need to process
                        Dim sParentFOID As String = ExtractJSONfield("_FOID", sLine)
                        Dim iIteration As Integer = 0
                        For Each sSingleLine As String In sLines
                            Dim sChildClass As String = ExtractJSONfield("_CLASS", sSingleLine)
                            If Not sChildClass = "" Then 'we have an actual childclass
                                ' The child's form file is reread for each candidate line.
                                Dim sChildJoinField As String = GetFormJoinField(sChildClass, sParentCLass)
                                If Not sChildJoinField = "" Then 'join field exists
                                    Dim sChildFieldVal As String = ExtractJSONfield(sChildJoinField, sSingleLine)
                                    ' A child whose join field holds the parent's FOID is merged
                                    ' into the parent line.
                                    If sChildFieldVal = sParentFOID Then 'child belongs to, consume and replace lastParentID with FOID
                                        sLine = ConsumeChild(sLine, sSingleLine, sChildClass, (iIteration + 1).ToString)
                                        ' Header fields are merged at the first match only, and
                                        ' bHit then stops the catch-all at the end of the loop
                                        ' from adding them again.
                                        If Not bHit Then sLine = ConsumeChild(sLine, sJOBFirstLine, "JobCard", "")
                                        bHit = True
                                        iIteration += 1
                                    End If
                                End If

                            End If
                        Next 'sLine
                    End If
                End If

                ' Each form listing this record's class as a child is treated as a possible
                ' parent. The record's join-field value is looked for as the _FOID of a line of
                ' that parent class, and every such line is merged in, tagged with the parent
                ' class.
                If iCombineParentAndChilds = 2 Or iCombineParentAndChilds = 3 Then 'consume parent data
                    Dim sChildCLASS As String = sClass
                    logtofile("Combining:" & sChildCLASS)
                    Dim myParentFormList As List(Of String) = GetFormParentList(sChildCLASS)
                    logtofile("ParentFormCount:" & myParentFormList.Count)
                    If myParentFormList.Count > 0 Then 'We have a parent, find each
                        For Each sParentClass As String In myParentFormList
                            logtofile("LookingForPArentIn:" & sParentClass)
                            ' When the child form has no join field, the field name is empty; the
                            ' test below then skips this parent.
                            Dim sParentFieldInChild As String = GetFormJoinField(sChildCLASS, sParentClass)
                            logtofile("sParentField:" & sParentFieldInChild)
                            Dim sParentFOID As String = ExtractJSONfield(sParentFieldInChild, sLine)
                            logtofile("sParentFOID:" & sParentFOID)
                            ' Both a join field and a value in this record are needed before any
                            ' line is searched.
                            If Not sParentFieldInChild = "" And Not sParentFOID = "" Then 'join field exists
                                For Each sSingleLine As String In sLines
                                    Dim sParentLineClass As String = ExtractJSONfield("_CLASS", sSingleLine)
                                    logtofile("Testing:" & sParentLineClass & "=" & sParentClass)
                                    If sParentLineClass = sParentClass Then 'find parent in JFL
                                        logtofile("TypeMatch")
                                        Dim sFOD As String = ExtractJSONfield("_FOID", sSingleLine)
                                        logtofile("Testing:" & sFOD & "=" & sParentFOID)
                                        If sFOD = sParentFOID Then
                                            logtofile("consume:" & sParentFOID)
                                            ' Parent fields are tagged with the parent class and
                                            ' no count suffix.
                                            sLine = ConsumeChild(sLine, sSingleLine, sParentLineClass, "")
                                            If Not bHit Then sLine = ConsumeChild(sLine, sJOBFirstLine, "JobCard", "")
                                            bHit = True
                                            logtofile("sLine:" & sLine)
                                        End If
                                    End If
                                Next 'sin
                            End If
                        Next 'each parent form name
                    End If 'at least one parent
                End If
            End If 'valid recocrd
            ' Records with no merge, and the header line, get the header fields here, so each
            ' written line carries them once.
            If Not bHit Then sLine = ConsumeChild(sLine, sJOBFirstLine, "JobCard", "")
            sw.WriteLine(sLine)
        Next

        sw.Close()
        Return sNewJFL
    End Function

    ''' <summary>
    ''' Main export. Optionally merges related records or flattens the job, then reads it line by
    ''' line. The header line sets the project and mode; each classed record with a matching
    ''' template becomes one document in its export folder, followed by an email request and photo
    ''' handling. At the end it either builds the line-walking master and summaries or compiles an
    ''' ordered master document. Returns True whenever it finishes.
    ''' </summary>
    Public Function ConvertJFLtoDOCX(ByVal sJFL As String, ByVal sDOCX As String) As Boolean
        ' For "Report.docx", the default export folder is "Report_Files" beside it.
        Dim sExportFolder As String = System.IO.Path.GetDirectoryName(sDOCX) & "\" & System.IO.Path.GetFileNameWithoutExtension(sDOCX) & "_Files"
        Dim iCombineMode As Integer = 0
        Dim bDeleteCombinedFile As Boolean = False
        ' DOCXCOMBINERELATIONS takes 1, 2 or 3 as in CombineRelations. The merged temp copy
        ' replaces sJFL and is deleted at the end.
        iCombineMode = ToInt(GetConfigSetting("DOCXCOMBINERELATIONS"))
        logtofile("Combine Mode:" & iCombineMode)
        If iCombineMode > 0 Then
            sJFL = CombineRelations(sJFL, iCombineMode)
            logtofile("NEwsJFL :" & sJFL)
            bDeleteCombinedFile = True
        End If

        ' Default field for naming documents. It may be replaced per class and may carry a
        ' "Feature+" prefix or a "+Date" suffix.
        Dim sNewDOCXFilenameField As String = GetConfigSetting("DOCXFILENAMEFIELD")
        Dim sPostCodeFolder As String = GetMyDaldarixDesktopDataFolder() & "\PostCodes"
        ' If the desktop postcode folder is missing, a fixed second folder is tried. With neither
        ' present, POSTCODE tokens print empty.
        If Not Directory.Exists(sPostCodeFolder) Then sPostCodeFolder = "E:\OS\Downloaded PostCodes"
        If Directory.Exists(sPostCodeFolder) Then _myPostCoder = New clsPostCodeFinder(sPostCodeFolder)

        ' USESINGLEDOC names the class for one flattened record. It runs after any relation merge,
        ' so merged fields are flattened too.
        Dim sCONVERTSINGLEDOCXFORMTYPE As String = GetConfigSetting("USESINGLEDOC")
        If Not sCONVERTSINGLEDOCXFORMTYPE = "" Then
            Dim sSingleJFL As String = CombineToSingleRecord(sJFL, sCONVERTSINGLEDOCXFORMTYPE)
            sJFL = sSingleJFL
        End If
        ' Both flags only switch on here and are never switched off within this call.
        If GetConfigSetting("DOCXWARNOVERWRITE") = "1" Then _bAllowUserInteract = True
        If GetConfigSetting("DXFLINEWALKING") = "1" Then _gLineWalking = True

        ' Each line is one record, or the job header when _CLASS is empty.
        Using sr As StreamReader = New StreamReader(sJFL)
            Do While sr.Peek <> -1
                Dim sLine As String = sr.ReadLine()
                Dim sCLASS As String = ExtractJSONfield("_CLASS", sLine)
                Dim sFOID As String = ExtractJSONfield("_FOID", sLine)
                ' Per-record copies so class overrides and token substitution do not carry into
                ' later records.
                Dim sSPECIFICExportFolder As String = sExportFolder
                Dim sSpecDOCXfilenameField As String = sNewDOCXFilenameField
                Dim bOVerRideToFeatureInit As Boolean = False
                Dim bOverRideToDate As Boolean = False

                OverrideSpecificSettings(sCLASS, sSPECIFICExportFolder, sSpecDOCXfilenameField)

                ' "Feature+Ref+Date" sets both flags and leaves "Ref" as the name field. Replace
                ' removes every occurrence of these markers, not only the leading or trailing one.
                If sSpecDOCXfilenameField.StartsWith("Feature+") Then
                    bOVerRideToFeatureInit = True
                    sSpecDOCXfilenameField = sSpecDOCXfilenameField.Replace("Feature+", "")
                End If

                ' The date marker must end the setting; it is then removed wherever it appears.
                If sSpecDOCXfilenameField.EndsWith("+Date") Then
                    bOverRideToDate = True
                    sSpecDOCXfilenameField = sSpecDOCXfilenameField.Replace("+Date", "")
                End If

                ' A {Field} token in the folder is filled from this record, so records can land in
                ' different folders.
                If sSPECIFICExportFolder.Contains("{") Then sSPECIFICExportFolder = ReplaceFieldToken(sSPECIFICExportFolder, sLine)
                ' Stored for LocationMapJPG tokens before the template is filled.
                _sExportFolder = sSPECIFICExportFolder

                ' The JPG options and the folder are set up for every line, the header included.
                _myExportHelper.ReadJPGOptions(sSPECIFICExportFolder)
                Directory.CreateDirectory(sSPECIFICExportFolder)
                ' A header line with a NAME sets the project used by later template searches.
                ' Project "LineWalks" also turns on line-walking FOIDs for the remaining records.
                If sCLASS = "" Then
                    Dim sProject As String = ExtractJSONfield("NAME", sLine)
                    If Not sProject = "" Then
                        _sProject = ExtractJSONfield("PROJECT", sLine)
                        ' Because records are read in order, records before the header are
                        ' converted without the project or line-walking settings.
                        If _sProject = "LineWalks" Then _gLineWalking = True
                        sFOID = sProject
                    End If
                Else

                    ' The FOID is the default file name when no field is configured or the
                    ' configured fields are empty.
                    Dim sFilenamewithoutPath As String = sFOID
                    Dim sCLASSSpecificTemplate As String = FindDOCXTemplate(sCLASS)
                    If File.Exists(sCLASSSpecificTemplate) Then
                        Dim bProceedWithSave As Boolean = True
                        If Not sSpecDOCXfilenameField = "" Then

                            ' An empty generated name keeps the FOID.
                            If Not GenSpecificFileName(sSpecDOCXfilenameField, sLine) = "" Then sFilenamewithoutPath = GenSpecificFileName(sSpecDOCXfilenameField, sLine)

                        End If

                        ' With the prefix flag, template "Valve Form.docx" and name "V12" give
                        ' "Valve Form_V12".
                        If bOVerRideToFeatureInit Then
                            sFilenamewithoutPath = System.IO.Path.GetFileNameWithoutExtension(sCLASSSpecificTemplate) & "_" & sFilenamewithoutPath
                        End If

                        ' With the date flag, the short readable form of _EDITTED is appended
                        ' after an underscore.
                        If bOverRideToDate Then
                            sFilenamewithoutPath = sFilenamewithoutPath & "_" & sNiceEditedDate(ExtractJSONfield("_EDITTED", sLine))
                        End If

                        ' The extension follows the requested sDOCX, so the per-record documents
                        ' match the caller's format.
                        Dim sFullpath As String = sSPECIFICExportFolder & "\" & sFilenamewithoutPath & System.IO.Path.GetExtension(sDOCX)
                        ' Names built from record values are refused when they resolve outside the
                        ' export folder.
                        If Not IsInsideFolder(sSPECIFICExportFolder, sFullpath) Then bProceedWithSave = False
                        ' Overwrite is asked only in interactive mode and only for an existing
                        ' file; answering No skips this record entirely.
                        If bProceedWithSave And _bAllowUserInteract And File.Exists(sFullpath) Then
                            If MessageBox.Show("Overwrite " & sFullpath, "Console", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then bProceedWithSave = False
                        End If

                        If bProceedWithSave Then
                            ' The email request and photo handling follow only a document that was
                            ' saved for this record.
                            ConvertSingleLineJSONtoDOCX(sLine, sCLASSSpecificTemplate, sFullpath, True)

                            ExtractAnyEmails(sLine, sFullpath)
                            CopyAnyPhotos(sLine, System.IO.Path.GetDirectoryName(sFullpath))
                        End If

                    End If
                End If
            Loop

        End Using
        ' The line-walking branch uses the base export folder, not per-class overrides, and reads
        ' the possibly merged or flattened job file.
        Dim sMasterFilePath As String = GetMyDaldarixFormsFolder() & "\Templates\MasterTemplate.docx"
        If GetConfigSetting("DXFLINEWALKING") = "1" Or _sProject = "LineWalks" Then '=we doing line walking as part of config
            CompileMasterLineWalkingDocument(sExportFolder)
            GenerateSummaryFiles(sJFL, sExportFolder)
        Else 'not line walking
            ' Compilation needs MasterTemplate.docx in the Templates folder; without it the
            ' individual documents are left as they are.
            If File.Exists(sMasterFilePath) Then
                Dim bDelIndividual As Boolean = True
                Dim bDoCompilation As Boolean = True

                ' In interactive mode, individual documents are kept and the user decides whether
                ' to compile. Otherwise they are compiled and then deleted.
                If _bAllowUserInteract Then
                    'should we delete individual files
                    bDelIndividual = False
                    If MessageBox.Show("Compile master document?", "Console", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then bDoCompilation = False

                End If

                If bDoCompilation Then
                    GC.Collect()
                    CompileMasterOrderedDocument(sExportFolder, bDelIndividual)
                End If


            End If 'compile master document

        End If

        ' Only the relation-merged temp copy is deleted here.
        If bDeleteCombinedFile Then DeleteFile(sJFL)
        Return True

    End Function
    ''' <summary>
    ''' Appends a two-cell row: the description on the left and a field token on the right. Photo
    ''' fields get "{IMAGE:&lt;name&gt;:5:}", which the filler draws 250 points high (5 × 50).
    ''' </summary>
    Private Sub AddTableRow(ByVal t As Spire.Doc.Table, ByVal sFieldDesc As String, ByVal sFieldName As String, ByVal sFieldType As String)
        Dim row3 As TableRow = t.AddRow(2)
        Dim para3 As Paragraph = row3.Cells(0).AddParagraph
        para3.Text = sFieldDesc

        Dim para1_1 As Paragraph = row3.Cells(1).AddParagraph

        ' The type must be exactly "Photo"; any other type gets a plain text token.
        If sFieldType = "Photo" Then
            para1_1.Text = "{IMAGE:" & sFieldName & ":5:}"
        Else
            para1_1.Text = "{" & sFieldName & "}"
        End If


    End Sub
    ''' <summary>
    ''' Generates a starter template from a form definition file. It has a title and one row per
    ''' defined field, plus a location map row, and is saved to sDOCX. Declining an overwrite
    ''' returns True and keeps the old file; declining creation returns False.
    ''' </summary>
    Public Function GenerateDOCX(ByVal sFORMPATH As String, ByVal sDOCX As String) As Boolean
        Dim sDocxFile As String = System.IO.Path.GetFileNameWithoutExtension(sFORMPATH)
        Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sDOCX))
        ' The target folder is created before asking, even if the user then declines.
        If System.IO.File.Exists(sDOCX) Then
            If Not MessageBox.Show("Template '" & sDocxFile & "' exists, Overrite?", "K-Console", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then Return True
        Else
            If Not MessageBox.Show("Create '" & sDocxFile & "' form template", "K-Console", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then Return False
        End If


        Dim strEmptyTemplate As String = GetMyDaldarixFolder() & "\Resources\Empty.docx"
        If Not File.Exists(strEmptyTemplate) Then
            MessageBox.Show("Blank Template Document Missing")
            Return False
        End If
        Dim mydoc = New Document()
        mydoc.LoadFromFile(strEmptyTemplate)
        ' The form name is written into the first paragraph of the last section of the blank
        ' resource.
        Dim sect As Section = mydoc.Sections(mydoc.Sections.Count - 1)
        Dim para As Paragraph = sect.Paragraphs(0)
        para.Text = sDocxFile

        ' Rows are added to the first table of that same last section.
        Dim t As Spire.Doc.Table = mydoc.Sections(mydoc.Sections.Count - 1).Tables(0)


        Dim sr As StreamReader = New StreamReader(sFORMPATH)

        Do While sr.Peek <> -1
            Dim sLine As String = sr.ReadLine()
            Dim sFieldName As String = ExtractJSONfield("FieldName", sLine)
            Dim sFieldDesc As String = ExtractJSONfield("FieldDesc", sLine)
            Dim sFieldType As String = ExtractJSONfield("FieldType", sLine)
            If sFieldDesc = "" Then sFieldDesc = sFieldName
            ' Definition lines without a FieldName are skipped; a missing FieldDesc falls back to
            ' the name.
            If Not sFieldName = "" Then
                AddTableRow(t, sFieldDesc, sFieldName, sFieldType)
            End If

        Loop

        ' Every generated template ends with a location map at scale 3, which the filler turns
        ' into an eRequestMap for the record's geometry.
        AddTableRow(t, "Location", "LocationMapJPG#3", "Photo")
        ' The table's original first row is removed after filling, so only the rows added here
        ' remain.
        t.Rows.RemoveAt(0)
        sr.Close()
        mydoc.SaveToFile(sDOCX)

        Return True

    End Function

    ''' <summary>
    ''' Builds Complete.docx in the folder from MasterTemplate.docx and appends every .docx found
    ''' there in descending name order. Individual files are deleted after import when
    ''' bDelIndividuals is set.
    ''' </summary>
    Private Sub CompileMasterOrderedDocument(ByVal sfolder As String, ByVal bDelIndividuals As Boolean)
        Dim sMasterTemplate As String = sfolder & "\Complete.docx"
        ' The old Complete.docx is removed before listing so it is not imported into itself.
        DeleteFile(sMasterTemplate)
        Dim docxFiles As String() = Directory.GetFiles(sfolder, "*.docx")
        Dim lsFiles As List(Of String) = docxFiles.ToList
        lsFiles.Sort()


        ' Sorted then reversed, so "B.docx" is imported before "A.docx".
        lsFiles.Reverse()

        Dim sTemplate As String = GetMyDaldarixFormsFolder() & "\Templates\MasterTemplate.docx"

        System.IO.File.Copy(sTemplate, sMasterTemplate, True)

        Dim doc As Document = New Document()
        doc.LoadFromFile(sMasterTemplate)
        For Each sFile As String In lsFiles
            Dim doc1 As Document = New Document()
            doc1.LoadFromFile(sFile)


            ' ImportContent appends each document's content to the master; every file is loaded
            ' separately.
            doc.ImportContent(doc1)

            If bDelIndividuals Then DeleteFile(sFile)
        Next
        doc.SaveToFile(sMasterTemplate)
    End Sub
    ''' <summary>
    ''' Builds Complete.docx for line-walking jobs. Files are imported in ascending name order,
    ''' grouped by the job number before the first underscore of their names. Each change of job
    ''' number starts a new section headed "Appendix - &lt;job&gt;". Files whose names have no
    ''' underscore are skipped and left in place; imported ones are deleted.
    ''' </summary>
    Private Sub CompileMasterLineWalkingDocument(ByVal sfolder As String)
        Dim sMasterTemplate As String = sfolder & "\Complete.docx"
        DeleteFile(sMasterTemplate)
        Dim docxFiles As String() = Directory.GetFiles(sfolder, "*.docx")
        Dim lsFiles As List(Of String) = docxFiles.ToList
        lsFiles.Sort()

        Dim sTemplate As String = GetMyDaldarixFormsFolder() & "\Templates\MasterTemplate.docx"

        System.IO.File.Copy(sTemplate, sMasterTemplate, True)

        Dim doc As Document = New Document()
        doc.LoadFromFile(sMasterTemplate)
        ' Guarantees at least one section exists in the master before content is added.
        If doc.Sections.Count = 0 Then doc.AddSection()
        Dim sPrevJobNumber As String = ""
        Dim sJobNumber As String = ""
        For Each sFile As String In lsFiles
            Dim sDOCXfilename As String = Path.GetFileName(sFile)

            ' For "J12_0045.docx", the job number is "J12".
            If sDOCXfilename.Contains("_") Then
                sJobNumber = getCSVField(0, sDOCXfilename, "_")
            Else
                sJobNumber = ""
            End If
            If Not sJobNumber = "" Then

                ' No heading precedes the first group. With "J1_a.docx", "J1_b.docx", "J2_a.docx",
                ' both J1 files are imported, then a section "Appendix - J2" is added, then the J2
                ' file.
                If Not sPrevJobNumber = sJobNumber Then

                    If Not sPrevJobNumber = "" Then
                        doc.AddSection.AddParagraph.AppendText("Appendix - " & sJobNumber)
                    End If

                End If

                Dim doc1 As Document = New Document()
                doc1.LoadFromFile(sFile)
                doc.ImportContent(doc1)

                ' Each imported file is deleted unconditionally.
                DeleteFile(sFile)
            End If
            ' Updated even for skipped files, so a numbered file following an unnumbered one gets
            ' no appendix heading.
            sPrevJobNumber = sJobNumber


        Next
        doc.SaveToFile(sMasterTemplate)

    End Sub

    ''' <summary>
    ''' Loads a document, removes one table by section and table index, and saves the result to
    ''' sDOCX, which may differ from the source.
    ''' </summary>
    Private Sub RemoveTableFromDOCX(ByVal sTemplate As String, ByVal sDOCX As String, ByVal iSection As Integer, ByVal iTable As Integer)
        Dim doc = New Document()


        doc.LoadFromFile(sTemplate)

        doc.Sections(iSection).Tables.RemoveAt(iTable)


        doc.SaveToFile(sDOCX)

    End Sub

    ''' <summary>
    ''' Builds a hyperlink address by prefixing the photo value with a fixed web root.
    ''' </summary>
    Private Function mkLink(ByVal sValue As String) As String
        Dim sRoot As String = "http://photos.example/images/"
        Dim sOut As String = sRoot & sValue
        Return sOut
    End Function
    ''' <summary>
    ''' Builds a link label from dash-separated parts 1 to 3, with "Photo" and ".JPG" removed from
    ''' part 3. "A-B-C-Photo1.JPG" gives "B-C-1".
    ''' </summary>
    Private Function ShortenName(ByVal svalue As String) As String
        Dim sFirstValue As String = getCSVField(1, svalue, "-")
        Dim sSecondValue = getCSVField(2, svalue, "-")
        Dim sThridValue = getCSVField(3, svalue, "-")
        Dim sOut As String = sFirstValue & "-" & sSecondValue & "-" & sThridValue.Replace("Photo", "").Replace(".JPG", "")
        Return sOut
    End Function

    ''' <summary>
    ''' Vertically merges one column of a table from iStart to iEnd. The file is copied to temp.docx
    ''' first so it can be loaded from the copy and saved over the original.
    ''' </summary>
    Private Sub MergeTableCellstoDOCX(ByVal sFinalDOCX As String, ByVal iSection As Integer, ByVal iTable As Integer, ByVal iCol As Integer, ByVal iStart As Integer, ByVal iEnd As Integer)

        Dim sTempFilename As String = Path.GetDirectoryName(sFinalDOCX) & "\temp.docx"
        pelritoUtils.CopyFile(sFinalDOCX, sTempFilename)
        Dim doc1 As Document = New Document()
        doc1.LoadFromFile(sTempFilename)
        Dim table As Spire.Doc.Table = doc1.Sections(iSection).Tables(iTable)
        ' Any iEnd other than 1 is replaced with the last row index. A caller's -1 therefore
        ' merges down to the final row.
        If Not iEnd - 1 = 0 Then iEnd = table.Rows.Count - 1
        table.ApplyVerticalMerge(iCol, iStart, iEnd)
        doc1.SaveToFile(sFinalDOCX)

    End Sub
    ''' <summary>
    ''' Adds one hyperlink paragraph per photo in the cell. Values are split on "+", so
    ''' "a.JPG+b.JPG" gives two links.
    ''' </summary>
    Private Sub AddMultipleHyperLinks(ByVal c As Spire.Doc.TableCell, ByVal sValue As String)
        If Not sValue.Contains("+") Then
            c.AddParagraph.AppendHyperlink(mkLink(sValue), ShortenName(sValue), HyperlinkType.WebLink)
        Else
            For Each sSingleValue As String In sValue.Split("+")
                c.AddParagraph.AppendHyperlink(mkLink(sSingleValue), ShortenName(sSingleValue), HyperlinkType.WebLink)
            Next

        End If


    End Sub
    ''' <summary>
    ''' Appends each line of a comma-separated file as a new row of one template table, then saves
    ''' to sDOCX. If the section has too few tables, the template is saved unchanged.
    ''' </summary>
    Private Sub ConvertTabletoDOCX(ByVal sRPT As String, ByVal sTemplate As String, ByVal sDOCX As String, ByVal iSection As Integer, ByVal iTable As Integer)
        Dim doc = New Document()
        doc.LoadFromFile(sTemplate)

        Dim lsRows As List(Of String) = ReadAllLines(sRPT)
        Dim table As Spire.Doc.Table
        Dim iInsertOffset As Integer = 0
        ' The table index must exist in that section; otherwise no rows are added.
        If doc.Sections(iSection).Tables.Count > iTable Then
            table = doc.Sections(iSection).Tables(iTable)
            ' Remembers the original row count so the template's last original row can be removed
            ' after filling.
            iInsertOffset = table.Rows.Count
            For Each sLine As String In lsRows
                ' AddRow(True) copies the table's formatting; the number of cells filled is
                ' whatever the new row has, so extra CSV columns are ignored.
                Dim row As TableRow = table.AddRow(True)

                For i As Integer = 0 To row.Cells.Count - 1
                    'Add paragraph to cell and set text.
                    Dim sValue As String = getCSVField(i, sLine, ",")
                    ' Case-sensitive: only values containing ".JPG" in upper case become links.
                    If sValue.Contains(".JPG") Then
                        AddMultipleHyperLinks(row.Cells(i), sValue)
                    Else
                        row.Cells(i).AddParagraph.Text = getCSVField(i, sLine, ",")
                    End If
                Next
            Next

            ' For a template with a header and one sample row, the offset is 2, so row 1 (the
            ' sample) is removed once the new rows follow it.
            table.Rows.RemoveAt(iInsertOffset - 1)
        End If
        ' The result is saved to sDOCX, which callers may set to the template's own file name in
        ' another folder.
        doc.SaveToFile(sDOCX)
    End Sub

    ''' <summary>
    ''' Removes blank paragraphs from a saved document. In each section, blanks before the first
    ''' non-blank paragraph or non-paragraph element are removed, and any run of blanks following a
    ''' paragraph is reduced. The document is loaded from a temp copy and saved back over the
    ''' original.
    ''' </summary>
    Private Sub RemoveDoubleSpacing(ByVal sFinalDOCX As String)
        Dim sTempFilename As String = Path.GetDirectoryName(sFinalDOCX) & "\temp.docx"
        pelritoUtils.CopyFile(sFinalDOCX, sTempFilename)
        Dim doc As Document = New Document()
        doc.LoadFromFile(sTempFilename)
        For Each sect As Section In doc.Sections
            Dim i As Integer = 0
            Dim bCheckNext As Boolean = True
            ' The count is reread on every pass because paragraphs are removed during the loop.
            Do Until i >= sect.Body.ChildObjects.Count
                If TypeOf sect.Body.ChildObjects(i) Is Paragraph Then
                    Dim para As Paragraph = CType(sect.Body.ChildObjects(i), Paragraph)
                    ' After a removal, i is decremented so the same index is checked again.
                    If bCheckNext And para.Text.Trim = "" Then
                        sect.Paragraphs.Remove(para)
                        i -= 1
                    Else
                        bCheckNext = False
                        Dim nextPara As Paragraph = TryCast(para.NextSibling, Paragraph)
                        ' Only the immediate next sibling is removed, but i is held, so the same
                        ' paragraph is checked again. A paragraph followed by three blanks loses
                        ' all three; a blank after a table keeps itself but loses blanks after it.
                        If nextPara IsNot Nothing AndAlso nextPara.Text.Trim = "" Then
                            sect.Paragraphs.Remove(nextPara)
                            i -= 1
                        End If
                    End If

                Else

                    ' Any non-paragraph element, such as a table, ends the leading-blank removal
                    ' for that section.
                    bCheckNext = False
                End If
                i += 1
            Loop
        Next

        doc.SaveToFile(sFinalDOCX)
    End Sub

    ''' <summary>
    ''' Counts marker posts into a 7-row by 4-column table and writes it to a .sum file beside the
    ''' job. It then fills the template's first table with it, saving to a file of the template's
    ''' name in the export folder. Rows 0 to 4 count missing posts and each poor check; row 5 counts
    ''' present posts with any poor check; row 6 counts present posts.
    ''' </summary>
    Private Function GenerateMarkerPostSummary(ByVal sJFL As String, ByVal sTemplateDOCX As String, ByVal sExportFolder As String) As Integer
        Dim iCOuntPrime As Integer = 0
        Dim sDataTable As String = Path.GetDirectoryName(sJFL) & "\MarkerPostSummary.sum"

        Dim r As System.IO.StreamReader = New System.IO.StreamReader(sJFL)
        ' The array is declared 7 by 5, but only columns 0 to 3 (CP, M4, AMP, Other) are filled
        ' and written.
        Dim myData(6, 4) As Integer
        Dim w As System.IO.StreamWriter
        Do Until r.Peek = -1
            Dim sJFLRec As String = r.ReadLine
            Dim sClass As String = ExtractJSONfield("_CLASS", sJFLRec)
            If sClass.StartsWith("MarkerPost") Then
                Dim bCountthisPost As Boolean = True
                Dim bCountthisProblemPost As Boolean = False
                Dim iPostTYpe As Integer
                ' Later tests win: a class containing both "CP" and "Other" goes to column 3. A
                ' class matching none stays in column 0, the Integer default.
                If sClass.Contains("CP") Then iPostTYpe = 0
                If sClass.Contains("M4") Then iPostTYpe = 1
                If sClass.Contains("AMP") Then iPostTYpe = 2
                If sClass.Contains("Other") Then iPostTYpe = 3


                ' A missing post counts only in row 0 and is excluded from rows 5 and 6. A present
                ' post with poor condition and poor visibility adds 1 to rows 1, 3, 5 and 6.
                If ExtractJSONfield("Present", sJFLRec) = "No" Then
                    myData(0, iPostTYpe) += 1
                    bCountthisPost = False
                Else
                    If ExtractJSONfield("PostCondition", sJFLRec) = "Poor" Then
                        myData(1, iPostTYpe) += 1
                        bCountthisProblemPost = True
                    End If

                    If ExtractJSONfield("PostVerticality", sJFLRec) = "Poor" Then
                        myData(2, iPostTYpe) += 1
                        bCountthisProblemPost = True
                    End If

                    If ExtractJSONfield("PostVisibility", sJFLRec) = "Poor" Then
                        myData(3, iPostTYpe) += 1
                        bCountthisProblemPost = True
                    End If


                    If ExtractJSONfield("PlateCondition", sJFLRec) = "Poor" Then
                        myData(4, iPostTYpe) += 1
                        bCountthisProblemPost = True
                    End If



                End If

                ' Present posts are totalled whether or not they have problems.
                If bCountthisPost Then myData(6, iPostTYpe) += 1
                ' A post with several poor checks is counted once here.
                If bCountthisProblemPost Then myData(5, iPostTYpe) += 1


            End If


        Loop


        r.Close()


        ' Each output line is a label followed by four counts and a trailing comma, for example
        ' "Post Missing,2,0,1,0,".
        w = New StreamWriter(sDataTable)
        For y As Integer = 0 To 6 Step 1
            Dim sOut As String = ""
            If y = 0 Then sOut = "Post Missing,"
            If y = 1 Then sOut = "Poor Post Condition,"
            If y = 2 Then sOut = "Poor Post Verticality,"
            If y = 3 Then sOut = "Poor Post Visibility,"
            If y = 4 Then sOut = "Poor Plate Condition,"
            If y = 5 Then sOut = "Total Requiring Action,"
            If y = 6 Then sOut = "Total Number of Posts,"
            For x As Integer = 0 To 3 Step 1
                sOut &= myData(y, x) & ","
            Next
            w.WriteLine(sOut)
        Next

        w.Close()

        ' The filled table is saved under the template's file name inside the export folder.
        Dim sDocxTemplate As String = sExportFolder & "\" & Path.GetFileName(sTemplateDOCX)
        ConvertTabletoDOCX(sDataTable, sTemplateDOCX, sDocxTemplate, 0, 0)
        Return iCOuntPrime
    End Function

    ''' <summary>
    ''' Lists RD8K readings shallower than limits as table rows: X and Y to one decimal, level,
    ''' depth, FOID part and StripMapNo. Readings are written to a .sum file beside the job and then
    ''' into the template's first table in the export folder.
    ''' </summary>
    Private Function GenerateDepthOfCoverReport(ByVal sJFL As String, ByVal sTemplateDOCX As String, ByVal sExportFolder As String) As Integer
        Dim iCOuntPrime As Integer = 0
        Dim sDataTable As String = Path.GetDirectoryName(sJFL) & "\DepthOfCoverExceptionReport.sum"

        Dim r As System.IO.StreamReader = New System.IO.StreamReader(sJFL)

        Dim sJFLRec As String = ""

        Dim w As StreamWriter = New StreamWriter(sDataTable)
        Do Until r.Peek = -1
            sJFLRec = r.ReadLine
            Dim sClass As String = ExtractJSONfield("_CLASS", sJFLRec)
            ' Only the exact class "RD8K" is checked.
            If sClass = "RD8K" Then
                Dim sGEOM As String = ExtractJSONfield("_GEOM", sJFLRec)
                Dim myPTln As Point3D = WKTtoPT(sGEOM)
                Dim sDepth As String = ExtractJSONfield("Depth", sJFLRec)
                Dim sFOID As String = ExtractJSONfield("_FOID", sJFLRec)
                Dim sMER As String = ExtractJSONfield("StripMapNo", sJFLRec)
                sFOID = getCSVField(2, sFOID, "-")
                Dim sWarning As String = ""
                ' A depth of 0.75 gives "Warning", 0.5 gives "Alert", and 0.9 or more or an empty
                ' depth gives no row.
                If Not sDepth = "" Then
                    Dim dDepth As Double = ToDouble(sDepth)
                    If dDepth < 0.9 Then sWarning = "Warning"
                    If dDepth < 0.6 Then sWarning = "Alert"
                End If


                If Not sWarning = "" Then
                    ' The FOID keeps only its third dash-separated part, as in line-walking
                    ' output.
                    Dim sOut As String = myPTln.X.ToString("0.0") & "," & myPTln.Y.ToString("0.0") & "," & sWarning & "," & sDepth & "," & sFOID & "," & sMER
                    w.WriteLine(sOut)
                End If


            End If

        Loop

        r.Close()
        w.Close()

        Dim sDocxTemplate As String = sExportFolder & "\" & Path.GetFileName(sTemplateDOCX)
        ConvertTabletoDOCX(sDataTable, sTemplateDOCX, sDocxTemplate, 0, 0)
        Return iCOuntPrime
    End Function
    ''' <summary>
    ''' Lists every marker post recorded as not present, with X and Y to one decimal, class, FOID
    ''' part and StripMapNo. Rows go to a .sum file and then into the template's first table in the
    ''' export folder.
    ''' </summary>
    Private Function GenerateMissingMarkerPostSummary(ByVal sJFL As String, ByVal sTemplateDOCX As String, ByVal sExportFolder As String) As Integer
        Dim iCOuntPrime As Integer = 0
        Dim sDataTable As String = Path.GetDirectoryName(sJFL) & "\MissingMarkerPostSummary.sum"

        Dim r As System.IO.StreamReader = New System.IO.StreamReader(sJFL)

        Dim sJFLRec As String = ""

        Dim w As StreamWriter = New StreamWriter(sDataTable)
        Do Until r.Peek = -1
            sJFLRec = r.ReadLine
            Dim sClass As String = ExtractJSONfield("_CLASS", sJFLRec)
            If sClass.StartsWith("MarkerPost") Then
                ' Only an exact "No" in Present counts as missing.
                If ExtractJSONfield("Present", sJFLRec) = "No" Then
                    Dim sGEOM As String = ExtractJSONfield("_GEOM", sJFLRec)
                    Dim myPTln As Point3D = WKTtoPT(sGEOM)
                    Dim sMER As String = ExtractJSONfield("StripMapNo", sJFLRec)
                    Dim sFOID As String = ExtractJSONfield("_FOID", sJFLRec)
                    sFOID = getCSVField(2, sFOID, "-")
                    Dim sOut As String = myPTln.X.ToString("0.0") & "," & myPTln.Y.ToString("0.0") & "," & sClass & "," & sFOID & "," & sMER
                    w.WriteLine(sOut)
                End If
            End If

        Loop

        r.Close()
        w.Close()
        Dim sDocxTemplate As String = sExportFolder & "\" & Path.GetFileName(sTemplateDOCX)
        ConvertTabletoDOCX(sDataTable, sTemplateDOCX, sDocxTemplate, 0, 0)
        Return iCOuntPrime
    End Function

    ''' <summary>
    ''' Runs each of the three summary reports whose template exists in the Templates folder;
    ''' reports without a template are skipped.
    ''' </summary>
    Private Function GenerateSummaryFiles(ByVal sJFL As String, ByVal sExportFolder As String) As Boolean
        Dim bOutput As Boolean
        Dim sTemplateDOCX As String
        sTemplateDOCX = GetMyDaldarixFormsFolder() & "\Templates\DepthOfCoverExceptionReport.docx"
        ' Single-line If statements: the report runs whenever its template exists, and the count
        ' test only decides bOutput.
        If File.Exists(sTemplateDOCX) Then If GenerateDepthOfCoverReport(sJFL, sTemplateDOCX, sExportFolder) > 0 Then bOutput = True

        sTemplateDOCX = GetMyDaldarixFormsFolder() & "\Templates\MarkerPostSummary.docx"
        If File.Exists(sTemplateDOCX) Then If GenerateMarkerPostSummary(sJFL, sTemplateDOCX, sExportFolder) > 0 Then bOutput = True

        sTemplateDOCX = GetMyDaldarixFormsFolder() & "\Templates\MissingMarkerPostSummary.docx"
        If File.Exists(sTemplateDOCX) Then If GenerateMissingMarkerPostSummary(sJFL, sTemplateDOCX, sExportFolder) > 0 Then bOutput = True
        Return bOutput

    End Function
    ''' <summary>
    ''' Looks up a name in a CSV of functional locations. Only lines starting "MV Hazard" are
    ''' checked; when column 3 equals the name, column 2 is returned. Fixed text is returned when
    ''' the file or the entry is missing.
    ''' </summary>
    Private Function FindFunctionalLocation(ByVal sName As String) As String
        Dim sFuncLocList As String = GetMyDaldarixFolder() & "\WebData\BRIRERA\OCR korec template.csv"
        If Not File.Exists(sFuncLocList) Then Return "No FL File"
        Dim lines As String() = System.IO.File.ReadAllLines(sFuncLocList)
        For Each sLine As String In lines
            ' Lines without the "MV Hazard" prefix are ignored, even if their columns match.
            If sLine.StartsWith("MV Hazard") Then
                If getCSVField(3, sLine, ",") = sName Then Return getCSVField(2, sLine, ",")
            End If
        Next

        Return "No FL Entry"
    End Function
    ''' <summary>
    ''' Builds job header values from the job file's first line and fills them into the header
    ''' tables of the final document. It copies the document to temp.docx and uses that copy as the
    ''' template source.
    ''' </summary>
    Private Sub ExtractBRIRERAJobHeaderAsTable(ByVal sJFL As String, ByVal sFinalDOCX As String, ByVal sReportContains As String)
        Dim lines As String() = System.IO.File.ReadAllLines(sJFL)
        Dim sFirstLine As String = lines(0)
        Dim sName As String = ExtractJSONfield("NAME", sFirstLine)
        sName = sName.Replace("MV Hazard", "").Trim
        Dim sPatroller As String = ExtractJSONfield("USER", sFirstLine)
        Dim sDefaultJob As String = ExtractJSONfield("JobDefaults", sFirstLine)
        Dim sPatrolID As String = ""
        If Not sDefaultJob = "" Then
            ' JobDefaults is "+"-separated; the fourth item's value after "=" is the patrol id.
            ' For "a+b+c+Order=123", this gives "123".
            Dim sSingleJob As String = getCSVField(3, sDefaultJob, "+")
            sPatrolID = getCSVField(1, sSingleJob, "=")
        End If

        Dim sFuncLocation As String = FindFunctionalLocation(sName)
        Dim sJSOn As String = ExportHelper.mkJSONpair("PatrolOrderNum", sPatrolID)
        sJSOn &= "," & ExportHelper.mkJSONpair("MVFL", sFuncLocation)
        sJSOn &= "," & ExportHelper.mkJSONpair("JobName", sName)
        sJSOn &= "," & ExportHelper.mkJSONpair("Patroller", sPatroller)
        sJSOn &= "," & ExportHelper.mkJSONpair("DATE", pelritoUtils.StandardDate(Date.Now, False))
        sJSOn &= "," & ExportHelper.mkJSONpair("APPVER", "1.06")
        sJSOn &= "," & ExportHelper.mkJSONpair("REPORTSUM", sReportContains)
        ' The same temp.docx name is reused by every step that rewrites the final document, so
        ' these steps must run one after another.
        Dim sTempFilename As String = System.IO.Path.GetDirectoryName(sFinalDOCX) & "\temp.docx"

        pelritoUtils.CopyFile(sFinalDOCX, sTempFilename)

        ConvertSingleLineJSONtoHeader(sJSOn, sTempFilename, sFinalDOCX)
    End Sub
    ''' <summary>
    ''' Returns the first line whose _FOID equals sFOID, or an empty string when none does.
    ''' </summary>
    Private Function FindFOID(ByVal sLines As String(), ByVal sFOID As String) As String
        For Each sLine As String In sLines
            Dim sLineFOID As String = ExtractJSONfield("_FOID", sLine)
            If sFOID = sLineFOID Then Return sLine

        Next
        Return ""
    End Function

    ''' <summary>
    ''' Collects matching hazard records into a CSV in the document's folder and fills one template
    ''' table with them, or removes that table when nothing qualifies or bOKToProcess is False.
    ''' Returns the number of rows written, or 0 when the table was removed. The most recent
    ''' "BRIRERA Hazard" line acts as the parent that "P:" fields read from.
    ''' </summary>
    Private Function ExtractESBhazardAsTable(ByVal sJFL As String, ByVal sFinalDOCX As String, ByVal iSection As Integer, ByVal iTable As Integer, ByVal sHazard As String, ByVal sFieldList As String, ByVal sFilter As String, Optional ByVal bOKToProcess As Boolean = True) As Integer
        'Extracts JFL records based on filter) to a JRPT, then merges JRPT into a DOCX template
        'Returns count of records
        Dim sJRPTFilename As String = Path.GetDirectoryName(sFinalDOCX) & "\section.txt"
        Dim lines As String() = System.IO.File.ReadAllLines(sJFL)
        Dim sParentHazardLine As String = ""
        Dim iCountTotal As Integer = 0
        Dim w As StreamWriter = New StreamWriter(sJRPTFilename)
        Dim bRemovecell12 As Boolean = False

        For Each sLine As String In lines
            Dim sType As String = ExtractJSONfield("_CLASS", sLine)
            ' Parent hazard lines update the current parent and are never written as rows
            ' themselves.
            If sType = "BRIRERA Hazard" Then
                sParentHazardLine = sLine
                Continue For
            End If

            ' The class match ignores case; the filter is a plain substring test on the raw line.
            If sType.ToUpper = sHazard.ToUpper Then
                If Not sFilter = "" Then 'check if filter included
                    ' Lines of the right class that do not contain the filter text are skipped.
                    If Not sLine.Contains(sFilter) Then
                        Continue For

                    End If
                End If


                ' A record with no HazardID has no parent, so its "P:" fields come out empty.
                Dim sHazardID As String = ExtractJSONfield("HazardID", sLine)
                If sHazardID = "" Then
                    sParentHazardLine = ""
                Else
                    ' If the current parent does not match HazardID, the whole file is searched.
                    ' An empty result also leaves "P:" fields empty.
                    If Not ExtractJSONfield("_FOID", sParentHazardLine) = sHazardID Then
                        sParentHazardLine = FindFOID(lines, sHazardID)
                    End If

                End If

                Dim sFieldsToExtract As String() = sFieldList.Split(",")
                Dim sLineToWrite As String = ""
                For Each sField As String In sFieldsToExtract
                    Dim sWorking As String = sLine
                    Dim sValue As String = ""
                    ' "P:" reads the rest of the name from the parent line, so "P:UrgencyCode"
                    ' reads UrgencyCode from the parent.
                    If sField.StartsWith("P:") Then
                        sWorking = sParentHazardLine
                        sField = sField.Substring(2)
                    End If

                    sValue = ExtractJSONfield(sField, sWorking)
                    ' Any field starting with "Photo" is built from Photo1 to Photo3, skipping
                    ' "NA" and joining with "+". Photo1 "a.JPG", Photo2 "NA" and Photo3 "c.JPG"
                    ' give "a.JPG+c.JPG".
                    If sField.StartsWith("Photo") Then
                        Dim sPhoto1 As String = ExtractJSONfield("Photo1", sWorking)
                        If sPhoto1 = "NA" Then sPhoto1 = ""
                        Dim sPhoto2 As String = ExtractJSONfield("Photo2", sWorking)
                        If sPhoto2 = "NA" Then sPhoto2 = ""
                        Dim sPhoto3 As String = ExtractJSONfield("Photo3", sWorking)
                        If sPhoto3 = "NA" Then sPhoto3 = ""
                        sValue = sPhoto1
                        If Not sPhoto2 = "" Then sValue &= "+" & sPhoto2
                        If Not sPhoto3 = "" Then sValue &= "+" & sPhoto3
                    ElseIf sValue.Contains("|") Then
                        If sField.Contains("Code") Then sValue = getCSVField(0, sValue, "|")
                    ElseIf sField.StartsWith("#") Then
                        sValue = sField.Substring(1)
                        ' "#12" is written only on the first row; later rows get an empty cell and
                        ' set the flag that merges column 0 from row 1 down afterwards.
                        If sField = "#12" And iCountTotal > 0 Then
                            sValue = ""
                            bRemovecell12 = True
                        End If

                    ElseIf sField = "X" Or sField = "Y" Then
                        sValue = ExtractJSONfield("_GEOM", sWorking)
                        Dim myPTln As Point3D = New Point3D(sValue)
                        If sField = "X" Then sValue = myPTln.X.ToString("0")
                        If sField = "Y" Then sValue = myPTln.Y.ToString("0")
                    End If
                    ' Commas are removed from values so each one stays in its own CSV column.
                    sValue = sValue.Replace(",", "")
                    sLineToWrite &= sValue & ","
                Next

                iCountTotal += 1
                w.WriteLine(sLineToWrite)


            End If

        Next
        w.Close()
        Dim sTempFilename As String = System.IO.Path.GetDirectoryName(sFinalDOCX) & "\temp.docx"

        pelritoUtils.CopyFile(sFinalDOCX, sTempFilename)

        ' Rows are placed only when there is at least one and processing is allowed; either way
        ' the table is rebuilt from the temp copy.
        If iCountTotal > 0 And bOKToProcess Then

            ConvertTabletoDOCX(sJRPTFilename, sTempFilename, sFinalDOCX, iSection, iTable)
            If bRemovecell12 Then MergeTableCellstoDOCX(sFinalDOCX, iSection, iTable, 0, 1, -1)
        Else
            ' The count is reset, so a suppressed table contributes 0 to the caller's totals.
            RemoveTableFromDOCX(sTempFilename, sFinalDOCX, iSection, iTable)
            iCountTotal = 0
        End If

        Return iCountTotal
    End Function
    ''' <summary>
    ''' Removes one section by index, loading from a temp copy and saving over the final document.
    ''' </summary>
    Private Sub RemoveDOCXSection(ByVal sFinalDOCX As String, ByVal iSection As Integer)

        Dim sTempFilename As String = Path.GetDirectoryName(sFinalDOCX) & "\temp.docx"
        pelritoUtils.CopyFile(sFinalDOCX, sTempFilename)
        Dim doc1 As Document = New Document()
        doc1.LoadFromFile(sTempFilename)
        doc1.Sections.RemoveAt(iSection)
        doc1.SaveToFile(sFinalDOCX)
    End Sub
    ''' <summary>
    ''' Appends a text paragraph to one section, loading from a temp copy and saving over the final
    ''' document.
    ''' </summary>
    Private Sub AddTextToSection(ByVal sFinalDOCX As String, ByVal iSection As Integer, ByVal sText As String)

        Dim sTempFilename As String = Path.GetDirectoryName(sFinalDOCX) & "\temp.docx"
        pelritoUtils.CopyFile(sFinalDOCX, sTempFilename)
        Dim doc1 As Document = New Document()
        doc1.LoadFromFile(sTempFilename)
        doc1.Sections(iSection).AddParagraph.AppendText(sText)
        doc1.SaveToFile(sFinalDOCX)
    End Sub

    ''' <summary>
    ''' Saves a PDF copy of a document to sPDF and returns True when the save finishes.
    ''' </summary>
    Private Function ConvertToPdf(ByVal sDOCX As String, ByVal sPDF As String) As Boolean
        Dim doc As Document = New Document()

        'Load the file from disk
        doc.LoadFromFile(sDOCX)

        'Save it in PDF format

        doc.SaveToFile(sPDF, FileFormat.PDF)

        Return True
    End Function

    ''' <summary>
    ''' Builds the combined hazard report. The template is copied to the final document and each
    ''' hazard type is filled into its own table. Empty tables and sections are removed, the header
    ''' is filled, blank paragraphs are tidied, and a PDF is saved alongside. Tables are filled from
    ''' the highest index down within each section, so removing one never shifts the index of a
    ''' table still to be filled.
    ''' </summary>
    Public Function ConvertJFLtoBRIRERACombined(ByVal sJFL As String, ByVal sTemplateDOCX As String, ByVal sFinalDOCX As String) As Boolean
        'Creates a combined DOCX report of all hazards in a jfl and exports to DOCX
        'converts field section into table, then removes extraneous text
        'Then fills table with individual hazards of the same name using selected feids
        Dim bIsInventory As Boolean = False
        'create copy of template as working doc
        pelritoUtils.CopyFile(sTemplateDOCX, sFinalDOCX)

        ' A template whose path contains "Inventory" switches off both "Replace Pole" extractions.
        If sTemplateDOCX.Contains("Inventory") Then bIsInventory = True
        'Add Paragraph Contents
        Dim iCountHazardsFound As Integer = 0
        ' Each call adds the rows it wrote, or 0 when its table was removed, to the crew total.
        iCountHazardsFound += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 10, "BRIRERA High Exposure Pole", "#12,X,Y,Comments,Photo1+Photo2+Photo3,PoleNumber,Access,NoAccessReason", "Access:" & Chr(34) & "No" & Chr(34), True)
        ' In inventory mode this table is removed and counts 0 even if matching poles exist.
        iCountHazardsFound += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 9, "Replace Pole", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,ScantrepoPole,ReplacementPoleCode,XarmDesc,DiscOrPin,InsulatorQuantity", "ScantrepoPole:" & Chr(34) & "No" & Chr(34), Not bIsInventory)
        iCountHazardsFound += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 8, "Others", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,OtherAction", "", True)
        iCountHazardsFound += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 7, "LV Run Through", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3", "", True)
        iCountHazardsFound += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 6, "Damaged Conductor", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,ConductorSolution,ConductorType,RepairConductor,MetresToRepair", "", True)
        iCountHazardsFound += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 5, "Bad ground clearance", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,ClearanceSolution,Pole Code,Refer EO", "", True)
        iCountHazardsFound += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 4, "Very badly leaning pole", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,LeaningPoleSolution", "", True)
        iCountHazardsFound += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 3, "Badly shattered insulators", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,DiscOrPin,NumDamaged", "", True)
        iCountHazardsFound += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 2, "Broken Stay", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,StaySolution", "", True)
        iCountHazardsFound += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 1, "Broken Bind", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,Conductor Type", "", True)
        iCountHazardsFound += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 0, 0, "Broken Cross Arm", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,XarmDesc,DiscOrPin,InsulatorQuantity", "", True)
        Dim iCountNonCrewHazards As Integer = 0
        ' Section 1 holds the EO tables, filled as indexes 2, 1, 0.
        iCountNonCrewHazards += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 1, 2, "Unrecorded Pole", "HazardNum,P:HazardCode,PoleDuty,PoleCode,Conductor,Phase,Comments", "", True)
        iCountNonCrewHazards += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 1, 1, "Unrecorded Networks", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,NetworkType,MPRN,RMNumber", "", True)
        iCountNonCrewHazards += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 1, 0, "Building conflict", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,SpanCount,BuildingType,OtherBuildingType", "", True)
        Dim iCountTimber As Integer = 0
        iCountTimber += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 2, 0, "Dangerous Timber", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,Timber Metres,Plantation,Owner,Name", "", True)
        Dim iCountScantrepo As Integer = 0
        ' When skipped in inventory mode, the count stays 0, so section 3 is removed below.
        If Not bIsInventory Then iCountScantrepo += ExtractESBhazardAsTable(sJFL, sFinalDOCX, 3, 0, "Replace Pole", "HazardNum,P:HazardCode,P:UrgencyCode,X,Y,NearestPoleNumber,NearestSubSwitchingNo,Comments,Photo1+Photo2+Photo3,ScantrepoPole,ReplacementPoleCode,XarmDesc,DiscOrPin,InsulatorQuantity", "ScantrepoPole:" & Chr(34) & "Yes" & Chr(34), True)
        Dim sReportContains As String = ""
        ' Labels are joined with a comma and a space. Crew and Timber give "Crew, Timber"; EO
        ' alone gives " EO" with its leading space.
        If iCountHazardsFound > 0 Then sReportContains &= "Crew,"
        If iCountNonCrewHazards > 0 Then sReportContains &= " EO,"
        If iCountTimber > 0 Then sReportContains &= " Timber,"
        If iCountScantrepo > 0 Then sReportContains &= " Scantrepo,"
        ' Only the trailing comma is trimmed; spaces stay.
        sReportContains = sReportContains.Trim(",")

        ' Sections are removed from the highest index down so the lower indexes stay valid.
        If iCountScantrepo = 0 Then RemoveDOCXSection(sFinalDOCX, 3)
        If iCountTimber = 0 Then RemoveDOCXSection(sFinalDOCX, 2)
        If iCountNonCrewHazards = 0 Then RemoveDOCXSection(sFinalDOCX, 1)
        ' Section 0 is removed only when it is empty and some other section still has content.
        ' With nothing found anywhere, section 0 is kept for the message below.
        If iCountHazardsFound = 0 And iCountNonCrewHazards + iCountTimber + iCountScantrepo > 0 Then RemoveDOCXSection(sFinalDOCX, 0)

        ' Header values are filled after section removal, so they appear in whatever sections
        ' remain.
        ExtractBRIRERAJobHeaderAsTable(sJFL, sFinalDOCX, sReportContains)
        RemoveDoubleSpacing(sFinalDOCX)
        ' With no hazards at all, sections 1 to 3 have been removed and the message goes into
        ' section 0.
        If iCountHazardsFound + iCountNonCrewHazards + iCountTimber + iCountScantrepo = 0 Then AddTextToSection(sFinalDOCX, 0, "No Hazards identified")
        ' The PDF is written beside the final document with the same name and a .PDF extension.
        ConvertToPdf(sFinalDOCX, System.IO.Path.ChangeExtension(sFinalDOCX, ".PDF"))

        Return True
    End Function
End Class
