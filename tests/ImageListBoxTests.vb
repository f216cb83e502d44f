Imports System.IO
Imports ImageListBoxLib

' Windows Forms under Mono runs on one thread at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ImageListBoxTests
    Implements IDisposable

    ' Exposes the measured width of a row, which the ListBox keeps to itself.
    Private Class MeasuredListBox
        Inherits ImageListBox
        ''' <summary>
        ''' Builds the event arguments for one row and runs the protected OnMeasureItem on them, so
        ''' the width ImageListBox computes can be read back from ItemWidth.
        ''' </summary>
        Function MeasuredWidth(index As Integer) As Integer
            Dim e As New MeasureItemEventArgs(CreateGraphics(), index)
            OnMeasureItem(e)
            Return e.ItemWidth
        End Function
    End Class

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so every test starts with an empty
    ''' list on its own form.
    ''' </summary>
    Private ReadOnly form As New Form()
    Private ReadOnly list As New MeasuredListBox With {.Dock = DockStyle.Fill}

    Public Sub New()
        form.Controls.Add(list)
        ' Mono measures rows only once the control has a handle.
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub

    ''' <summary>
    ''' Vertical resolution of the list's drawing surface; expected row heights are inches times
    ''' this value.
    ''' </summary>
    Private Function DeviceDpi() As Single
        Using g = list.CreateGraphics()
            Return g.DpiY
        End Using
    End Function

    ' A picture of the given ground colour with a filled rectangle on it.
    Private Shared Function Picture(width As Integer, height As Integer, dpi As Single, ground As Color, rect As Rectangle, fill As Color) As Bitmap
        Dim pic As New Bitmap(width, height)
        ' The resolution fixes the size in inches (pixels divided by dpi), and the list scales
        ' rows from that size.
        pic.SetResolution(dpi, dpi)
        Using g = Graphics.FromImage(pic)
            g.Clear(ground)
            g.FillRectangle(New SolidBrush(fill), rect)
        End Using
        Return pic
    End Function

    ' A placeable WMF of width x height units at inch units per inch, with one rectangle record.
    Private Shared Function Wmf(width As Short, height As Short, inch As Short) As Byte()
        Dim ms As New MemoryStream()
        Dim w As New BinaryWriter(ms)
        ' Width, height and inch take fixed places among the ten header words, and all ten are
        ' XORed into the checksum written after them.
        Dim header As Short() = {&HCDD7S, &H9AC6S, 0, 0, 0, width, height, inch, 0, 0}
        Dim checksum As Short = 0
        For Each word In header
            w.Write(word)
            checksum = checksum Xor word
        Next
        w.Write(checksum)
        ' META_HEADER, META_RECTANGLE and META_EOF, sizes in 16-bit words.
        Dim records As Short() = {1, 9, &H300, 19, 0, 0, 7, 0, 0,
                                  7, 0, &H41B, height, width, 0, 0,
                                  3, 0, 0}
        For Each word In records
            w.Write(word)
        Next
        Return ms.ToArray()
    End Function

    <Fact>
    Public Sub TextRowsGoToTheEndOrToTheirPosition()
        ' "b" at -5 lands at the end like "a", then "c" at index 1 goes between them, giving a, c,
        ' b.
        list.AddItem("a")
        list.AddItem("b", -5)
        list.AddItem("c", 1)
        Assert.Equal(New Object() {"a", "c", "b"}, list.Items.Cast(Of Object)().ToArray())
    End Sub

    <Fact>
    Public Sub ColumnWidthsKeepNumbersAndReplaceOthersByColumnWidth()
        list.ColumnWidths = "16;80"
        Assert.Equal("16;80", list.ColumnWidths)
        list.ColumnWidth = 40
        ' The middle entry is not a number, so it is replaced by the ColumnWidth of 40.
        list.ColumnWidths = "16;x;80"
        Assert.Equal("16;40;80", list.ColumnWidths)
    End Sub

    <Fact>
    Public Sub ListReadsRowsAndColumns()
        list.AddItem("plain")
        list.AddItem(New Object() {"x", "y"})
        Assert.Equal("plain", list(0))
        ' A plain row answers for any column with its whole value, so column 1 gives "plain".
        Assert.Equal("plain", list(0, 1))
        Assert.Equal("y", list(1, 1))
        Assert.IsType(Of List(Of Object))(list(1))
    End Sub

    <Fact>
    Public Sub ListWrittenAtCountAppendsARow()
        list(0) = "first"
        list(1, 0) = "second"
        Assert.Equal("first", list.Items(0))
        Assert.Equal(New Object() {"second"}, list.Items(1))
        ' With two rows, index 2 is the count; a new row is accepted there only at column 0, as
        ' "second" was, so column 1 throws.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() list(2, 1) = "third")
    End Sub

    <Fact>
    Public Sub ListWrittenInAColumnOfAPlainRowMakesItAList()
        list.AddItem("a")
        list.AddItem("b")
        ' Column 1 of a plain row turns it into a list of the old and new values, while column 0
        ' replaces the value with a one-element list.
        list(0, 1) = "a1"
        list(1, 0) = "b0"
        Assert.Equal(New Object() {"a", "a1"}, list.Items(0))
        Assert.Equal(New Object() {"b0"}, list.Items(1))
    End Sub

    <Fact>
    Public Sub ListSetsAndAppendsColumnsOfAListRow()
        list.AddItem(New Object() {"x", "y"})
        list(0, 0) = "x0"
        ' Column 2 equals the row's length, so it is appended; column 0 is overwritten in place.
        list(0, 2) = "z"
        Assert.Equal(New Object() {"x0", "y", "z"}, list.Items(0))
    End Sub

    <Fact>
    Public Sub ListThrowsForAColumnPastTheEnd()
        list.AddItem("plain")
        list.AddItem(New Object() {"x"})
        ' The plain row counts as one column, so column 2 is past its end, just as it is for the
        ' one-element list row.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() list(0, 2) = "v")
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() list(1, 2) = "v")
    End Sub

    <Fact>
    Public Sub CropFindsTheVisibleRectangle()
        Dim rect As New Rectangle(5, 7, 10, 12)
        Dim pic = Picture(40, 30, 96, Color.White, rect, Color.Red)
        ' The red 10 by 12 rectangle is all that differs from the white ground, so the crop has
        ' that size and starts on a red pixel.
        Dim cropped = qCrop.GetCroppedBitmap(pic, Color.White)
        Assert.Equal(rect.Size, cropped.Size)
        Assert.Equal(Color.Red.ToArgb(), cropped.GetPixel(0, 0).ToArgb())
        pic.MakeTransparent(Color.White)
        ' With the ground made transparent, the crop area is the rectangle itself, at its place 5,
        ' 7.
        Assert.Equal(rect, qCrop.GetCropArea(pic))
        ' A picture all of the crop colour has nothing visible: it is kept whole.
        Dim blank = Picture(40, 30, 96, Color.White, Rectangle.Empty, Color.White)
        Assert.Equal(New Size(40, 30), qCrop.GetCroppedBitmap(blank, Color.White).Size)
        blank.MakeTransparent(Color.White)
        Assert.Equal(Rectangle.Empty, qCrop.GetCropArea(blank))
    End Sub

    <Fact>
    Public Sub CropByTransparentCutsOnlyTransparentPixels()
        Dim rect As New Rectangle(0, 3, 40, 27)
        Dim pic = Picture(40, 30, 96, Color.Transparent, rect, Color.White)
        ' Only transparent pixels are cut: the white band filling rows 3 to 29 stays whole, 40 by
        ' 27.
        Dim cropped = qCrop.GetCroppedBitmap(pic, Color.Transparent)
        Assert.Equal(rect.Size, cropped.Size)
    End Sub

    <Fact>
    Public Sub RescaledBitmapHasTheDeviceSizeAndResolution()
        Dim source As New Bitmap(300, 150)
        source.SetResolution(150, 150)
        Dim rescaled = Toolbox.GetRescaledBitmap(source)
        ' 300 by 150 pixels at 150 dpi is 2 by 1 inches, and 192 by 96 is those inches at 96
        ' pixels each; the row is then as high as the bitmap.
        Assert.Equal(New Size(192, 96), rescaled.Size)
        list.AddItem(rescaled, -1, Color.Transparent)
        Assert.Equal(96, list.GetItemHeight(0))
    End Sub

    <Fact>
    Public Sub MetafileFromBitsIsMeasuredFromItsResolution()
        ' 1000 by 500 units at 1000 units per inch is 1 by 0.5 inches.
        Dim meta = Toolbox.GetMetafileFromBits(Wmf(1000, 500, 1000))
        Assert.Equal(New Size(1000, 500), meta.Size)
        list.AddItem(meta, -1, Color.Transparent)
        ' The metafile is stored as the same instance, neither cropped nor copied.
        Assert.Same(meta, list.Items(0))
        ' Half an inch at the device resolution, for example 48 pixels at 96 dpi.
        Assert.Equal(CInt(0.5 * DeviceDpi()), list.GetItemHeight(0))
    End Sub

    <Fact>
    Public Sub PictureRowIsCroppedAndMeasuredAtDeviceSize()
        Dim pic = Picture(60, 30, 48, Color.White, New Rectangle(5, 5, 10, 20), Color.Blue)
        ' The blue 10 by 20 rectangle is cut out of the white ground and stored as the row.
        list.AddItem(pic, -1, Color.White)
        Dim row = Assert.IsType(Of Bitmap)(list.Items(0))
        Assert.Equal(New Size(10, 20), row.Size)
        ' 20 pixels at 48 dpi is 20/48 inch, so the row is 40 pixels high on a 96 dpi device.
        Assert.Equal(CInt(20 / 48 * DeviceDpi()), list.GetItemHeight(0))
    End Sub

    <Fact>
    Public Sub MultiColumnRowHoldsACroppedCopyAndIsMeasuredFromColumns()
        Dim pic = Picture(60, 30, 48, Color.White, New Rectangle(5, 5, 10, 20), Color.Blue)
        list.ColumnWidths = "30;50"
        list.AddItem(New Object() {pic, "text", "past the last width"}, -1, Color.White)
        Dim row = DirectCast(list.Items(0), IList(Of Object))
        Assert.Equal(New Size(10, 20), DirectCast(row(0), Bitmap).Size)
        ' The picture passed in keeps its size; only the copy in the row is cropped.
        Assert.Equal(New Size(60, 30), pic.Size)
        Assert.Equal(CInt(20 / 48 * DeviceDpi()), list.GetItemHeight(0))
        ' The width is the sum of the two column widths, 30 + 50; the third column, past the last
        ' width, adds nothing.
        Assert.Equal(80, list.MeasuredWidth(0))
    End Sub

    <Fact>
    Public Sub AlternatingBackColorFillsOddRows()
        list.AlternatingBackColor = Color.Red
        list.AddItem("row 0")
        list.AddItem("row 1")
        list.AddItem("row 2")
        Dim shot As New Bitmap(list.Width, list.Height)
        list.DrawToBitmap(shot, New Rectangle(Point.Empty, shot.Size))
        ' Samples near the right edge, at the middle of each row, away from the drawn text.
        Dim x = list.Width - 10
        Dim row1 = list.GetItemRectangle(1)
        Dim row0 = list.GetItemRectangle(0)
        ' Row 1 is odd and takes the alternating colour; row 0 does not.
        Assert.Equal(Color.Red.ToArgb(), shot.GetPixel(x, row1.Top + row1.Height \ 2).ToArgb())
        Assert.NotEqual(Color.Red.ToArgb(), shot.GetPixel(x, row0.Top + row0.Height \ 2).ToArgb())
    End Sub
End Class
