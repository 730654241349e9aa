' Finds the postcode whose CSV row lies nearest to a given X/Y point, searching the
' comma-separated files in a data folder. FindPostCode first searches only the file that gave the
' previous answer, and accepts its nearest row if it is closer than 1000 units. Otherwise
' FindInAllFiles runs FindInSingleFile over every .csv file and keeps the overall nearest row. The
' winning file is stored in _sLastFile, the only state kept between calls.
Imports System.IO

Public Class clsPostCodeFinder
    Private _sDataFolder As String
    ''' <summary>
    ''' Path of the CSV that held the last match; it is empty until a full scan finds one.
    ''' </summary>
    Private _sLastFile As String

    Private Function FindInSingleFile(ByVal dX As Double, _
        ByVal dY As Double, ByVal sCSV As String, _
     ByRef dDistance As Double) As String

        Dim sPC As String = ""
        Dim srFile As System.IO.StreamReader = _
        New System.IO.StreamReader(sCSV)

        ' -1 means no row has been measured yet, and it is returned as the distance when no row
        ' qualifies.
        Dim dMinimumDistance As Double = -1

        Dim sLine As String
        Do
            sLine = srFile.ReadLine()


            If sLine Is Nothing Then Exit Do

            Dim sColumns As String() = sLine.Split(","c)
            ' Rows need column 0 for the postcode and columns 2 and 3 for the coordinates.
            If sColumns.Length < 4 Then Continue Do


            Dim dLine_X As Double = pelritoUtils.ToDouble(sColumns(2))

            Dim dLine_Y As Double = pelritoUtils.ToDouble(sColumns(3))


            Dim dDist As Double = pelritoMaths.GetDist(dX, dY,
            dLine_X, dLine_Y)

            ' Strict less-than keeps the earliest row among equal distances.
            If dDist < dMinimumDistance Or dMinimumDistance = -1 Then
                Dim sPostCode As String = sColumns(0)

                dMinimumDistance = dDist

                sPC = sPostCode.Replace("""", "")


            End If
        Loop

        srFile.Close()

        dDistance = dMinimumDistance

        Return sPC

    End Function

    Private Function FindInAllFiles(
        ByVal dX As Double, ByVal dY As Double,
     ByRef sFoundInCSV As String) As String

        Dim sPC As String = ""
        Dim dThisDist As Double
        Dim dMinimumDistance As Double

        Dim sFiles As String() = _
         Directory.GetFiles(_sDataFolder, "*.csv")

        Dim sFile As String
        For Each sFile In sFiles

            Dim sThisPC As String
            sThisPC = FindInSingleFile(dX, dY,
            sFile, dThisDist)

            ' An empty result means no file has matched yet, so the first file's result is taken
            ' whatever its distance. A file with no rows (distance -1) never replaces a match.
            If ((sPC = "") Or
             (dThisDist < dMinimumDistance)) And Not dThisDist = -1 Then
                sPC = sThisPC
                dMinimumDistance = dThisDist
                sFoundInCSV = sFile


            End If

        Next

        Return sPC
    End Function

    Public Function FindPostCode(
    ByVal dX As Double, ByVal dY As Double) As String

        Dim sFoundInCSV As String = ""
        Dim sPC As String = ""
        Dim dDistanceFromLast As Double = 0

        If _sLastFile <> "" Then

            sPC = FindInSingleFile(
             dX, dY, _sLastFile,
             dDistanceFromLast)

            If dDistanceFromLast < 1000 Then

                Return sPC

            End If



        End If


        sPC = FindInAllFiles(dX, dY,
         sFoundInCSV)

        ' If no file matched, sFoundInCSV is still empty, so the next call skips the single-file
        ' shortcut.
        _sLastFile = sFoundInCSV

        Return sPC

    End Function


    Sub New(ByVal sFolder As String)
        _sDataFolder = sFolder
    End Sub

End Class
