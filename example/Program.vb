' The calling program's part, and no more: runs one of the library's jobs from the command line.
' Its map is a stand-in for the calling program's map renderer (not rebuilt): a blank picture with
' the geometry and the scale written on it.
Module Program
    WithEvents myConverter As New JflToDocxConverter
    Private _sLastGEOM As String = ""

    ''' <summary>The map stand-in: MAINTAIN means the last geometry asked for.</summary>
    Private Sub DrawMap(ByVal sGEOM As String, ByVal iScale As Integer, ByVal sJPG As String) Handles myConverter.eRequestMap
        If sGEOM = "MAINTAIN" Then sGEOM = _sLastGEOM Else _sLastGEOM = sGEOM
        Using bmp As New Bitmap(400, 300), g As Graphics = Graphics.FromImage(bmp), fs As New IO.FileStream(sJPG, IO.FileMode.Create)
            g.Clear(Color.White)
            g.DrawString(sGEOM & Environment.NewLine & "1:" & iScale, SystemFonts.DefaultFont, Brushes.Black, 10, 10)
            bmp.Save(fs, Imaging.ImageFormat.Jpeg)
        End Using
    End Sub

    Function Main(ByVal args As String()) As Integer
        Select Case If(args.Length > 0, args(0), "")
            Case "docx"
                Console.WriteLine(myConverter.ConvertJFLtoDOCX(args(1), args(2)))
            Case "title"
                DrawMap("MAINTAIN", 0, pelritoUtils.GetTempFolder() & "\Print.JPG")
                Console.WriteLine(myConverter.ProduceTitleBlock(args(2), args(1)))
            Case "template"
                Console.WriteLine(myConverter.GenerateDOCX(args(1), args(2)))
            Case "hazards"
                Console.WriteLine(myConverter.ConvertJFLtoBRIRERACombined(args(1), args(2), args(3)))
            Case "postcode"
                Console.WriteLine(New clsPostCodeFinder(args(1)).FindPostCode(pelritoUtils.ToDouble(args(2)), pelritoUtils.ToDouble(args(3))))
            Case "profile"
                Console.WriteLine(New clsProfileGraph().GenProfile(args(1), args(2), CInt(args(3)), CInt(args(4))))
            Case Else
                Console.WriteLine("usage: docx <jfl> <docx> | title <jfl> <docx> | template <form.JSN> <docx> | hazards <jfl> <template.docx> <final.docx> | postcode <folder> <x> <y> | profile <jfl> <jpg> <width> <height>")
                Return 1
        End Select
        Return 0
    End Function
End Module
