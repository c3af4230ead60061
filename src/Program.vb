' Registers a set of demonstration items in the Explorer context menu and answers the launches
' those items trigger. Main reads the startup arguments. Each id that
' AddThisApplicationItemsToShellMenu binds to an item through ToRunThisProgram selects a message
' that lists the selected paths using ArrayToString. "uninstall" removes the entries, and a launch
' with none of the tested ids builds and saves the menu. The list is cleared, refilled and saved
' in one pass, so item flags set after Add are in place before SaveChanges.
Imports WindowsShellMenu.ShellMenu
Imports System.Text
Imports WindowsShellMenu

Module Program

    <STAThread()> _
    Public Sub Main()
        ' The branches are tested in order and the first id found wins; each string here must
        ' match the id given to ToRunThisProgram when the menu was built, or that item's launch
        ' falls through to the final Else.
        If ShellMenu.StartupCommand.IsIncludingArgument("command1") = True Then
            ' The listed paths come from StartupCommand.FilesDirectoriesDrivesAddresses, the same
            ' source every command branch below reads.
            MessageBox.Show("Command ""#1"" execution " + vbCrLf + "successfully completed for following files and folders:" + vbCrLf + vbCrLf + _
                ArrayToString(ShellMenu.StartupCommand.FilesDirectoriesDrivesAddresses) + vbCrLf + vbCrLf + _
                    "No operations were made under files, listed above," + vbCrLf + _
                        "because this command is for demonstration purposes only.", "Command execution completed successfully")
        ElseIf ShellMenu.StartupCommand.IsIncludingArgument("command2") = True Then
            MessageBox.Show("Command ""Menu Icon With Icon"" execution " + vbCrLf + "successfully completed for following files and folders:" + vbCrLf + vbCrLf + _
                ArrayToString(ShellMenu.StartupCommand.FilesDirectoriesDrivesAddresses) + vbCrLf + vbCrLf + _
                    "No operations were made under files, listed above," + vbCrLf + _
                        "because this command is for demonstration purposes only.", "Command execution completed successfully")
        ElseIf ShellMenu.StartupCommand.IsIncludingArgument("command3") = True Then
            MessageBox.Show("Command ""Command #3 - Bold Menu item was clicked"" execution " + vbCrLf + _
                "successfully completed for following files and folders:" + vbCrLf + vbCrLf + _
                    ArrayToString(ShellMenu.StartupCommand.FilesDirectoriesDrivesAddresses) + vbCrLf + vbCrLf + _
                        "No operations were made under files, listed above," + vbCrLf + _
                            "because this command is for demonstration purposes only.", "Command execution completed successfully")
        ElseIf ShellMenu.StartupCommand.IsIncludingArgument("command4") = True Then
            MessageBox.Show("Command ""#4 - Submenu item"" execution " + vbCrLf + _
                "successfully completed for following files and folders:" + vbCrLf + vbCrLf + _
                    ArrayToString(ShellMenu.StartupCommand.FilesDirectoriesDrivesAddresses) + vbCrLf + vbCrLf + _
                        "No operations were made under files, listed above," + vbCrLf + _
                            "because this command is for demonstration purposes only.", "Command execution completed successfully")
        ElseIf ShellMenu.StartupCommand.IsIncludingArgument("some_command_line_argument") = True Then
            MessageBox.Show("Command ""JPG, GIF, PNG files only"" execution " + vbCrLf + _
                "successfully completed for following files and folders:" + vbCrLf + vbCrLf + _
                    ArrayToString(ShellMenu.StartupCommand.FilesDirectoriesDrivesAddresses) + vbCrLf + vbCrLf + _
                        "No operations were made under files, listed above," + vbCrLf + _
                            "because this command is for demonstration purposes only.", "Command execution completed successfully")
        ElseIf ShellMenu.StartupCommand.IsIncludingArgument("uninstall") = True Then
            ' Uninstall runs before the message, so the confirmation appears only if it returns
            ' without throwing.
            ShellMenu.Uninstall()

            MessageBox.Show("Shell menu support for this application was uninstalled." + vbCrLf + "All shell menu items for this application were successfully deleted.", "Command execution completed successfully")
        Else
            ' Reached when no tested id is present, including a plain launch, so starting the
            ' program directly builds the menu again.
            AddThisApplicationItemsToShellMenu()

            MessageBox.Show("Congratulations!" + vbCrLf + vbCrLf + _
                "This application menu items were successfully " + vbCrLf + _
                "appended to Windows shell context menu." + vbCrLf + vbCrLf + _
                "Right-click on any file in Windows Explorer to check.", "Menu items were installed successfully")
        End If
    End Sub

    Private Sub AddThisApplicationItemsToShellMenu()
        ShellMenu.LicenseOwner = "Demo Version"
        ShellMenu.LicenseKey = "XXXXX-XXXXX-XXXXX-XXXXX-XXXXX"

        Dim AllMenuItemsList As ShellMenuItems = ShellMenu.AllMenuItems

        ' Clear the shell menu items list for this application before adding new
        AllMenuItemsList.Clear()

        ' This item will run #1 command (only for files, types of which are specifed below),
        ' because this command must have unique Identificator,
        ' which is specified in Value for --is-including-argument command line argument.
        ' Calling ShellMenu.StartupCommand.IsIncludingArgument("command1")
        ' will return True. 
        AllMenuItemsList.Add( _
              "Menu item without icon", _
                ShellMenuItemCommand.ToRunThisProgram("command1"))

        ' This item will run command "Menu Icon With Icon"
        AllMenuItemsList.Add("Menu item with icon", _
                        ShellMenuItemCommand.ToRunThisProgram("command2"), _
                        ShellMenuItemIcon.Default)

        ' This item will run another application
        AllMenuItemsList.Add("Sample Command", _
                        ShellMenuItemCommand.ToRunSpecifiedCommand("notepad.exe argument1 argument2"))

        ' Separator
        AllMenuItemsList.AddSeparator()

        ' Add returns the created item, which is kept so its flags can be changed before
        ' SaveChanges writes the list out.
        Dim disabledItem As ShellMenuItem = AllMenuItemsList.Add( _
           "Disabled menu item", _
             Nothing)
        ' ItemCommand can be Nothing here

        disabledItem.IsEnabled = False

        ' This item is bold
        Dim boldItem As ShellMenuItem = AllMenuItemsList.Add( _
            "Bold Menu Item", _
            ShellMenuItemCommand.ToRunThisProgram("command3"))

        boldItem.IsBold = True

        ' This item will show submenu
        ' This parent has no command; it only holds the item added next, which names it as its
        ' fifth argument.
        Dim submenuParentItem As ShellMenuItem = AllMenuItemsList.Add("Menu item with submenu", _
                        Nothing, _
                        ShellMenuItemIcon.Arrow3DBlue)
        ' The fourth argument, left Nothing here, is the slot the JPG, GIF, PNG item below fills with
        ' its file-type list.
        AllMenuItemsList.Add("First sub-menu item - Run Command #4", _
                        ShellMenuItemCommand.ToRunThisProgram("command4"), _
                        ShellMenuItemIcon.CubeRainbow, _
                        Nothing, _
                        submenuParentItem)

        'Show this menu item only for *.jpg, *.gif and *.png
        AllMenuItemsList.Add( _
            "This menu item is shown only for JPG, GIF, PNG files", _
            ShellMenuItemCommand.ToRunThisProgram("some_command_line_argument"), _
            ShellMenuItemIcon.Default, _
            "Jpg, Gif, Png")


        ' Save all changes to registry
        AllMenuItemsList.SaveChanges()
    End Sub

    ''' <summary>
    ''' Takes any IEnumerable and appends each element's ToString followed by ", ", so the paths a
    ''' and b give "a, b, " and an empty sequence gives an empty string; a Nothing argument makes
    ''' For Each throw NullReferenceException.
    ''' </summary>
    Public Function ArrayToString(ByVal _arrayToConvert As System.Collections.IEnumerable) As String
        Dim builder As New System.Text.StringBuilder
        Dim item As Object
        For Each item In _arrayToConvert
            builder.Append(item.ToString())
            builder.Append(", ")
        Next item

        ' Assigning to the function name sets the value returned when the function ends.
        ArrayToString = builder.ToString()
    End Function

End Module
