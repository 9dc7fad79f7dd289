Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's windows on one UI thread, as its start does, and reaches the page through the
''' program's own HtmlDocument.InvokeScript.
''' </summary>
Public Module Ui
	Private ReadOnly uiThread As Control = StartUiThread()

	Private Function StartUiThread() As Control
		Environment.SetEnvironmentVariable("MONO_BROWSER_ENGINE", "webkit")
		Dim made As Control = Nothing
		Dim ready As New ManualResetEventSlim()
		Dim messageLoop As New Thread(Sub()
								   made = New Control()
								   made.CreateControl()
								   ready.Set()
								   Application.Run()
							   End Sub)
		messageLoop.IsBackground = True
		messageLoop.Start()
		ready.Wait()
		Return made
	End Function

	Function OnUi(Of T)(work As Func(Of T)) As T
		Return DirectCast(uiThread.Invoke(work), T)
	End Function

	Sub OnUi(work As Action)
		uiThread.Invoke(work)
	End Sub

	''' <summary>
	''' Opens the window and waits until its page is loaded and filled in.
	''' </summary>
	Function Open() As MainForm
		Dim form As MainForm = OnUi(Function()
										Dim made As New MainForm()
										made.Show()
										Return made
									End Function)
		WaitFor(Function() OnUi(Function() Web(form).Tag = "ok"))
		Return form
	End Function

	Sub CloseWindow(form As MainForm)
		OnUi(Sub() form.Close())
	End Sub

	Function Web(form As MainForm) As WebBrowser
		Return form.Controls(0)
	End Function

	''' <summary>
	''' The value of a script expression in the page, which may hold double quotes but no single quote
	''' or backslash (InvokeScript hands a non-string argument on as it is).
	''' </summary>
	Function Page(form As MainForm, expression As String) As String
		Return OnUi(Function() CStr(Web(form).Document.InvokeScript("", {New Text.StringBuilder(expression)})))
	End Function

	''' <summary>
	''' Hands pictures to the program as the file dialog of "Add files" does, and waits until the page
	''' shows as many as expected.
	''' </summary>
	Sub AddFiles(form As MainForm, expected As Integer, ParamArray files() As String)
		Dim list As New Specialized.StringCollection()
		list.AddRange(files)
		Assert.Equal(expected.ToString(), PicturesAfter(form, Sub() OnUi(Sub() form.StartResizing(list, form.thumbnailsSavePath, 128, 128, "AddFiles"))))
	End Sub

	''' <summary>
	''' Disables the page's controls as "Add folder" does, starts the adding, waits until the program
	''' enables them again at its end and returns how many pictures the page then shows.
	''' </summary>
	Function PicturesAfter(form As MainForm, start As Action) As String
		Page(form, "setControlsDisabled(""y"")")
		start()
		WaitFor(Function() Page(form, "$(""send"").disabled") = "False")
		Return Page(form, "frameDocument().images.length")
	End Function

	Sub WaitFor(condition As Func(Of Boolean))
		Dim deadline As Date = Now.AddSeconds(60)
		Do Until condition()
			If Now > deadline Then Throw New TimeoutException()
			Thread.Sleep(100)
		Loop
	End Sub

	Function NewFolder() As String
		Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "cpm-tests", Guid.NewGuid().ToString())).FullName
	End Function

	''' <summary>
	''' A JPEG of random pixels (noise makes it large) or of one colour, with its top left quarter red
	''' when marked.
	''' </summary>
	Function MakeJpeg(file As String, width As Integer, height As Integer, Optional seed As Integer = 0, Optional noise As Boolean = False, Optional marked As Boolean = False) As String
		Using picture As New Bitmap(width, height, PixelFormat.Format24bppRgb)
			Dim area As BitmapData = picture.LockBits(New Rectangle(0, 0, width, height), ImageLockMode.WriteOnly, picture.PixelFormat)
			Dim bytes(area.Stride * height - 1) As Byte
			Dim random As New Random(seed)
			If noise Then random.NextBytes(bytes) Else bytes = Enumerable.Repeat(CByte(seed Mod 256), bytes.Length).ToArray()
			Marshal.Copy(bytes, 0, area.Scan0, bytes.Length)
			picture.UnlockBits(area)
			If marked Then Graphics.FromImage(picture).FillRectangle(Brushes.Red, 0, 0, width \ 2, height \ 2)
			picture.Save(file, ImageFormat.Jpeg)
		End Using
		Return file
	End Function

	''' <summary>
	''' Whether a marked picture's red quarter has come to lie around this point.
	''' </summary>
	Function RedAt(picture As Bitmap, x As Integer, y As Integer) As Boolean
		Dim colour As Color = picture.GetPixel(x, y)
		Return colour.R > 200 AndAlso colour.G < 80 AndAlso colour.B < 80
	End Function

	Function Md5Name(file As String) As String
		Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
			Return BitConverter.ToString(md5.ComputeHash(IO.File.ReadAllBytes(file))).Replace("-", "").ToLower()
		End Using
	End Function
End Module

''' <summary>
''' Closes the windows that a test leaves open.
''' </summary>
Public MustInherit Class WindowTests
	Implements IDisposable

	Sub Dispose() Implements IDisposable.Dispose
		For Each form As MainForm In OnUi(Function() Application.OpenForms.OfType(Of MainForm)().ToList())
			CloseWindow(form)
		Next
	End Sub
End Class
