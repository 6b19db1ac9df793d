Imports System.Drawing
Imports System.Windows.Forms
Imports Xunit

' form_Chart as GhRun's `chart` command opens it: a table read from a CSV file, a theme, a type.
Public Class ChartTests

    Private Shared Function All(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(k) {k}.Concat(All(k)))
    End Function

    ' The form's own Save Chart button runs; a timer, ticking inside the modal loops, types the
    ' file name into the save dialog, presses its Save button, then closes the "File saved" box.
    <Theory>
    <InlineData("Column")>
    <InlineData("Stacked Area")>
    Public Sub SaveChart_WritesTheChartAsJpeg(type As String)
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "lunchbox-chart-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim csv = IO.Path.Combine(dir, "rain.csv"), jpeg = IO.Path.Combine(dir, "chart.jpeg")
        IO.File.WriteAllText(csv, "Month,Rain,Sun" & vbLf & "Jan,30,2" & vbLf & "Feb,10,6" & vbLf)
        Dim dialogs As New List(Of String)
        Using form As New LunchBox.form_Chart(GhRun.Chart.ReadCsv(csv), "Fire", type)
            form.Show()
            Dim timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList()
                        dialogs.Add(f.Text)
                        If f.Text = "Save Image" Then
                            All(f).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = jpeg
                            All(f).OfType(Of Button)().First(Function(b) b.Text = "Save").PerformClick()
                        Else
                            f.Close()
                        End If
                    Next
                End Sub
            timer.Start()
            CType(form.Controls.Find("Button_SaveChart", True)(0), Button).PerformClick()
            timer.Stop()
            Assert.Equal("Save Image", dialogs(0))
            Assert.Equal(2, dialogs.Count)
            Dim chart = form.Controls.Find("Chart_Grasshopper", True)(0)
            Using img As New Bitmap(jpeg)
                Assert.Equal(Imaging.ImageFormat.Jpeg.Guid, img.RawFormat.Guid)
                Assert.Equal(chart.Size, img.Size)
                ' Not blank: the columns or the stacked bands fill a good part of it with saturated colour.
                Dim coloured = 0
                For x = 0 To img.Width - 1 Step 4
                    For y = 0 To img.Height - 1 Step 4
                        If img.GetPixel(x, y).GetSaturation() > 0.5 Then coloured += 1
                    Next
                Next
                Assert.True(coloured > img.Width * img.Height / 16 / 10, $"{coloured} coloured samples")
            End Using
        End Using
        IO.Directory.Delete(dir, True)
    End Sub

End Class
