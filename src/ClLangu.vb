Imports System.IO
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Collections.Specialized
''' <summary>
'''  translate textelements in user interface
''' </summary>
Public Class ClLangu
    Private FLang As String = String.Empty
    Private MLang As String = String.Empty
    Private LNameSpace As String
    Private CurToolTip As ToolTip  ' contains the tooltip object of the current form
    Private ShowMessage As Boolean = False
    Private SuppressMessage As Boolean = False
    Private FTxtBuf, ETxtBuf, MTxtBuf As New StringCollection  ' strorage media for buffering language files
    Private Tnotify As New StringCollection      ' List for keys for not found translations
    Private CurFormName As String                 ' Name of the current form
    Private Const English As String = "En"
    Private Const LNewLine As String = "/"
    Private Const NoTranslation As String = "$notrans"
    Private Const TextNotFound As String = "****"
    ''' <summary>
    ''' Language always needed are En and foreign language that shall be used
    ''' </summary>
    ''' <param name="foreignlang">Language to be translated to</param>
    ''' <param name="masterlang">Home Language</param>
    Public Sub New(Optional ByVal foreignlang As Language = Language.auto, Optional ByVal masterlang As Language = Language.de)
        ' if debugging or production
        If Application.StartupPath.EndsWith("Debug") Then ShowMessage = True
        ' Message boxes and console reports of missing keys only appear when run from a Debug or
        ' bin\Release folder.
        If Application.StartupPath.EndsWith("bin\Release") Then ShowMessage = True
        ' set the value of masterlanguage
        Select Case masterlang
            Case Language.de
                MLang = "De"
            Case Language.en
                MLang = "En"
            Case Else
                MessageBox.Show("Master Language invalid")
        End Select
        ' Set value of foreignlanguage
        Select Case foreignlang
            Case Language.de
                FLang = "De"
            Case Language.en
                FLang = "En"
            Case Language.fr
                FLang = "Fr"
            Case Language.pt
                FLang = "Pt"
            Case Language.auto ' set language from current culture
                Try
                    ' For example "fr" becomes "Fr", matching the file name "LanguFr.csv".
                    FLang = Mid(System.Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName, 1, 2)
                    FLang = Mid(UCase(FLang), 1, 1) & Mid(FLang, 2, 1)
                Catch ex As Exception
                    FLang = English
                End Try
            Case Else
                MessageBox.Show("Foreign Language invalid")
        End Select
        ' open language file into buffer
        If File.Exists(Languagefile(FLang)) Then
            Languagefile2Buffer(FLang, FTxtBuf)
        Else
            If ShowMessage Then MessageBox.Show("File not found: " & Languagefile(FLang), "Error")
            FLang = English
            If File.Exists(Languagefile(FLang)) Then
                Languagefile2Buffer(FLang, FTxtBuf)
            Else
                If ShowMessage Then MessageBox.Show("File not found: " & Languagefile(FLang), "Error")
                FLang = MLang ' no file at all
            End If
        End If
        ' open English into buffer
        If FLang <> English Then
            If File.Exists(Languagefile(English)) Then Languagefile2Buffer(English, ETxtBuf)
        End If
        ' open Masterlanguage into buffer
        If MLang <> FLang And MLang <> English Then
            If File.Exists(Languagefile(MLang)) Then
                Languagefile2Buffer(MLang, MTxtBuf)
            Else
                If ShowMessage Then MessageBox.Show("File not found: " & Languagefile(MLang), "Error")
            End If
        End If
        If ShowMessage Then CheckTranslation()     ' scan master language for completeness
    End Sub
    Private Sub CheckTranslation()      ' scan master language for completeness
        ' only in testmode
        Dim line As String
        Dim fields() As String
        Dim ctrl As String
        Dim msg As String
        ' Every key of the home-language file that is missing from the foreign buffer is written
        ' to the console as key TAB *** [TAB control text]. That is the file layout, ready to
        ' paste.
        For Each line In MTxtBuf
            ' search for the first tab in the line, okay with or without comment
            If Not line.StartsWith("'") Then      ' only evaluate lines which are not comments
                fields = line.Split(CChar(vbTab))  ' split line into pieces
                ' is there a control available?
                ctrl = String.Empty
                If fields.Length > 2 Then ctrl = fields(2)
                If LanguagefileGetText(fields(0), FTxtBuf, ctrl) = String.Empty Then
                    ' build a message to the programmer
                    msg = fields(0) & vbTab & "***"
                    If fields.Length > 2 Then msg &= vbTab & fields(2)
                    ' send message to programmer
                    If Not Tnotify.Contains(fields(0)) Then
                        Tnotify.Add(fields(0))
                        Console.WriteLine(msg)    ' write message only once
                        If Not SuppressMessage Then
                            If MessageBox.Show("Missing key: " & " " & (fields(0)) & vbNewLine & vbNewLine & _
                                                "In file: " & Languagefile(FLang) & vbNewLine & _
                                                "Copy missing entries from console" & vbNewLine & vbNewLine & _
                                                "Show more messages?", "Text not found", _
                                                MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.No Then
                                ' Answering No stops the dialogs for the rest of this instance,
                                ' but console output continues.
                                SuppressMessage = True
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Sub
    Private Function Languagefile(ByVal language As String) As String
        ' Language files lie next to the executable as "Langu" + two-letter code + ".csv", for
        ' example "LanguDe.csv".
        Return Application.StartupPath & Path.DirectorySeparatorChar & "Langu" & language & ".csv"
    End Function
    Private Sub Languagefile2Buffer(ByVal language As String, ByVal buffer As StringCollection) ' delivers file as buffer
        ' The whole file is read once. Each lookup later scans the buffer line by line.
        ' StreamReader reads UTF-8 unless a byte order mark says otherwise.
        Dim reader As New StreamReader(Languagefile(language))
        While (Not reader.EndOfStream)
            Dim line As String = reader.ReadLine
            buffer.Add(line)
        End While
        reader.Close()
    End Sub
    ''' <summary>
    ''' A buffer line is key TAB text, with an optional third column holding the control text. The
    ''' first line in file order that matches either the key or that third column wins, so an
    ''' earlier control-text match beats a later key match. Lines with fewer than two fields are
    ''' skipped. Returns empty when nothing matches.
    ''' </summary>
    Private Function LanguagefileGetText(ByVal textKey As String, ByVal buffer As StringCollection, Optional ByVal controltext As String = "") As String       ' delivers text from File
        For Each line As String In buffer           ' scan the buffer
            Dim splitat() As String = line.Split(CChar(vbTab))	       ' split line into pieces
            If splitat.Length > 1 Then
                If splitat(0) = textKey Then Return RepStr(splitat(1))
                If controltext <> String.Empty Then
                    If splitat.Length > 2 Then
                        If splitat(2) <> String.Empty Then
                            If splitat(2) = controltext Then Return RepStr(splitat(1))
                        End If
                    End If
                End If
            End If
        Next
        Return String.Empty
    End Function
    ''' <summary>
    ''' A single "/" in a language file becomes a line break and "//" stays a literal "/". For
    ''' example "Save/as//copy" gives "Save", a new line, then "as/copy".
    ''' </summary>
    Private Function RepStr(ByVal text As String) As String      ' translate carriage returns in text
        If text.Contains(LNewLine) Then
            text = text.Replace(LNewLine & LNewLine, "€€")
            text = text.Replace(LNewLine, vbNewLine)
            Return text.Replace("€€", LNewLine)
        End If
        Return text
    End Function
    ''' <summary>
    ''' "auto" takes the language from the current UI culture. Only de and en are accepted as the
    ''' home language.
    ''' </summary>
    Public Enum Language      ' supported languages
        auto = 0
        de = 1
        en = 2
        fr = 3
        pt = 4
    End Enum
    Public Function GetLang() As String    'return language
        ' After a fallback this can differ from the language requested in the constructor.
        Return FLang
    End Function
    ''' <summary>
    ''' translates a string into the defined language
    ''' </summary>
    ''' <param name="key">key to be found in language file. may not contain a tab</param>
    ''' <param name="controltext">text in the control for additional information</param>
    ''' <returns>String</returns>
    ''' <remarks>reorganization according to flowchart</remarks>
    Public Function Text(ByVal key As String, Optional ByVal controltext As String = "") As String
        ' Spaces, periods and minus signs are not part of a key, so "Btn-Ok." and "BtnOk" find the
        ' same entry.
        key = key.Replace(" ", String.Empty)     ' replace a possible space character
        key = key.Replace(".", String.Empty)     ' replace a possible period
        key = key.Replace("-", String.Empty)     ' replace a possible minus
        Dim RetStr As String = String.Empty
        RetStr = LanguagefileGetText(key, FTxtBuf, controltext)     ' get from foreign
        ' "****" in a file counts as missing, the same as an absent key.
        If RetStr = String.Empty Or RetStr = TextNotFound Then    ' not found
            If ShowMessage Then
                ' Tnotify is shared with CheckTranslation, so a key already reported there is not
                ' reported again here.
                If Not Tnotify.Contains(key) Then ' a missing key is shown only once
                    Tnotify.Add(key)
                    If Not SuppressMessage Then
                        If MessageBox.Show("Missing key: " & " " & (key) & vbNewLine & vbNewLine & _
                                            "In file: " & Languagefile(FLang) & vbNewLine & vbNewLine & _
                                            "Show more messages?", "Text not found", _
                                            MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.No Then
                            SuppressMessage = True
                        End If
                    End If
                    Dim msg As String = key & vbTab & "***"
                    If controltext <> String.Empty Then msg &= vbTab & controltext
                    Console.WriteLine(msg)    ' create a list of not found text in foreign language
                End If
            End If
            ' When the foreign language is English the English buffer was never loaded, so this
            ' lookup is skipped.
            If FLang <> English Then RetStr = LanguagefileGetText(key, ETxtBuf, controltext) ' try English
        End If
        ' Each lookup runs only while the result is still missing. The order is foreign, English,
        ' home language, control text, then the stripped key itself. The result is empty only if
        ' the stripped key is empty.
        If (RetStr = String.Empty Or RetStr = TextNotFound) AndAlso (MLang <> FLang And MLang <> English) Then _
             RetStr = LanguagefileGetText(key, MTxtBuf, controltext)    ' try master language
        If (RetStr = String.Empty Or RetStr = TextNotFound) AndAlso controltext <> String.Empty Then _
            RetStr = controltext                         ' take the text of the control
        If RetStr = String.Empty Or RetStr = TextNotFound Then RetStr = key      ' use key only
        Return RetStr
    End Function
    ''' <summary>
    ''' Translation for whole form and all its children
    ''' the tooltip object should be handled locally
    ''' </summary>
    ''' <param name="form">form to be translated</param>
    ''' <param name="tip">name of tooltipobject</param>
    ''' <remarks>reorganization according to flowchart</remarks>
    Public Sub UiTranslate(ByVal form As Control, ByVal tip As ToolTip)      ' optional pass name of tooltip
        CurFormName = form.Name
        SetAllControlsText(form, tip)
    End Sub
    ''' <summary>
    ''' translate form without tooltip
    ''' create own tooltipobject
    ''' works only if the tooltips are in one section
    ''' </summary>
    ''' <param name="form">form to be translated</param>
    Public Sub UiTranslate(ByVal form As Control)      ' omitt the tooltip
        CurFormName = form.Name
        ' A fresh ToolTip holds no texts, so this overload translates no tooltips.
        SetAllControlsText(form, New Windows.Forms.ToolTip)
    End Sub
    Private Sub SetAllControlsText(ByVal control As Control, ByVal tip As ToolTip)
        Dim formName As String = String.Empty
        ' The form itself uses no prefix and its children use the form name. Form "FrmMain" gives
        ' key "FrmMainText", and its button "BtnOk" gives "FrmMainBtnOkText".
        If control.Name <> CurFormName Then formName = CurFormName
        If control.Name <> String.Empty And Not NoTranslation.Equals(control.Tag) Then
            If control.Text <> String.Empty Then
                TextTranslate(formName & control.Name & "Text", control.Text)     'translates normal text in control
            End If
            TooltipTranslate(tip, control)     ' translate associated tooltip text to control
            If TypeOf (control) Is MenuStrip Then MenuStripTranslate(DirectCast(control, MenuStrip))
            If TypeOf (control) Is ToolStrip Then ToolStripTranslate(DirectCast(control, ToolStrip), tip)
            If TypeOf (control) Is ComboBox Then ComboBoxTranslate(DirectCast(control, ComboBox))
            If TypeOf (control) Is ListView Then ListViewTranslate(DirectCast(control, ListView))
            If TypeOf (control) Is DataGridView Then DataGridViewTranslate(DirectCast(control, DataGridView))
            If control.ContextMenuStrip IsNot Nothing Then ContextMenuStripTranslate(control.ContextMenuStrip)
        End If
        ' Children are visited even when the parent has no name or is tagged "$notrans".
        If control.HasChildren Then
            For Each ctrl As Control In control.Controls
                SetAllControlsText(ctrl, tip)       ' recursivly translate all children
            Next
        End If
    End Sub
    Private Sub ContextMenuStripTranslate(ByVal ms As ContextMenuStrip)  ' translate name and tooltips of a contextmenustrip
        Try
            Dim Count As Integer = ms.Items.Count - 1
            For i As Integer = 0 To Count
                If TypeOf ms.Items(i) Is ToolStripSeparator Then Continue For
                Try
                    If Not NoTranslation.Equals(ms.Items(i).Tag) Then ' is translation forbidden?
                        TextTranslate(CurFormName & ms.Items(i).Name & "Text", ms.Items(i).Text)      ' name of the dropdownitem	
                        ' Items that are not ToolStripMenuItem throw at this cast. Their text has
                        ' already been translated, and the inner Try moves on to the next item.
                        Dim mnm As ToolStripMenuItem = DirectCast(ms.Items(i), ToolStripMenuItem)
                        TextTranslate(CurFormName & ms.Items(i).Name & "Shortcut", mnm.ShortcutKeyDisplayString)
                        ' and now any dropdownitem in the dropdownitem
                        DropdownItemsModify(ms.Items(i))
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub
    Private Sub ComboBoxTranslate(ByVal box As ComboBox)      ' translate the items of a combobox
        ' A bound list's items can't be replaced, and only strings are translated.
        If box.DataSource IsNot Nothing Then Exit Sub
        For i As Integer = 0 To box.Items.Count - 1
            If Not TypeOf box.Items(i) Is String Then Continue For
            Dim tc As String = CStr(box.Items(i))
            ' Items are keyed by position, for example "FrmMainCbxUnitBox0". Inserting or
            ' reordering items shifts every later key.
            TextTranslate(CurFormName & box.Name & "Box" & i.ToString, tc)
            If tc <> box.Items(i).ToString And tc <> String.Empty Then
                ' The item is only replaced by the translated string when the text actually
                ' changed.
                box.Items.RemoveAt(i)
                box.Items.Insert(i, tc)
            End If
        Next
    End Sub
    Private Sub TooltipTranslate(ByVal Ttip As ToolTip, ByVal control As Control)      ' translate associated tooltip text to control
        Dim formName As String = String.Empty
        If control.Name <> CurFormName Then formName = CurFormName
        Dim te As String = Ttip.GetToolTip(control)
        If te <> String.Empty And Not IsNumeric(te) And Not IsDate(te) Then
            If ContainsAlpha(te) Then     ' only litterals or potecially tooltips
                TextTranslate(formName & control.Name & "Tip", te)
                If te <> String.Empty Then Ttip.SetToolTip(control, te)
            End If
        End If
    End Sub
    ''' <summary>
    ''' When a property such as item.Text is passed ByRef, Visual Basic writes the changed value
    ''' back to the property, so this sub updates the control directly. Texts that are empty,
    ''' numeric, dates, one character long or free of letters are left alone. Nothing is translated
    ''' when the foreign language equals the home language.
    ''' </summary>
    Private Sub TextTranslate(ByVal key As String, ByRef controltext As String)      ' translates text for key to buffer
        key = key.Replace(" ", String.Empty)
        key = key.Replace(".", String.Empty)
        key = key.Replace("-", String.Empty)
        If controltext <> String.Empty And Not IsNumeric(controltext) And Not IsDate(controltext) Then
            If ContainsAlpha(controltext) And FLang <> MLang And Len(controltext) > 1 Then
                controltext = Text(key, controltext)
            End If
        End If
    End Sub
    Private Sub ToolStripTranslate(ByVal ts As ToolStrip, ByVal tip As ToolTip)  ' translation toolstrip and dropdownlists
        For Each item As ToolStripItem In ts.Items      ' scan toolStrip since there is no Control.
            If Not NoTranslation.Equals(item.Tag) Then
                Dim tipIsText As Boolean = (item.Text = item.ToolTipText)
                TextTranslate(CurFormName & item.Name & "Text", item.Text)
                ' A tooltip equal to the text is not looked up under its own "Tip" key: it takes
                ' the translated text.
                If tipIsText Then item.ToolTipText = item.Text Else TextTranslate(CurFormName & item.Name & "Tip", item.ToolTipText)
            End If
            If TypeOf item Is ToolStripDropDownButton Then   ' A toolstrip button
                DropdownItemsModify(item)              ' now scan the dropdownmenu
            End If
        Next
    End Sub
    Private Sub MenuStripTranslate(ByVal ms As MenuStrip)    ' translate associated text string in menustrip
        Try
            Dim Count As Integer = ms.Items.Count - 1
            For i As Integer = 0 To Count
                If Not NoTranslation.Equals(ms.Items(i).Tag) Then
                    TextTranslate(CurFormName & ms.Items(i).Name & "Text", ms.Items(i).Text)	      ' name of the dropdownitem	
                End If
                ' Sub-items are translated even when the top item is tagged "$notrans".
                DropdownItemsModify(ms.Items(i))
            Next
        Catch ex As Exception
        End Try
    End Sub
    Private Sub DropdownItemsModify(ByVal ddi As Object)  ' modify DropdownItems in MenustripItems and ToolstripItems
        ' unfortunately no common interface gives access to Dropdownitems and Texts
        Try
            Dim i As Integer = 0
            ' Members are late-bound, because MenuStrip and ToolStrip items share no interface
            ' with DropDownItems. Only menu items have a shortcut; an exception ends the loop for
            ' the rest of this level.
            Dim last As Integer = ddi.DropDownItems.Count - 1
            For i = 0 To last
                If TypeOf ddi.DropDownItems(i) Is ToolStripSeparator Then Continue For
                If Not NoTranslation.Equals(ddi.DropDownItems(i).Tag) Then
                    TextTranslate(CurFormName & ddi.DropDownItems(i).Name & "Text", ddi.DropDownItems(i).Text)	      ' name of the dropdownitem
                    If TypeOf ddi.DropDownItems(i) Is ToolStripMenuItem Then TextTranslate(CurFormName & ddi.DropDownItems(i).Name & "Shortcut", ddi.DropDownItems(i).ShortcutKeyDisplayString)
                    TextTranslate(CurFormName & ddi.DropDownItems(i).Name & "Tip", ddi.DropDownItems(i).ToolTipText)
                    DropdownItemsModify(ddi.DropDownItems.Item(i))      ' and now any dropdownitem in the dropdownitem
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub
    Private Function ContainsAlpha(ByVal text As String) As Boolean     ' does the string contain litterals?
        Dim RetVal As Boolean = False
        If text <> String.Empty Then
            For i As Integer = 1 To Len(text)
                ' This pattern also accepts a comma. Letters outside a-z are not counted, so a
                ' text made only of accented letters is not translated.
                If Mid(text, i, 1) Like "[a-z,A-Z]" Then
                    RetVal = True
                    Exit For
                End If

            Next
        End If
        Return RetVal
    End Function
    Private Sub ListViewTranslate(ByVal lv As ListView)  ' translate all columnheaders in listview
        Dim Name As String = lv.Name
        Try
            Dim Count As Integer = lv.Columns.Count - 1
            For i As Integer = 0 To Count
                ' The key is built from the column's current header text, not from its name.
                ' Renaming a header in the designer therefore changes the key.
                TextTranslate(CurFormName & Name & lv.Columns(i).Text, lv.Columns(i).Text)
            Next
        Catch ex As Exception
        End Try
    End Sub
    Private Sub DataGridViewTranslate(ByVal dv As DataGridView) ' translate text and tooltip of objects 
        Dim Name As String = dv.Name
        Try
            Dim Count As Integer = dv.Columns.Count - 1
            For i As Integer = 0 To Count
                ' The header key has no "Text" suffix: form + grid + column name.
                TextTranslate(CurFormName & Name & dv.Columns(i).Name, dv.Columns(i).HeaderText)   ' translate HeaderText
                TextTranslate(CurFormName & Name & dv.Columns(i).Name & "Tip", dv.Columns(i).ToolTipText)   ' translate Tooltip
            Next
        Catch ex As Exception
        End Try
    End Sub
    Public Function SetFont(ByVal ctr As Control, ByVal fo As Font) As Boolean ' set font of any control
        Dim RetVal As Boolean = False
        ctr.Font = fo
        If ctr.ContextMenuStrip IsNot Nothing Then
            SetFontContextMenustrip(ctr.ContextMenuStrip, fo)
        End If
        If TypeOf (ctr) Is DataGridView Then DgvHeightAdjust(DirectCast(ctr, DataGridView), fo)
        If TypeOf (ctr) Is ToolStrip Then SetFontToolStrip(DirectCast(ctr, ToolStrip), fo)
        For Each ctrl As Control In ctr.Controls  ' repeat for all subcontrols
            SetFont(ctrl, fo)
        Next
        ' The result is always True.
        Return True
    End Function
    Private Sub SetFontContextMenustrip(ByVal cms As ContextMenuStrip, ByVal fo As Font)
        For Each tsi As ToolStripItem In cms.Items
            If TypeOf (tsi) Is ToolStripSeparator Then Continue For
            tsi.Font = fo
            If TypeOf (tsi) Is ToolStripMenuItem Then SetFontToolStripMenuItems(DirectCast(tsi, ToolStripMenuItem), fo)
        Next
    End Sub
    Private Sub SetFontToolStripMenuItems(ByVal tsm As ToolStripMenuItem, ByVal fo As System.Drawing.Font)  'Set font of all subitems
        For Each ddi As Object In tsm.DropDownItems
            If TypeOf ddi Is ToolStripSeparator Then Continue For
            ddi.Font = fo
            If TypeOf ddi Is ToolStripMenuItem Then SetFontToolStripMenuItems(DirectCast(ddi, ToolStripMenuItem), fo)
        Next
    End Sub
    ''' <summary>
    ''' Only top-level items get the font. Drop-down items keep their own font.
    ''' </summary>
    Private Sub SetFontToolStrip(ByVal ts As ToolStrip, ByVal fo As System.Drawing.Font)
        For Each ddi As ToolStripItem In ts.Items
            ddi.Font = fo
        Next
    End Sub
    Private Sub DgvHeightAdjust(ByVal dgv As DataGridView, ByVal fo As Font)    ' set rowheight according to fontheight
        ' Rows get the font height plus 5 pixels, for example 15 gives 20.
        dgv.RowTemplate.Height = fo.Height + 5
        For Each row As DataGridViewRow In dgv.Rows
            row.Height = fo.Height + 5
        Next
    End Sub
End Class
