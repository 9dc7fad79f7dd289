Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Collections.Specialized
Imports System.IO.Path


Public Partial Class MainForm
	#Region "Private definitions"
	Private scanFolder As String = ""
	#End Region

	Public urlPath As String
	Public urlFile As String
	Public thumbnailsSavePath As String


	Public Sub New()
		InitializeComponent()

		Dim thumbDir as DirectoryInfo
		Dim fileInfo As FileInfo
		Dim htmlFile As String

		' An executable path containing "debug", in any case, uses a fixed page folder instead of
		' the www folder next to the executable.
		If (InStr(1,Application.ExecutablePath, "debug", CompareMethod.Text) > 0) Then
			' Use demo path
			urlPath = "I:\projects\coolpicturemailer\www"
		Else
			fileInfo = New FileInfo(Application.ExecutablePath)
			urlPath = fileInfo.Directory.FullName
			If (Strings.Right(urlPath,1) <> DirectorySeparatorChar) Then
				urlPath += DirectorySeparatorChar
			End If
			urlPath += "www"
		End If

		' This guarantees a trailing separator before file names are appended.
		If (Strings.Right(urlPath,1) <> DirectorySeparatorChar) Then urlPath += DirectorySeparatorChar

		urlFile 	= "index.html"
		' The thumbnails live under the www folder so the page can refer to them by a relative
		' path.
		thumbnailsSavePath = urlPath + "thumbs"

		thumbDir = New DirectoryInfo(thumbnailsSavePath)

		Try
			If (Not(thumbDir.Exists)) Then
				thumbDir.Create()
			Else
				' An existing cache is emptied at start-up so thumbnails from an earlier run are
				' not shown again.
				cleanThumbnailCache()
			End If

		Catch e As Exception
			MsgBox("Error creating directory '" & thumbDir.FullName & "'. Please make sure your account has sufficient rights to run this application. Cannot continue.", MsgBoxStyle.Critical, Nothing)
			Close()
			Exit Sub
		End Try

		htmlFile = urlPath + urlFile

		web.Navigate(htmlFile)
	End Sub

	Sub MainFormSizeChanged(sender As [Object], e As EventArgs)

	End Sub


	Public Sub OnResizingPicture(curfile As String)
		Dim args(0) As String
		Const maxchars As Integer = 40

		' Long names keep their last 37 characters behind "...", so the text is never longer than
		' 40. A 50-character path shows as "..." plus its last 37 characters.
		If (Len(curfile) > maxchars) Then
			curfile = Strings.Right(curfile, maxchars - 3)
			curfile = "..." & curfile

		End If

		args(0) = curfile
		web.Document.InvokeScript("onResizePictureChange", args)


	End Sub

	Sub setPageControlsEnabled(enabled As Boolean)
		Dim args(0) As String


		' The script expects "y" to disable the controls, so enabled = False sends "y".
		args(0) = IIf( enabled = False, "y", "n")

		web.Document.InvokeScript("setControlsDisabled", args)

	End Sub


	Sub OnScanningDir(cur_dir as String)
		Dim args(0) As String
		Const maxchars As Integer = 40

		If (Len(cur_dir) > maxchars) Then
			cur_dir = Strings.Right(cur_dir, maxchars - 3)
			cur_dir = "..." & cur_dir

		End If

		args(0) = cur_dir
		web.Document.InvokeScript("onScanFolderChange", args)

	End Sub

	Sub setProgressLabel(text As String)
		Dim args(0) As String
		args(0) = text
		web.Document.InvokeScript("setProgress", args)
	End Sub

	''' <summary>
	''' These strings must stay in step with editOpToMacro, because they are read back from the .dat
	''' files. Any unknown line maps to RotateNoneFlipNone, which doSendMail treats as no edit.
	''' </summary>
	Function macroToEditOp( ms as String ) As RotateFlipType
		Select Case ms
			case "rotate"
				Return RotateFlipType.Rotate90FlipNone
			Case "horizontal"
				Return RotateFlipType.RotateNoneFlipX
			Case "vertical"
				Return RotateFlipType.RotateNoneFlipY
			Case Else
				Return RotateFlipType.RotateNoneFlipNone
		End Select

	End Function

	''' <summary>
	''' An operation with no macro gives "", which doSendMail skips as too short.
	''' </summary>
	Function editOpToMacro( ft as RotateFlipType) as String
		Select Case ft
			Case RotateFlipType.Rotate90FlipNone
				Return "rotate"
			Case RotateFlipType.RotateNoneFlipX
				Return "horizontal"
			Case RotateFlipType.RotateNoneFlipY
				Return "vertical"
			Case Else
				Return ""
		End Select


	End Function


	Sub editThumbnailPicture(picId As String, editOperation As RotateFlipType)

		Dim src_file As String = getPictureByID(picId)
		Dim args(2) As String
		Dim queryPos As integer
		Dim newHeight, newWidth As Integer
		Dim tempFile as String


		queryPos = InStr(1, src_file, "?", CompareMethod.Text)
		If (queryPos > 0) Then src_file = Strings.Left(src_file, queryPos-1)

		dim localUri as New Uri (src_file)
		' rotatePicture opens dst with FileMode.Create before it reads src. Passing the same path
		' would truncate the picture, so the result goes to a ".tmp" file next to it and is copied
		' back afterwards.
		tempFile = localUri.LocalPath + ".tmp"

		If (rotatePicture(localUri.LocalPath, tempFile, 100, newHeight, newWidth, editOperation)) then

			Try
				File.Copy(tempFile, localUri.LocalPath, True)
				File.Delete(tempFile)
			Catch e As Exception
				MsgBox("copy err: "+ e.Message)
			End Try


			args(0) = picId
			args(1) = newHeight.ToString()
			args(2) = newWidth.ToString()

			web.Document.InvokeScript("reloadPicture", args)

			' Update .dat file
			Dim datFile as String
			Dim txt as String

			' Every thumbnail has a companion file with the same name and a ".dat" extension. Its
			' first line is the original picture path, and each later line is one edit macro.
			datFile = Path.ChangeExtension(localUri.LocalPath, ".dat")

			txt = File.ReadAllText(datFile)

			' Each edit is appended on its own CRLF-separated line. After a rotate and then a
			' vertical flip the file reads "<original>", "rotate", "vertical".
			txt = txt + ControlChars.Cr + ControlChars.Lf + editOpToMacro(editOperation)
			File.WriteAllText(datFile, txt)

		End If


	End Sub


	''' <summary>
	''' We wijken sterk af van de doorsnee .NET webbrowser-component langs hier.
	''' In plaats van het nemen van shortcuts m.b.v. de Javascript-API van Internet explorer en
	''' hacks aan de Win32 message-loop (om evt. popups/alerts/prompts op te kunnen vangen en
	''' van eigen implementaties te kunnen voorzien) gebruiken we e.e.a. zoals de eerste allereerste
	''' browsers het deden. We zorgen er (de html-pagina) voor dat de html-pagina event handler-functies
	''' oproept die uiteindelijk stokken in de .navigate() functie. Hier implementeren we het afvangen van
	''' JavaScript HOST-calls.
	''' </summary>
	''' <param name="sender"> webbrowser </param>
	''' <param name="e"> navigation event parameters</param>
	Sub WebNavigating(sender As [Object], e As WebBrowserNavigatingEventArgs)
		Dim hostcontrol As String = ""
		Dim ScriptSubPos As Integer = 0

		' The page calls into the host by navigating to "javascript:HOST_name(...)". The prefix is
		' 16 characters, so the name starts at position 17. Cancelling keeps the browser from
		' acting on the navigation. For example, "javascript:HOST_SendMail();" becomes "SendMail".
		If (Mid(e.Url.ToString(), 1, 16) = "javascript:HOST_") Then
			e.Cancel = true


			hostcontrol = Mid(e.Url.ToString(), 17) ' l.h.s.-funcs altijd van vorm javascript:HOST_xxxx(), zie .html code
			ScriptSubPos = InStr(1, hostcontrol, "(", CompareMethod.Binary )
			' The name ends at the first "(". A name without parentheses is kept whole and only
			' has its semicolons stripped below.
			if ScriptSubPos > 0 Then hostcontrol = Mid(hostcontrol, 1, ScriptSubPos-1)

			hostcontrol = Replace(hostcontrol, ";", "",1,-1, CompareMethod.Binary)

			' Nu hostcontrol omgezet in functienaam dan enige handlers daarvoor toevoegen
			Select Case hostcontrol
				Case "LogoClick"
					Dim url As String
					url = "http://www.norratro.nl"
					' Mono's Process.Start of a web address gives up before it tries xdg-open.
					If Environment.OSVersion.Platform = PlatformID.Unix Then System.Diagnostics.Process.Start("xdg-open", url) Else System.Diagnostics.Process.Start(url)

				Case "SendMail"
					' Fine. User clicked "Send !" button. Lets feed a message to our mailer his way:
					setPageControlsEnabled(False)
					' True means the work was handed to a background worker, and the completion
					' handlers re-enable the controls. False means sending stopped early, so the
					' controls are re-enabled here.
					If  not doSendMail() Then
						setPageControlsEnabled(True)
					End If

				case "PictureDeleted"
					' Hmm, user deleted a picture.

					Dim fileName as String = web.Document.InvokeScript("getLastDeletedPicture")
					Dim queryPos as integer

					queryPos = InStr(1, fileName, "?", CompareMethod.Text)
					If (queryPos > 0) Then filename = Strings.Left(filename, queryPos -1)

					Dim uriPath as New Uri(fileName)

					Try
					File.Delete(Path.ChangeExtension(uriPath.LocalPath, ".dat"))
					File.Delete(uriPath.LocalPath)
					Catch ex as exception
						MsgBox("Error deleting temporary file '" & UriPath.LocalPath & "' : " & ex.message)
					End Try


				Case "ClearCache"
					cleanThumbnailCache()


				Case "RotatePicture"
					editThumbnailPicture(web.Document.InvokeScript("getCurrentToolbarImageId"), RotateFlipType.Rotate90FlipNone)

				Case "HorizontalFlipPicture"
					editThumbnailPicture(web.Document.InvokeScript("getCurrentToolbarImageId"), RotateFlipType.RotateNoneFlipX)

				Case "doVerticalFlipPicture"
					editThumbnailPicture(web.Document.InvokeScript("getCurrentToolbarImageId"), RotateFlipType.RotateNoneFlipY)


				case "AddFile"
					openFile.Multiselect = True

					if openFile.ShowDialog() = DialogResult.OK Then
						Dim files As StringCollection = New StringCollection
						files.AddRange(openFile.FileNames)

						' Thumbnails are made within 128x128, while "optimized" sending resizes to
						' 640x480.
						StartResizing(files, thumbnailsSavePath, 128, 128, "AddFiles" )
					End If

				case "AddFolder"

					if folderBrowser.ShowDialog() = DialogResult.OK Then
						setPageControlsEnabled(false)

						scanFolder = folderBrowser.SelectedPath

						Dim args(1) As String
						args(0) = folderBrowser.SelectedPath
						' The Boolean is stored in a String array, so the script receives "True".
						args(1) = true
						web.Document.InvokeScript("showAddFolderPopup", args)

					End If

				case "ScanFolder"
					Dim scanSubFolders As Boolean = false
					Dim args(0) As String
					Dim folderNm As String = web.Document.InvokeScript("getScanFolder")

					' The script's return value is converted to Boolean when it is assigned.
					scanSubFolders = web.Document.InvokeScript("getScanSubFolders")
					args(0) = folderNm

					Dim info As DirectoryInfo = New DirectoryInfo(folderNm)
					If (not(info.Exists)) Then
						MsgBox("This folder does not exist", MsgBoxStyle.Exclamation, "Error")
					Else
						web.Document.InvokeScript("showScanFolderPopup", args)

						StartFolderScanning(folderNm, "*.jpg", scanSubFolders)
					End If

			End Select


		End If
	End Sub

	'------------------------------------------------------------------------
	'  S T A R T   B A C K G R O U N D   W O R K E R   (Folder Scan thread)
	'------------------------------------------------------------------------

	Sub WorkerScannerRunWorkerCompleted(sender As [Object], e As RunWorkerCompletedEventArgs)

		web.Document.InvokeScript("onScanFolderDone")

		dim files as StringCollection = DirectCast(e.Result, StringCollection)
		StartResizing (files, thumbnailsSavePath, 128, 128, "AddFolder")
	End Sub

	Sub WorkerScannerProgressChanged(sender As [Object], e As ProgressChangedEventArgs)
		Dim currentState As FolderScanner.CurrentState = DirectCast(e.UserState,FolderScanner.CurrentState)

		OnScanningDir(currentState.curDir)

	End Sub

	Sub WorkerScannerDoWork(sender As [Object], e As DoWorkEventArgs)
		' On a side note. Why is almost every BackgroundWorker tutorial so ugly ?
		Dim worker As BackgroundWorker = DirectCast(sender, BackgroundWorker)
		Dim arg As FolderScanner = DirectCast(e.Argument, FolderScanner)

		arg.Scan(worker, e)
	End Sub


	Sub StartFolderScanning( rootFolder As String, fileMask As String, scanSubFolders As Boolean)
		Dim folderScanInstance As New FolderScanner

		folderScanInstance.fileMask = fileMask
		folderScanInstance.rootFolder = rootFolder
		folderScanInstance.scanSubFolders = scanSubFolders
		' The thumbnail folder is excluded so that generated thumbnails are not scanned back in as
		' new pictures.
		folderScanInstance.ignoreDirs.Add (thumbnailsSavePath)

		workerScanner.RunWorkerAsync(folderScanInstance)

	End Sub


	Sub StartResizing (input_files As StringCollection, outputFolder As String, height As Integer, width As Integer, threadContextID As String)

		Dim resizer As New PictureResizer
		web.Document.InvokeScript("showResizingPopup")

		resizer.Files 			= input_files
		resizer.outputFolder 	= outputFolder
		resizer._resizeHeight 	= height
		resizer._resizeWidth  	= width
		resizer.threadContextId = threadContextID

		workerResizer.RunWorkerAsync(resizer)
	End Sub

	Sub WorkerResizerDoWork(sender As [Object], e As DoWorkEventArgs)

		Dim worker As BackgroundWorker = DirectCast(sender, BackgroundWorker)
		Dim arg As PictureResizer = DirectCast(e.Argument, PictureResizer)

		arg.Resize(worker, e)

	End Sub

	Sub WorkerResizerRunWorkerCompleted(sender As [Object], e As RunWorkerCompletedEventArgs)
		Dim res As PictureResizerResult = DirectCast(e.Result, PictureResizerResult)

		' The same resizer worker serves both adding thumbnails and sending. threadContextId
		' decides which path the result takes. Starting it again while it is busy makes
		' RunWorkerAsync throw InvalidOperationException.
		if (res.threadContextId = "SendMail") Then
			if not doSendMailPart2(res.output_files) Then
				setPageControlsEnabled(True)
			End If
		Else
			Dim picInfos As PicInfo()
			picInfos = res.output_files

			OnResizingPicture("Processing images, please wait...")
			web.Document.InvokeScript("onResizeDone")


			' A picture that is already in the cache is replaced by a fresh PicInfo. addPictures
			' skips any entry whose ResizedFile is Nothing, so the page does not get a second
			' thumbnail for it.
			For Each p As PicInfo In picInfos
				If (p.fileAlreadyExisted) Then
					picInfos(Array.IndexOf(picInfos, p)) = New PicInfo
				End If
			Next

			addPictures (picInfos)
			setPageControlsEnabled(True)

		End If

	End Sub


	Sub WorkerResizerProgressChanged(sender As [Object], e As ProgressChangedEventArgs)
		Dim currentState As PictureResizer.CurrentState = DirectCast(e.UserState,PictureResizer.CurrentState)

		OnResizingPicture(currentState.curFile)

	End Sub

	''' <summary>
	''' Add pictures to selection
	''' </summary>
	''' <param name="pic"></param>
	Function addPicture(ByRef pic As PicInfo) As Boolean
		Dim args(2) As String
		Dim thumbsFolder As DirectoryInfo = New DirectoryInfo( thumbnailsSavePath)
		Dim picFile As FileInfo = New FileInfo(pic.ResizedFile)


		' The src is relative to the page, for example "thumbs/a.jpg".
		args(0) = thumbsFolder.Name + "/" + picFile.Name
		args(1) = pic.resizeHeight.ToString()
		args(2) = pic.resizeWidth.ToString()

		web.Document.InvokeScript("insertPicture", args )

	End Function

	''' <summary>
	''' Erase thumbnail cache
	''' </summary>
	Sub cleanThumbnailCache()
		emptyFolder(thumbnailsSavePath)
	End Sub


	''' <summary>
	''' Erase all files inside a folder. No messagebox.
	''' </summary>
	''' <param name="path">folder name</param>
	''' <returns>true on success, false on failure</returns>
	Function emptyFolder(path As String) As Boolean
		Dim root as DirectoryInfo = New DirectoryInfo(path)
		Dim res As Boolean = true

		' GetFiles lists only the top level, so subfolders such as output and final are left in
		' place with their contents.
		For Each fi As FileInfo In root.GetFiles()
			Try
				fi.Delete
			Catch e As Exception
				res = false
			End Try
		Next

		Return res
	End Function


	''' <summary>
	''' Add multiple pictures (identified by array *pics*) to selection.
	''' </summary>
	Function addPictures(ByRef pics As PicInfo()) As Boolean
		Dim picFile As FileInfo
		Dim thumbsFolder As DirectoryInfo = New DirectoryInfo( thumbnailsSavePath)
		Dim args(2) As Object

		For Each p As PicInfo In pics
			If ( p.ResizedFile  is nothing ) Then
				Continue For
			End If

			picFile     =  New Fileinfo (p.ResizedFile)

			args(0) = thumbsFolder.Name + "/" + picFile.Name
			args(1) = p.resizeHeight
			args(2) = p.resizeWidth


			web.Document.InvokeScript("insertPicture", args )


		Next

	End Function


	''' <summary>
	'''   Rotate a jpeg picture while preserving orientation.
	'''   We read the sourcefile and save it to the destination file specified.
	'''   Quality defaults to 100, thus retaining almost all of the original image detail.
	'''
	'''	 out_height and out_width are set to the new, rotated picture dimensions
	''' </summary>
	''' <param name="src">sourcefile to rotate</param>
	''' <param name="dst">destination file to save the rotated picture to</param>
	''' <param name="qualityLevel">picture quality (100 = best quality, 0 = best compression)</param>
	''' <returns>true on success, false on failure</returns>
	Function rotatePicture (src As String, dst As String, qualityLevel As Long, ByRef out_height As Integer, ByRef out_width As Integer, rtype As RotateFlipType) As Boolean
		' Create encoding settings
		Dim retval As Boolean = False

		Dim fsin As FileStream = Nothing
		Dim fsout As FileStream = Nothing

		Dim mapPicOut As Bitmap = Nothing
		Dim mapPic As Bitmap = Nothing

		Dim encPars As EncoderParameters = New EncoderParameters(1)
		encPars.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, qualityLevel)
		Dim encInfo As ImageCodecInfo = GetEncoderInfo("image/jpeg")

		Try
			fsin   = New FileStream(src, FileMode.Open)
			fsout  = New FileStream(dst, FileMode.Create)

			' Load picture to rotate and clone
			mapPic = new Bitmap (fsin)
			' The clone lets the source bitmap and its stream be released before the output is
			' written.
			mapPicOut = mapPic.Clone()

			' Dispose of source bitmap
			mapPic.Dispose()
			fsin.Close()

			mapPicOut.RotateFlip(rtype)
			mapPicOut.Save (fsout, encInfo , encPars )

			fsout.Close()

			' The dimensions are read after RotateFlip, so a 90° turn swaps them. A 640x480
			' picture reports width 480 and height 640.
			out_height = mapPicOut.Height
			out_width  = mapPicOut.Width

			retval = true
		Catch e As Exception
			MsgBox ("rotatePicture: " & e.Message )
			retval = false
		Finally

			If not(mapPicOut is Nothing) Then mapPicOut.Dispose

			If Not (fsin Is Nothing) Then fsin.Close
			If Not (fsout Is Nothing) Then fsout.Close

		End Try

		Return retval
	End Function

	''' <summary>
	''' Get raw picture source file by its HTML DOM Element ID. Unescape entities.
	''' </summary>
	''' <param name="id">id of element to retrieve by</param>
	Function getPictureByID (id As String) As String
		Dim args(0) As String
		args(0) = id

		Return web.Document.InvokeScript("getPictureSrcById", args)
	End Function

	Sub Button1Click(sender As [Object], e As EventArgs)

	End Sub

	Sub MainFormFormClosed(sender As [Object], e As FormClosedEventArgs)
		cleanThumbnailCache()
	End Sub

	'
	' Image saving with quality control
	'
	Private Sub SaveJPGWithCompressionSetting(ByVal image As Image, ByVal szFileName As String, ByVal lCompression As Long)
		Dim eps As EncoderParameters = New EncoderParameters(1)
		eps.Param(0) = New EncoderParameter(Encoder.Quality, lCompression)
		Dim ici As ImageCodecInfo = GetEncoderInfo("image/jpeg")
		image.Save(szFileName, ici, eps)
	End Sub

	Private Function GetEncoderInfo(ByVal mimeType As String) As ImageCodecInfo
		Dim j As Integer
		Dim encoders As ImageCodecInfo()
		encoders = ImageCodecInfo.GetImageEncoders()
		For j = 0 To encoders.Length
			If encoders(j).MimeType = mimeType Then Return encoders(j)
		Next j
		Return Nothing
	End Function

	Function doSendMail() As Boolean
		Dim output_folder As String = thumbnailsSavePath
		Dim result As Boolean = false
		Dim picDocument    As HtmlDocument
		Dim picFile        As FileInfo
		Dim picSrc         As String
		Dim datFile        As String
		Dim picUri         As Uri
		Dim img            As HtmlElement
		Dim firstLine      As Boolean
		Dim outputFolder   As String
		Dim editOp         As RotateFlipType
		Dim outputFiles    As StringCollection


		outputFiles =New System.Collections.Specialized.StringCollection

		' Fixed imagesize, future release can have 2 sizes minimum which can be specified by user
		const height As Integer = 640
		Const width  As Integer = 480

		'Create an encoder parameter for the image encoder
		Const quality   As Integer           = 100 ' or something else
		Dim     encPars As EncoderParameters = New EncoderParameters(1)
		encPars.Param(0)                     = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, quality)

		' Get the JPG codec
		Dim     encInfo As ImageCodecInfo = GetEncoderInfo("image/jpeg")
		'
		' First, setup output folders
		'
		If (Strings.Right(output_folder, 1) <> DirectorySeparatorChar) Then output_folder += DirectorySeparatorChar
		' Send output goes to thumbs\output\, and "optimized" resizing writes a further final\
		' below it.
		output_folder += "output" & DirectorySeparatorChar

		If (Directory.Exists(output_folder) = True) Then
			' Failing to empty an existing folder only produces a warning, and sending continues.
			If Not(emptyFolder(output_folder)) Then
				MsgBox ("Warning: Could not empty temporary folder " & output_folder)
			End If
			result = True
		Else
			Try
				Directory.CreateDirectory(output_folder)
				result = True
			Catch e As Exception
				MsgBox ("Oops: Could not create temporary folder " & output_folder)
			End Try
		End If

		If Not (result) Then
			' Couldn't setup output folder !
			MsgBox ("One or more errors occured, aborting")
			Return false
		End If

		'
		' Empty old output folders/files
		'
		clearOutputFolders()

		'
		' Now loop through all thumbnail pictures and rotate pictures as necessary
		'
		web.Document.InvokeScript("showScanFolderPopup")

		picDocument = web.Document.Window.Frames(0).Document
		For Each img In picDocument.Images
			picSrc   = img.GetAttribute("src")

			Dim queryPos As Integer = InStr(1, picSrc, "?", CompareMethod.Text)
			If queryPos > 0 Then picSrc = Strings.Left(picSrc, queryPos-1)


			If (InStr(1, picSrc, "spacer", CompareMethod.Text) = 0) Then
				picUri   = New Uri (picSrc)
				picSrc   = picUri.LocalPath

				picFile = New FileInfo(picSrc)
				if (picFile.Exists) Then
					datFile = Path.ChangeExtension(picSrc, ".dat")

					If (File.Exists(datFile)) Then
						' Closely resembles jpeg resizing but faster:
						Dim lines() As String = File.ReadAllLines(datFile)
						Dim ln As String

						Dim originalFile As String = ""
						Dim fullDestName As String = ""

						Dim editedImage As Bitmap = Nothing
						firstLine = true

						For Each ln In lines
							If (firstLine) Then
								originalFile = ln
								fullDestName = output_folder & picFile.Name
								firstline = False
							Else
								' Empty and one-character lines are ignored.
								If ( Len(ln) > 1 ) then
									editOp = macrotoEditOp(ln)
									If (editOp <> RotateFlipType.RotateNoneFlipNone ) Then
										' The original is loaded once, and each edit turns the result
										' of the edits before it.
										If (editedImage Is Nothing) Then editedImage = New Bitmap(originalFile)
										editedImage.RotateFlip( editOp)

										editedImage.Save (fullDestName, encInfo , encPars )

									End If
								End If
							End If
						Next

						' The flag is still set only when the .dat file had no lines at all.
						If ( firstline ) Then
							MsgBox("err firstline = true ")
						Else
							If Not (editedImage is nothing ) Then
								editedImage.Dispose()
							Else
								' When no edit was recorded, the original file is sent as it is
								' and nothing is written to the output folder.
								fullDestname = originalFile
							End If

							outputFiles.Add(  fullDestname )
							OnScanningDir	 (fullDestname)
						End If
					End If


				End If

			End If
		Next


		If outputFiles.Count  = 0 Then
			showDialogMessage ("Oops!", "No pictures to send!", "OK")
			Return False
		End If


		web.Document.InvokeScript("onScanFolderDone")

		If getFinalResizingMode() = "optimized" Then

			web.Document.InvokeScript("showResizingPopup")
			outputFolder = output_folder & "final" & DirectorySeparatorChar
			If Not (Directory.Exists(outputFolder)) Then
				Try
					Directory.CreateDirectory(outputFolder)
					result = True
				Catch e As Exception
					MsgBox ("Oops: Could not create temporary folder " & outputFolder)
				End Try
			End If

			StartResizing(outputFiles, outputFolder, height, width, "SendMail")

		Else
			' VB sizes the array to Count+1 slots, and the ReDim below trims it to the slots
			' actually filled. With 3 files, pics(3) has 4 slots, i ends at 3, and ReDim pics(2) keeps
			' 3. If every entry is empty, i is 0 and pics(-1) gives a zero-length array.
			Dim pics(outputFiles.Count) As PicInfo
			Dim i as Integer = 0
			For Each fileName As String In outputFiles
				If Not ( String.IsNullOrEmpty(fileName) ) Then
					pics(i) = New PicInfo

					pics(i).OriginalFile = fileName
					pics(i).ResizedFile  = fileName

					i += 1
				End If
			Next

			ReDim Preserve pics(i-1)

			' False means a validation check in doSendMailPart2 failed before the mailer started.
			If Not doSendMailPart2(pics) Then
				setPageControlsEnabled(True)
			End If

		End If

		Return True
	End Function

	function getFinalResizingMode() as String
		return web.Document.InvokeScript("getPictureSize")
	End Function


	Function doSendMailPart2 ( ByRef pics As PicInfo()) As Boolean

		Dim mail         As New MailSender
		Dim senderName   As String = getMailSenderName()
		Dim senderAddress As String = getMailSenderAddress()
		Dim smtpServer    As String = getSMTPServer()
		Dim mailSubject   As String
		Dim CCList        As String

		' Close resize popup if it's still open
		web.Document.InvokeScript("hideResizingPopup")

		' Step 1: setup mail destination and check if ok
		Dim mailTo As String =Trim(web.Document.InvokeScript("getMailRecipient"))
		CCList 				 = Trim(web.Document.InvokeScript("getMailCCs"))
		mailSubject 		 = Trim(web.Document.InvokeScript("getMailSubject"))

		' The address check only requires a non-empty value containing "@".
		If ( (mailTo = "") or (InStr(1,mailTo,"@",CompareMethod.Text) = 0 ) ) Then
			showDialogMessage ("Oops!", "Enter one or more e-mail addresses at the 'To' field!", "OK")
			Return false
		End If

		If (mailSubject = "") Then
			showDialogMessage ("Oops!", "You forgot to enter a subject!", "OK")
			Return false
		End If

		If (senderName = "") Then
			showDialogMessage ("Oops!", "Please enter your name!", "OK")
			Return false
		End If

		If ( (senderAddress = "") Or (InStr (1,senderAddress, "@", CompareMethod.Text) = 0)) Then
			showDialogMessage ("Oops!", "Please enter your e-mail address!", "OK")
			Return false
		End If

		if (smtpServer = "") then
			showDialogMessage ("Oops!", "Please enter the hostname or IP address of your outgoing mail server!", "OK")
			Return false
		End If

		' Popup to allow for progress feedback
		web.Document.InvokeScript("showProgressPopup")
		setProgressLabel	("Sending E-Mail...")

		For Each p As PicInfo In pics
			' Each attachment is passed as "resized|original" in one string.
			mail.Attachments.Add(p.ResizedFile + "|" + p.OriginalFile)
		Next

		mail.SenderAddress     = senderAddress
		mail.SenderName        = senderName
		' The page value is converted with CInt, so it must be numeric.
		mail.MaxMailSizeInMB   = CInt(web.Document.InvokeScript("getMaxMailSizeInMB"))
		mail.SMTPServer        = getSMTPServer()
		' The SMTP port is always 25.
		mail.SMTPPort          = 25
		mail.Subject           = mailSubject
		' Several recipients are separated by ";", and each piece is added as it is.
		mail.Recipients.AddRange( CStr(web.Document.InvokeScript("getMailRecipient")).Split(";"c) )
		if ( CCList <> "" ) Then
			mail.CC.AddRange    (CStr(web.Document.InvokeScript("getMailCCs")).Split(";"c) )
		End If

		workerMailer.RunWorkerAsync(mail )

		Return True
	End Function

	''' <summary>
	''' Prepare output folders for use, clear all files inside
	''' </summary>
	Sub clearOutputFolders()
		Dim output_folder As String = thumbnailsSavePath

		If (Strings.Right(output_folder, 1) <> DirectorySeparatorChar) Then output_folder += DirectorySeparatorChar
		output_folder += "output" & DirectorySeparatorChar

		If (Directory.Exists(output_folder)) then
			' Output folder exists. Clear it, ignore errors :-/
			emptyFolder( output_folder )
		End If

		' new: also delete
		Dim final_output_folder As String = output_folder + "final"

		If (Directory.Exists(final_output_folder)) Then
			emptyFolder(final_output_folder)
		End If

	End Sub


	''' <summary>
	''' Set  SMTP server
	''' </summary>
	''' <param name="server">server name</param>
	Sub setSMTPServer (server As String )
		Dim args(0) As String
		args(0) = server
		web.Document.InvokeScript("setMailServer", args)
	End Sub

	''' <summary>
	''' Retrieve SMTP server from screen
	''' </summary>
	''' <returns>SMTP server name or empty string when not set</returns>
	Function getSMTPServer() As String
		Return web.Document.InvokeScript("getMailServer")
	End Function

	''' <summary>
	''' Set sender's name
	''' </summary>
	''' <param name="name"></param>
	''' <returns>sender name</returns>
	Function setMailSenderName(name As String ) As String
		Dim args(0) As String

		args(0) = name
		Return web.Document.InvokeScript("setSenderName", args)

	End Function

	''' <summary>
	''' Get mail sender name from webform
	''' </summary>
	''' <returns>sender name</returns>
	Function getMailSenderName() As String
		Return web.Document.InvokeScript("getSenderName")
	End Function

	''' <summary>
	''' Set mail senders address
	''' </summary>
	''' <param name="address"></param>
	''' <returns>address as set, same as parameter</returns>
	Function setMailSenderAddress( address As String) As String
		Dim args(0) As String

		args(0) = address
		Return web.Document.InvokeScript("setSenderAddress", args)
	End Function

	''' <summary>
	''' Get mail sender address
	''' </summary>
	''' <returns>mail sender address</returns>
	Function getMailSenderAddress() As String
		Return web.Document.InvokeScript("getSenderAddress")
	End Function

	''' <summary>
	''' Get subject
	''' </summary>
	''' <returns></returns>
	Function getMailSubject() As String
		Return  web.Document.InvokeScript("getMailSubject")
	End Function

	''' <summary>
	''' Show Dialog Message
	''' </summary>
	''' <param name="title">dialog title: "err"/"ok"</param>
	''' <param name="text">contents, html required</param>
	''' <param name="button">button text</param>
	Sub showDialogMessage (title As String, text As String, button As String)
		Dim args(2) As String

		args(0) = title
		args(1) = text
		args(2) = button

		web.Document.InvokeScript("showDialogButton", args)
	End Sub

	Sub WorkerMailerRunWorkerCompleted(sender As [Object], e As RunWorkerCompletedEventArgs)
		Dim res As MailSenderResult = DirectCast(e.Result, MailSenderResult)

		web.Document.InvokeScript("hideProgressPopup")
		setPageControlsEnabled(True)

		If (res.mailOK)	Then
			' A count of 1 gives "E-Mail", and any other count gives "E-Mails".
			showDialogMessage ("Sent!", "Succesfully sent " + res.sentCount.ToString() + " E-Mail" + IIf(res.sentCount = 1, "", "s"), "OK")
			' The server and sender details are saved only after a successful send.
			saveSMTPServer(getSMTPServer())
			saveSenderInfo()
		Else
			showDialogMessage ("Error!", "Sorry, but there was an error sending e-mail:<BR><BR> " & res.errStr & "<BR><BR>Make sure you typed in the right SMTP server.", "OK")
		End If

		' The output folders are cleared after every send, whether it succeeded or failed.
		clearOutputFolders()

	End Sub

	Sub WorkerMailerDoWork(sender As [Object], e As DoWorkEventArgs)
		Dim worker As BackgroundWorker = DirectCast(sender, BackgroundWorker)
		Dim arg As MailSender = DirectCast(e.Argument, MailSender)

		arg.Send(worker, e)
	End Sub


	Sub WorkerMailerProgressChanged(sender As [Object], e As ProgressChangedEventArgs)
		Dim currentState As MailSender.CurrentState = DirectCast(e.UserState, MailSender.CurrentState)

		setProgressLabel(currentState.progressText)
	End Sub

	Sub WebDocumentCompleted( sender As [Object], e As WebBrowserDocumentCompletedEventArgs )

		' web.Tag marks that start-up initialisation has already run. Any later DocumentCompleted
		' returns at once.
		if web.Tag = "ok" Then
			' Prevent event from being called twice (IE bug ?)
			Exit Sub
		End If

		web.Tag = "ok"

		Dim Key As String
		Dim smtpServer As String = ""

		Dim senderName    As String = ""
		Dim senderAddress As String = ""

		' The value names are the ones saveSenderInfo writes.
		senderName = RegValue(RegistryHive.CurrentUser, "Software\Norratro\CoolPictureMailer", "SenderName")
		senderAddress = RegValue(RegistryHive.CurrentUser, "Software\Norratro\CoolPictureMailer", "SenderAddress")

		If (senderName <> "") Then
			setMailSenderName(senderName)
		End If

		If (senderAddress <> "") Then
			setMailSenderAddress(senderAddress)
		End If


		' First, attempt to retrieve a previous SMTP server from our registry:
		smtpServer = RegValue(RegistryHive.CurrentUser, "Software\Norratro\CoolPictureMailer", "SMTPServer")
		' The server is looked up in this order: the value saved by this program, then the
		' accounts under the identities key, then the IAM accounts, then the Internet Account
		' Manager accounts. The first non-empty server wins and ends the search.
		If (smtpServer <> "") Then
			setSMTPServer(smtpServer)
			Exit Sub
		End If


		' Second attempt at getting SMTP server: try IncrediMail registry keys
		Key = "Software\IncrediMail\Identities"

		If (Registry.CurrentUser.OpenSubKey(Key) Is Nothing) Then
			GoTo IncrediMail_Old_Check

		End If

		Dim folderNames()  As String = Registry.CurrentUser.OpenSubKey(Key).GetSubKeyNames()
		Dim folder As String

		For Each folder In folderNames
			Dim accountNames As StringCollection = RegKeys(RegistryHive.CurrentUser, Key + "\" + folder + "\Accounts")
			Dim account As String
			Dim sendValid As String

			For Each account In accountNames
				sendValid = RegValue (RegistryHive.CurrentUser, Key + "\" + folder + "\Accounts\" + account, "SendValid")
				If (sendValid <> "" AndAlso CBool(sendValid)) Then

					smtpServer = Trim(RegValue (RegistryHive.CurrentUser, Key + "\" + folder + "\Accounts\" + account, "SMTPServer" ))

					If   (smtpServer <> "") Then
						setSMTPServer(smtpServer)
						Exit Sub
					End If
				End If

			Next
		Next

IncrediMail_Old_Check: ' If you think this is ugly, you're probably right

		' Third/last attempt at IncrediMail: search IncrediMail old accounts entry
		key = "Software\Microsoft\IAM\Accounts"
		If (Registry.CurrentUser.OpenSubKey(key) Is Nothing) Then
			GoTo ArbitraryCheck_Outlook_Express
		End If


		Dim logonNames() As String = Registry.CurrentUser.OpenSubKey(key).GetSubKeyNames()
		Dim logon        As String
		Dim connectionType As String

		For Each logon In logonNames
			connectionType = RegValue (RegistryHive.CurrentUser, key + "\" + logon, "Connection Type")

			If (connectionType <> "" and isNumeric(connectionType)) Then
				' Only accounts whose "Connection Type" is the number 3 are considered.
				If CInt(connectionType) = 3 Then
					smtpServer = RegValue (RegistryHive.CurrentUser, key + "\" + logon, "SMTP Server")

					If (smtpServer <> "") Then
						setSMTPServer(smtpServer)
						Exit Sub
					End If
				End If ' if connectionType = 3
			End If ' if connectionType is numeric

		Next


ArbitraryCheck_Outlook_Express:
		key = "Software\Microsoft\Internet Account Manager\Accounts"
		If (Registry.CurrentUser.OpenSubKey(key) is Nothing ) Then
			Exit Sub
		End If

		Dim ids() As String = Registry.CurrentUser.OpenSubKey(key).GetSubKeyNames()
		Dim id   As String

		For Each id In ids
			smtpServer = RegValue (RegistryHive.CurrentUser, key + "\" + id, "SMTP Server")

			If (smtpServer <> "") Then
				setSMTPServer(smtpServer)
				Exit Sub
			End If
		Next

	End Sub

	Sub saveSenderInfo()
		Try
			Dim key   As String
			Dim win32 As RegistryKey

			key   = "Software\Norratro\CoolPictureMailer"
			' CreateSubKey opens the key if it exists and creates it otherwise.
			win32 = Registry.CurrentUser.CreateSubKey(key)

			win32.SetValue("SenderName", getMailSenderName())
			win32.SetValue("SenderAddress", getMailSenderAddress())
			win32.Close()

		Catch e as Exception
			MsgBox ("Warning: Could not save SMTP server information to the Windows Registry!", MsgBoxStyle.Exclamation, "Error" )
		End Try
	End Sub

	''' <summary>
	''' Save current SMTP server setting to registry
	''' </summary>
	''' <param name="server">server name</param>
	Sub saveSMTPServer(server As String)
		Try
			Dim key As String
			Dim win32 As RegistryKey

			key = "Software\Norratro\CoolPictureMailer"
			win32 = Registry.CurrentUser.CreateSubKey(key)

			win32.SetValue("SMTPServer", server)
			win32.Close()

		Catch e As Exception
			MsgBox ("Warning: Could not save SMTP server information to the Windows Registry!", MsgBoxStyle.Exclamation, "Error" )
		End Try
	End Sub

	''' <summary>
	''' read value from registry
	''' </summary>
	''' <param name="Hive">Which root key to read from</param>
	''' <param name="Key">Key to read value from</param>
	''' <param name="ValueName">key name to read</param>
	''' <param name="ErrInfo">Error information string</param>
	''' <returns>read value or empty string if not found</returns>
	Function RegValue(ByVal Hive As RegistryHive, ByVal Key As String, ByVal ValueName As String, Optional ByRef ErrInfo As String = "") As String
		Dim SubKey, CurrentRoot As RegistryKey
		Dim RegistryValue As String


		' Maps the hive enum to its root key so the same lookup works for any hive.
		Select Case Hive
		Case RegistryHive.ClassesRoot
			CurrentRoot = Registry.ClassesRoot
		Case RegistryHive.CurrentConfig
			CurrentRoot = Registry.CurrentConfig
		Case RegistryHive.CurrentUser
			CurrentRoot = Registry.CurrentUser
		Case RegistryHive.DynData
			CurrentRoot = Registry.DynData
		Case RegistryHive.LocalMachine
			CurrentRoot = Registry.LocalMachine
		Case RegistryHive.PerformanceData
			CurrentRoot = Registry.PerformanceData
		Case RegistryHive.Users
			CurrentRoot = Registry.Users
		End Select

		Try
			SubKey = CurrentRoot.OpenSubKey(Key)
			If SubKey IsNot Nothing Then
				RegistryValue = CType(SubKey.GetValue(ValueName), String)
			End If
		Catch E As Exception
			ErrInfo = E.Message
		Finally
			If SubKey IsNot Nothing Then SubKey.Close()

			' When nothing was read and no exception occurred, ErrInfo still gets a message.
			' Callers can then tell a missing value from a read error.
			If ErrInfo = "" And RegistryValue = "" Then
				ErrInfo = "No value found for requested registry key"
			End If

		End Try

		Return RegistryValue
	End Function

	''' <summary>
	''' Read sub key(s) below specified key from registry
	''' </summary>
	''' <param name="Hive">Handle of rood key to read from</param>
	''' <param name="Key">Subkey to read keys from</param>
	''' <param name="ErrInfo">Error string</param>
	''' <returns>string collection containing all subkey names</returns>
	Function RegKeys(ByVal Hive As RegistryHive, ByVal Key As String, Optional ByRef ErrInfo As String = "") As System.Collections.Specialized.StringCollection
		Dim SubKey, CurrentRoot As RegistryKey
		Dim ret As New StringCollection


		Select Case Hive
		Case RegistryHive.ClassesRoot
			CurrentRoot = Registry.ClassesRoot
		Case RegistryHive.CurrentConfig
			CurrentRoot = Registry.CurrentConfig
		Case RegistryHive.CurrentUser
			CurrentRoot = Registry.CurrentUser
		Case RegistryHive.DynData
			CurrentRoot = Registry.DynData
		Case RegistryHive.LocalMachine
			CurrentRoot = Registry.LocalMachine
		Case RegistryHive.PerformanceData
			CurrentRoot = Registry.PerformanceData
		Case RegistryHive.Users
			CurrentRoot = Registry.Users
		End Select

		Try
			SubKey = CurrentRoot.OpenSubKey(Key)
			If SubKey IsNot Nothing Then
				ret.AddRange (SubKey.GetSubKeyNames)
			End If
		Catch E As Exception
			ErrInfo = E.Message
		Finally
			If SubKey IsNot Nothing Then SubKey.Close()

		End Try

		Return ret
	End Function


	Sub MainFormLoad (sender As object, e As EventArgs)

	End Sub
End Class
