''' <summary>
''' Adding, turning, deleting and clearing pictures (jobs J2 to J6 and J9).
''' </summary>
Public Class PictureTests
	Inherits WindowTests

	''' <summary>
	''' Adding the same file a second time must leave the count at 2, so the program is expected to
	''' recognise an added picture by its content hash and not show it again.
	''' </summary>
	<Fact>
	Sub AddFilesShowsEachNewPictureOnce()
		Dim folder As String = NewFolder()
		' With noise off, MakeJpeg fills every byte with seed Mod 256, so seeds 1 and 2 give
		' pictures of different contents and therefore different hash names.
		Dim wide As String = MakeJpeg(Path.Combine(folder, "wide.jpg"), 800, 600, 1)
		Dim small As String = MakeJpeg(Path.Combine(folder, "small.jpg"), 100, 50, 2)
		Dim form As MainForm = Open()

		AddFiles(form, 2, wide, small)
		' The thumbnail is named by the lowercase hex MD5 of the source file's bytes, as Md5Name
		' computes it, and the test expects a .jpg beside a .dat that holds the source path.
		Dim thumb As String = Path.Combine(form.thumbnailsSavePath, Md5Name(wide))
		Using picture As New Bitmap(thumb & ".jpg")
			' 800 by 600 fitted into the 128 by 128 box that AddFiles passes keeps its 4:3 ratio:
			' 128 wide and 600 × 128 / 800 = 96 high.
			Assert.Equal(New Size(128, 96), picture.Size)
		End Using
		Assert.Equal(wide, File.ReadAllText(thumb & ".dat"))

		' Same content again, so the expected count stays 2.
		AddFiles(form, 2, wide)

		' A file without an extension keeps its picture beside its .dat file.
		Dim bare As String = MakeJpeg(Path.Combine(folder, "bare"), 60, 40, 3)
		' Three pictures now, the two earlier ones plus this one.
		AddFiles(form, 3, bare)
		' At 60 by 40 the picture already fits inside 128 by 128, so the expected size is
		' unchanged, and the name is the bare hash with no .jpg added.
		Using picture As New Bitmap(Path.Combine(form.thumbnailsSavePath, Md5Name(bare)))
			Assert.Equal(New Size(60, 40), picture.Size)
		End Using
		Assert.Equal(bare, File.ReadAllText(Path.Combine(form.thumbnailsSavePath, Md5Name(bare) & ".dat")))
	End Sub

	''' <summary>
	''' With subfolders off only top.jpg counts and notes.txt never does; with subfolders on,
	''' below.jpg is added too.
	''' </summary>
	<Fact>
	Sub AddFolderScansWithAndWithoutSubfolders()
		Dim folder As String = NewFolder()
		MakeJpeg(Path.Combine(folder, "top.jpg"), 64, 48, 3)
		File.WriteAllText(Path.Combine(folder, "notes.txt"), "not a picture")
		MakeJpeg(Path.Combine(Directory.CreateDirectory(Path.Combine(folder, "sub")).FullName, "below.jpg"), 64, 48, 4)
		Dim form As MainForm = Open()

		Assert.Equal("1", Scan(form, folder, "False"))
		' Cleared between the scans so that the second count is not added on top of the first.
		Page(form, "clearPictures()")
		Assert.Equal("2", Scan(form, folder, "True"))

		' A subfolder that cannot be read (its name is not UTF-8) adds nothing and stops no other.
		Diagnostics.Process.Start("/bin/sh", "-c ""mkdir $(printf '%s/unreadable\377' " & folder & ")""").WaitForExit()
		' Runs the scanner without the window so that its result list itself can be checked, not
		' only the count the page shows.
		Dim scanner As New FolderScanner With {.rootFolder = folder, .scanSubFolders = True}
		Dim work As New ComponentModel.DoWorkEventArgs(Nothing)
		scanner.Scan(New ComponentModel.BackgroundWorker With {.WorkerReportsProgress = True}, work)
		' Sorted because the scan order is not what is checked; exactly the two pictures must
		' appear, so neither the text file nor the unreadable folder adds an entry.
		Assert.Equal({Path.Combine(folder, "sub", "below.jpg"), Path.Combine(folder, "top.jpg")}, DirectCast(work.Result, Specialized.StringCollection).Cast(Of String)().OrderBy(Function(f) f))
	End Sub

	''' <summary>
	''' A missing folder must end in an error box with the popup closed; an empty folder that does
	''' exist scans to a count of 0.
	''' </summary>
	<Fact>
	Sub ScanOfMissingOrEmptyFolder()
		Dim form As MainForm = Open()

		Page(form, "showAddFolderPopup(""/no/such/folder"", ""True"")")
		Page(form, "$(""scan"").click()")
		Dim box As Form = Nothing
		' The box is found by its caption among the open forms, and it is polled on the UI thread
		' because the forms belong to that thread.
		WaitFor(Function()
					box = OnUi(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "Error"))
					Return box IsNot Nothing
				End Function)
		' The box's text is read by reflection from its non-public field msgbox_text.
		Assert.Equal("This folder does not exist", OnUi(Function() box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)))
		OnUi(Sub() box.Close())
		' The popup must be hidden once the error has been shown.
		Assert.Equal("popup off", Page(form, "$(""scanPopup"").className"))

		Assert.Equal("0", Scan(form, NewFolder(), "True"))
	End Sub

	''' <summary>
	''' Each edit changes the page's src of the picture to end in a counter (?1, ?2, ?3), which is
	''' how the test knows an edit has finished.
	''' </summary>
	<Fact>
	Sub EditsTurnTheThumbnailAndAreRecorded()
		' 200 by 100 with a red top left quarter, so that the turns and mirrors can be traced by
		' where the red ends up.
		Dim original As String = MakeJpeg(Path.Combine(NewFolder(), "edit.jpg"), 200, 100, 5, marked:=True)
		Dim form As MainForm = Open()
		AddFiles(form, 1, original)
		Page(form, "selectPicture(""pic1"")")

		Page(form, "$(""rotate"").click()")
		' The 128 by 64 thumbnail becomes 64 by 128 once turned, so waiting for a height of 128
		' waits for the turn.
		WaitFor(Function() Page(form, "frameDocument().getElementById(""pic1"").getAttribute(""height"")") = "128")
		Assert.Equal("64", Page(form, "frameDocument().getElementById(""pic1"").getAttribute(""width"")"))
		Page(form, "$(""horizontal"").click()")
		WaitFor(Function() Page(form, "getPictureSrcById(""pic1"")").EndsWith("?2"))
		Page(form, "$(""vertical"").click()")
		WaitFor(Function() Page(form, "getPictureSrcById(""pic1"")").EndsWith("?3"))

		Dim thumb As String = Path.Combine(form.thumbnailsSavePath, Md5Name(original))
		Using picture As New Bitmap(thumb & ".jpg")
			' The bottom left quarter of 64 by 128 spans x 0 to 32 and y 64 to 128, so (16, 96) is
			' its centre.
			Assert.Equal(New Size(64, 128), picture.Size)
			' Turned right, mirrored left to right, then top to bottom: the red corner ends bottom left.
			Assert.True(RedAt(picture, 16, 96))
		End Using
		' The .dat file holds the source path first, then one line per edit in the order applied.
		Assert.Equal({original, "rotate", "horizontal", "vertical"}, File.ReadAllLines(thumb & ".dat"))
	End Sub

	<Fact>
	Sub DeleteRemovesThePictureAndItsFiles()
		Dim folder As String = NewFolder()
		Dim first As String = MakeJpeg(Path.Combine(folder, "first.jpg"), 60, 40, 6)
		Dim form As MainForm = Open()
		AddFiles(form, 2, first, MakeJpeg(Path.Combine(folder, "second.jpg"), 60, 40, 7))

		Page(form, "selectPicture(""pic1"")")
		Page(form, "$(""delete"").click()")
		' Polled, because the click returns before the files are gone.
		WaitFor(Function() Not File.Exists(Path.Combine(form.thumbnailsSavePath, Md5Name(first) & ".jpg")))
		Assert.False(File.Exists(Path.Combine(form.thumbnailsSavePath, Md5Name(first) & ".dat")))
		Assert.Equal("1", Page(form, "frameDocument().images.length"))
		' Only the other picture's .jpg and .dat remain.
		Assert.Equal(2, Directory.GetFiles(form.thumbnailsSavePath).Length)
	End Sub

	''' <summary>
	''' Clear empties both the thumbnail folder and the page, and closing the window empties the
	''' folder again after a picture is added back.
	''' </summary>
	<Fact>
	Sub ClearAndCloseEmptyTheThumbnails()
		Dim folder As String = NewFolder()
		Dim form As MainForm = Open()
		AddFiles(form, 2, MakeJpeg(Path.Combine(folder, "one.jpg"), 60, 40, 8), MakeJpeg(Path.Combine(folder, "two.jpg"), 60, 40, 9))

		Page(form, "$(""clear"").click()")
		WaitFor(Function() Directory.GetFiles(form.thumbnailsSavePath).Length = 0)
		Assert.Equal("0", Page(form, "frameDocument().images.length"))

		' Clear removed only thumbnails and left the source on disk, so one.jpg can be added
		' again.
		AddFiles(form, 1, Path.Combine(folder, "one.jpg"))
		CloseWindow(form)
		Assert.Empty(Directory.GetFiles(form.thumbnailsSavePath))
	End Sub

	''' <summary>
	''' Scans a folder from the add-folder popup, as its Scan button does, and returns how many
	''' pictures the page then shows.
	''' </summary>
	Private Function Scan(form As MainForm, folder As String, subFolders As String) As String
		' PicturesAfter disables the controls first, so the wait for Send to be enabled again
		' marks the end of the scan; subFolders goes into the script as the text True or False.
		Return PicturesAfter(form, Sub()
									   Page(form, "showAddFolderPopup(""" & folder & """, """ & subFolders & """)")
									   Page(form, "$(""scan"").click()")
								   End Sub)
	End Function
End Class
