Imports ImageListBoxLib

' Puts an ImageListBox with text, picture and multi-column rows on a form.
Module Program
    ''' <summary>
    ''' Draws an ellipse of the fill colour on an 80 by 40 ground; Main passes that same ground
    ''' colour to AddItem along with each picture.
    ''' </summary>
    Function MakePicture(ground As Color, fill As Color) As Bitmap
        Dim pic As New Bitmap(80, 40)
        pic.SetResolution(96, 96)
        Using g = Graphics.FromImage(pic)
            g.Clear(ground)
            g.FillEllipse(New SolidBrush(fill), 10, 5, 50, 28)
        End Using
        Return pic
    End Function

    Sub Main()
        Dim form As New Form With {.Text = "ImageListBox example", .Width = 360, .Height = 260}
        Dim list As New ImageListBox With {.Dock = DockStyle.Fill, .AlternatingBackColor = Color.LightSteelBlue}
        form.Controls.Add(list)

        list.AddItem("First text row")
        list.AddItem("Second text row")
        list.AddItem("Third text row")
        ' An index of -1 appends the row, as in the tests, and White matches the picture's ground.
        list.AddItem(MakePicture(Color.White, Color.OrangeRed), -1, Color.White)
        ' Set before the multi-column row is added, so its picture and two strings fall into
        ' columns of 60, 100 and 120.
        list.ColumnWidths = "60;100;120"
        list.AddItem(New Object() {MakePicture(Color.White, Color.SeaGreen), "Green", "multi-column"}, -1, Color.White)
        list.AddItem("Last text row")

        ' Runs the message loop until the form is closed.
        Application.Run(form)
    End Sub
End Module
