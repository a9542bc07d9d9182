Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' xUnit creates a new instance for each test, so the constructor rewrites the language files
''' before every test.
''' </summary>
Public Class LanguTest
    ''' <summary>
    ''' Writes the language files beside the test program, where ClLangu looks for them.
    ''' </summary>
    Public Sub New()
        ' Tab-separated rows of key and text. The test expects the **** entry for Later to be
        ' passed over in favour of the English text. The third column, Okay, is matched when Okay
        ' is the given fallback text.
        WriteLangu("Fr", "Hello" & vbTab & "Bonjour", "Later" & vbTab & "****", "Ok" & vbTab & "D'accord" & vbTab & "Okay")
        ' Form keys join form name, control name and a suffix: Text, Tip, Box plus item index for
        ' combo items, the header text for list columns, and the column name for grid columns. In
        ' Lines a single slash becomes a line break and a double slash a plain slash.
        WriteLangu("En", "Hello" & vbTab & "Hello", "Later" & vbTab & "Later", "BtnOk" & vbTab & "OK", "Lines" & vbTab & "Save/as//copy",
                   "FrmTText" & vbTab & "Test form", "FrmTBtnOkText" & vbTab & "OK", "FrmTBtnOkTip" & vbTab & "Confirm",
                   "FrmTMnuFileText" & vbTab & "File", "FrmTMnuOpenText" & vbTab & "Open", "FrmTMnuOpenTip" & vbTab & "Open a file",
                   "FrmTTsbNewText" & vbTab & "New", "FrmTTsbNewTip" & vbTab & "New file", "FrmTCbxUnitBox0" & vbTab & "Metre",
                   "FrmTLvFilesGroesse" & vbTab & "Size", "FrmTDgvDataColA" & vbTab & "Amount", "FrmTDgvDataColATip" & vbTab & "The amount",
                   "FrmTCmiCopyText" & vbTab & "Copy", "FrmTLblKeepText" & vbTab & "Changed")
        WriteLangu("De", "OnlyHome" & vbTab & "Nur daheim")
        ' No Pt file exists, so asking for Portuguese must fall back to English.
        If File.Exists(LanguFile("Pt")) Then File.Delete(LanguFile("Pt"))
    End Sub

    Private Shared Function LanguFile(ByVal lang As String) As String
        ' ClLangu reads its files from the program's folder, so they are written there.
        Return Path.Combine(Application.StartupPath, "Langu" & lang & ".csv")
    End Function

    Private Shared Sub WriteLangu(ByVal lang As String, ByVal ParamArray lines() As String)
        File.WriteAllLines(LanguFile(lang), lines)
    End Sub

    <Fact>
    Public Sub TextFallsBackFromForeignToEnglishToHomeToControlToKey()
        ' French is requested with German as home. Lookup order: the French file, then the
        ' English, then the German, then the given text, and last the key itself.
        Dim lg As New ClLangu(ClLangu.Language.fr, ClLangu.Language.de)
        Assert.Equal("Fr", lg.GetLang)
        Assert.Equal("Bonjour", lg.Text("Hello"))
        Assert.Equal("Later", lg.Text("Later"))
        Assert.Equal("Nur daheim", lg.Text("OnlyHome"))
        Assert.Equal("Weiter", lg.Text("Nowhere", "Weiter"))
        ' No key matches here, so the given text Okay is found in the French file's third column,
        ' and its French text is returned.
        Assert.Equal("D'accord", lg.Text("Nowhere", "Okay"))
        ' Hyphens, spaces and dots are removed before lookup. "Btn Ok." finds BtnOk, and a key
        ' found nowhere comes back cleaned.
        Assert.Equal("Nowhere", lg.Text("No-where."))
        Assert.Equal("OK", lg.Text("Btn Ok."))
        Assert.Equal("Save" & vbNewLine & "as/copy", lg.Text("Lines"))
    End Sub

    <Fact>
    Public Sub GetLangTellsTheLanguageAfterAFallback()
        Dim lg As New ClLangu(ClLangu.Language.pt, ClLangu.Language.de)
        Assert.Equal("En", lg.GetLang)
        Assert.Equal("Hello", lg.Text("Hello"))
        Assert.Equal("Nur daheim", lg.Text("OnlyHome"))
    End Sub

    ''' <summary>
    ''' German texts play the home language. LblKeep's $notrans tag must keep it unchanged even
    ''' though the English file has FrmTLblKeepText.
    ''' </summary>
    Private Shared Function TestForm(ByVal tip As ToolTip) As Form
        Dim frm As New Form With {.Name = "FrmT", .Text = "Testformular"}
        Dim btn As New Button With {.Name = "BtnOk", .Text = "Bestätigen", .Tag = 1}
        tip.SetToolTip(btn, "Bestätigen Sie")
        Dim keep As New Label With {.Name = "LblKeep", .Text = "Bleibt", .Tag = "$notrans"}
        Dim menu As New MenuStrip With {.Name = "MsMain"}
        Dim mnuFile As New ToolStripMenuItem("Datei") With {.Name = "MnuFile"}
        mnuFile.DropDownItems.Add(New ToolStripMenuItem("Öffnen") With {.Name = "MnuOpen", .ToolTipText = "Eine Datei öffnen"})
        menu.Items.Add(mnuFile)
        Dim tools As New ToolStrip With {.Name = "TsMain"}
        tools.Items.Add(New ToolStripButton("Neu") With {.Name = "TsbNew", .ToolTipText = "Neue Datei"})
        Dim cbx As New ComboBox With {.Name = "CbxUnit"}
        cbx.Items.Add("Meter")
        Dim lv As New ListView With {.Name = "LvFiles"}
        lv.Columns.Add("Groesse")
        Dim dgv As New DataGridView With {.Name = "DgvData"}
        dgv.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "ColA", .HeaderText = "Betrag", .ToolTipText = "Der Betrag"})
        Dim cms As New ContextMenuStrip
        cms.Items.Add(New ToolStripMenuItem("Kopieren") With {.Name = "CmiCopy"})
        lv.ContextMenuStrip = cms
        frm.Controls.AddRange(New Control() {btn, keep, menu, tools, cbx, lv, dgv})
        Return frm
    End Function

    ''' <summary>
    ''' Reaches the form title, buttons and their tips, nested menu items, tool strip buttons, combo
    ''' items, list headers, a context menu hung on a list, and grid headers with their tips.
    ''' </summary>
    <Fact>
    Public Sub UiTranslateTranslatesEveryPartOfAForm()
        Dim tip As New ToolTip
        Dim frm As Form = TestForm(tip)
        Call New ClLangu(ClLangu.Language.en, ClLangu.Language.de).UiTranslate(frm, tip)
        Assert.Equal("Test form", frm.Text)
        Assert.Equal("OK", frm.Controls("BtnOk").Text)
        Assert.Equal("Confirm", tip.GetToolTip(frm.Controls("BtnOk")))
        Assert.Equal("Bleibt", frm.Controls("LblKeep").Text)
        Dim mnuFile As ToolStripMenuItem = DirectCast(DirectCast(frm.Controls("MsMain"), MenuStrip).Items(0), ToolStripMenuItem)
        Assert.Equal("File", mnuFile.Text)
        Assert.Equal("Open", mnuFile.DropDownItems(0).Text)
        Assert.Equal("Open a file", mnuFile.DropDownItems(0).ToolTipText)
        Dim tsb As ToolStripItem = DirectCast(frm.Controls("TsMain"), ToolStrip).Items(0)
        Assert.Equal("New", tsb.Text)
        Assert.Equal("New file", tsb.ToolTipText)
        Assert.Equal("Metre", DirectCast(frm.Controls("CbxUnit"), ComboBox).Items(0))
        Dim lv As ListView = DirectCast(frm.Controls("LvFiles"), ListView)
        Assert.Equal("Size", lv.Columns(0).Text)
        Assert.Equal("Copy", lv.ContextMenuStrip.Items(0).Text)
        Dim col As DataGridViewColumn = DirectCast(frm.Controls("DgvData"), DataGridView).Columns(0)
        Assert.Equal("Amount", col.HeaderText)
        Assert.Equal("The amount", col.ToolTipText)
    End Sub

    <Fact>
    Public Sub UiTranslateWithoutTooltipLeavesTooltipsAndHomeLanguageAlone()
        Dim tip As New ToolTip
        Dim frm As Form = TestForm(tip)
        ' Called without a ToolTip, so the button's tip must stay German.
        Call New ClLangu(ClLangu.Language.en, ClLangu.Language.de).UiTranslate(frm)
        Assert.Equal("OK", frm.Controls("BtnOk").Text)
        Assert.Equal("Bestätigen Sie", tip.GetToolTip(frm.Controls("BtnOk")))
        frm = TestForm(tip)
        ' With the home language chosen, the button keeps its German text although the English
        ' file has BtnOk.
        Call New ClLangu(ClLangu.Language.de, ClLangu.Language.de).UiTranslate(frm, tip)
        Assert.Equal("Bestätigen", frm.Controls("BtnOk").Text)
    End Sub

    <Fact>
    Public Sub UiTranslateLeavesBoundAndObjectComboBoxItems()
        Dim frm As New Form With {.Name = "FrmT"}
        Dim bound As New ComboBox With {.Name = "CbxUnit", .DataSource = New List(Of String) From {"Meter"}}
        Dim objects As New ComboBox With {.Name = "CbxObjects"}
        objects.Items.Add(New Version(1, 2))
        frm.Controls.AddRange(New Control() {bound, objects})
        ' A BindingContext is set so the DataSource fills Items without the form being shown.
        ' Bound items and non-string items must stay as they are.
        frm.BindingContext = New BindingContext
        Call New ClLangu(ClLangu.Language.en, ClLangu.Language.de).UiTranslate(frm)
        Assert.Equal("Meter", bound.Items(0))
        Assert.Equal(New Version(1, 2), objects.Items(0))
    End Sub

    <Fact>
    Public Sub SetFontReachesGridsToolStripsAndContextMenus()
        Dim tip As New ToolTip
        Dim frm As Form = TestForm(tip)
        Dim dgv As DataGridView = DirectCast(frm.Controls("DgvData"), DataGridView)
        dgv.Rows.Add("1")
        Dim cms As ContextMenuStrip = DirectCast(frm.Controls("LvFiles"), ListView).ContextMenuStrip
        Dim box As New ToolStripTextBox, subBox As New ToolStripTextBox
        cms.Items.Add(box)
        DirectCast(cms.Items(0), ToolStripMenuItem).DropDownItems.Add(subBox)
        Dim fo As New Font(FontFamily.GenericSansSerif, 20)
        ' The same Font instance must reach items nested in context menus. Grid rows, the template
        ' and existing ones alike, must grow to the font height plus 5.
        Assert.True(New ClLangu(ClLangu.Language.en, ClLangu.Language.de).SetFont(frm, fo))
        Assert.Same(fo, box.Font)
        Assert.Same(fo, subBox.Font)
        Assert.Same(fo, frm.Controls("BtnOk").Font)
        Assert.Equal(fo.Height + 5, dgv.RowTemplate.Height)
        Assert.Equal(fo.Height + 5, dgv.Rows(0).Height)
        Assert.Same(fo, DirectCast(frm.Controls("TsMain"), ToolStrip).Items(0).Font)
        Assert.Same(fo, DirectCast(frm.Controls("LvFiles"), ListView).ContextMenuStrip.Items(0).Font)
    End Sub
End Class
