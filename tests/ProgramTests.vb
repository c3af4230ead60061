' Runs the program as a user does, under an X display (xvfb-run), with the registry kept in a
' temporary HOME that the test command sets, as Mono reads HOME once at start. Message boxes are
' found, copied (Ctrl+C) and closed with xdotool and xclip.
<TestFixture>
Public Class ProgramTests

    ''' <summary>
    ''' Registry paths under HKEY_CURRENT_USER that SaveChanges writes to, one for the file menu and
    ''' one for the folder menu; the tests join them with entry names such as
    ''' "ShellMenuDemoSimple.04" to open single items.
    ''' </summary>
    Private Const Files As String = "Software\Classes\*\shell"
    Private Const Folders As String = "Software\Classes\Directory\shell"

    <OneTimeSetUp>
    Public Sub RegistryIsKeptApart()
        ' Fails the whole fixture unless HOME points into the temp folder, so the registry files
        ' that Mono keeps under HOME for both the program and the tests land in a throwaway
        ' directory.
        Assert.That(Environment.GetEnvironmentVariable("HOME"), Does.StartWith(IO.Path.GetTempPath()), "start the tests with HOME=$(mktemp -d)")
    End Sub

    Private Shared Function Run(file As String, arguments As String) As String
        ' Runs a tool directly, without the shell, so its standard output can be captured; the
        ' output is read to the end before WaitForExit, so the child cannot block on a full pipe.
        Using process = Diagnostics.Process.Start(New ProcessStartInfo(file, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim output = process.StandardOutput.ReadToEnd()
            process.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    ''' <summary>Waits for the message box with this title, copies its text, presses OK and returns the text.</summary>
    Private Shared Function CloseMessageBox(title As String) As String
        ' timeout gives xdotool 30 seconds to wait (--sync) for a visible window whose name
        ' matches the title; when several window ids come back, one per line, only the first is
        ' used.
        Dim window = Run("timeout", "30 xdotool search --sync --onlyvisible --name """ + title + """").Split(ControlChars.Lf)(0)
        ' Focuses that window and sends Ctrl+C, which copies the message box text to the
        ' clipboard, where xclip reads it next.
        Run("xdotool", "windowfocus --sync " + window + " key ctrl+c")
        Dim text = Run("xclip", "-o -selection clipboard")
        ' Return presses OK on the focused box, and the blocked Program.Main or launched process
        ' goes on.
        Run("xdotool", "key Return")
        Return text
    End Function

    Private Shared Function PlainStart() As String
        ' The watcher must start before Main because Main shows a message box and blocks until it
        ' is closed; Result then waits for the watcher and passes on its failure as an exception.
        Dim message = Task.Run(Function() CloseMessageBox("Menu items were installed successfully"))
        Program.Main()
        Return message.Result
    End Function

    Private Shared Function Launch(commandLine As String) As String
        Dim message = Task.Run(Function() CloseMessageBox("Command execution completed successfully"))
        ' The command line becomes mono's argument string, so the quoted exe path is the program
        ' mono runs and the rest arrive as that program's own command line arguments.
        Run("mono", commandLine)
        Return message.Result
    End Function

    Private Shared Function OwnEntries(root As String) As String()
        Using key = Registry.CurrentUser.CreateSubKey(root)
            ' Keeps only this program's entries; the two-digit order suffix makes name order match
            ' the order in which items were added, so ".08" sorts after ".07".
            Return key.GetSubKeyNames().Where(Function(name) name.StartsWith("ShellMenuDemoSimple.", StringComparison.OrdinalIgnoreCase)).OrderBy(Function(name) name).ToArray()
        End Using
    End Function

    <Test>
    Public Sub PlainStartSavesTheMenuOnceInOrder()
        ' The first start saves the menu and the second saves it again; the checks below then show
        ' the entries were replaced, not doubled, because SaveChanges removes earlier entries
        ' before writing.
        PlainStart()
        StringAssert.Contains("appended to Windows shell context menu", PlainStart())

        ' Expects seven top-level file entries; the submenu child is written under the ".06" key's
        ' own shell subkey and so is not listed here, but it still takes number 7, which makes the
        ' image item ".08".
        Assert.That(OwnEntries(Files).Select(Function(name) Registry.CurrentUser.OpenSubKey(Files + "\" + name).GetValue("MUIVerb")), [Is].EqualTo({
            "Menu item without icon", "Menu item with icon", "Sample Command", "Disabled menu item", "Bold Menu Item",
            "Menu item with submenu", "This menu item is shown only for JPG, GIF, PNG files"}))
        ' The folder menu has one entry fewer because an item with a file-type list is skipped for
        ' the Directory root.
        Assert.That(OwnEntries(Folders).Length, [Is].EqualTo(6))
        ' A pending separator flag is taken by the next Add, so it appears on item ".04" together
        ' with Disabled.
        Dim separated = Registry.CurrentUser.OpenSubKey(Files + "\ShellMenuDemoSimple.04")
        Assert.That(separated.GetValueNames(), Does.Contain("SeparatorBefore").And.Contain("Disabled"))
        Assert.That(Registry.CurrentUser.OpenSubKey(Files + "\ShellMenuDemoSimple.05").GetValueNames(), Does.Contain("Bold"))
        ' The child's key name comes from its index in the whole item list (7), not from its
        ' position under its parent.
        Dim child = Registry.CurrentUser.OpenSubKey(Files + "\ShellMenuDemoSimple.06\shell\ShellMenuDemoSimple.07")
        Assert.That(child.GetValue("MUIVerb"), [Is].EqualTo("First sub-menu item - Run Command #4"))
        ' "Jpg, Gif, Png" is split at the commas, then trimmed and lowercased into three
        ' System.FileExtension conditions joined by " OR ".
        Assert.That(Registry.CurrentUser.OpenSubKey(Files + "\ShellMenuDemoSimple.08").GetValue("AppliesTo"),
                    [Is].EqualTo("System.FileExtension:=.jpg OR System.FileExtension:=.gif OR System.FileExtension:=.png"))
    End Sub

    <Test>
    Public Sub SavedCommandLinesStartTheirCommandsWithTheClickedPath()
        PlainStart()
        ' The default value of the command subkey holds the full command line, with a %1
        ' placeholder that the shell fills with the clicked path.
        Dim commandLine = Registry.CurrentUser.OpenSubKey(Files + "\ShellMenuDemoSimple.01\command").GetValue("").ToString()
        Dim imageCommandLine = Registry.CurrentUser.OpenSubKey(Files + "\ShellMenuDemoSimple.08\command").GetValue("").ToString()

        ' A path that contains a space checks that the quotes around %1 keep it as a single
        ' argument.
        Dim message = Launch(commandLine.Replace("%1", "/some/folder with space"))
        Dim imageMessage = Launch(imageCommandLine.Replace("%1", "/pictures/a.jpg"))

        StringAssert.Contains("Command ""#1"" execution", message)
        ' Each path should appear on its own line and end in ", "; carriage returns are removed
        ' first, so the check does not depend on the line-ending style.
        StringAssert.Contains(vbLf + "/some/folder with space, " + vbLf, message.Replace(vbCr, ""))
        StringAssert.Contains(vbLf + "/pictures/a.jpg, " + vbLf, imageMessage.Replace(vbCr, ""))
    End Sub

    <Test>
    Public Sub UninstallRemovesOnlyThisProgramsEntries()
        PlainStart()
        ' A foreign entry under the same key must survive, because RemoveEntries deletes only
        ' names that start with the program name followed by a dot.
        Registry.CurrentUser.CreateSubKey(Files + "\OtherProgram").SetValue("MUIVerb", "Other")
        Dim exe = GetType(Program).Assembly.Location

        ' Running uninstall twice checks that a second run, with nothing left to remove, still
        ' reports success.
        StringAssert.Contains("were successfully deleted", Launch("""" + exe + """ --is-including-argument uninstall"))
        StringAssert.Contains("were successfully deleted", Launch("""" + exe + """ --is-including-argument uninstall"))

        Assert.That(OwnEntries(Files).Concat(OwnEntries(Folders)), [Is].Empty)
        Assert.That(Registry.CurrentUser.OpenSubKey(Files + "\OtherProgram"), [Is].Not.Null)
    End Sub

    <Test>
    Public Sub ArrayToStringEndsEachElementWithCommaAndSpace()
        Assert.That(ArrayToString({"/a", "/b c"}), [Is].EqualTo("/a, /b c, "))
        ' An empty array gives an empty string, with no trailing separator.
        Assert.That(ArrayToString(New String() {}), [Is].EqualTo(""))
    End Sub

End Class
