Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

Namespace FastFind
''' <summary>
''' A class used to generate thumbnails of images
''' </summary>
''' <remarks></remarks>
Public Class Thumbs
#Region "Private Member Variables"
#End Region

#Region "Public Properties"
#End Region

#Region "Constructor"
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Indicates wether the user has cancelled thumbnail generation
    ''' </summary>
    ''' <returns>True if generation should be cancelled, otherwise False</returns>
    ''' <remarks>Use this to add cancel support</remarks>
    Public Function AbortThumbnailGeneration() As Boolean
        ' Always returns False, so thumbnail generation is never aborted.
        Return False
    End Function

    ''' <summary>
    ''' Generates a thumbnail of a specified percentage from a file or stream
    ''' </summary>
    ''' <param name="strFilename">The file to operate on</param>
    ''' <param name="nScalePercentage">The scale factor used to generate the thumbnail, any value between 1 and 99</param>
    ''' <returns>An new System.Drawing.Image object</returns>
    ''' <remarks>You are responsible disposing the image</remarks>
    Public Overloads Function GetThumbnail(ByVal strFilename As String, ByVal nScalePercentage As Integer) As Image
        Try

            ' Image.FromFile keeps the file locked until the image is disposed.
            Dim imgFullSize As Image = Image.FromFile(strFilename)
            Dim imgThumbnail As Image = GetThumbnail(imgFullSize, nScalePercentage)
            ' The thumbnail is a separate image, so disposing the full-size image releases the
            ' file lock without affecting the result.
            imgFullSize.Dispose()
            Return imgThumbnail

        Catch ex As Exception
            ' Any failure returns the placeholder from the startup folder instead. If that file
            ' cannot be loaded either, the exception reaches the caller.
            Return Image.FromFile(IO.Path.Combine(Application.StartupPath, "leer.gif"))
        End Try
    End Function

    ''' <summary>
    ''' Generates a thumbnail of a specified percentage from a full size image
    ''' </summary>
    ''' <param name="imgFullSize">The image to operate on</param>
    ''' <param name="nScalePercentage">The scale factor used to generate the thumbnail, any value between 1 and 99</param>
    ''' <returns>An new System.Drawing.Image object</returns>
    ''' <remarks>You are responsible for disposing the full size image, but not the thumbnail</remarks>
    Public Overloads Function GetThumbnail(ByVal imgFullSize As Image, ByVal nScalePercentage As Integer) As Image
        ' An out-of-range value is only reported in debug builds, and processing continues with
        ' it.
        If nScalePercentage < 1 Or nScalePercentage > 99 Then
            Debug.Print("Scale percentage must be between 1 and 99")
        End If
        'Multiply the dimensions by the scaling factor
        Dim nWidth As Integer = imgFullSize.Width * (nScalePercentage / 100)
        ' For example, 640x480 at 25% gives 160x120. Fractions round to the nearest even integer,
        ' so a width of 5 at 50% gives 2.
        Dim nHeight As Integer = imgFullSize.Height * (nScalePercentage / 100)
        Return GetThumbnail(imgFullSize, nWidth, nHeight)
    End Function

    ''' <summary>
    ''' Generates a thumbnail of a specified width and height from a full size image
    ''' </summary>
    ''' <param name="imgFullSize">The image to operate on</param>
    ''' <param name="nWidth">The width of the thumbnail</param>
    ''' <param name="nHeight">The height of the thumbnail</param>
    ''' <returns>An new System.Drawing.Image object</returns>
    ''' <remarks>You are responsible for disposing the full size image, but not the thumbnail</remarks>
    Public Overloads Function GetThumbnail(ByVal imgFullSize As Image, ByVal nWidth As Integer, ByVal nHeight As Integer) As Image
        'Microsoft's algorithm lets us define a callback method to
        'indicate wether to abort thumbnail creation (cancel or timeout)
        Dim AbortCallBack As Image.GetThumbnailImageAbort = AddressOf Me.AbortThumbnailGeneration
        ' GetThumbnailImage requires an abort delegate, and IntPtr.Zero is its required callback
        ' data argument.
        Return imgFullSize.GetThumbnailImage(nWidth, nHeight, AbortCallBack, IntPtr.Zero)
    End Function

#End Region

End Class
End Namespace
