Option Explicit On
Option Strict Off

Imports System.Runtime.InteropServices

''' <summary>
''' ImageListBox - replacement for ListBox that is bit more flexible:
'''  - every Item can contain Image on the left side
'''  - Item can be Metafile instead of Bitmap
'''  - AlternatingBackColor - for ListBox with single column
'''  - ColumnWidths - width of columns for ListBox with multiple columns
'''  - List(row, col = -1) - indexer for accessing ListBox item
'''    with multiple columns stored as IList and single items just as object
'''  
''' This Control is implemented using standard DrawItem/MeasureItem events. This control was created
''' only for one solution and I didn't need to draw the Items at design time, so I haven't implemented
''' Paint override (instead of DrawItem) which would be MUCH better, because this current
''' implementation breaks glass :(
''' 
''' FEATURES
''' - Images can be added using "AddItem" methods
''' - Item can be an object in which case ToString is used to paint the item
''' - Item can be an IList (List(of Object) for example) in which case the elements are drawn as columns
'''   and the width of each column can be set using public property "ColumnWidths" as semicolon separated list
''' 
''' </summary>
''' 
''' The "Items" of this ListBox can be:
''' - Image -> item will contain bitmap scaled to Device resolution (based on Image Horizontal/VerticalResolution
''' - otherwise the item is cast to string and drawn as text
Public Class ImageListBox
    Inherits ListBox

    Public Property AlternatingBackColor As Drawing.Color

    ''' <summary>
    ''' Column widths are kept as strings and converted with CInt when items are measured and drawn.
    ''' </summary>
    Private _columnWidths As New List(Of String)
    Public Property ColumnWidths As String
        Get
            Return String.Join(";", _columnWidths.ToArray())
        End Get
        Set(value As String)
            ' Setting Nothing leaves no widths, so list rows get zero width and draw no columns.
            _columnWidths.Clear()
            If value IsNot Nothing Then
                For Each w In value.Split(";"c)
                    ' A non-numeric entry is replaced by ColumnWidth, e.g. "16;x;80" with
                    ' ColumnWidth 40 becomes "16;40;80".
                    If IsNumeric(w) Then
                        _columnWidths.Add(w)
                    Else
                        _columnWidths.Add(Me.ColumnWidth.ToString())
                    End If
                Next
            End If

        End Set
    End Property

    ''' <summary>
    ''' Returns element row (and col if Item is IList)
    ''' if col is -1, the Item at "row" is returned
    ''' otherwise the item must be IList and item at [col] in that IList is returned
    ''' </summary>
    ''' <param name="row">Row index</param>
    ''' <param name="col">Column index; -1 for single objects</param>
    ''' <value>Value object</value>
    Default Property List(row As Integer, Optional col As Integer = -1) As Object
        Get
            Dim rowObj = Items(row)
            ' When the row is not an IList, col is ignored and the whole row is returned.
            If col >= 0 And TypeOf (rowObj) Is System.Collections.IList Then
                Return DirectCast(rowObj, System.Collections.IList)(col)
            Else
                Return rowObj
            End If
        End Get
        Set(value As Object)
            ' Setting at row = Items.Count appends a new row; any larger row fails at Items(row).
            If row = Items.Count Then
                If col < 0 Then ' AddItem(value)
                    ' With Option Strict Off the AddItem overload is chosen from the runtime type
                    ' of value.
                    Me.AddItem(value)
                    RemeasureAllItems() ' add item did not call MeasureItem
                ElseIf col = 0 Then 'AddItem(new List().Add(value))
                    Dim colvalue As New List(Of Object)
                    colvalue.Add(value)
                    Me.AddItem(colvalue)
                Else
                    Throw New ArgumentOutOfRangeException("col")
                End If
            Else
                Dim rowContent = Items(row)
                If col < 0 Then
                    ' Replacing the whole row goes through Items, so no remeasure is forced here.
                    Items(row) = value
                    Return
                End If

                ' A plain row is turned into a one-element list first: col 0 then overwrites the
                ' old value, col 1 appends after it.
                If Not TypeOf (rowContent) Is System.Collections.IList Then
                    If col <= 1 Then ' in case col == Count, then just add
                        Dim rowList As New List(Of Object)
                        rowList.Add(rowContent)
                        Items(row) = rowList
                        rowContent = rowList
                    Else
                        Throw New ArgumentOutOfRangeException("col")
                    End If
                End If

                If col < rowContent.Count Then ' existing element
                    ' The list is changed in place, so the ListBox is not told and heights must be
                    ' remeasured.
                    Items(row)(col) = value
                    RemeasureAllItems() ' <- set item did not call MeasureItem nor set "ItemHeight" property
                ElseIf col = rowContent.Count Then
                    Items(row).Add(value)
                    RemeasureAllItems() ' <- set item did not call MeasureItem nor set "ItemHeight" property
                Else
                    Throw New ArgumentOutOfRangeException("col")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' After the first item is added and then all the other (lowRes) items would be too small
    ''' This is a hack how to repaint control to force MeasureItem to be invoked
    ''' </summary>
    Public Sub RemeasureAllItems()
        ' Switching DrawMode away and back makes the control raise MeasureItem again for every
        ' item; it always ends in OwnerDrawVariable.
        Me.DrawMode = Windows.Forms.DrawMode.Normal
        Me.DrawMode = Windows.Forms.DrawMode.OwnerDrawVariable
    End Sub

    ''' <summary>
    ''' Adds Text to Items at insertAt position of the ListBox. If insertAt is invalid, then string is added at end sof list.
    ''' </summary>
    ''' <param name="str">Text to be displayed in list</param>
    ''' <param name="insertAt">Position in list. If invalid, then string is added at end of list.</param>
    Public Sub AddItem(str As String, Optional insertAt As Integer = -1)
        ' Only negative positions go to the end; a position above Items.Count makes Insert throw.
        If insertAt < 0 Then insertAt = Items.Count
        Items.Insert(insertAt, str)
    End Sub

    ''' <summary>
    ''' Adds Image to Items at insertAt position of the ListBox. If insertAt is invalid, then string is added at end sof list.
    ''' When "cropColor" is specified, then the bitmap is cropped so all pixels with cropColor are cut from image.
    ''' This behavior can be used to divide gallery to rectangle cells (use "cropColor" = BackColor to do it)
    ''' </summary>
    ''' <param name="img">Image to be displayed in list. The image is converted to bitmap and scaled to resolution of graphics if it is different than of screen.</param>
    ''' <param name="insertAt">Position in list. If invalid, then string is added at end of list.</param>
    ''' <param name="cropColor">Set this Color if you want image to be cropped. Following code removes all pixels of specified Color before adding image to control's items.</param>
    Public Sub AddItem(img As Drawing.Image, Optional insertAt As Integer = -1, Optional cropColor As Drawing.Color = Nothing)
        If insertAt < 0 Then insertAt = Items.Count
        ' Only Color.Transparent skips the copy and crop; any other value, the default included,
        ' goes through qCrop.
        If cropColor = Drawing.Color.Transparent Then
            Items.Insert(insertAt, img)
            Exit Sub
        End If

        ' Cropping works on a copy, so the caller's image is not cropped.
        Dim bmp = New Bitmap(img)
        bmp.SetResolution(img.HorizontalResolution, img.VerticalResolution)
        Items.Insert(insertAt, qCrop.GetCroppedBitmap(bmp, cropColor))
        bmp.Dispose()
    End Sub

    ''' <summary>
    ''' Adds array of values to Items at insertAt position of the ListBox. If insertAt is invalid, then string is added at end sof list.
    ''' The elements of "rowElements" can be Bitmap/Metafile/Image (image is always converted to Bitmap) or any other value/object.
    ''' For displaying, each object is cast tostring and when Draw item event is handled, they will be drawn as row with columns.
    ''' When "cropColor" is specified, then the bitmaps are cropped so all pixels with cropColor are cut from image.
    ''' The column width of these columns can be set as semicolon separated list of integers for each column width [e.g.: "ColumnWidths = "16;80"]
    ''' </summary>
    ''' <param name="rowElements">Enumerator which provides set of values with may also contain Bitmap/Metafile/Image objects</param>
    ''' <param name="insertAt">Position in list. If invalid, then string is added at end of list.</param>
    ''' <param name="cropColor">Set this Color if you want image to be cropped. Following code removes all pixels of specified Color before adding image to control's items.</param>
    Public Sub AddItem(rowElements As System.Collections.IEnumerable, Optional insertAt As Integer = -1, Optional cropColor As Drawing.Color = Nothing)
        If insertAt < 0 Then insertAt = Items.Count
        Dim thumbs As New List(Of Object)
        For Each e In rowElements
            ' Only images are copied and cropped; other elements are stored as they are.
            If TypeOf (e) Is Drawing.Image And cropColor <> Drawing.Color.Transparent Then
                Dim bmp = New Bitmap(DirectCast(e, Image))
                bmp.SetResolution(e.HorizontalResolution, e.VerticalResolution)
                thumbs.Add(qCrop.GetCroppedBitmap(bmp, cropColor))
                bmp.Dispose()
            Else
                thumbs.Add(e)
            End If
        Next

        ' The row is a new List(Of Object), so later changes to rowElements do not change the
        ' item.
        Items.Insert(insertAt, thumbs)
    End Sub

    Protected Overrides Sub OnMeasureItem(e As MeasureItemEventArgs)
        ' With no items there is nothing at e.Index to measure.
        If Me.Items.Count = 0 Then
            MyBase.OnMeasureItem(e)
            Return
        End If

        Dim row = Items(e.Index)
        If TypeOf (row) Is Drawing.Image Then
            Dim img = DirectCast(row, Drawing.Image)
            ' Pixels are scaled from the image resolution to the device, e.g. 96 px at 72 dpi on a
            ' 96 dpi screen gives 128. Max keeps at least the default size.
            e.ItemWidth = Math.Max(e.ItemWidth, CInt(img.Width / img.HorizontalResolution * e.Graphics.DpiX))
            e.ItemHeight = Math.Max(e.ItemHeight, CInt(img.Height / img.VerticalResolution * e.Graphics.DpiY))
            img = Nothing
        ElseIf TypeOf (row) Is System.Collections.IList Then
            ' A list row is as wide as the sum of its column widths; elements past the last width
            ' are neither measured nor drawn.
            e.ItemWidth = 0
            For i As Integer = 0 To Math.Min(row.count, _columnWidths.Count) - 1 Step 1
                e.ItemWidth += CInt(_columnWidths(i))
                If TypeOf (row(i)) Is Drawing.Image Then
                    Dim img = DirectCast(row(i), Drawing.Image)
                    ' Only image columns can raise the height; text columns keep the default item
                    ' height.
                    e.ItemHeight = Math.Max(e.ItemHeight, CInt(img.Height / img.VerticalResolution * e.Graphics.DpiY))
                    img = Nothing
                End If
            Next
        Else
            MyBase.OnMeasureItem(e)
        End If
    End Sub

    Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
        Dim solidBrush = New Drawing.SolidBrush(e.ForeColor)
        If Items.Count <> 0 Then
            ' Odd rows get AlternatingBackColor unless the state is exactly Selected or the color
            ' is Transparent.
            If e.Index Mod 2 = 1 And e.State <> DrawItemState.Selected And Me.AlternatingBackColor <> Drawing.Color.Transparent Then
                ' DrawItemEventArgs cannot be changed, so a copy with the other back color
                ' replaces e.
                e = New DrawItemEventArgs(e.Graphics, e.Font, e.Bounds, e.Index, e.State, e.ForeColor, AlternatingBackColor)
            End If

            ' The clip keeps the background, oversized images and text inside this item's bounds.
            e.Graphics.SetClip(e.Bounds)
            e.DrawBackground()
            Dim row = Items(e.Index)

            If TypeOf (row) Is Drawing.Image Then
                Dim img = DirectCast(row, Drawing.Image)
                Dim w As Integer = CInt(img.Width / img.HorizontalResolution * e.Graphics.DpiY)
                Dim h As Integer = CInt(img.Height / img.VerticalResolution * e.Graphics.DpiX)
                img = Nothing
                e.Graphics.DrawImage(row, e.Bounds.Left, e.Bounds.Top, w, h)
            ElseIf TypeOf (row) Is System.Collections.IList Then
                Dim leftPos = 0
                For i As Integer = 0 To Math.Min(row.count, _columnWidths.Count) - 1 Step 1
                    If TypeOf (row(i)) Is Drawing.Image Then
                        Dim img As Drawing.Image = DirectCast(row(i), Drawing.Image)
                        ' An image is limited to its column width and the row height, so it is
                        ' trimmed, not shrunk.
                        Dim w As Integer = Math.Min(CInt(img.Width / img.HorizontalResolution * e.Graphics.DpiY), CInt(_columnWidths(i)))
                        Dim h As Integer = Math.Min(CInt(img.Height / img.VerticalResolution * e.Graphics.DpiX), e.Bounds.Height)
                        Dim rctDest = New Drawing.Rectangle(e.Bounds.Left + leftPos, e.Bounds.Top, w, h)
                        ' The source rectangle maps the trimmed size back to image pixels, e.g. 40
                        ' device px at 96 dpi of a 72 dpi image reads 30 source px.
                        Dim rctSrc = New Drawing.Rectangle(0, 0, CInt(w * img.HorizontalResolution / e.Graphics.DpiY), CInt(h * img.VerticalResolution / e.Graphics.DpiX))
                        e.Graphics.DrawImage(row(i), rctDest, rctSrc, Drawing.GraphicsUnit.Pixel)
                        img = Nothing
                    Else
                        Dim rctDest = New Drawing.Rectangle(e.Bounds.Left + leftPos, e.Bounds.Top, CInt(_columnWidths(i)), e.Bounds.Height)
                        Dim sf = New Drawing.StringFormat(Drawing.StringFormat.GenericDefault)
                        sf.LineAlignment = Drawing.StringAlignment.Center
                        e.Graphics.DrawString(row(i).ToString(), e.Font, solidBrush, rctDest, sf)
                        sf.Dispose()
                    End If
                    ' The next column starts a full column width on, however narrow the image was.
                    leftPos += CInt(_columnWidths(i))
                Next
            Else
                e.Graphics.DrawString(row.ToString(), e.Font, solidBrush, e.Bounds, Drawing.StringFormat.GenericDefault)
            End If
        End If
        solidBrush.Dispose()
        ' The focus rectangle is drawn even when the list is empty.
        e.DrawFocusRectangle()
        MyBase.OnDrawItem(e)
    End Sub

End Class
