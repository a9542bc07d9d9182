Imports System.Globalization
Imports System.Windows.Forms

Public Class ClUpdateCheck
    Private Const BasUrlExt As String = "https://updates.example/extern/"
    Private Const BasUrlInt As String = "https://intern.example/Software/CounterInt/"
    Public Event NewVersionAvailable()
    Private Wb As WebBrowser
    Private VersionCheck As String = "Version Check"
    Private NewVersion As String = "There is a newer version of this program available. Download now?"
    Private NoNewVersion As String = "Currently there is no newer version of this program available."
    Private Const ProgNameId As String = "Program="
    Private Const VersionId As String = "Version="
    Private Const DownloadFileId As String = "DownloadFile="
    Private Flang As String = "En"
    Private English As String = "En"
    Private Deutsch As String = "De"
    Private dia As Boolean
#Region "Constructor"
    ''' <summary>
    ''' Creates one browser that every check reuses. Navigation runs asynchronously, so results
    ''' arrive through Wb_DocumentCompleted rather than from UpdateCheck.
    ''' </summary>
    Public Sub New()
        Wb = New WebBrowser
        Wb.ScriptErrorsSuppressed = True
        AddHandler Wb.DocumentCompleted, AddressOf Wb_DocumentCompleted
        Try
            Flang = Mid(CultureInfo.CurrentUICulture.TwoLetterISOLanguageName, 1, 2)
            ' Capitalizes the first letter of the two-letter UI language, so "de" becomes "De" and
            ' matches the literal below. Any other language keeps the English texts.
            Flang = Mid(UCase(Flang), 1, 1) & Mid(Flang, 2, 1)
        Catch ex As Exception
            Flang = English
        End Try
        If Flang = "De" Then
            VersionCheck = "Versionsprüfung"
            NewVersion = "Eine neuere Programmversion ist verfügbar. Jetzt herunterladen?"
            NoNewVersion = "Es ist zur Zeit keine neuere Programmversion verfügbar. Sie sind auf dem aktuellen Stand."
        End If
    End Sub
#End Region
#Region "Public"
    Public Sub UpdateCheck(ByVal dialog As Boolean)
        ' With no network the call returns without any message, even when a dialog was requested.
        If My.Computer.Network.IsAvailable = False Then Exit Sub
        ' Kept in a field because the outcome is handled later in Wb_DocumentCompleted, which
        ' reads it to choose between message boxes and the event.
        dia = dialog
        Try
            ' Setting Url only starts navigation, so this Catch sees failures from building the
            ' URI or starting the request, not from loading the page.
            Wb.Url = CheckUrl()
        Catch ex As Exception
            If dialog Then MessageBox.Show(ex.Message, "Version Check", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
#End Region
#Region "Private"
    Private Sub Wb_DocumentCompleted()
        Dim NewVersionAv As Boolean = False
        Dim ProgName As String = String.Empty
        Dim Major As Integer = -1
        Dim Minor As Integer = -1
        Dim Build As Integer = -1
        Dim Revision As Integer = -1
        Dim DownloadFile As String = String.Empty
        ' The page title must start with the assembly name, compared case-insensitively, before
        ' any of its content is read as version info.
        If Wb.DocumentTitle.ToLower.StartsWith(My.Application.Info.AssemblyName.ToLower) = False Then
            If dia Then MessageBox.Show("Error in downloaded version info" & vbCrLf & Wb.DocumentTitle, VersionCheck, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        Dim content = Wb.Document.GetElementById("sites-canvas-main-content")
        If content Is Nothing Then
            If dia Then MessageBox.Show("Error in downloaded version info", VersionCheck, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        Dim alltext As String = content.InnerText
        ' Splitting on carriage return leaves line feeds on the pieces; the Trim in the loop
        ' removes them before the prefix checks.
        Dim separator() As Char = {vbCr}
        Dim parts() As String = alltext.Split(separator)
        Dim parsedparts() As String
        Try
            For Each line As String In parts
                line = line.Trim
                If line.StartsWith(ProgNameId) Then
                    ProgName = Mid(line, Len(ProgNameId) + 1)
                ElseIf line.StartsWith(VersionId) Then
                    parsedparts = Mid(line, Len(VersionId) + 1).Split(".")
                    Major = Val(parsedparts(0))
                    Minor = Val(parsedparts(1))
                    Build = Val(parsedparts(2))
                    Revision = Val(parsedparts(3))
                ElseIf line.StartsWith(DownloadFileId) Then
                    DownloadFile = Mid(line, Len(DownloadFileId) + 1)
                End If
            Next
        Catch ex As Exception
            If dia Then MessageBox.Show(ex.Message, VersionCheck, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        ' Or evaluates both sides. A name that differs from the assembly name, or no DownloadFile
        ' line, rejects the page.
        If ProgName.ToLower <> My.Application.Info.AssemblyName.ToLower _
        Or DownloadFile = String.Empty Then
            If dia Then MessageBox.Show("Error in downloaded version info", VersionCheck, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        If Major > My.Application.Info.Version.Major Then
            NewVersionAv = True
        ElseIf Major = My.Application.Info.Version.Major And Minor > My.Application.Info.Version.Minor Then
            NewVersionAv = True
        ElseIf Major = My.Application.Info.Version.Major And Minor = My.Application.Info.Version.Minor And Build > My.Application.Info.Version.Build Then
            NewVersionAv = True
        ElseIf Major = My.Application.Info.Version.Major And Minor = My.Application.Info.Version.Minor And Build = My.Application.Info.Version.Build And Revision > My.Application.Info.Version.Revision Then
            NewVersionAv = True
        End If
        If NewVersionAv Then
            If dia Then
                ' In dialog mode the user decides, and Yes opens DownloadFile in a separate
                ' browser. The NewVersionAvailable event is not raised on this path.
                If MessageBox.Show(NewVersion, VersionCheck, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                    Try
                        Dim newwb As New WebBrowser
                        Dim u As New Uri(DownloadFile)
                        newwb.ScriptErrorsSuppressed = True
                        newwb.Navigate(u)
                        NewVersionAv = False
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, My.Application.Info.AssemblyName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            Else
                ' The event is raised only in silent mode, leaving subscribers to act on it.
                RaiseEvent NewVersionAvailable()
                Exit Sub
            End If
        Else
            If dia Then MessageBox.Show(NoNewVersion, VersionCheck, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Function CheckUrl() As Uri
        ' On the four listed machine names the internal base URL is used with the assembly name in
        ' its original case. Elsewhere the external base gets the lowercased name. Spaces are
        ' removed in both cases.
        If My.Computer.Name.ToLower = "devpc1" Or My.Computer.Name.ToLower = "devpc2" Or My.Computer.Name.ToLower = "devpc3" Or My.Computer.Name.ToLower = "devpc4" Then
            Return New Uri(BasUrlInt & My.Application.Info.AssemblyName.Replace(" ", String.Empty))
        Else
            Return New Uri(BasUrlExt & My.Application.Info.AssemblyName.ToLower.Replace(" ", String.Empty))
        End If
    End Function
#End Region
End Class
