Public Class ExportHelper
    Private _sPhotoFolder As String = ""

    Public Class ClassSummaryType
        Public sClass As String
    End Class

    Public Shared Function mkJSONpair(ByVal sName As String, ByVal sValue As String) As String
        Return pelritoUtils.mkJSONpair(sName, sValue)
    End Function

    ''' <summary>One entry for each distinct _CLASS, in file order.</summary>
    Public Function ExtractClassList(ByVal sJFL As String) As List(Of ClassSummaryType)
        Dim lstClasses As New List(Of ClassSummaryType)
        For Each sLine As String In IO.File.ReadAllLines(sJFL)
            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            If Not sClass = "" AndAlso Not lstClasses.Any(Function(c) c.sClass = sClass) Then lstClasses.Add(New ClassSummaryType With {.sClass = sClass})
        Next
        Return lstClasses
    End Function

    ''' <summary>Keeps the folder that the current record's photos ship to.</summary>
    Public Sub ReadJPGOptions(ByVal sExportFolder As String)
        _sPhotoFolder = sExportFolder
    End Sub

    ''' <summary>Copies the photo from the image library into the export folder; the copy's path, or "" when the library hasn't it.</summary>
    Public Function ExpandPathToJPG(ByVal sPhoto As String) As String
        If sPhoto.Contains("/") Then sPhoto = IO.Path.GetFileName(sPhoto)
        Dim sLibraryPhoto As String = pelritoUtils.GetMyDaldarixDesktopImageLibraryFolder() & "\" & sPhoto
        If Not IO.File.Exists(sLibraryPhoto) Then Return ""
        Dim sCopy As String = _sPhotoFolder & "\" & sPhoto
        pelritoUtils.CopyFile(sLibraryPhoto, sCopy)
        Return sCopy
    End Function
End Class
