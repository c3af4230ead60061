' Stand-in for the outside shell-menu library (namespace WindowsShellMenu), which can't be had:
' the list of menu items, its items, their commands and icons, and how SaveChanges writes them
' to the registry (the layout is described at the top of ShellMenu.vb).
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace WindowsShellMenu

    Public Enum ShellMenuItemIcon
        [Default]
        Arrow3DBlue
        CubeRainbow
    End Enum

    Public Class ShellMenuItemCommand

        Friend ReadOnly CommandLine As String

        Private Sub New(commandLine As String)
            Me.CommandLine = commandLine
        End Sub

        ''' <summary>Starts the calling program with "--is-including-argument id" and the clicked path.</summary>
        <MethodImpl(MethodImplOptions.NoInlining)>
        Public Shared Function ToRunThisProgram(id As String) As ShellMenuItemCommand
            Return New ShellMenuItemCommand("""" + Assembly.GetCallingAssembly().Location + """ --is-including-argument " + id + " ""%1""")
        End Function

        Public Shared Function ToRunSpecifiedCommand(commandLine As String) As ShellMenuItemCommand
            Return New ShellMenuItemCommand(commandLine)
        End Function

    End Class

    Public Class ShellMenuItem

        Public Property IsEnabled As Boolean = True
        Public Property IsBold As Boolean
        Friend Text As String
        Friend Command As ShellMenuItemCommand
        Friend Icon As ShellMenuItemIcon?
        Friend FileTypes As String
        Friend Parent As ShellMenuItem
        Friend SeparatorBefore As Boolean

    End Class

    Public Class ShellMenuItems

        Private ReadOnly Items As New List(Of ShellMenuItem)
        Private SeparatorPending As Boolean

        Public Sub Clear()
            Items.Clear()
            SeparatorPending = False
        End Sub

        ''' <summary>Appends an item; fileTypes such as "Jpg, Gif, Png" limits it to those extensions.</summary>
        Public Function Add(text As String, command As ShellMenuItemCommand, Optional icon As ShellMenuItemIcon? = Nothing,
                            Optional fileTypes As String = Nothing, Optional parent As ShellMenuItem = Nothing) As ShellMenuItem
            Dim item As New ShellMenuItem With {.Text = text, .Command = command, .Icon = icon, .FileTypes = fileTypes,
                                                .Parent = parent, .SeparatorBefore = SeparatorPending}
            SeparatorPending = False
            Items.Add(item)
            Return item
        End Function

        ''' <summary>Puts a separator before the item added next.</summary>
        Public Sub AddSeparator()
            SeparatorPending = True
        End Sub

        ''' <summary>Removes what the calling program saved before, then writes the whole list.</summary>
        <MethodImpl(MethodImplOptions.NoInlining)>
        Public Sub SaveChanges()
            Dim calling = Assembly.GetCallingAssembly()
            ShellMenu.RemoveEntries(calling.GetName().Name)
            For Each root In ShellMenu.MenuRoots
                Using shellKey = Registry.CurrentUser.CreateSubKey(root)
                    WriteItems(shellKey, Nothing, calling, root.Contains("Directory"))
                End Using
            Next
        End Sub

        Private Sub WriteItems(shellKey As RegistryKey, parent As ShellMenuItem, calling As Assembly, forFolders As Boolean)
            For Each item In Items.Where(Function(i) i.Parent Is parent)
                If forFolders AndAlso item.FileTypes IsNot Nothing Then Continue For
                Using key = shellKey.CreateSubKey(calling.GetName().Name + "." + (Items.IndexOf(item) + 1).ToString("00"))
                    key.SetValue("MUIVerb", item.Text)
                    If item.Icon = ShellMenuItemIcon.Default Then key.SetValue("Icon", calling.Location)
                    If item.Icon > ShellMenuItemIcon.Default Then key.SetValue("Icon", item.Icon.ToString())
                    If item.SeparatorBefore Then key.SetValue("SeparatorBefore", "")
                    If Not item.IsEnabled Then key.SetValue("Disabled", "")
                    If item.IsBold Then key.SetValue("Bold", "")
                    If item.FileTypes IsNot Nothing Then
                        key.SetValue("AppliesTo", String.Join(" OR ", item.FileTypes.Split(","c).Select(Function(t) "System.FileExtension:=." + t.Trim().ToLowerInvariant())))
                    End If
                    If item.Command IsNot Nothing Then
                        Using commandKey = key.CreateSubKey("command")
                            commandKey.SetValue("", item.Command.CommandLine)
                        End Using
                    End If
                    If Items.Any(Function(i) i.Parent Is item) Then
                        key.SetValue("SubCommands", "")
                        Using childShellKey = key.CreateSubKey("shell")
                            WriteItems(childShellKey, item, calling, forFolders)
                        End Using
                    End If
                End Using
            Next
        End Sub

    End Class

End Namespace
