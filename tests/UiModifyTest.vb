Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.FileIO
Imports Xunit

''' <summary>
''' The constructor rewrites the settings file for each test instance, so the tests start from the
''' same content.
''' </summary>
Public Class UiModifyTest
    ''' <summary>
    ''' Where ClUiModify keeps its settings. Each test starts from the line given here, so nothing
    ''' that an earlier run left there counts.
    ''' </summary>
    Private Shared ReadOnly SettingsFile As String = Path.Combine(Path.GetDirectoryName(SpecialDirectories.CurrentUserApplicationData), "UiSettings.txt")

    Public Sub New()
        ' WriteAllText replaces the whole file. FrmMin's entry is read below, and its window state
        ' must come back Normal.
        File.WriteAllText(SettingsFile, "FrmMin" & vbTab & "300;200;10;20;1" & vbNewLine)
    End Sub

    Private Shared Function NewListView() As ListView
        ' Three 60-pixel columns (180 in all) in a 200-pixel-wide list, so no horizontal scroll
        ' bar until a column grows.
        Dim lv As New ListView With {.Name = "LvFiles", .View = View.Details, .Width = 200}
        For Each name As String In {"A", "B", "C"}
            lv.Columns.Add(name, 60)
        Next
        Return lv
    End Function

    <Fact>
    Public Sub ListViewLayoutComesBackWithWidthsHiddenColumnAndOrder()
        ' Saved: widths 100, 0, 60, with C moved to the front, so the display indexes become 1, 2,
        ' 0. The width-0 column must come back hidden. A second save under "V2" must not disturb
        ' the plain entry, which still gives 100.
        Dim lv As ListView = NewListView()
        lv.Columns(0).Width = 100
        lv.Columns(1).Width = 0
        lv.Columns(2).DisplayIndex = 0
        Call New ClUiModify().ListViewLayout2Settings(lv)
        lv.Columns(0).Width = 80
        Call New ClUiModify().ListViewLayout2Settings(lv, "V2")
        Dim back As ListView = NewListView()
        Call New ClUiModify().ListViewLayoutFromSettings(back)
        Assert.Equal({100, 0, 60}, {back.Columns(0).Width, back.Columns(1).Width, back.Columns(2).Width})
        Assert.Equal({1, 2, 0}, {back.Columns(0).DisplayIndex, back.Columns(1).DisplayIndex, back.Columns(2).DisplayIndex})
        Call New ClUiModify().ListViewLayoutFromSettings(back, "V2")
        Assert.Equal(80, back.Columns(0).Width)
    End Sub

    <Fact>
    Public Sub ListViewColumnShowBringsBackTheWidthBeforeHide()
        Dim lv As ListView = NewListView()
        lv.Columns(1).Width = 90
        Dim ui As New ClUiModify
        ' Both calls go through the same instance, and Show must return the 90 the column had
        ' before Hide.
        ui.ListViewColumnHide(lv, 1)
        Assert.Equal(0, lv.Columns(1).Width)
        ui.ListViewColumnShow(lv, 1)
        Assert.Equal(90, lv.Columns(1).Width)
    End Sub

    Private Shared Function NewGrid() As DataGridView
        Dim dgv As New DataGridView With {.Name = "DgvData"}
        For Each name As String In {"A", "B", "C"}
            dgv.Columns.Add(name, name)
            dgv.Columns(name).Width = 60
        Next
        Return dgv
    End Function

    <Fact>
    Public Sub DataGridViewLayoutComesBackWithWidths()
        Dim dgv As DataGridView = NewGrid()
        dgv.Columns(0).Width = 100
        ' Only the widths are saved and read back here.
        Call New ClUiModify().DataGridViewLayout2Settings(dgv)
        Dim back As DataGridView = NewGrid()
        Call New ClUiModify().DataGridViewLayoutFromSettings(back)
        Assert.Equal({100, 60, 60}, {back.Columns(0).Width, back.Columns(1).Width, back.Columns(2).Width})
        ' Mono's grid renumbers its display indexes by itself (README), so the order is not checked here.
    End Sub

    <Fact>
    Public Sub FormLayoutKeepsBoundsAndState()
        ' The first save is 300x200 at (10, 20). The second is made while maximized with size
        ' 500x400, yet the restored size is still 300x200. StartPosition must be Manual so the
        ' saved location takes effect. A form with no entry must keep WindowsDefaultLocation.
        Dim frm As New Form With {.Name = "FrmMain", .Size = New Size(300, 200), .Location = New Point(10, 20)}
        Call New ClUiModify().FormLayout2Settings(frm)
        frm.Size = New Size(500, 400)
        frm.WindowState = FormWindowState.Maximized
        Call New ClUiModify().FormLayout2Settings(frm)
        Dim back As New Form With {.Name = "FrmMain"}
        Call New ClUiModify().FormLayoutFromSettings(back)
        Assert.Equal(New Size(300, 200), back.Size)
        Assert.Equal(New Point(10, 20), back.Location)
        Assert.Equal(FormStartPosition.Manual, back.StartPosition)
        Assert.Equal(FormWindowState.Maximized, back.WindowState)
        Dim min As New Form With {.Name = "FrmMin"}
        Call New ClUiModify().FormLayoutFromSettings(min)
        Assert.Equal(FormWindowState.Normal, min.WindowState)
        Dim none As New Form With {.Name = "FrmNone"}
        Call New ClUiModify().FormLayoutFromSettings(none)
        Assert.Equal(FormStartPosition.WindowsDefaultLocation, none.StartPosition)
    End Sub

    Private Shared Function NewTabControl(ByVal ParamArray pages() As String) As TabControl
        Dim tc As New TabControl With {.Name = "TcMain"}
        For Each name As String In pages
            tc.TabPages.Add(name, name)
        Next
        Return tc
    End Function

    <Fact>
    Public Sub TabControlGetsBackItsPagesInOrderAndTheSelectedPage()
        ' The saved order is A, D, B with B (index 2) selected. TabD is in a second control;
        ' FromSettings must move it into tc1 between the others, select TabB and return tc1.
        Dim tc As TabControl = NewTabControl("TabA", "TabD", "TabB")
        tc.SelectedIndex = 2
        Call New ClUiModify().TabControl2Settings(tc)
        Dim tc1 As TabControl = NewTabControl("TabA", "TabB")
        Dim tc2 As TabControl = NewTabControl("TabD")
        Assert.Same(tc1, New ClUiModify().TabcontrolFromSettings(tc1, tc2))
        Assert.Equal({"TabA", "TabD", "TabB"}, tc1.TabPages.Cast(Of TabPage).Select(Function(p) p.Name).ToArray)
        Assert.Equal("TabB", tc1.SelectedTab.Name)
    End Sub

    <Fact>
    Public Sub ScrollBarChecksFollowColumnsAndItems()
        Dim ui As New ClUiModify
        Dim lv As ListView = NewListView()
        lv.Height = 100
        ' Column widths 60+60+60 fit in 200; widening A to 150 makes 270, so the horizontal bar
        ' must appear.
        Assert.False(ui.ListviewHScrollbarVisible(lv))
        Assert.False(ui.ListviewVScrollbarVisible(lv))
        lv.Columns(0).Width = 150
        Assert.True(ui.ListviewHScrollbarVisible(lv))
        Using frm As New Form
            frm.Controls.Add(lv)
            ' The list is shown on a form so its items get laid out. One item fits in 100 pixels,
            ' and twenty overflow.
            frm.Show()
            lv.Items.Add("1")
            Assert.False(ui.ListviewVScrollbarVisible(lv))
            For i As Integer = 2 To 20
                lv.Items.Add(i.ToString)
            Next
            Assert.True(ui.ListviewVScrollbarVisible(lv))
        End Using
    End Sub
End Class
