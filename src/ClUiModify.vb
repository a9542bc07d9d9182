' Saves and restores the visible layout of Windows Forms controls as key/value text entries:
' ListView and DataGridView column widths, visibility and order; form size, position and window
' state; and tab page order and selection. The constructor loads the entries from a tab-separated
' file into the UiSettings list. Each ...2Settings method turns a control's current state into a
' string and passes it to UiSettingSet, which updates the list and rewrites the whole file. Each
' ...FromSettings method fetches a string with UiSettingGet and applies it. Column layouts go
' through GetViewSettings and SetViewSettings as "widths/visible/order", each part a ";"-list, and
' the file is read only at construction.
Imports System
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.FileIO
Imports System.Collections
Imports System.Drawing

Public Class ClUiModify
    ''' <summary>
    ''' Holds UiSettingLine entries in file order. UiSettingGet and UiSettingSet both act on the
    ''' first entry with a matching key, so a duplicate key read from the file is kept but never
    ''' read or changed.
    ''' </summary>
    Private UiSettings As ArrayList = New ArrayList()
    Sub New()
        UiSettingsRead()
    End Sub
    ''' <summary>
    ''' version is appended to lv.Name to form the key, so one ListView can keep several separate
    ''' layouts.
    ''' </summary>
    Public Sub ListViewLayoutFromSettings(ByVal lv As ListView, Optional ByVal version As String = "")
        Dim columnLayouts As ColumnLayouts, DisplayOrder() As String, Vis As String

        columnLayouts = GetViewSettings(lv.Name & version)

        Dim temp As String = columnLayouts.Widths
        Vis = columnLayouts.Visible
        DisplayOrder = columnLayouts.Displayorder.Split(New Char() {";"c})
        ' With no stored widths, every width is left as it is. Otherwise the loop stops at
        ' whichever list is shorter, so extra columns keep their width.
        If Not (temp = String.Empty) Then
            Dim values() As String
            values = temp.Split(New Char() {";"c})
            Dim i As Integer
            For i = 0 To Math.Min(lv.Columns.Count - 1, values.Length - 1)
                ' Mid returns an empty string past the end of the visibility pattern, so a column
                ' with a stored width but no flag counts as visible. A "0" forces width 0, and a
                ' stored width of 0 or a non-numeric one leaves the current width.
                If Mid(Vis, 1 + i, 1) = "1" Or Mid(Vis, 1 + i, 1) = String.Empty Then
                    If Val(values(i)) > 0 Then lv.Columns(i).Width = Val(values(i))
                Else
                    lv.Columns(i).Width = 0
                End If
            Next i
        End If

        'set display order
        If DisplayOrder.Length > 0 Then
            ' Positions are filled from left to right: for each display position i, the first
            ' column whose stored value is i gets that index. Each later assignment moves only
            ' columns at or after i, so earlier positions stay put. Example: "2;0;1;" puts column
            ' 1 first, then column 2, then column 0. The empty element after the final ";" reads
            ' as 0, but it is the last one, so the real 0 is found first.
            For i As Integer = 0 To DisplayOrder.Length - 1
                For index As Integer = 0 To DisplayOrder.Length - 1
                    If Val(DisplayOrder(index)) = i Then
                        ' Stored entries for columns the ListView does not have are skipped, and
                        ' the search for position i goes on.
                        If index < lv.Columns.Count Then
                            lv.Columns(index).DisplayIndex = Val(DisplayOrder(index))
                            Exit For
                        End If
                    End If
                Next
            Next
        End If
    End Sub
    ''' <summary>
    ''' Holds the three "/"-separated parts of a column layout setting. Each part is a ";"-separated
    ''' list with one entry per column.
    ''' </summary>
    Private Structure ColumnLayouts
        Public Widths As String
        Public Visible As String
        Public Displayorder As String
    End Structure

    ''' <summary>
    ''' Each part is read in its own Try, so a setting with fewer parts leaves the rest empty. An
    ''' absent key splits into one empty part, which leaves all three empty.
    ''' </summary>
    Private Function GetViewSettings(ByVal name As String) As ColumnLayouts
        Dim ColumnLayout As New ColumnLayouts()

        ColumnLayout.Widths = String.Empty
        ColumnLayout.Visible = String.Empty
        ColumnLayout.Displayorder = String.Empty
        Dim txt As String
        txt = UiSettingGet(name & "Layout")
        Dim strings() As String

        strings = txt.Split(New Char() {"/"c})
        Try
            ColumnLayout.Widths = strings(0)
        Catch ex As Exception

        End Try
        Try
            ColumnLayout.Visible = strings(1)
        Catch ex As Exception

        End Try
        Try
            ColumnLayout.Displayorder = strings(2)
        Catch ex As Exception

        End Try

        Return ColumnLayout
    End Function

    ''' <summary>
    ''' Goes through UiSettingSet, so every call rewrites the settings file.
    ''' </summary>
    Private Sub SetViewSettings(ByVal name As String, ByVal settings As ColumnLayouts)
        UiSettingSet(name & "Layout", settings.Widths & "/" & settings.Visible & "/" & settings.Displayorder)

    End Sub

    Public Sub ListViewLayout2Settings(ByVal lv As ListView, Optional ByVal version As String = "")

        Try
            Dim ColumnLayout As ColumnLayouts, widths() As String, i As Integer, VisiblePattern As String, j As Integer, k As Integer, DisplayOrder As String

            ColumnLayout = GetViewSettings(lv.Name & version)
            Dim temp As String = ColumnLayout.Widths

            'read the stored widths
            Dim values() As String
            values = temp.Split(New Char() {";"c})

            ' The new width list always has one entry per current column. Columns without a stored
            ' width start at "60".
            ReDim widths(lv.Columns.Count - 1)
            'make sure all widths are in widths array
            For i = 0 To widths.Length - 1
                If i > (values.Length - 1) OrElse values(i) Is Nothing Then
                    widths(i) = "60"
                Else
                    widths(i) = values(i)
                End If
            Next

            VisiblePattern = String.Empty
            temp = String.Empty

            'set the current columns width
            For j = 0 To lv.Columns.Count - 1
                ' A column of width 0 counts as hidden: its flag becomes "0" but its previously
                ' stored width stays in the list, which is what ListViewColumnShow restores.
                ' Example: stored "100;80;40;" with current widths 120, 0, 50 gives "120;80;50;"
                ' and pattern "101".
                If lv.Columns(j).Width > 0 Then
                    widths(j) = lv.Columns(j).Width
                    VisiblePattern &= "1"
                Else
                    VisiblePattern &= "0"
                End If
                ' Every entry ends with ";", so splitting the saved list yields a trailing empty
                ' element.
                temp &= widths(j).ToString & ";"
            Next

            DisplayOrder = String.Empty
            For k = 0 To lv.Columns.Count - 1
                ' DisplayIndex is saved in column order; ListViewLayoutFromSettings searches these
                ' values by target position.
                DisplayOrder &= lv.Columns(k).DisplayIndex.ToString & ";"
            Next

            ColumnLayout.Widths = temp
            ColumnLayout.Visible = VisiblePattern
            ColumnLayout.Displayorder = DisplayOrder
            SetViewSettings(lv.Name & version, ColumnLayout)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' The first save records the column's current width. After the width is set to 0, the second
    ''' save keeps that width in the list and only flips the flag to "0". Both saves use the key
    ''' without a version suffix.
    ''' </summary>
    Public Sub ListViewColumnHide(ByVal lv As ListView, ByVal col As Integer)

        ListViewLayout2Settings(lv)
        lv.Columns(col).Width = 0
        ListViewLayout2Settings(lv)
    End Sub

    ''' <summary>
    ''' Sets col to the width stored under the key without version, then saves so the flag reflects
    ''' it. A stored 0 keeps the column hidden; a col beyond the stored list keeps its current
    ''' width.
    ''' </summary>
    Public Sub ListViewColumnShow(ByVal lv As ListView, ByVal col As Integer)
        Dim widthstring As String, visiblestring As String

        Dim ColumnLayout As ColumnLayouts = GetViewSettings(lv.Name)

        widthstring = ColumnLayout.Widths
        visiblestring = ColumnLayout.Visible

        If Not (widthstring = String.Empty) Then
            Dim values() As String
            values = widthstring.Split(New Char() {";"c})

            If col < values.Length Then
                lv.Columns(col).Width = Val(values(col))
            End If
        End If
        ListViewLayout2Settings(lv)

    End Sub

    ''' <summary>
    ''' Uses the same encoding as ListViewLayout2Settings, keyed by dgv.Name alone.
    ''' </summary>
    Public Sub DataGridViewLayout2Settings(ByVal dgv As DataGridView)

        Try
            Dim ColumnLayout As ColumnLayouts, widths() As String, i As Integer, visiblepattern As String, j As Integer, k As Integer, DisplayOrder As String
            ColumnLayout = GetViewSettings(dgv.Name)

            Dim temp As String = ColumnLayout.Widths
            Dim values() As String
            values = temp.Split(New Char() {";"c})

            ReDim widths(dgv.Columns.Count - 1)

            For i = 0 To widths.Length - 1
                If i > (values.Length - 1) OrElse values(i) Is Nothing Then
                    widths(i) = "60"
                Else
                    widths(i) = values(i)

                End If
            Next

            visiblepattern = String.Empty
            temp = String.Empty

            For j = 0 To dgv.Columns.Count - 1
                If dgv.Columns(j).Width > 0 Then
                    widths(j) = dgv.Columns(j).Width
                    visiblepattern &= "1"
                Else
                    visiblepattern &= "0"
                End If
                temp &= widths(j).ToString & ";"
            Next

            DisplayOrder = String.Empty
            For k = 0 To dgv.Columns.Count - 1
                DisplayOrder &= dgv.Columns(k).DisplayIndex.ToString & ";"
            Next

            ColumnLayout.Widths = temp
            ColumnLayout.Visible = visiblepattern
            ColumnLayout.Displayorder = DisplayOrder
            SetViewSettings(dgv.Name, ColumnLayout)

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Widths and visibility are applied as in ListViewLayoutFromSettings; only the display order
    ''' step differs.
    ''' </summary>
    Public Sub DataGridViewLayoutFromSettings(ByVal dgv As DataGridView)
        Dim columnLayouts As ColumnLayouts, DisplayOrder() As String, Vis As String

        columnLayouts = GetViewSettings(dgv.Name)

        Dim temp As String = columnLayouts.Widths
        Vis = columnLayouts.Visible
        DisplayOrder = columnLayouts.Displayorder.Split(New Char() {";"c})
        If Not (temp = String.Empty) Then
            Dim values() As String
            values = temp.Split(New Char() {";"c})
            Dim i As Integer
            For i = 0 To Math.Min(dgv.Columns.Count - 1, values.Length - 1)
                If Mid(Vis, 1 + i, 1) = "1" Or Mid(Vis, 1 + i, 1) = String.Empty Then
                    If Val(values(i)) > 0 Then dgv.Columns(i).Width = Val(values(i))
                Else
                    dgv.Columns(i).Width = 0
                End If
            Next i
        End If

        'set display order
        If DisplayOrder.Length > 0 Then
            ' Each column gets its stored index directly, in column order. A missing or empty
            ' entry, such as the one after the trailing ";", gives the column its own position.
            ' Each assignment has its own Try, so a rejected index skips only that column.
            ' Example: "2;0;1;" on four columns sets 2, 0, 1, then 3.
            For i As Integer = 0 To dgv.Columns.Count - 1
                Try

                    If i <= DisplayOrder.Length - 1 AndAlso DisplayOrder(i) <> String.Empty Then
                        dgv.Columns(i).DisplayIndex = Val(DisplayOrder(i))
                    Else
                        dgv.Columns(i).DisplayIndex = i
                    End If
                Catch ex As Exception

                End Try
            Next
        End If

    End Sub

    Private Function LayoutName(ByVal frm As Form) As String
        Return frm.Name & "Layout"
    End Function

    ''' <summary>
    ''' Reads "width;height;left;top;state" as written by FormLayout2Settings.
    ''' </summary>
    Public Sub FormLayoutFromSettings(ByVal frm As Form)
        Dim v() As String, Left As Integer, top As Integer, Width As Integer, Height As Integer, State As Integer, Values As String

        Values = UiSettingGet(LayoutName(frm))
        v = Values.Split(New Char() {";"c})

        ' No saved value splits into one element, so the form opens where Windows places it, in
        ' Normal state. A value with two to four fields is replaced by five empty ones, which Val
        ' reads as 0: the size falls to MinimumSize, the location to 0,0 and the state to Normal.
        If v.Length < 2 Then
            frm.StartPosition = FormStartPosition.WindowsDefaultLocation
            frm.WindowState = FormWindowState.Normal
            Return
        Else
            If v.Length < 5 Then
                v = ";;;;".Split(New Char() {";"c})
            End If
        End If
        ' Size is raised to at least the form's minimum size, and a location left of or above the
        ' origin becomes 0.
        Width = Math.Max(frm.MinimumSize.Width, Val(v(0)))
        Height = Math.Max(frm.MinimumSize.Height, Val(v(1)))
        Left = Math.Max(0, Val(v(2)))
        top = Math.Max(0, Val(v(3)))
        State = Val(v(4))

        ' The size is assigned in Normal state and the saved state only afterwards, so a maximized
        ' form has the saved size as its normal size.
        frm.WindowState = FormWindowState.Normal
        If (Width > 0) And (Height > 0) Then
            Dim s As Size
            s.Width = Width
            s.Height = Height
            frm.Size = s
        End If

        frm.WindowState = State
        ' A minimized state is never reapplied, so the form always opens visible.
        If (frm.WindowState = FormWindowState.Minimized) Then
            frm.WindowState = FormWindowState.Normal
        End If
        ' A Manual start position is needed for the assigned Location to be used when the form is
        ' shown.
        frm.StartPosition = FormStartPosition.Manual
        Dim l As Point
        l.X = Left
        l.Y = top
        frm.Location = l
    End Sub

    Public Sub FormLayout2Settings(ByVal frm As Form)

        ' Both Normal and Minimized are stored with state Normal and the normal bounds, which a
        ' minimized form keeps in RestoreBounds.
        If (frm.WindowState = FormWindowState.Normal) Or (frm.WindowState = FormWindowState.Minimized) Then
            Dim bounds As Rectangle = If(frm.WindowState = FormWindowState.Minimized, frm.RestoreBounds, frm.Bounds)
            Dim values As String = bounds.Width & ";" & bounds.Height & ";" & bounds.X & ";" & bounds.Y & ";" & CInt(FormWindowState.Normal)
            UiSettingSet(LayoutName(frm), values)
        ElseIf (frm.WindowState = FormWindowState.Maximized) Then
            ' While maximized, Bounds holds the maximized size, so only the state field is
            ' replaced and the saved normal bounds are kept. Example: "800;600;40;30;0" becomes
            ' "800;600;40;30;2". With no earlier value the bound fields are empty, and
            ' FormLayoutFromSettings reads them as 0.
            Dim values As String = UiSettingGet(LayoutName(frm))
            Dim v As String() = values.Split(New Char() {";"c})
            If v.Length < 5 Then
                v = ";;;;".Split(New Char() {";"c})
            End If
            v(4) = CInt(FormWindowState.Maximized).ToString()
            UiSettingSet(LayoutName(frm), v(0) & ";" & v(1) & ";" & v(2) & ";" & v(3) & ";" & v(4))
        End If
    End Sub

    ''' <summary>
    ''' An estimate: compares the sum of the column widths with the control's outer width, without
    ''' subtracting borders or a vertical bar.
    ''' </summary>
    Public Function ListviewHScrollbarVisible(ByVal lv As ListView) As Boolean
        'horizontal:
        'Detect the columns'widths. If the total width is larger than ListView.Width, the horizontal scroll bar is visible.

        Dim TotalWidth, i As Integer

        For i = 0 To lv.Columns.Count - 1
            TotalWidth += lv.Columns(i).Width
        Next

        If TotalWidth > lv.Width Then Return True Else Return False

    End Function

    Public Function ListviewVScrollbarVisible(ByVal lv As ListView) As Boolean
        ' An estimate: the first item's height times one more than the item count, the extra row
        ' standing in for the header. Example: 10 items of 17 pixels give 187, or 207 with the
        ' horizontal bar added, compared with lv.Height.
        If lv.Items.Count = 0 Then Return False

        'vertical:
        'Detect the SubItems(0)'s top and bottom.    If ((SubItems(0).Bottom - SubItems(0).Top) * ListView.Items.Count) is larger than ListView.Height,    the vertical scroll bar is seen. 
        Dim TotalHeight As Integer = lv.Items(0).Bounds.Height * (lv.Items.Count + 1)

        If ListviewHScrollbarVisible(lv) Then
            TotalHeight += 20
        End If

        If TotalHeight > lv.Height Then Return True Else Return False

    End Function

    ''' <summary>
    ''' Saved as each page name followed by ";", then the selected page's name (or the first
    ''' page's), e.g. "tabA;tabB;tabB". With no pages an empty string is saved.
    ''' </summary>
    Public Sub TabControl2Settings(ByVal Tc As TabControl)

        Dim tabnames As String = String.Empty
        If Tc.TabPages.Count > 0 Then
            Dim tabPage As TabPage
            For Each tabPage In Tc.TabPages
                tabnames &= tabPage.Name & ";"
            Next


            If Not (Tc.SelectedTab Is Nothing) Then
                tabnames &= Tc.SelectedTab.Name
            Else
                tabnames &= Tc.TabPages(0).Name
            End If

        End If
        UiSettingSet(Tc.Name & "Layout", tabnames)
    End Sub

    ''' <summary>
    ''' Pages named in the saved list but missing from tc1 are taken from tc2 and inserted at their
    ''' saved position, or appended when tc1 has fewer pages. Pages already in tc1 stay where they
    ''' are, and unlisted pages stay in tc2. Any exception ends the restore silently; tc1 is
    ''' returned either way.
    ''' </summary>
    Public Function TabcontrolFromSettings(ByRef tc1 As TabControl, ByRef tc2 As TabControl) As TabControl

        Dim TabNames() As String, i As Integer, name As String, v As String

        Try
            v = UiSettingGet(tc1.Name & "Layout")

            TabNames = v.Split(New Char() {";"c})
            ' The last element is the selected page's name, so the loop stops before it. With no
            ' setting the list is one empty element and the loop does nothing.
            For i = 0 To TabNames.Length - 2
                name = TabNames(i)

                If (tc1.TabPages(name) Is Nothing) And (tc2.TabPages(name) IsNot Nothing) Then
                    If tc1.TabPages.Count > i Then
                        tc1.TabPages.Insert(i, tc2.TabPages(name))
                    Else
                        tc1.TabPages.Add(tc2.TabPages(name))
                    End If
                End If
            Next i
            ' If the saved selection isn't in tc1, tc1's first page is selected instead.
            If Not (tc1.TabPages(TabNames(TabNames.Length - 1)) Is Nothing) Then
                tc1.SelectedTab = tc1.TabPages(TabNames(TabNames.Length - 1))
            Else
                If tc1.TabPages.Count > 0 Then
                    tc1.SelectedTab = tc1.TabPages(0)
                End If
            End If
        Catch ex As Exception
        End Try
        Return tc1

    End Function

    ''' <summary>
    ''' Each entry is one file line: key, a tab, then the data. A tab or line break inside either
    ''' would make the line read back differently.
    ''' </summary>
    Structure UiSettingLine
        Public Key As String
        Public Data As String
    End Structure

    Private Function UiSettingsFile() As String
        ' The file sits in the parent folder of the per-user application data path, not in that
        ' path itself.
        Return Path.GetDirectoryName(SpecialDirectories.CurrentUserApplicationData) & Path.DirectorySeparatorChar & "UiSettings.txt"
    End Function
    Private Sub UiSettingsRead()
        If File.Exists(UiSettingsFile) Then
            Dim reader As StreamReader = New StreamReader(UiSettingsFile)
            While Not reader.EndOfStream
                Dim rLine As String = reader.ReadLine()
                ' A line without a tab throws on parts(1) and is skipped. With more than one tab,
                ' only the text up to the second tab is kept as data.
                Dim parts() As String = rLine.Split(New Char() {vbTab})
                Dim uiSetting As UiSettingLine = New UiSettingLine()
                Try
                    uiSetting.Key = parts(0)
                    uiSetting.Data = parts(1)
                    UiSettings.Add(uiSetting)
                Catch ex As Exception
                End Try
            End While
            reader.Close()
        End If

    End Sub
    ''' <summary>
    ''' Returns the first match, or an empty string when the key is absent; every caller treats the
    ''' empty string as no saved layout.
    ''' </summary>
    Private Function UiSettingGet(ByVal inKey As String) As String
        For Each uiSetting As UiSettingLine In UiSettings
            If uiSetting.Key = inKey Then
                Return uiSetting.Data
            End If
        Next
        Return String.Empty
    End Function
    Private Sub UiSettingSet(ByVal inKey As String, ByVal indata As String)
        Dim inCollection As Boolean = False
        Dim index As Integer
        ' UiSettingLine is a structure, so the loop variable is a copy. The changed copy has to be
        ' written back at index for the list to change.
        For Each uiSetting As UiSettingLine In UiSettings
            If uiSetting.Key = inKey Then
                uiSetting.Data = indata
                UiSettings(index) = uiSetting
                inCollection = True
                Exit For
            End If
            index += 1
        Next
        If Not inCollection Then
            Dim uiSetting As UiSettingLine = New UiSettingLine()
            uiSetting.Key = inKey
            uiSetting.Data = indata
            UiSettings.Add(uiSetting)
        End If
        ' Every change rewrites the whole file at once.
        UiSettingsSave()
    End Sub
    Private Sub UiSettingsSave()
        Dim fileStream As FileStream, writer As StreamWriter, uiSetting As UiSettingLine
        Try
            'open file
            fileStream = New FileStream(UiSettingsFile, FileMode.Create, FileAccess.Write)
            writer = New StreamWriter(fileStream)
            For Each uiSetting In UiSettings
                writer.WriteLine(uiSetting.Key & vbTab & uiSetting.Data)
            Next
            writer.Close()
            fileStream.Close()
        Catch ex As Exception
        End Try
    End Sub

End Class
