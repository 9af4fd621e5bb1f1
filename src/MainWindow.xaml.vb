' Lets the user pick a drive and view or change the icon recorded for it under a per-user registry
' key, inside a borderless window that can be dragged. Loading fills ComboBox1 with drive
' descriptions. Choosing one stores the drive letter in SelectedDrive, makes sure the drive's
' DefaultIcon subkey exists, and shows either the icon that key names or a built-in Imageres.dll
' icon picked by drive type. Button4 writes the path and index from UserImage's tooltip into that
' key, and Button2 blanks the value and shows the built-in icon again. Each time an icon must be
' pulled out by index, a short-lived Icons window is created and then closed.
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Public Class MainWindow

    ''' <summary>
    ''' Win32 call; passing -1 for both sizes asks Windows to trim the process's working set, paging
    ''' out memory it can.
    ''' </summary>
    Public Declare Function SetProcessWorkingSetSize Lib "kernel32.dll" (ByVal process As IntPtr, _
 ByVal minimumWorkingSetSize As Integer, ByVal maximumWorkingSetSize As Integer) As Integer

    ''' <summary>
    ''' Shared, so one timer serves the type; it is started in Window_Loaded and raises
    ''' memoryTimer_Tick on the UI thread.
    ''' </summary>
    Shared WithEvents memoryTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' True between a mouse-down on the window and the next mouse-up, or until the pointer enters
    ''' Label7 or Label8.
    ''' </summary>
    Dim drag As Boolean
    ''' <summary>
    ''' Horizontal offset, in screen pixels, from the window's left edge to the cursor at
    ''' mouse-down; MouseMove keeps this offset fixed while dragging.
    ''' </summary>
    Dim mousex As Integer
    Dim mousey As Integer
    ''' <summary>
    ''' Single letter without colon, for example "C", set in ComboBox1_SelectionChanged and used by
    ''' Button2 and Button4 to build the registry path.
    ''' </summary>
    Dim SelectedDrive = ""
    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        Dim keys As RegistryKey
        Try
            keys = Registry.CurrentUser.OpenSubKey("Software\Classes\Applications\Explorer.exe\Drives")
        Catch ex As Exception
            Registry.CurrentUser.CreateSubKey("Software\Classes\Applications\Explorer.exe\Drives")
        End Try
        ' Reading VolumeLabel or DriveFormat throws for drives that are not ready, so each of
        ' those is skipped and only usable drives are listed at startup.
        For Each Drive As IO.DriveInfo In My.Computer.FileSystem.Drives
            Try
                ' Every item begins with the root, such as "C:\ Data Fixed (NTFS)", so
                ' SelectionChanged can take its first character as the drive letter.
                ComboBox1.Items.Add(Drive.Name & " " & Drive.VolumeLabel & " " & Drive.DriveType.ToString & " (" & Drive.DriveFormat & ")")
            Catch ex As Exception
            End Try
        Next
        memoryTimer.Interval = 1500
        memoryTimer.Start()
    End Sub
    Private Shared Sub memoryTimer_Tick(ByVal myObject As Object, ByVal myEventArgs As EventArgs) Handles memoryTimer.Tick
        Try
            ' Collect and then wait for finalizers before trimming, so memory freed by finalizers
            ' is released before the working set shrinks.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            ' SetProcessWorkingSetSize exists only on NT-family Windows, so the call is guarded by
            ' platform.
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                SetProcessWorkingSetSize(System.Diagnostics.Process.GetCurrentProcess().Handle, _
                                         -1, -1)
                Dim prs() As Process = System.Diagnostics.Process.GetProcessesByName("ApplicationName")
                For Each pr As Process In prs
                    SetProcessWorkingSetSize(pr.Handle, -1, -1)
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Button1.Click
        ' Clearing the items first means the list is rebuilt from scratch on every click, toggling
        ' between two modes named by the button's current caption.
        ComboBox1.Items.Clear()
        If Button1.Content = "Show hidden" Then
            For Each Drive As System.IO.DriveInfo In My.Computer.FileSystem.Drives
                Try
                    ' In this mode a drive whose label or format cannot be read is still listed,
                    ' with only its root and type, through the Catch branch.
                    ComboBox1.Items.Add(Drive.Name & " " & Drive.VolumeLabel & " " & Drive.DriveType.ToString & " (" & Drive.DriveFormat & ")")
                Catch ex As Exception
                    ComboBox1.Items.Add(Drive.Name & " " & Drive.DriveType.ToString)
                End Try
            Next
            Button1.Content = "Show active"
        Else
            For Each Drive As System.IO.DriveInfo In My.Computer.FileSystem.Drives
                Try
                    ComboBox1.Items.Add(Drive.Name & " " & Drive.VolumeLabel & " " & Drive.DriveType.ToString & " (" & Drive.DriveFormat & ")")
                Catch ex As Exception
                End Try
            Next
            Button1.Content = "Show hidden"
        End If
        ' Selecting the first item raises SelectionChanged, so the icon preview refreshes for the
        ' new list.
        ComboBox1.SelectedIndex = 0
    End Sub
    Private Sub ComboBox1_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles ComboBox1.SelectionChanged
        Try
            ' Remove(1) keeps only the first character of the item text; for "D:\ Backup Fixed
            ' (NTFS)" this gives "D".
            SelectedDrive = ComboBox1.SelectedItem.ToString.Remove(1)
            ' Creating the DefaultIcon subkey up front ensures the OpenSubKey calls here and in
            ' Button2 and Button4 find it; Close releases the handle right away.
            Registry.CurrentUser.CreateSubKey("Software\Classes\Applications\Explorer.exe\Drives\" & SelectedDrive & "\DefaultIcon").Close()
            Try
                Using Key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Classes\Applications\Explorer.exe\Drives\" & SelectedDrive & "\DefaultIcon")
                    ' Stripping Label1.Content undoes the wrapping added by Button4_Click. When no
                    ' default value exists, GetValue returns Nothing and ToString throws, so
                    ' control passes to the drive-type fallback below.
                    Dim icon = Key.GetValue("").ToString.Replace(Label1.Content, "")
                    Dim Icons = New Icons
                    Try
                        Icons.crnicon.SelectedIndex = -1
                        ' The stored value has the form "path,index"; the text before the first
                        ' comma is the icon file. With no comma, IndexOf gives -1, Remove throws,
                        ' and the fallback runs instead.
                        Icons.Iconbox.Text = icon.Remove(icon.IndexOf(","))
                        Icons.LoadIcons(Icons.Iconbox.Text)
                        ' Text after the first comma is the index. For "D:\a.dll,3" this gives
                        ' "3", which picks the fourth item that LoadIcons placed in crnicon.
                        Dim iconIndex = icon.Remove(0, icon.IndexOf(",") + 1)
                        Dim dr As ComboBoxItem = Icons.crnicon.Items(iconIndex)
                        Dim cusicon As Image = dr.Content
                        SystemImage.Source = cusicon.Source
                        ' Written as "path, index" with a space; Button4_Click relies on this
                        ' comma-plus-space layout when parsing a tooltip.
                        SystemImage.ToolTip = Icons.Iconbox.Text & ", " & iconIndex
                    Finally
                        ' The helper window is only used to extract icons, so it is closed whether
                        ' or not the lookup succeeds.
                        Icons.Close()
                    End Try
                End Using
            Catch
                ' Runs when the stored value is missing, empty or cannot be parsed. The order of
                ' checks matters: CD drives first, then the system drive, so the system drive gets
                ' its own index instead of the general Fixed one.
                If My.Computer.FileSystem.GetDriveInfo(SelectedDrive).DriveType = IO.DriveType.CDRom Then
                    Dim Icons = New Icons
                    Icons.crnicon.SelectedIndex = -1
                    Icons.Iconbox.Text = "C:\Windows\System32\Imageres.dll"
                    Icons.LoadIcons(Icons.Iconbox.Text)
                    Dim dr As ComboBoxItem = Icons.crnicon.Items(32)
                    Dim Cusicon As Image = dr.Content
                    SystemImage.Source = Cusicon.Source
                    SystemImage.ToolTip = "Your current drive icon will be shown here."
                    Icons.Close()
                ElseIf SelectedDrive = Environment.SystemDirectory.Remove(Environment.SystemDirectory.IndexOf(":")) Then
                    Dim Icons = New Icons
                    Icons.crnicon.SelectedIndex = -1
                    Icons.Iconbox.Text = "C:\Windows\System32\Imageres.dll"
                    Icons.LoadIcons(Icons.Iconbox.Text)
                    Dim dr As ComboBoxItem = Icons.crnicon.Items(31)
                    Dim Cusicon As Image = dr.Content
                    SystemImage.ToolTip = "Your current drive icon will be shown here."
                    SystemImage.Source = Cusicon.Source
                    Icons.Close()
                ElseIf My.Computer.FileSystem.GetDriveInfo(SelectedDrive).DriveType = IO.DriveType.Ram Then
                    Dim Icons = New Icons
                    Icons.crnicon.SelectedIndex = -1
                    Icons.Iconbox.Text = "C:\Windows\System32\Imageres.dll"
                    Icons.LoadIcons(Icons.Iconbox.Text)
                    Dim dr As ComboBoxItem = Icons.crnicon.Items(29)
                    Dim Cusicon As Image = dr.Content
                    SystemImage.Source = Cusicon.Source
                    SystemImage.ToolTip = "Your current drive icon will be shown here."
                    Icons.Close()
                ElseIf My.Computer.FileSystem.GetDriveInfo(SelectedDrive).DriveType = IO.DriveType.Fixed Then
                    Dim Icons = New Icons
                    Icons.crnicon.SelectedIndex = -1
                    Icons.Iconbox.Text = "C:\Windows\System32\Imageres.dll"
                    Icons.LoadIcons(Icons.Iconbox.Text)
                    Dim dr As ComboBoxItem = Icons.crnicon.Items(27)
                    Dim Cusicon As Image = dr.Content
                    SystemImage.Source = Cusicon.Source
                    SystemImage.ToolTip = "Your current drive icon will be shown here."
                    Icons.Close()
                Else
                    Dim Icons = New Icons
                    Icons.crnicon.SelectedIndex = -1
                    Icons.Iconbox.Text = "C:\Windows\System32\Imageres.dll"
                    Icons.LoadIcons(Icons.Iconbox.Text)
                    Dim dr As ComboBoxItem = Icons.crnicon.Items(30)
                    Dim Cusicon As Image = dr.Content
                    SystemImage.Source = Cusicon.Source
                    SystemImage.ToolTip = "Your current drive icon will be shown here."
                    Icons.Close()
                End If

            End Try
        Catch ex As Exception
            ' No icon could be shown for this selection, so the previous drive's icon is cleared.
            SystemImage.Source = Nothing
            SystemImage.ToolTip = "Your current drive icon will be shown here."
        End Try
        ' Button4 writes an icon only for a drive whose preview could be shown, so it stays
        ' disabled while no image is displayed.
        If SystemImage.Source Is Nothing Then
            Button4.IsEnabled = False
        Else
            Button4.IsEnabled = True
        End If
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Button2.Click
        If MsgBox("This will set the default icon to selected drive. Proceed?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Try
                Using userkey = Registry.CurrentUser.OpenSubKey("Software\Classes\Applications\Explorer.exe\Drives\" & SelectedDrive & "\DefaultIcon", True)
                    ' An empty default value is written, so the next selection of this drive fails
                    ' to parse it and falls back to the built-in drive-type icon.
                    userkey.SetValue("", "")
                End Using
                ' Same drive-type choice and order as the fallback in ComboBox1_SelectionChanged,
                ' so the preview matches what that handler would show next time.
                If My.Computer.FileSystem.GetDriveInfo(SelectedDrive).DriveType = IO.DriveType.CDRom Then
                    Dim Icons = New Icons
                    Icons.crnicon.SelectedIndex = -1
                    Icons.Iconbox.Text = "C:\Windows\System32\Imageres.dll"
                    Icons.LoadIcons(Icons.Iconbox.Text)
                    Dim dr As ComboBoxItem = Icons.crnicon.Items(32)
                    Dim Cusicon As Image = dr.Content
                    SystemImage.Source = Cusicon.Source
                    SystemImage.ToolTip = "Your current drive icon will be shown here."
                    Icons.Close()
                ElseIf SelectedDrive = Environment.SystemDirectory.Remove(Environment.SystemDirectory.IndexOf(":")) Then
                    Dim Icons = New Icons
                    Icons.crnicon.SelectedIndex = -1
                    Icons.Iconbox.Text = "C:\Windows\System32\Imageres.dll"
                    Icons.LoadIcons(Icons.Iconbox.Text)
                    Dim dr As ComboBoxItem = Icons.crnicon.Items(31)
                    Dim Cusicon As Image = dr.Content
                    SystemImage.Source = Cusicon.Source
                    SystemImage.ToolTip = "Your current drive icon will be shown here."
                    Icons.Close()
                ElseIf My.Computer.FileSystem.GetDriveInfo(SelectedDrive).DriveType = IO.DriveType.Ram Then
                    Dim Icons = New Icons
                    Icons.crnicon.SelectedIndex = -1
                    Icons.Iconbox.Text = "C:\Windows\System32\Imageres.dll"
                    Icons.LoadIcons(Icons.Iconbox.Text)
                    Dim dr As ComboBoxItem = Icons.crnicon.Items(29)
                    Dim Cusicon As Image = dr.Content
                    SystemImage.Source = Cusicon.Source
                    SystemImage.ToolTip = "Your current drive icon will be shown here."
                    Icons.Close()
                ElseIf My.Computer.FileSystem.GetDriveInfo(SelectedDrive).DriveType = IO.DriveType.Fixed Then
                    Dim Icons = New Icons
                    Icons.crnicon.SelectedIndex = -1
                    Icons.Iconbox.Text = "C:\Windows\System32\Imageres.dll"
                    Icons.LoadIcons(Icons.Iconbox.Text)
                    Dim dr As ComboBoxItem = Icons.crnicon.Items(27)
                    Dim Cusicon As Image = dr.Content
                    SystemImage.Source = Cusicon.Source
                    SystemImage.ToolTip = "Your current drive icon will be shown here."
                    Icons.Close()
                Else
                    Dim Icons = New Icons
                    Icons.crnicon.SelectedIndex = -1
                    Icons.Iconbox.Text = "C:\Windows\System32\Imageres.dll"
                    Icons.LoadIcons(Icons.Iconbox.Text)
                    Dim dr As ComboBoxItem = Icons.crnicon.Items(30)
                    Dim Cusicon As Image = dr.Content
                    SystemImage.Source = Cusicon.Source
                    SystemImage.ToolTip = "Your current drive icon will be shown here."
                    Icons.Close()
                End If
                MsgBox("Default icon set")
            Catch ex As Exception
                ' Any failure is reported, including a missing key if no drive has been selected
                ' yet, or a drive that cannot be queried.
                MsgBox(ex.Message, MsgBoxStyle.Critical)
            End Try
        Else
            Exit Sub
        End If
    End Sub

    Private Sub Button3_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Button3.Click
        ' A new Icons window is opened on each click; nothing here keeps a reference to it.
        Dim _Icons = New Icons
        _Icons.Show()
    End Sub

    Private Sub Button4_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Button4.Click
        If MsgBox("This will change the drive icon to selected image. Proceed?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Try
                Using userkey = Registry.CurrentUser.OpenSubKey("Software\Classes\Applications\Explorer.exe\Drives\" & SelectedDrive & "\DefaultIcon", True)
                    Dim usertip As String = UserImage.ToolTip
                    ' UserImage's tooltip is read as "path, index". With tooltip "D:\a.dll, 3" and
                    ' Label1 content L, the value becomes L + "D:\a.dll" + L + ",3". Remove(0,
                    ' IndexOf(",") + 2) skips both the comma and the space.
                    Dim iconstrings = Label1.Content & usertip.Remove(usertip.IndexOf(",")) & Label1.Content & "," & usertip.Remove(0, usertip.IndexOf(",") + 2)
                    userkey.SetValue("", iconstrings, RegistryValueKind.String)
                End Using
                ' The preview is updated straight from UserImage rather than being reread from the
                ' registry.
                SystemImage.Source = UserImage.Source
                MsgBox("Icon changed")
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical)
            End Try
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Created once along with the main window and reused each time Label7 is double-clicked.
    ''' </summary>
    Dim credits As New Window1


    Private Sub MainWindow_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        drag = True
        ' WinForms Cursor.Position is in screen pixels, and Left and Top are compared against it
        ' directly.
        mousex = System.Windows.Forms.Cursor.Position.X - Me.Left
        mousey = System.Windows.Forms.Cursor.Position.Y - Me.Top
    End Sub

    Private Sub MainWindow_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        If drag Then
            Me.Top = System.Windows.Forms.Cursor.Position.Y - mousey
            Me.Left = System.Windows.Forms.Cursor.Position.X - mousex
        End If
    End Sub

    Private Sub MainWindow_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        drag = False
    End Sub

    Private Sub Label8_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Label8.MouseDoubleClick
        Process.Start("http://www.drivetools.example")
    End Sub

    Private Sub Label7_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Label7.MouseDoubleClick
        credits.Show()
    End Sub

    Private Sub Label7_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Label7.MouseLeave
        Label7.FontStyle = Windows.FontStyles.Italic
    End Sub

    Private Sub Label7_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Label7.MouseEnter
        Label7.FontStyle = Windows.FontStyles.Normal
        ' Ending a drag on entering a link label keeps a click there from moving the window.
        drag = False
    End Sub

    Private Sub Label8_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Label8.MouseEnter
        Label8.FontStyle = Windows.FontStyles.Normal
        drag = False
    End Sub

    Private Sub Label8_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Label8.MouseLeave
        Label8.FontStyle = Windows.FontStyles.Italic
    End Sub

    Private Sub CloBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CloBtn.Click
        Close()
    End Sub

    Private Sub MinBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles MinBtn.Click
        Me.WindowState = Windows.WindowState.Minimized
    End Sub

End Class
