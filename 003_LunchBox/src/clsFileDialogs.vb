''' <summary>
''' The file dialogs that the chart form asks for: SaveFile shows a save dialog and gives the
''' chosen path, or Nothing when the user cancels.
''' </summary>
Public Class clsFileDialogs
  Public Function SaveFile(ByVal title As String, ByVal ext As String, ByVal filter As String) As String
    Using dlg As New SaveFileDialog()
      dlg.Title = "Save " & title
      dlg.DefaultExt = ext
      dlg.Filter = filter
      dlg.AddExtension = True
      If dlg.ShowDialog() = DialogResult.OK Then Return dlg.FileName
    End Using
    Return Nothing
  End Function
End Class
