' Stand-in for the outside shell-menu library (namespace WindowsShellMenu), which can't be had:
' a small working replacement holding only the members ShellMenuDemoSimple calls.
' Items are written to the registry under HKEY_CURRENT_USER\Software\Classes, in "*\shell" for
' files and "Directory\shell" for folders, one key per item named "<program>.<order>", such as
' "ShellMenuDemoSimple.01", so the file manager lists them in order. Each key holds MUIVerb (the
' text), Icon, a "command" subkey with the command line, and, where set, SeparatorBefore,
' Disabled and Bold. A parent holds SubCommands and its children under its own "shell" subkey. A
' file-type list such as "Jpg, Gif, Png" becomes AppliesTo, and such an item is left out of the
' folders' menu. Under Mono the registry is kept as files in $HOME/.mono/registry.
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace WindowsShellMenu

    Public Class ShellMenu

        Public Shared Property LicenseOwner As String
        Public Shared Property LicenseKey As String
        Public Shared ReadOnly Property AllMenuItems As New ShellMenuItems
        Public Shared ReadOnly Property StartupCommand As New ShellMenuStartupCommand

        Friend Shared ReadOnly MenuRoots As String() = {"Software\Classes\*\shell", "Software\Classes\Directory\shell"}

        ''' <summary>Removes every entry that the calling program saved, children included.</summary>
        <MethodImpl(MethodImplOptions.NoInlining)>
        Public Shared Sub Uninstall()
            RemoveEntries(Assembly.GetCallingAssembly().GetName().Name)
        End Sub

        Friend Shared Sub RemoveEntries(programName As String)
            For Each root In MenuRoots
                Using shellKey = Registry.CurrentUser.CreateSubKey(root)
                    For Each name In shellKey.GetSubKeyNames()
                        If name.StartsWith(programName + ".", StringComparison.OrdinalIgnoreCase) Then shellKey.DeleteSubKeyTree(name)
                    Next
                End Using
            Next
        End Sub

    End Class

    ''' <summary>The launch that started this process: "--is-including-argument &lt;id&gt;" and the paths after it.</summary>
    Public Class ShellMenuStartupCommand

        Private ReadOnly Arguments As String() = Environment.GetCommandLineArgs()

        Private ReadOnly Property SwitchIndex As Integer
            Get
                Return Array.IndexOf(Arguments, "--is-including-argument")
            End Get
        End Property

        Public Function IsIncludingArgument(id As String) As Boolean
            Return SwitchIndex > 0 AndAlso SwitchIndex + 1 < Arguments.Length AndAlso Arguments(SwitchIndex + 1) = id
        End Function

        Public ReadOnly Property FilesDirectoriesDrivesAddresses As String()
            Get
                If SwitchIndex < 0 Then Return New String() {}
                Return Arguments.Skip(SwitchIndex + 2).ToArray()
            End Get
        End Property

    End Class

End Namespace
