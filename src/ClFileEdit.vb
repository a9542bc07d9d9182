' Rotates or mirrors image files in place, saves bitmaps in a format chosen by file extension,
' passes lists of paths to the Windows shell for recycle-bin delete, move and copy, and shortens
' long paths for display. RotateImg and FlipImg first copy the image to a temporary file beside it
' and load the bitmap from that copy, so the original can be overwritten while the bitmap is still
' open. JPEG files are transformed by the JPEG encoder while saving, and other formats are redrawn
' onto a new bitmap and written through SaveImage. The file operations all build the
' double-null-terminated path lists that SHFileOperation expects and fill one SHFILEOPSTRUCT per
' call.
Imports Microsoft.VisualBasic
Imports System.Drawing
Imports System.Windows.Forms


Public Class ClFileEdit


#Region "API"
    ''' <summary>
    ''' ANSI entry point, so the path strings in the structure are marshaled as ANSI text; the
    ''' structure is passed ByRef so the shell can write fAborted back.
    ''' </summary>
    Private Declare Ansi Function SHFileOperation Lib "shell32.dll" Alias "SHFileOperationA" (ByRef lpFileOp As SHFILEOPSTRUCT) As Integer

    ''' <summary>
    ''' Field order and types follow the shell's SHFILEOPSTRUCT layout, which the marshaler relies
    ''' on; reordering or retyping a field would shift every field after it.
    ''' </summary>
    Private Structure SHFILEOPSTRUCT
        Dim hwnd As System.IntPtr
        Dim wFunc As Integer
        Dim pFrom As String
        Dim pTo As String
        Dim fFlags As Short
        ''' <summary>
        ''' Set by the shell when the user cancels the operation; only DeleteFilesToRecycleBin reads
        ''' it.
        ''' </summary>
        Dim fAborted As Boolean
        Dim hNameMaps As System.IntPtr
        Dim sProgress As String
    End Structure
#End Region

    ''' <summary>
    ''' Prefix of a UNC path, which ShortName strips before splitting and puts back afterwards.
    ''' </summary>
    Private Const DoubleSlash As String = "\\"

    ''' <summary>
    ''' Shell operation codes for wFunc.
    ''' </summary>
    Private Const FO_COPY As Short = &H2S
    Private Const FO_DELETE As Short = &H3S
    Private Const FO_MOVE As Short = &H1S
    Private Const FO_RENAME As Short = &H4S
    ''' <summary>
    ''' Shell option bits for fFlags. Each has a distinct bit, so the methods below combine them
    ''' with + and get the same value as Or.
    ''' </summary>
    Private Const FOF_MULTIDESTFILES As Short = &H1S
    Private Const FOF_ALLOWUNDO As Short = &H40S
    Private Const FOF_SILENT As Short = &H4S
    Private Const FOF_NOCONFIRMATION As Short = &H10S
    Private Const FOF_RENAMEONCOLLISION As Short = &H8S
    Private Const FOF_NOCONFIRMMKDIR As Short = &H200S
    Private Const FOF_FILESONLY As Short = &H80S

    ''' <summary>
    ''' Returns True after rotating the file by 90 degrees, clockwise when rightturn is set, and
    ''' False for read-only files, unsupported extensions or any exception.
    ''' </summary>
    Public Function RotateImg(ByVal filename As String, ByVal rightturn As Boolean) As Boolean
        Try
            Dim fi As New System.IO.FileInfo(filename)
            If (fi.Attributes And System.IO.FileAttributes.ReadOnly) = System.IO.FileAttributes.ReadOnly Then
                Return False
            End If

            If System.IO.Path.GetExtension(filename).ToLower = ".jpg" Or _
            System.IO.Path.GetExtension(filename).ToLower = ".jpeg" Then
                ' The temp name is the file name plus "R90.tmp" in the same folder, and CopyFile
                ' overwrites any existing file of that name; the bitmap reads from this copy so
                ' that saving over filename does not collide with the open stream.
                Dim tmp As String = System.IO.Path.GetDirectoryName(filename) & System.IO.Path.DirectorySeparatorChar & _
                System.IO.Path.GetFileNameWithoutExtension(filename) & "R90.tmp"
                My.Computer.FileSystem.CopyFile(filename, tmp, True)
                Dim sr As New System.IO.FileStream(tmp, System.IO.FileMode.Open, System.IO.FileAccess.Read)

                Dim gs As New Bitmap(sr)

                ' The rotation is requested as an encoder Transformation parameter, so the JPEG
                ' encoder applies it while writing rather than the pixels being redrawn.
                Dim jpgEncoder As System.Drawing.Imaging.ImageCodecInfo = GetEncoderInfo("image/jpeg")
                Dim myEncoder As System.Drawing.Imaging.Encoder = System.Drawing.Imaging.Encoder.Transformation
                Dim myEncoderParameters As New System.Drawing.Imaging.EncoderParameters(1)
                Dim myEncoderParameter As System.Drawing.Imaging.EncoderParameter


                If rightturn = True Then
                    myEncoderParameter = New System.Drawing.Imaging.EncoderParameter(myEncoder, System.Drawing.Imaging.EncoderValue.TransformRotate90)
                    myEncoderParameters.Param(0) = myEncoderParameter
                Else
                    myEncoderParameter = New System.Drawing.Imaging.EncoderParameter(myEncoder, System.Drawing.Imaging.EncoderValue.TransformRotate270)
                    myEncoderParameters.Param(0) = myEncoderParameter
                End If
                ' An exception from Save is not caught here; the Finally still disposes the
                ' bitmap, closes the stream and deletes the temp copy, and the outer Catch then
                ' returns False.
                Try
                    gs.Save(filename, jpgEncoder, myEncoderParameters)
                Finally
                    gs.Dispose()
                    sr.Close()
                    System.IO.File.Delete(tmp)
                End Try
                Return True
            ElseIf System.IO.Path.GetExtension(filename).ToLower = ".bmp" Or _
            System.IO.Path.GetExtension(filename).ToLower = ".tif" Or _
            System.IO.Path.GetExtension(filename).ToLower = ".tiff" Or _
            System.IO.Path.GetExtension(filename).ToLower = ".png" Then
                ' Same temp-copy scheme as the JPEG branch, but the pixels are redrawn because
                ' these formats get no encoder transformation.
                Dim tmp As String = System.IO.Path.GetDirectoryName(filename) & System.IO.Path.DirectorySeparatorChar & _
                System.IO.Path.GetFileNameWithoutExtension(filename) & "R90.tmp"
                My.Computer.FileSystem.CopyFile(filename, tmp, True)
                Threading.Thread.Sleep(100)
                Dim sr As New System.IO.FileStream(tmp, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Dim gs As New Bitmap(sr)
                ' Width and height are swapped for the rotated result, e.g. a 400x300 source gives
                ' a 300x400 target.
                Dim newGs As New Bitmap(gs.Height, gs.Width, gs.PixelFormat)
                Dim dg As System.Drawing.Graphics = Nothing
                Try
                    ' Graphics.FromImage throws for indexed pixel formats, and False is returned.
                    dg = System.Drawing.Graphics.FromImage(newGs)

                    ' DrawImage maps the source's upper-left, upper-right and lower-left corners
                    ' to these three points. For 400x300 into 300x400, upper-left goes to (300,0),
                    ' upper-right to (300,400) and lower-left to (0,0), a clockwise quarter turn.
                    If rightturn = True Then
                        dg.DrawImage(gs, New System.Drawing.Point() {New Point(newGs.Width, 0), _
                        New Point(newGs.Width, newGs.Height), _
                        New Point(0, 0)})
                    Else
                        ' Upper-left goes to (0,H), upper-right to (0,0) and lower-left to (W,H),
                        ' which turns the image counter-clockwise.
                        dg.DrawImage(gs, New System.Drawing.Point() {New Point(0, newGs.Height), _
                        New Point(0, 0), _
                        New Point(newGs.Width, newGs.Height)})
                    End If

                    ' Every extension that reaches this branch has a matching case in SaveImage,
                    ' so the message box there is not reached from here.
                    SaveImage(newGs, filename)
                Catch ex As Exception
                    Return False
                Finally
                    If dg IsNot Nothing Then dg.Dispose()
                    sr.Close()
                    newGs.Dispose()
                    gs.Dispose()
                    System.IO.File.Delete(tmp)
                End Try
                ' Reached only when SaveImage returns normally; the Finally above has already
                ' removed the temp file.
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mirrors the image left-to-right when horizontal is set, otherwise top-to-bottom, with the
    ''' same read-only, extension, temp-copy and return-value rules as RotateImg.
    ''' </summary>
    Public Function FlipImg(ByVal filename As String, ByVal horizontal As Boolean) As Boolean
        Try
            Dim fi As New System.IO.FileInfo(filename)
            If (fi.Attributes And System.IO.FileAttributes.ReadOnly) = System.IO.FileAttributes.ReadOnly Then
                Return False
            End If

            If System.IO.Path.GetExtension(filename).ToLower = ".jpg" Or _
            System.IO.Path.GetExtension(filename).ToLower = ".jpeg" Then
                Dim tmp As String = System.IO.Path.GetDirectoryName(filename) & System.IO.Path.DirectorySeparatorChar & _
                System.IO.Path.GetFileNameWithoutExtension(filename) & "R90.tmp"
                My.Computer.FileSystem.CopyFile(filename, tmp, True)
                Dim sr As New System.IO.FileStream(tmp, System.IO.FileMode.Open, System.IO.FileAccess.Read)

                Dim gs As New Bitmap(sr)

                Dim jpgEncoder As System.Drawing.Imaging.ImageCodecInfo = GetEncoderInfo("image/jpeg")
                Dim myEncoder As System.Drawing.Imaging.Encoder = System.Drawing.Imaging.Encoder.Transformation
                Dim myEncoderParameters As New System.Drawing.Imaging.EncoderParameters(1)
                Dim myEncoderParameter As System.Drawing.Imaging.EncoderParameter

                'Save the new jepg with the RotateNoneFlipx
                If horizontal = True Then
                    'Flipx
                    myEncoderParameter = New System.Drawing.Imaging.EncoderParameter(myEncoder, System.Drawing.Imaging.EncoderValue.TransformFlipHorizontal)
                    myEncoderParameters.Param(0) = myEncoderParameter
                Else
                    'Flipy
                    myEncoderParameter = New System.Drawing.Imaging.EncoderParameter(myEncoder, System.Drawing.Imaging.EncoderValue.TransformFlipVertical)
                    myEncoderParameters.Param(0) = myEncoderParameter
                End If
                ' As in RotateImg, a save failure skips the Return True below and falls to the
                ' outer Catch after cleanup.
                Try
                    gs.Save(filename, jpgEncoder, myEncoderParameters)
                Finally
                    gs.Dispose()
                    sr.Close()
                    System.IO.File.Delete(tmp)
                End Try
                Return True
            ElseIf System.IO.Path.GetExtension(filename).ToLower = ".bmp" Or _
            System.IO.Path.GetExtension(filename).ToLower = ".tif" Or _
            System.IO.Path.GetExtension(filename).ToLower = ".tiff" Or _
            System.IO.Path.GetExtension(filename).ToLower = ".png" Then
                Dim tmp As String = System.IO.Path.GetDirectoryName(filename) & System.IO.Path.DirectorySeparatorChar & _
                System.IO.Path.GetFileNameWithoutExtension(filename) & "R90.tmp"
                My.Computer.FileSystem.CopyFile(filename, tmp, True)
                Threading.Thread.Sleep(100)
                Dim sr As New System.IO.FileStream(tmp, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Dim gs As New Bitmap(sr)
                ' A flip keeps the dimensions, so the target has the source's own width and
                ' height.
                Dim newGs As New Bitmap(gs.Width, gs.Height, gs.PixelFormat)
                Dim dg As System.Drawing.Graphics = Nothing
                Try
                    dg = System.Drawing.Graphics.FromImage(newGs)
                    ' Upper-left goes to (W,0), upper-right to (0,0) and lower-left to (W,H), so
                    ' the columns are reversed and the rows are left unchanged.
                    If horizontal = True Then
                        dg.DrawImage(gs, New System.Drawing.Point() {New Point(newGs.Width, 0), _
                        New Point(0, 0), _
                        New Point(newGs.Width, newGs.Height)})
                    Else
                        ' Upper-left goes to (0,H), upper-right to (W,H) and lower-left to (0,0),
                        ' so the rows are reversed and the columns are left unchanged.
                        dg.DrawImage(gs, New System.Drawing.Point() {New Point(0, newGs.Height), _
                        New Point(newGs.Width, newGs.Height), _
                        New Point(0, 0)})
                    End If

                    SaveImage(newGs, filename)
                Catch ex As Exception
                    Return False
                Finally
                    If dg IsNot Nothing Then dg.Dispose()
                    sr.Close()
                    newGs.Dispose()
                    gs.Dispose()
                    System.IO.File.Delete(tmp)
                End Try
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Linear scan of the installed GDI+ encoders by exact, case-sensitive MIME string; returns
    ''' Nothing when none matches.
    ''' </summary>
    Private Shared Function GetEncoderInfo(ByVal mimeType As String) As System.Drawing.Imaging.ImageCodecInfo
        Dim j As Integer
        Dim encoders As System.Drawing.Imaging.ImageCodecInfo()
        encoders = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders()
        For j = 0 To encoders.Length - 1
            If encoders(j).MimeType = mimeType Then
                Return encoders(j)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Chooses the encoder by lowercase extension and passes jpegCompression to the JPEG encoder as
    ''' its quality value. Only the listed extensions are written; ".jpeg", for example, falls to
    ''' Case Else.
    ''' </summary>
    Public Sub SaveImage(ByVal image As Bitmap, ByVal filename As String, ByVal jpegCompression As Integer)
        Select Case System.IO.Path.GetExtension(filename).ToLower
            Case ".jpg"
                SaveJPGWithCompressionSetting(image, filename, jpegCompression)
            Case ".bmp"
                image.Save(filename, System.Drawing.Imaging.ImageFormat.Bmp)
            Case ".tif"
                SaveTiffWithoutCompression(image, filename)
            Case ".tiff"
                SaveTiffWithoutCompression(image, filename)
            Case ".png"
                image.Save(filename, System.Drawing.Imaging.ImageFormat.Png)
            ' An unknown extension shows an error box and returns without saving or raising, so
            ' callers cannot tell from the call itself that nothing was written.
            Case Else
                MessageBox.Show("Extension not supported: " & System.IO.Path.GetExtension(filename), My.Application.Info.AssemblyName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Select
    End Sub

    ''' <summary>
    ''' Same dispatch as the overload above, with the JPEG quality fixed at 100.
    ''' </summary>
    Public Sub SaveImage(ByVal image As Bitmap, ByVal filename As String)
        Select Case System.IO.Path.GetExtension(filename).ToLower
            Case ".jpg"
                SaveJPGWithCompressionSetting(image, filename, 100)
            Case ".bmp"
                image.Save(filename, System.Drawing.Imaging.ImageFormat.Bmp)
            Case ".tif"
                SaveTiffWithoutCompression(image, filename)
            Case ".tiff"
                SaveTiffWithoutCompression(image, filename)
            Case ".png"
                image.Save(filename, System.Drawing.Imaging.ImageFormat.Png)
            Case Else
                MessageBox.Show("Extension not supported: " & System.IO.Path.GetExtension(filename), My.Application.Info.AssemblyName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Select
    End Sub

    ''' <summary>
    ''' Despite the parameter name, the value is passed as the Encoder.Quality setting; the Long
    ''' type selects the EncoderParameter overload that this parameter takes.
    ''' </summary>
    Private Sub SaveJPGWithCompressionSetting(ByVal image As System.Drawing.Image, ByVal filename As String, ByVal compression As Long)
        Dim eps As New System.Drawing.Imaging.EncoderParameters(1)
        eps.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, compression)
        Dim ici As System.Drawing.Imaging.ImageCodecInfo = GetEncoderInfo("image/jpeg")
        image.Save(filename, ici, eps)
    End Sub

    ''' <summary>
    ''' Writes a TIFF with the Compression parameter set to CompressionNone, using the encoder found
    ''' by MIME type.
    ''' </summary>
    Private Sub SaveTiffWithoutCompression(ByVal image As System.Drawing.Image, ByVal filename As String)
        Dim eps As New System.Drawing.Imaging.EncoderParameters(1)
        eps.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, System.Drawing.Imaging.EncoderValue.CompressionNone)
        Dim ici As System.Drawing.Imaging.ImageCodecInfo = GetEncoderInfo("image/tiff")
        image.Save(filename, ici, eps)
    End Sub


    ''' <summary>
    ''' Sends every path in fullpaths to the Recycle Bin in one shell call. It returns True only
    ''' when the shell reports 0 and the user did not cancel, and False if anything throws.
    ''' </summary>
    Public Function DeleteFilesToRecycleBin(ByVal fullpaths As ArrayList, ByVal nonconfirmation As Boolean) As Boolean
        Dim FLAGS As Short = 0
        If nonconfirmation = True Then
            FLAGS = FOF_NOCONFIRMATION
        End If
        DeleteFilesToRecycleBin = True
        Try
            Dim sFrom As String = String.Empty
            ' Each path ends with a null character, and a final extra null ends the list, as pFrom
            ' requires; e.g. two paths become "a<nul>b<nul><nul>".
            For Each path As String In fullpaths
                sFrom = sFrom & path & vbNullChar
            Next
            sFrom = sFrom & vbNullChar

            Dim lpFileOp As New SHFILEOPSTRUCT
            lpFileOp.wFunc = FO_DELETE
            lpFileOp.pFrom = sFrom
            ' The delete operation does not use a destination; an empty double-null string is
            ' passed.
            lpFileOp.pTo = vbNullChar & vbNullChar
            ' FOF_ALLOWUNDO is what sends deleted items to the Recycle Bin instead of deleting
            ' them permanently; FOF_NOCONFIRMATION is added only when the caller asks to skip
            ' prompts.
            lpFileOp.fFlags = FOF_ALLOWUNDO + FLAGS

            Dim returnValue As Integer
            returnValue = SHFileOperation(lpFileOp)

            ' A cancelled operation can still return 0, so both fAborted and the return code are
            ' checked.
            DeleteFilesToRecycleBin = (Not (lpFileOp.fAborted) And (returnValue = 0))
        Catch ex As Exception
            DeleteFilesToRecycleBin = False
        End Try

    End Function

    ''' <summary>
    ''' Moves every listed path into the single folder targetpath and returns the shell's raw result
    ''' code, 0 on success; cancellation is not reported separately.
    ''' </summary>
    Public Function MoveFiles(ByVal fullpaths As ArrayList, ByVal targetpath As String, ByVal nonconfirmation As Boolean) As Integer
        Dim sFrom As String = String.Empty
        Dim FLAGS As Short = 0
        If nonconfirmation = True Then
            FLAGS = FOF_NOCONFIRMATION
        End If
        For Each path As String In fullpaths
            sFrom = sFrom & path & vbNullChar
        Next
        sFrom = sFrom & vbNullChar

        Dim lpFileOp As New SHFILEOPSTRUCT
        lpFileOp.wFunc = FO_MOVE
        lpFileOp.pFrom = sFrom
        ' A single destination, so the list is just the folder followed by the terminating nulls.
        lpFileOp.pTo = targetpath & vbNullChar & vbNullChar
        lpFileOp.fFlags = FOF_ALLOWUNDO + FLAGS

        Dim returnValue As Integer
        returnValue = SHFileOperation(lpFileOp)

        Return returnValue
    End Function

    ''' <summary>
    ''' Moves each source to its own destination, paired by position in the two lists, and returns
    ''' the shell's result code.
    ''' </summary>
    Public Function MoveFiles(ByVal fullpaths As ArrayList, ByVal targetpaths As ArrayList, ByVal nonconfirmation As Boolean) As Integer
        Dim sFrom As String = String.Empty
        Dim sTo As String = String.Empty
        Dim FLAGS As Short = 0
        If nonconfirmation = True Then
            FLAGS = FOF_NOCONFIRMATION
        End If
        For Each path As String In fullpaths
            sFrom = sFrom & path & vbNullChar
        Next
        sFrom = sFrom & vbNullChar

        For Each path As String In targetpaths
            sTo = sTo & path & vbNullChar
        Next
        sTo = sTo & vbNullChar

        Dim lpFileOp As New SHFILEOPSTRUCT
        lpFileOp.wFunc = FO_MOVE
        lpFileOp.pFrom = sFrom
        lpFileOp.pTo = sTo
        ' FOF_MULTIDESTFILES makes the shell read pTo as one destination per pFrom entry instead
        ' of a single folder.
        lpFileOp.fFlags = FOF_MULTIDESTFILES + FOF_ALLOWUNDO + FLAGS

        Dim returnValue As Integer
        returnValue = SHFileOperation(lpFileOp)

        Return returnValue
    End Function

    ''' <summary>
    ''' Copies every listed path into the folder targetpath and returns the shell's result code.
    ''' </summary>
    Public Function CopyFiles(ByVal fullpaths As ArrayList, ByVal targetpath As String, ByVal nonconfirmation As Boolean) As Integer
        Dim sFrom As String = String.Empty
        Dim FLAGS As Short = 0
        Dim renameOnCollision As Short = 0
        If nonconfirmation = True Then
            FLAGS = FOF_NOCONFIRMATION
        End If
        For Each path As String In fullpaths
            sFrom = sFrom & path & vbNullChar
            ' Plain string comparison, so "C:\Pics\a.jpg" copied to "C:\Pics" turns on
            ' rename-on-collision, but a targetpath of "C:\Pics\" or in different letter case does
            ' not.
            If IO.Path.GetDirectoryName(path) = targetpath Then
                renameOnCollision = FOF_RENAMEONCOLLISION
            End If
        Next
        sFrom = sFrom & vbNullChar

        Dim lpFileOp As New SHFILEOPSTRUCT
        lpFileOp.wFunc = FO_COPY
        lpFileOp.pFrom = sFrom
        lpFileOp.pTo = targetpath & vbNullChar
        ' With FOF_RENAMEONCOLLISION the shell gives a copy into its own folder a new name instead
        ' of asking to overwrite.
        lpFileOp.fFlags = FOF_ALLOWUNDO + FLAGS + renameOnCollision

        Dim returnValue As Integer
        returnValue = SHFileOperation(lpFileOp)

        Return returnValue
    End Function

    ''' <summary>
    ''' Copies each source to its own destination, paired by position in the two lists, and returns
    ''' the shell's result code.
    ''' </summary>
    Public Function CopyFiles(ByVal fullpaths As ArrayList, ByVal targetpaths As ArrayList, ByVal nonconfirmation As Boolean) As Integer
        Dim sFrom As String = String.Empty
        Dim sTo As String = String.Empty
        Dim FLAGS As Short = 0
        If nonconfirmation = True Then
            FLAGS = FOF_NOCONFIRMATION
        End If
        For Each path As String In fullpaths
            sFrom = sFrom & path & vbNullChar
        Next
        sFrom = sFrom & vbNullChar

        For Each path As String In targetpaths
            sTo = sTo & path & vbNullChar
        Next
        sTo = sTo & vbNullChar

        Dim lpFileOp As New SHFILEOPSTRUCT
        lpFileOp.wFunc = FO_COPY
        lpFileOp.pFrom = sFrom
        lpFileOp.pTo = sTo
        ' As in the paired MoveFiles, FOF_MULTIDESTFILES makes each pTo entry the destination of
        ' the pFrom entry at the same position.
        lpFileOp.fFlags = FOF_MULTIDESTFILES + FOF_ALLOWUNDO + FLAGS

        Dim returnValue As Integer
        returnValue = SHFileOperation(lpFileOp)

        Return returnValue
    End Function

    ''' <summary>
    ''' Shortens a path for display by keeping the root, "...\" and as many trailing segments as fit
    ''' in maxlen, trying three, then two, then one for a file and two, then one for a folder. The
    ''' last attempt may still be longer than maxlen.
    ''' </summary>
    Public Function ShortName(ByVal fullpath As String, ByVal maxlen As Integer) As String
        Dim pathitems() As String
        Dim maxitem As Integer
        Dim shortitem As String
        Dim slashPrefix As String = String.Empty

        ' The UNC prefix is removed so splitting on "\" does not produce empty leading segments,
        ' and it is put back at the end.
        If fullpath.StartsWith(DoubleSlash) Then
            fullpath = fullpath.Substring(2)
            slashPrefix = DoubleSlash
        End If
        ' Whether the path names a file is judged only by an extension on the last segment, so a
        ' folder whose name contains a dot takes the file branch.
        pathitems = (fullpath.Split("\"c))
        maxitem = pathitems.GetLength(0) - 1
        If System.IO.Path.GetExtension(fullpath) = String.Empty Then
            'Geen file
            If Len(fullpath) > maxlen And pathitems.GetLength(0) > 2 Then
                ' Folder case, e.g. "C:\aaaa\bbbb\cccc" with maxlen 12 gives "C:\...\bbbb\cccc"
                ' (16 chars), which is still too long and becomes "C:\...\cccc".
                shortitem = System.IO.Path.GetPathRoot(fullpath) & "...\" & _
                pathitems((maxitem - 1)) & System.IO.Path.DirectorySeparatorChar & pathitems(maxitem)
                If Len(shortitem) > maxlen Then
                    shortitem = System.IO.Path.GetPathRoot(fullpath) & "...\" & _
                    pathitems(maxitem)
                End If
                ShortName = shortitem
            Else
                ShortName = fullpath
            End If
        Else
            'Wel file
            If Len(fullpath) > maxlen And pathitems.GetLength(0) > 3 Then
                ' File case, e.g. "C:\data\a\b\c\photo.jpg" (23 chars, 6 segments) with maxlen 20
                ' gives "C:\...\b\c\photo.jpg", exactly 20 chars, so it is kept.
                shortitem = System.IO.Path.GetPathRoot(fullpath) & "...\" & _
                pathitems((maxitem - 2)) & System.IO.Path.DirectorySeparatorChar & _
                pathitems((maxitem - 1)) & System.IO.Path.DirectorySeparatorChar & _
                pathitems(maxitem)
                ' Drops to the last two segments when three trailing segments still exceed maxlen.
                If Len(shortitem) > maxlen Then
                    shortitem = System.IO.Path.GetPathRoot(fullpath) & "...\" & _
                    pathitems((maxitem - 1)) & System.IO.Path.DirectorySeparatorChar & _
                    pathitems(maxitem)
                End If
                ' Last resort is the root plus the file name alone, whatever its length.
                If Len(shortitem) > maxlen Then
                    shortitem = System.IO.Path.GetPathRoot(fullpath) & "...\" & _
                    pathitems(maxitem)
                End If
                ShortName = shortitem
            Else
                ShortName = fullpath
            End If
        End If
        ' For a stripped UNC path, GetPathRoot above saw a relative path and returned an empty
        ' root, so the result here starts with "\\...\".
        ShortName = slashPrefix & ShortName
    End Function

End Class
