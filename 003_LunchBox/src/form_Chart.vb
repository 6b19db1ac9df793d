' Plots a DataTable in a Windows Forms chart, with the first column as the shared X values and
' each later column as its own series. The constructor fills the theme and type combo boxes and
' preselects the values passed in. Loading the form and every selection change rebuild the chart
' through RefreshChart, which reads the selections and the stored table on each call. Clicking
' Close copies the current selections into the public _theme and _type fields before the form
' closes. The save button writes the rendered chart as a JPEG to a path chosen through
' clsFileDialogs.
Imports System.Windows
Imports System.Windows.Forms.DataVisualization.Charting

Public Class form_Chart

    ''' <summary>
    ''' Kept for the form's lifetime and reread on every redraw: column 0 feeds the X axis and
    ''' columns 1 to n each become a series.
    ''' </summary>
    Dim _datatable As DataTable
    ''' <summary>
    ''' Both fields start as the constructor's arguments and are overwritten with the combo box
    ''' selections only in Button_Close_Click, so closing the form any other way leaves the original
    ''' values.
    ''' </summary>
    Public _theme As String
    Public _type As String

    Public Sub New(dt As DataTable, th As String, tp As String)

        ' This call is required by the designer.
        InitializeComponent()
        _datatable = dt
        _theme = th
        _type = tp

        ' These item strings must match the literals compared in RefreshChart exactly; a theme
        ' added here without a matching branch there leaves the palette at the enum's zero value.
        ComboBox_Theme.Items.Clear()
        ComboBox_Theme.Items.Add("Berry")
        ComboBox_Theme.Items.Add("Bright")
        ComboBox_Theme.Items.Add("Bright Pastel")
        ComboBox_Theme.Items.Add("Chocolate")
        ComboBox_Theme.Items.Add("Earth Tones")
        ComboBox_Theme.Items.Add("Excel")
        ComboBox_Theme.Items.Add("Fire")
        ComboBox_Theme.Items.Add("Grayscale")
        ComboBox_Theme.Items.Add("Light")
        ComboBox_Theme.Items.Add("Pastel")
        ComboBox_Theme.Items.Add("Sea Green")
        ComboBox_Theme.Items.Add("Semi-Transparent")
        ' The SelectedIndexChanged handlers are wired, so this assignment already runs
        ' RefreshChart before the type list below is filled; Load redraws once both selections
        ' exist.
        ComboBox_Theme.SelectedItem = _theme

        ComboBox_Type.Items.Clear()
        ComboBox_Type.Items.Add("Bar")
        ComboBox_Type.Items.Add("Column")
        ComboBox_Type.Items.Add("Line")
        ComboBox_Type.Items.Add("Point")
        ComboBox_Type.Items.Add("Spline")
        ComboBox_Type.Items.Add("Stacked Area")
        ComboBox_Type.Items.Add("Stacked Column")
        ComboBox_Type.Items.Add("Stacked Bar")
        ComboBox_Type.Items.Add("Step Line")
        ' This triggers another redraw, now with both lists filled.
        ComboBox_Type.SelectedItem = _type

    End Sub

    Private Sub form_Chart_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Draws the chart when the form loads, after the constructor has set both selections.
        RefreshChart()
    End Sub


    Private Sub ComboBox_Theme_Changed(sender As Object, e As EventArgs) Handles ComboBox_Theme.SelectedIndexChanged
        RefreshChart()
    End Sub

    Private Sub ComboBox_Type_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox_Type.SelectedIndexChanged
        RefreshChart()
    End Sub

    Private Sub Button_SaveChart_Click(sender As Object, e As EventArgs) Handles Button_SaveChart.Click
        Try
            Dim _fileDialogs As clsFileDialogs = New clsFileDialogs()
            ' A Nothing path skips both the save and the confirmation message.
            Dim _path As String = _fileDialogs.SaveFile("Image", ".jpeg", "JPEG Image Format | *.jpeg")
            If _path IsNot Nothing Then
                ' Failures such as an invalid or unwritable path are raised here and reported by
                ' the Catch below.
                Chart_Grasshopper.SaveImage(_path, Drawing.Imaging.ImageFormat.Jpeg)
                MessageBox.Show("File saved to " & _path)
            End If
        Catch ex As Exception
            MessageBox.Show("The chart image could not be saved: " & ex.Message)

        End Try
    End Sub

    Private Sub Button_Close_Click(sender As Object, e As EventArgs) Handles Button_Close.Click
        ' SelectedItem is an Object and is converted to String on assignment; with no selection,
        ' the field becomes Nothing.
        _type = ComboBox_Type.SelectedItem
        _theme = ComboBox_Theme.SelectedItem
        Me.Close()
    End Sub


    Private Sub RefreshChart()

        Try

            ' The fields are reused without change between redraws, so each redraw starts from the
            ' same table.
            Dim dt As DataTable = _datatable
            Chart_Grasshopper.Visible = True
            ' Clearing titles and series first keeps redraws from piling up, and it makes the
            ' series added in the loop start at index 0 so Series(i) addresses the one just added.
            Chart_Grasshopper.Titles.Clear()
            Chart_Grasshopper.Series.Clear()
            Chart_Grasshopper.DataSource = dt

            Dim PaletteType As System.Windows.Forms.DataVisualization.Charting.ChartColorPalette

            ' If no branch below matches the selected text, both variables keep their enum's zero
            ' value and that value is applied.
            Dim chartType As System.Windows.Forms.DataVisualization.Charting.SeriesChartType


            'determine chart type
            If (ComboBox_Type.SelectedItem = "Bar") Then
                chartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Bar
            ElseIf (ComboBox_Type.SelectedItem = "Column") Then
                chartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Column
            ElseIf (ComboBox_Type.SelectedItem = "Step Line") Then
                chartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.StepLine
            ElseIf (ComboBox_Type.SelectedItem = "Line") Then
                chartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Line
            ElseIf (ComboBox_Type.SelectedItem = "Point") Then
                chartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Point
            ElseIf (ComboBox_Type.SelectedItem = "Stacked Area") Then
                chartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.StackedArea
            ElseIf (ComboBox_Type.SelectedItem = "Stacked Column") Then
                chartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.StackedColumn
            ElseIf (ComboBox_Type.SelectedItem = "Stacked Bar") Then
                chartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.StackedBar
            ElseIf (ComboBox_Type.SelectedItem = "Spline") Then
                chartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Spline
            End If

            'determine color scheme
            If (ComboBox_Theme.SelectedItem = "Berry") Then
                PaletteType = System.Windows.Forms.DataVisualization.Charting.ChartColorPalette.Berry
            ElseIf (ComboBox_Theme.SelectedItem = "Bright") Then
                PaletteType = System.Windows.Forms.DataVisualization.Charting.ChartColorPalette.Bright
            ElseIf (ComboBox_Theme.SelectedItem = "Bright Pastel") Then
                PaletteType = System.Windows.Forms.DataVisualization.Charting.ChartColorPalette.BrightPastel
            ElseIf (ComboBox_Theme.SelectedItem = "Chocolate") Then
                PaletteType = System.Windows.Forms.DataVisualization.Charting.ChartColorPalette.Chocolate
            ElseIf (ComboBox_Theme.SelectedItem = "Earth Tones") Then
                PaletteType = System.Windows.Forms.DataVisualization.Charting.ChartColorPalette.EarthTones
            ElseIf (ComboBox_Theme.SelectedItem = "Excel") Then
                PaletteType = System.Windows.Forms.DataVisualization.Charting.ChartColorPalette.Excel
            ElseIf (ComboBox_Theme.SelectedItem = "Fire") Then
                PaletteType = System.Windows.Forms.DataVisualization.Charting.ChartColorPalette.Fire
            ElseIf (ComboBox_Theme.SelectedItem = "Grayscale") Then
                PaletteType = System.Windows.Forms.DataVisualization.Charting.ChartColorPalette.Grayscale
            ElseIf (ComboBox_Theme.SelectedItem = "Light") Then
                PaletteType = System.Windows.Forms.DataVisualization.Charting.ChartColorPalette.Light
            ElseIf (ComboBox_Theme.SelectedItem = "Pastel") Then
                PaletteType = System.Windows.Forms.DataVisualization.Charting.ChartColorPalette.Pastel
            ElseIf (ComboBox_Theme.SelectedItem = "Sea Green") Then
                PaletteType = System.Windows.Forms.DataVisualization.Charting.ChartColorPalette.SeaGreen
            ElseIf (ComboBox_Theme.SelectedItem = "Semi-Transparent") Then
                PaletteType = System.Windows.Forms.DataVisualization.Charting.ChartColorPalette.SemiTransparent
            End If

            ' One palette is set on the chart as a whole, and the chart takes each series colour
            ' from it.
            Chart_Grasshopper.Palette = PaletteType

            ' Bar types draw categories on the vertical axis, so labels stay level; other types
            ' tilt them -60 degrees. An Interval of 1 shows a label for every category.
            If (ComboBox_Type.SelectedItem = "Bar" Or ComboBox_Type.SelectedItem = "Stacked Bar") Then
                Chart_Grasshopper.ChartAreas(0).AxisX.LabelStyle.Angle = 0
                Chart_Grasshopper.ChartAreas(0).AxisX.Interval = 1
            Else
                Chart_Grasshopper.ChartAreas(0).AxisX.LabelStyle.Angle = -60
                Chart_Grasshopper.ChartAreas(0).AxisX.Interval = 1
            End If

            ' The title is taken from the table name and is added even if the name is empty.
            Chart_Grasshopper.Titles.Add(_datatable.TableName)

            Chart_Grasshopper.ChartAreas(0).AxisX.MajorGrid.LineColor = Drawing.Color.LightGray
            Chart_Grasshopper.ChartAreas(0).AxisY.MajorGrid.LineColor = Drawing.Color.LightGray

            ' Runs Columns.Count - 1 times, one pass per Y column: a 4-column table gives i = 0,
            ' 1, 2 bound to columns 1, 2 and 3, and a 1-column table adds no series.
            For i As Integer = 0 To _datatable.Columns.Count - 2

                ' The placeholder name is replaced on the next line by the Y column's name, which
                ' becomes the legend text.
                Chart_Grasshopper.Series.Add("Series" & i)

                Chart_Grasshopper.Series(i).Name = dt.Columns(i + 1).ToString()
                Chart_Grasshopper.Series(i).ChartType = chartType

                ' White is the default border; the checks below switch it to dark gray for the
                ' Light, Excel and SemiTransparent palettes and for Point charts, so a later match
                ' overrides this value.
                Chart_Grasshopper.Series(i).BorderColor = Drawing.Color.White

                If (PaletteType = System.Windows.Forms.DataVisualization.Charting.ChartColorPalette.Light _
                        Or PaletteType = System.Windows.Forms.DataVisualization.Charting.ChartColorPalette.Excel _
                        Or PaletteType = System.Windows.Forms.DataVisualization.Charting.ChartColorPalette.SemiTransparent) Then
                    Chart_Grasshopper.Series(i).BorderColor = Drawing.Color.DarkGray
                End If

                If (chartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Point) Then
                    Chart_Grasshopper.Series(i).BorderColor = Drawing.Color.DarkGray
                End If


                If (PaletteType = System.Windows.Forms.DataVisualization.Charting.ChartColorPalette.Light _
                        Or PaletteType = System.Windows.Forms.DataVisualization.Charting.ChartColorPalette.Excel _
                        Or PaletteType = System.Windows.Forms.DataVisualization.Charting.ChartColorPalette.SemiTransparent) Then
                    Chart_Grasshopper.Series(i).BorderColor = Drawing.Color.DarkGray
                End If

                ' Line, Spline and Step Line draw the series as a border stroke, so they get width
                ' 2; all other types use width 1.
                If (chartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Line _
                    Or chartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Spline _
                    Or chartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.StepLine) Then
                    Chart_Grasshopper.Series(i).BorderWidth = 2
                Else
                    Chart_Grasshopper.Series(i).BorderWidth = 1
                End If

                Chart_Grasshopper.Series(i).BorderDashStyle = System.Windows.Forms.DataVisualization.Charting.ChartDashStyle.Solid
                ' Every series binds its X values to the first column by name and its Y values to
                ' its own column; DataBind reads these member names.
                Chart_Grasshopper.Series(i).XValueMember = dt.Columns(0).ToString()
                Chart_Grasshopper.Series(i).YValueMembers = dt.Columns(i + 1).ToString()
            Next


            ' Builds the data points from the DataSource rows using the member names set in the
            ' loop.
            Chart_Grasshopper.DataBind()
            Chart_Grasshopper.Visible = True


        Catch ex As Exception
            ' Any failure during the rebuild is reported here; the chart then keeps whatever state
            ' it reached before the error.
            MessageBox.Show("The chart could not be drawn: " & ex.Message)

        End Try


    End Sub

End Class
