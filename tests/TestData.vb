''' <summary>Writes the small inputs of a test into the library's data folder, and reads what comes out.</summary>
Friend Module TestData
    Friend ReadOnly DataFolder As String = pelritoUtils.GetMyDaldarixFolder()
    Friend ReadOnly Templates As String = Path.Combine(DataFolder, "Forms", "Templates")
    Friend ReadOnly OutFolder As String = Path.Combine(DataFolder, "Out")
    Friend ReadOnly JobFiles As String = Path.Combine(OutFolder, "Job_Files")
    Friend Const JobHeader As String = "{NAME:""Job"",PROJECT:""Demo"",USER:""amy""},"
    Private Const sNamespaces As String = "xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"""

    ''' <summary>Clears what an earlier test left, and writes Config.TXT with these lines.</summary>
    Friend Sub Reset(ParamArray sConfig As String())
        For Each sFolder As String In {"Forms", "Desktop", "Out", "Temp", "Cache"}
            If Directory.Exists(Path.Combine(DataFolder, sFolder)) Then Directory.Delete(Path.Combine(DataFolder, sFolder), True)
        Next
        Directory.CreateDirectory(Templates)
        Directory.CreateDirectory(OutFolder)
        File.WriteAllLines(Path.Combine(DataFolder, "Config.TXT"), sConfig)
    End Sub

    Friend Function WriteFile(ByVal sPath As String, ParamArray sLines As String()) As String
        Directory.CreateDirectory(Path.GetDirectoryName(sPath))
        File.WriteAllLines(sPath, sLines)
        Return sPath
    End Function

    Friend Function P(ByVal sText As String) As String
        Return "<w:p><w:r><w:t xml:space=""preserve"">" & Security.SecurityElement.Escape(sText) & "</w:t></w:r></w:p>"
    End Function

    ''' <summary>A table with a row for each text, its cells split by "|".</summary>
    Friend Function Tbl(ParamArray sRows As String()) As String
        Return "<w:tbl>" & String.Concat(sRows.Select(Function(r) "<w:tr>" & String.Concat(r.Split("|"c).Select(Function(c) "<w:tc>" & P(c) & "</w:tc>")) & "</w:tr>")) & "</w:tbl>"
    End Function

    ''' <summary>The paragraph that ends a section, referring to the header when there is one.</summary>
    Friend Function SectionEnd(ByVal bWithHeader As Boolean) As String
        Return "<w:p><w:pPr><w:sectPr>" & If(bWithHeader, "<w:headerReference w:type=""default"" r:id=""rIdH""/>", "") & "</w:sectPr></w:pPr></w:p>"
    End Function

    Friend Sub WriteDocx(ByVal sPath As String, ByVal sBody As String, Optional ByVal sHeader As String = "")
        Directory.CreateDirectory(Path.GetDirectoryName(sPath))
        Using doc As WordprocessingDocument = WordprocessingDocument.Create(sPath, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            Dim main As MainDocumentPart = doc.AddMainDocumentPart()
            If sHeader <> "" Then main.AddNewPart(Of HeaderPart)("rIdH").Header = New W.Header("<w:hdr " & sNamespaces & ">" & sHeader & "</w:hdr>")
            main.Document = New W.Document("<w:document " & sNamespaces & "><w:body>" & sBody & "</w:body></w:document>")
        End Using
    End Sub

    ''' <summary>The headers' text, then a line for each paragraph and each table row (cells split by "|"), a picture as [picture].</summary>
    Friend Function DocxText(ByVal sPath As String) As String
        Dim textOf = Function(el As DocumentFormat.OpenXml.OpenXmlElement) el.InnerText & String.Concat(el.Descendants(Of W.Drawing)().Select(Function(d) "[picture]"))
        Using doc As WordprocessingDocument = WordprocessingDocument.Open(sPath, False)
            Dim lstLines As List(Of String) = doc.MainDocumentPart.HeaderParts.Select(Function(h) "header:" & h.Header.InnerText).ToList
            For Each el As DocumentFormat.OpenXml.OpenXmlElement In doc.MainDocumentPart.Document.Body.Descendants()
                If TypeOf el Is W.TableRow Then lstLines.Add(String.Join("|", el.Elements(Of W.TableCell)().Select(textOf)))
                If TypeOf el Is W.Paragraph AndAlso Not el.Ancestors(Of W.TableCell)().Any Then lstLines.Add(textOf(el))
            Next
            Return String.Join(vbLf, lstLines)
        End Using
    End Function

    ''' <summary>A plain JPEG, as a photo or the calling program's map would be.</summary>
    Friend Sub SavePicture(ByVal sPath As String)
        Directory.CreateDirectory(Path.GetDirectoryName(sPath))
        Using bmp As New Bitmap(40, 30), fs As New FileStream(sPath, FileMode.Create)
            bmp.Save(fs, Imaging.ImageFormat.Jpeg)
        End Using
    End Sub

    ''' <summary>A converter joined as the example joins it: its map requests answered with a picture, the geometries kept.</summary>
    Friend Function NewConverter(ByVal lstMapRequests As List(Of String)) As JflToDocxConverter
        Dim conv As New JflToDocxConverter
        AddHandler conv.eRequestMap, Sub(sGEOM As String, iScale As Integer, sJPG As String)
                                         lstMapRequests.Add(sGEOM & " 1:" & iScale)
                                         SavePicture(sJPG)
                                     End Sub
        Return conv
    End Function

    ''' <summary>Presses these buttons, in turn, on the dialogs that the code shows next.</summary>
    Friend Sub PressOnDialogs(ParamArray sButtons As String())
        Dim queButtons As New Queue(Of String)(sButtons)
        Dim tmr As New Timer With {.Interval = 100}
        AddHandler tmr.Tick, Sub()
                                 For Each frm As Form In Application.OpenForms.Cast(Of Form).ToList
                                     Dim btn As Button = frm.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = queButtons.Peek)
                                     If btn Is Nothing Then Continue For
                                     queButtons.Dequeue()
                                     If queButtons.Count = 0 Then tmr.Stop()
                                     btn.PerformClick()
                                     Exit For
                                 Next
                             End Sub
        tmr.Start()
    End Sub
End Module
