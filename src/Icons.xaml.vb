Public Class Icons

    Public Declare Auto Function ExtractIconEx Lib "shell32.dll" (ByVal lpszFile As String, ByVal nIconIndex As Integer, _
 ByVal phiconLarge() As IntPtr, ByVal phiconSmall() As IntPtr, ByVal nIcons As Integer) As Integer
    Public Declare Function DestroyIcon Lib "user32.dll" (ByVal hIcon As IntPtr) As Integer

    ''' <summary>
    ''' Fills crnicon with one item per icon of the file, in the file's order, so that item N is
    ''' icon N: the main window picks icons by that index.
    ''' </summary>
    Public Sub LoadIcons(ByVal path As String)
        crnicon.Items.Clear()
        ' An index of -1 asks only for the number of icons in the file.
        Dim count = ExtractIconEx(path, -1, Nothing, Nothing, 0)
        If count <= 0 Then Exit Sub
        Dim hicons(count - 1) As IntPtr
        count = ExtractIconEx(path, 0, hicons, Nothing, count)
        For i = 0 To count - 1
            Dim picture As New Image
            picture.Width = 32
            picture.Height = 32
            picture.Source = System.Windows.Interop.Imaging.CreateBitmapSourceFromHIcon(hicons(i), Int32Rect.Empty, _
                                                                                       System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions())
            DestroyIcon(hicons(i))
            Dim item As New ComboBoxItem
            item.Content = picture
            crnicon.Items.Add(item)
        Next
    End Sub

    Private Sub BrowseBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles BrowseBtn.Click
        Dim dialog As New Microsoft.Win32.OpenFileDialog
        dialog.Filter = "Icon files (*.ico;*.dll;*.exe)|*.ico;*.dll;*.exe"
        If dialog.ShowDialog(Me) = True Then
            Iconbox.Text = dialog.FileName
            LoadIcons(Iconbox.Text)
        End If
    End Sub

    ''' <summary>
    ''' Hands the picked icon to the main window's "New icon", with the tooltip in the
    ''' "path, index" form that Change icon takes apart.
    ''' </summary>
    Private Sub OkBtn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles OkBtn.Click
        Try
            Dim picked As ComboBoxItem = crnicon.SelectedItem
            Dim picture As Image = picked.Content
            Dim main As MainWindow = Application.Current.MainWindow
            main.UserImage.Source = picture.Source
            main.UserImage.ToolTip = Iconbox.Text & ", " & crnicon.SelectedIndex
            Close()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
