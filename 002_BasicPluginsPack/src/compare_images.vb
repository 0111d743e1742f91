' Decides whether an image equals any of a set of candidate images, then raises on_match or
' on_no_match. Execute loads the test image and each candidate through LoadImageToByteArray, which
' decodes the file and re-saves it as BMP in memory. CompareByteArrays then checks those bytes for
' exact equality, so the test runs on decoded content and not on the raw file bytes. Candidates
' are tried in the order Directory.GetFiles returns them. The first equal one stops the search and
' is stored in matched_file.
Imports System.IO
Imports gfCore
Imports gfInterface
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.ComponentModel

<Group("Images"), Description("Compare Two Images")> _
Public Class compare_images
    Inherits gfAction

    <Description("Raised if the image matched one of the comparison images")> Public on_match As New gfEventClass("on_match")
    <Description("Raised if the image did not match any of the comparison images")> Public on_no_match As New gfEventClass("on_no_match")

    <Description("If there was a match, the name of the matching file.")> Public matched_file As New gfValueClass("matched_file")
    Public Function Execute(<Description("An image")> ByVal Image_File As String, _
    <Description("The image to compare against (can be a directory pattern).")> ByVal Compare_With As String) As eReturnCode

        Dim bMatched As Boolean = False
        Dim nReturn As eReturnCode
        Try
            Raise_Message(String.Format("{0} COMPARE {1} WITH {2}", ClassName, Image_File, Compare_With), egfMessageCodes.Information)

            Dim abyImageToTest As Byte() = LoadImageToByteArray(Image_File)
            If abyImageToTest Is Nothing Then
                Raise_Error("Cannot load image " & Image_File)
                Exit Function
            End If

            ' A Compare_With with no dot is taken as a folder, so "C:\refs" becomes "C:\refs\*.*"
            ' and every file in that folder is tried.
            If Compare_With.IndexOf(".") = -1 Then Compare_With = IO.Path.Combine(Compare_With, "*.*")
            Dim sFile As String
            ' GetFiles takes the folder and the file-name pattern separately, so "C:\refs\a*.png"
            ' searches "C:\refs" for "a*.png".
            Dim sFilenames() As String = IO.Directory.GetFiles(IO.Path.GetDirectoryName(Compare_With), IO.Path.GetFileName(Compare_With))
            For Each sFile In sFilenames
                Dim abyCurrentComparisonImage As Byte() = LoadImageToByteArray(sFile)
                ' A candidate that cannot be decoded yields Nothing and is skipped;
                ' LoadImageToByteArray has already reported its error.
                If abyCurrentComparisonImage IsNot Nothing AndAlso CompareByteArrays(abyCurrentComparisonImage, abyImageToTest) Then
                    bMatched = True
                    Exit For
                End If
            Next


            If bMatched Then
                Raise_SetValue(matched_file, sFile)
                nReturn = Raise_Event(on_match)
            Else
                ' matched_file is cleared on no match so that a name from an earlier run is not
                ' left behind.
                Raise_SetValue(matched_file, "")
                nReturn = Raise_Event(on_no_match)
            End If
        Catch ex As Exception
            Raise_Error(Utils.FormatError(ex))
        End Try

        Return nReturn
    End Function

    Private Function CompareByteArrays(ByVal abyte1 As Byte(), ByVal abyte2 As Byte()) As Boolean
        Dim nCount As Integer
        Dim bEqual As Boolean = True
        ' Arrays of different lengths differ at once; arrays of equal length are scanned up to the
        ' first differing byte.
        If abyte1.Length = abyte2.Length Then
            For nCount = 0 To abyte1.Length - 1
                If abyte1(nCount) <> abyte2(nCount) Then
                    bEqual = False
                    Exit For
                End If
            Next
        Else
            bEqual = False
        End If
        Return bEqual

    End Function

    ''' <summary>
    ''' Returns the image as BMP bytes. If the file cannot be opened as a Bitmap, it reports the
    ''' error and returns Nothing.
    ''' </summary>
    Private Function LoadImageToByteArray(ByVal sFilename As String) As Byte()
        Dim image As Bitmap
        Dim ms As New MemoryStream()
        Try
            image = New Bitmap(sFilename)
            If Not image Is Nothing Then
                image.Save(ms, ImageFormat.Bmp)
                Return ms.ToArray()
            End If
        Catch ex As Exception
            Raise_Error(Utils.FormatError(ex))
        Finally
            ' A Bitmap keeps its source file open until it is disposed, so it is released whether
            ' or not saving succeeded.
            If Not image Is Nothing Then image.Dispose()
        End Try
    End Function


End Class
