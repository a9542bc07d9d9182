Imports System.IO
Imports System.Windows.Forms
Imports CalvaNia

''' <summary>
''' The library's one short example: a host program's part and no more. It lists the files of the
''' folder given as the first argument; its German texts are translated from LanguEn.csv.
''' </summary>
Public Class FrmMain
    Inherits Form
    ''' <summary>
    ''' Handed to UiTranslate in OnLoad, so the folder label's tip is translated along with the
    ''' texts.
    ''' </summary>
    Private ReadOnly Tip As New ToolTip
    ''' <summary>
    ''' Controls carry a Name because translations and saved layouts are looked up by form and
    ''' control name, as the keys in LanguTest (FrmTBtnOkText) and the layout tests show.
    ''' </summary>
    Private ReadOnly LblFolder As New Label With {.Name = "LblFolder", .Dock = DockStyle.Top}
    Private ReadOnly LvFiles As New ListView With {.Name = "LvFiles", .View = View.Details, .Dock = DockStyle.Fill, .FullRowSelect = True}
    Private ReadOnly Ui As New ClUiModify
    Private ReadOnly FileEdit As New ClFileEdit
    Private ReadOnly Folder As String

    ''' <summary>
    ''' A relative first argument is made absolute here, so the Path.Combine in SelectedFile yields
    ''' a full path. From C:\work, the argument pics becomes C:\work\pics. With no argument, the
    ''' current directory is listed.
    ''' </summary>
    Public Shared Sub Main(ByVal args As String())
        Application.Run(New FrmMain(If(args.Length > 0, Path.GetFullPath(args(0)), Environment.CurrentDirectory)))
    End Sub

    Public Sub New(ByVal folder As String)
        Me.Folder = folder
        Name = "FrmMain"
        Text = "CalvaNia Beispiel"
        LvFiles.Columns.Add("Name", 200)
        LvFiles.Columns.Add("Größe", 80)
        Dim menu As New MenuStrip With {.Name = "MsMain"}
        Dim mnuFile As New ToolStripMenuItem("Datei") With {.Name = "MnuFile"}
        ' SelectedFile is read when the item is clicked, not when the menu is built, so each click
        ' uses the current selection.
        mnuFile.DropDownItems.Add(New ToolStripMenuItem("Rechts drehen", Nothing, Sub() FileEdit.RotateImg(SelectedFile, True)) With {.Name = "MnuRotate", .ToolTipText = "Dreht das gewählte Bild nach rechts"})
        mnuFile.DropDownItems.Add(New ToolStripMenuItem("In den Papierkorb", Nothing, Sub()
                                                                                          FileEdit.DeleteFilesToRecycleBin(New ArrayList({SelectedFile}), False)
                                                                                          ' Reloads the list so the removed file disappears
                                                                                          ' from it.
                                                                                          ListFiles()
                                                                                      End Sub) With {.Name = "MnuDelete"})
        ' VB needs Call to start a statement with a New expression, and each click gets a fresh
        ' ClUpdateCheck.
        mnuFile.DropDownItems.Add(New ToolStripMenuItem("Nach Updates suchen", Nothing, Sub() Call New ClUpdateCheck().UpdateCheck(True)) With {.Name = "MnuUpdate"})
        menu.Items.Add(mnuFile)
        Tip.SetToolTip(LblFolder, "Der gezeigte Ordner")
        ' Docking runs from the last control in the collection backwards. The menu takes the top
        ' edge first, the label docks below it and the list fills the rest.
        Controls.AddRange(New Control() {LvFiles, LblFolder, menu})
        MainMenuStrip = menu
    End Sub

    Private ReadOnly Property SelectedFile() As String
        Get
            If LvFiles.SelectedItems.Count = 0 Then Return String.Empty
            Return Path.Combine(Folder, LvFiles.SelectedItems(0).Text)
        End Get
    End Property

    Private Sub ListFiles()
        LvFiles.Items.Clear()
        For Each file As FileInfo In New DirectoryInfo(Folder).GetFiles()
            LvFiles.Items.Add(file.Name).SubItems.Add(file.Length.ToString)
        Next
    End Sub

    ''' <summary>
    ''' Layouts are restored and the form is translated before the label is set, so the shortened
    ''' path is what stays on the label. ShortName drops leading folders; in FileEditTest,
    ''' C:\a\bbbbbbbb\cccccccc\file.txt at 20 becomes ...\file.txt. MyBase.OnLoad runs last so Load
    ''' handlers see the finished form.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Ui.FormLayoutFromSettings(Me)
        Ui.ListViewLayoutFromSettings(LvFiles)
        Call New ClLangu().UiTranslate(Me, Tip)
        LblFolder.Text = FileEdit.ShortName(Folder, 40)
        ListFiles()
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' Writes the layouts that the FromSettings calls in OnLoad read back on the next start.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        Ui.FormLayout2Settings(Me)
        Ui.ListViewLayout2Settings(LvFiles)
        MyBase.OnFormClosing(e)
    End Sub
End Class
