Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms
Imports UI = SAPbouiCOM

''' <summary>
''' The file dialogs, chosen in as a user would (the file name typed into the focused box, then the
''' dialog's button), and the desktop wallpaper (J52; needs a display: run under xvfb-run).
''' J51 (form values saved per user) keeps its values in a user table and waits for the database.
''' </summary>
Public Class DialogTests
    Private ReadOnly app As UI.Application = StartTests.Connect()
    Private ReadOnly folder As String = Path.GetTempPath()

    ''' <summary>All controls of a window, nested ones included.</summary>
    Private Shared Function Controls(c As Control) As IEnumerable(Of Control)
        Return {c}.Concat(c.Controls.Cast(Of Control).SelectMany(Function(child) Controls(child)))
    End Function

    ''' <summary>What the user does in the next dialog that opens (found from a timer of the dialog's own loop).</summary>
    Private Shared Sub UserDoes(action As Action(Of Form))
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   Dim dialog = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(w) Controls(w).OfType(Of Button).Any(Function(b) b.Text = "Cancel"))
                                   If dialog Is Nothing Then Return
                                   timer.Stop()
                                   action(dialog)
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>The user types the text into the focused box and presses the button.</summary>
    Friend Shared Sub UserTypes(text As String, button As String)
        UserDoes(Sub(dialog)
                     Controls(dialog).First(Function(c) c.Focused).Text = text
                     Controls(dialog).OfType(Of Button).First(Function(b) b.Text = button).PerformClick()
                 End Sub)
    End Sub

    <Fact>
    Public Sub J52_files_and_folders_chosen_in_the_dialogs_are_returned()
        Dim first = Path.Combine(folder, "ixl-j52-a.txt"), second = Path.Combine(folder, "ixl-j52-b.txt")
        File.WriteAllText(first, "a")
        File.WriteAllText(second, "b")
        UserTypes(first, "Open")
        Assert.Equal(first, B1.Dialog_Open_File("Text|*.txt", folder))
        UserTypes("""ixl-j52-a.txt"" ""ixl-j52-b.txt""", "Open")
        Assert.Equal({first, second}, B1.Dialog_Open_Files("Text|*.txt").OrderBy(Function(n) n))
        UserTypes(Path.Combine(folder, "ixl-j52-new.txt"), "Save")
        Assert.Equal(Path.Combine(folder, "ixl-j52-new.txt"), B1.Dialog_Save_File())
        UserDoes(Sub(dialog) Controls(dialog).OfType(Of Button).First(Function(b) b.Text = "Cancel").PerformClick())
        Assert.Null(B1.Dialog_Open_File())
        UserDoes(Sub(dialog)
                     Dim tree = Controls(dialog).OfType(Of TreeView).First()
                     tree.SelectedNode = tree.Nodes(0).Nodes.Cast(Of TreeNode).First(Function(n) n.Text = "Personal")
                     Controls(dialog).OfType(Of Button).First(Function(b) b.Text = "OK").PerformClick()
                 End Sub)
        Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.Personal), B1.Dialog_Open_Directory())
    End Sub

    <Fact>
    Public Sub J52_wallpaper_is_saved_in_the_cultures_image_folder_and_shown_on_the_desktop()
        B1.setCulture(New CultureInfo("he-IL"))
        B1.Wallpaper_Set(New Drawing.Bitmap(8, 8), "tst_wallpaper")
        Dim shown = app.Desktop.WallPaper
        Assert.EndsWith("/he-IL/images/tst_wallpaper.bmp", shown)
        Assert.True(File.Exists(shown))
        File.Delete(shown)
        B1.Wallpaper_Set()
        Assert.Equal("", app.Desktop.WallPaper)
    End Sub
End Class
