' Resizes a list of picture files into an output folder, running on a BackgroundWorker thread.
' Resize drives the loop. Each source is named by the lowercase hex MD5 of its contents plus its
' original extension. An output that already exists is reused, and only its dimensions are read.
' Otherwise ResizePic scales the source into a bounding box. Each success is collected into a
' PicInfo array and gets a .dat file holding the source path. Callers set Files, outputFolder,
' both size fields and threadContextId before calling Resize.
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Text
Public Class PictureResizer
   ''' <summary>
   ''' Time of the last progress report, used to limit ReportProgress to at most one call per 200
   ''' ms.
   ''' </summary>
   Dim LastReport As DateTime
   Public Files As System.Collections.Specialized.StringCollection
   Public outputFolder As String

   ''' <summary>
   ''' Bounding box in pixels that resized pictures must fit inside; pictures already smaller are
   ''' never enlarged.
   ''' </summary>
   Public _resizeHeight As Int32
   Public _resizeWidth As Int32
   ''' <summary>
   ''' Copied unchanged into PictureResizerResult.threadContextId when the loop finishes.
   ''' </summary>
   Public threadContextId As String

   ''' <summary>
   ''' Progress payload passed as the ReportProgress user state, naming the file currently being
   ''' processed.
   ''' </summary>
   Public Class CurrentState
      Public curFile As String
   End Class

   ''' <summary>
   ''' Reports progress through worker and places a PictureResizerResult in e.Result, which stays
   ''' unset when cancellation stops the loop early.
   ''' </summary>
   Public Sub Resize(ByVal worker As BackgroundWorker, ByVal e As DoWorkEventArgs)
      Dim resultPics As PicInfo()
      Dim resultIndex As Integer = 0

      Dim di As New DirectoryInfo(Me.outputFolder)
      Dim success As Boolean = False
      Dim result As PictureResizerResult
      Dim theInfo As New PicInfo
      success = False

      ' Starts with one element, so when no file succeeds the returned array still holds this
      ' single default PicInfo.
      ReDim resultPics(0)
      If Not di.Exists Then
         di.Create()
      End If

      LastReport = Now
      For Each fil As String In Me.Files
         Dim theFileInfo As New FileInfo(fil)
         ' The content hash names the output, so two sources with identical bytes map to one
         ' destination and the second one is reused. A source that cannot be opened throws here,
         ' out of Resize.
         Dim dest As String = di.FullName & Path.DirectorySeparatorChar & MD5CalcFile(fil) & theFileInfo.Extension
         ' Checked after hashing, so the first report only appears once 200 ms have passed since
         ' the loop started.
         If (DateTime.Now - LastReport).TotalMilliseconds > 200 Then
            Dim curState As New CurrentState
            curState.curFile = fil
            worker.ReportProgress(0, curState)
            LastReport = DateTime.Now
         End If
         ' The output already exists, so it is opened only to read its size and is flagged as
         ' reused.
         If File.Exists(dest) Then
            success = True
            theInfo = New PicInfo
            Dim tmpPic As New Bitmap(dest)
            theInfo.resizeHeight = tmpPic.Height
            theInfo.resizeWidth = tmpPic.Width
            tmpPic.Dispose()
            theInfo.fileAlreadyExisted = True
         Else
            success = ResizePic(fil, dest, theInfo)
         End If
         If success Then
            ' Grows by one per success, so skipped files leave no gaps in the array.
            ReDim Preserve resultPics(resultIndex)
            resultPics(resultIndex) = theInfo
            resultPics(resultIndex).OriginalFile = fil
            resultPics(resultIndex).ResizedFile = dest
            resultIndex = resultIndex + 1
            'saving the original path to the Thumbnails-Picture also
            Dim datDest As String = Path.ChangeExtension(dest, ".dat")
            System.IO.File.WriteAllText(datDest, fil)
         End If
         ' Checked after each file, so a cancel takes effect only once the current file is done.
         If worker.CancellationPending Then
            e.Cancel = True
            Exit Sub
         End If
      Next
      result.threadContextId = Me.threadContextId
      result.output_files = resultPics
      e.Result = result
   End Sub

   ''' <summary>
   ''' Scales src to fit the bounding box while keeping its aspect ratio, and always saves the
   ''' result as JPEG to dest whatever dest's extension is. Any exception is swallowed and yields
   ''' False.
   ''' </summary>
   Private Function ResizePic(ByVal src As String, ByVal dest As String, ByRef out_Info As PicInfo) As Boolean
      Dim Retour As Boolean = False
      Dim maxHeight As Integer = _resizeHeight
      Dim maxWidth As Integer = _resizeWidth
      Dim newHeight As Integer = _resizeHeight
      Dim newWidth As Integer = _resizeWidth

      Dim newImage As Image = Nothing
      Dim newGraphics As Graphics = Nothing
      Dim sourceImage As Image = Nothing
      out_Info = Nothing
      Try
         sourceImage = Bitmap.FromFile(src)

         Dim ratioH As Single = newHeight / sourceImage.Height
         Dim ratioW As Single = newWidth / sourceImage.Width

         If sourceImage.Height = 0 Or sourceImage.Width = 0 Then
            Return False
         End If

         ' Pictures already inside the box keep their original size.
         If sourceImage.Width <= newWidth And sourceImage.Height <= newHeight Then
            maxHeight = sourceImage.Height
            maxWidth = sourceImage.Width
         Else

            ' With a 200x150 box, an 800x400 source gives ratioW 0.25 and 0.25*400=100 < 150, so
            ' the output is 200x100. A 400x800 source gives 0.5*800=400, so the output is
            ' ceil(0.1875*400)=75 by 150.
            If (ratioW * sourceImage.Height) < newHeight Then
               maxHeight = Math.Ceiling(ratioW * sourceImage.Height)
               maxWidth = newWidth
            Else
               maxWidth = Math.Ceiling(ratioH * sourceImage.Width)
               maxHeight = newHeight
            End If
         End If
         out_Info.resizeHeight = maxHeight
         out_Info.resizeWidth = maxWidth
         ' 24-bit RGB canvas with no alpha channel.
         newImage = New Bitmap(maxWidth, maxHeight, PixelFormat.Format24bppRgb)
         newGraphics = Graphics.FromImage(newImage)

         newGraphics.CompositingQuality = CompositingQuality.HighQuality
         newGraphics.SmoothingMode = SmoothingMode.HighQuality
         newGraphics.InterpolationMode = InterpolationMode.HighQualityBicubic

         newGraphics.DrawImage(sourceImage, 0, 0, maxWidth, maxHeight)
         newImage.Save(dest, ImageFormat.Jpeg)
         Retour = True
      Catch ex As Exception
      Finally
         '--- Nettoyage des Memoires
         If Not newImage Is Nothing Then newImage.Dispose()
         If Not sourceImage Is Nothing Then sourceImage.Dispose()
         If Not newGraphics Is Nothing Then newGraphics.Dispose()
      End Try
      Return Retour
   End Function

   ''' <summary>
   ''' Hashes the whole file content with MD5 and returns 32 lowercase hex digits.
   ''' </summary>
   Private Function MD5CalcFile(ByVal strPath As String) As String
      ' 2. Créer un objet de type FileStream qui va lire le fichier
      Dim objFileStream As System.IO.FileStream
      objFileStream = New System.IO.FileStream(strPath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
      ' 3. Créer un objet de type  MD5CryptoServiceProvider 
      Dim objMD5CryptoService As System.Security.Cryptography.MD5CryptoServiceProvider
      objMD5CryptoService = New System.Security.Cryptography.MD5CryptoServiceProvider()
      ' 4. Appeler la méthode ComputeHash de la variable créée précédemment.
      Dim bytResult() As Byte
      bytResult = objMD5CryptoService.ComputeHash(objFileStream)
      ' 5. Fermer le flux
      objFileStream.Close()
      objFileStream = Nothing
      objMD5CryptoService = Nothing
      ' 6. Retourner le réultat
      Return ByteArrayToString(bytResult)
   End Function
   ''' <summary>
   ''' Writes two hex digits per byte, lowered at the end; for example, bytes 0x0A,0xFF give "0aff".
   ''' </summary>
   Private Function ByteArrayToString(ByVal arrInput() As Byte) As String
      Dim i As Integer
      Dim sb As New StringBuilder(arrInput.Length)
      For i = 0 To arrInput.Length - 1
         sb.Append(arrInput(i).ToString("X2"))
      Next
      Return sb.ToString().ToLower
   End Function


End Class
