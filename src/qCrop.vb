Imports System
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Public Module qCrop

    Public Function GetCroppedBitmap(ByVal source As Bitmap, Optional transparentColor As Drawing.Color = Nothing) As Bitmap
        ' MakeTransparent works on a copy; the crop area found there is cut from the untouched
        ' source, so the crop color stays in the result.
        Dim target As New Drawing.Bitmap(source)
        If transparentColor <> Drawing.Color.Transparent Then
            target.MakeTransparent(transparentColor)
        End If

        Dim sourceRectangle As Drawing.Rectangle = GetCropArea(target)
        target.Dispose()
        ' With no visible pixel there is nothing to crop to, so the whole source is kept.
        If sourceRectangle.IsEmpty Then sourceRectangle.Size = source.Size

        Return source.Clone(sourceRectangle, source.PixelFormat)
    End Function

    ' Returns the bounding rectangle of visible (non-transparent) pixels in the image
    Public Function GetCropArea(ByVal source As Bitmap) As Drawing.Rectangle
        ' Restrict source image to the 4 bytes-per-pixel ARGB format if necessary:

        Dim area As New Rectangle(0, 0, source.Size.Width, source.Size.Height)

        ' Locking as 32bppArgb puts the alpha of each pixel at every fourth byte from offset 3.
        Dim sourceData As BitmapData = source.LockBits(area, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)

        Dim scan0 As IntPtr = sourceData.Scan0
        Dim bytesPerRow As Integer = Math.Abs(sourceData.Stride)
        Dim width As Integer = sourceData.Width
        Dim height As Integer = sourceData.Height
        ' Size includes any row padding from Stride, so row = offset \ bytesPerRow.
        Dim size As Integer = bytesPerRow * height
        Dim bytes As Byte() = New Byte(size - 1) {}

        ' Copy the data into a managed byte array so we can read easily from it:
        Marshal.Copy(scan0, bytes, 0, size)

        ' Search the alpha byte of each pixel until we find a non-zero one:
        Dim offset As Integer = 3
        Dim col As Integer

        ' The first visible alpha from the start gives the top row; the backward scan gives the
        ' bottom row.
        For offset = 3 To size - 1 Step 4
            If bytes(offset) <> 0 Then Exit For
        Next

        ' With no visible pixel at all the area is empty.
        If offset >= size Then
            source.UnlockBits(sourceData)
            Return Rectangle.Empty
        End If

        ' When you exit the loop, offset \ bytesPerRow = the line on which this pixel lies.  
        ' That will be the top of your content:
        area.Y = offset \ bytesPerRow

        ' Search for the other three corners:
        For offset = size - 1 To 3 Step -4
            If bytes(offset) <> 0 Then Exit For
        Next

        area.Height = offset \ bytesPerRow - area.Y + 1

        For col = 0 To width - 1
            ' Stepping by bytesPerRow walks down one column of alpha bytes.
            For offset = col * 4 + 3 To size - 1 Step bytesPerRow
                If bytes(offset) <> 0 Then Exit For
            Next
            ' When the inner loop finds nothing, offset ends past size, so offset < size means a
            ' visible pixel was found.
            If offset < size Then Exit For
        Next

        area.X = col

        For col = width - 1 To 0 Step -1
            For offset = col * 4 + 3 To size - 1 Step bytesPerRow
                If bytes(offset) <> 0 Then Exit For
            Next
            If offset < size Then Exit For
        Next

        area.Width = col - area.X + 1
        source.UnlockBits(sourceData)
        Return area
    End Function
End Module
