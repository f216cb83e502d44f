' Helpers that load a metafile from raw bytes and redraw an image at the pixel size that keeps its
' physical dimensions at the display's DPI.
Option Explicit On
Option Strict On

Imports System.IO
Public Module Toolbox
    Public Function GetMetafileFromBits(bits As Byte()) As Drawing.Imaging.Metafile
        Return New Drawing.Imaging.Metafile(New MemoryStream(bits))
    End Function

    Public Function GetRescaledBitmap(source As Drawing.Image) As Drawing.Bitmap
        ' A 1x1 bitmap only supplies a Graphics for reading DPI; for example, 200 px at 100 dpi on
        ' a 96-dpi display becomes 192 px.
        Dim target As New Drawing.Bitmap(1, 1)
        Dim g = Drawing.Graphics.FromImage(target)
        Dim newWidth = CInt(source.Width / source.HorizontalResolution * g.DpiX)
        Dim newHeight = CInt(source.Height / source.VerticalResolution * g.DpiY)
        Dim dpiX = g.DpiX, dpiY = g.DpiY
        g.Dispose()
        target.Dispose()
        target = New Drawing.Bitmap(newWidth, newHeight)
        target.SetResolution(dpiX, dpiY)
        g = Drawing.Graphics.FromImage(target)
        g.DrawImage(source, 0, 0, newWidth, newHeight)
        g.Dispose()
        Return target
    End Function
End Module
