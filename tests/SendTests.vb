Imports System.ComponentModel
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

''' <summary>
''' A real SMTP server on 127.0.0.1:25 (Debian's python3-aiosmtpd) that keeps each mail in a folder.
''' </summary>
Public Class MailServer
	Implements IDisposable

	''' <summary>
	''' A new temporary folder for each server; the mailbox handler stores mails in maildir form,
	''' which needs cur, new and tmp.
	''' </summary>
	Public ReadOnly Folder As String = NewFolder()
	Private ReadOnly server As Diagnostics.Process

	Sub New()
		For Each part As String In {"cur", "new", "tmp"}
			Directory.CreateDirectory(Path.Combine(Folder, part))
		Next
		' The folder is the handler's argument, so each delivered mail lands in its new subfolder,
		' where Take reads it.
		server = Diagnostics.Process.Start("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox " & Folder)
		' The process starts before it listens, so the constructor polls until a TCP connect
		' succeeds; a refused connect raises SocketException and means try again, for up to
		' WaitFor's 60 seconds.
		WaitFor(Function()
					Try
						Using client As New TcpClient("127.0.0.1", 25)
							Return True
						End Using
					Catch e As SocketException
						Return False
					End Try
				End Function)
	End Sub

	''' <summary>
	''' The mails received since the last call, oldest first.
	''' </summary>
	Function Take() As String()
		' Oldest first by write time, with the file name breaking ties between mails written in
		' the same tick.
		Dim files() As String = Directory.GetFiles(Path.Combine(Folder, "new")).OrderBy(Function(f) File.GetLastWriteTimeUtc(f)).ThenBy(Function(f) f).ToArray()
		Dim mails() As String = files.Select(Function(f) File.ReadAllText(f)).ToArray()
		' Deleting what was read makes the next call return only later mails.
		Array.ForEach(files, AddressOf File.Delete)
		Return mails
	End Function

	Sub Dispose() Implements IDisposable.Dispose
		' Waiting after the kill means the process has ended before Dispose returns.
		server.Kill()
		server.WaitForExit()
	End Sub
End Class

''' <summary>
''' Sending (J7).
''' </summary>
Public Class SendTests
	Inherits WindowTests
	Implements IClassFixture(Of MailServer)

	''' <summary>
	''' Through the class fixture, a single server is shared by all tests of this class.
	''' </summary>
	Private ReadOnly server As MailServer

	Sub New(server As MailServer)
		Me.server = server
		' Discards mails left by an earlier test, so each test sees only its own.
		server.Take()
	End Sub

	''' <summary>
	''' Two large pictures under a 1 MB limit per mail are expected to go out as two mails numbered
	''' in their subjects; the original size sends them unscaled.
	''' </summary>
	<Fact>
	Sub SendMailsOriginalsInNumberedPartsWithTheEdits()
		Dim folder As String = NewFolder()
		' Noise makes the file large, as MakeJpeg notes.
		Dim turned As String = MakeJpeg(Path.Combine(folder, "turned.jpg"), 900, 700, 10, noise:=True, marked:=True)
		Dim kept As String = MakeJpeg(Path.Combine(folder, "kept.jpg"), 900, 700, 11, noise:=True)
		Dim form As MainForm = Open()
		AddFiles(form, 2, turned, kept)
		Page(form, "selectPicture(""pic1"")")
		Page(form, "$(""rotate"").click()")
		' The ?1 and ?2 endings show that the first and second edits are done.
		WaitFor(Function() Page(form, "getPictureSrcById(""pic1"")").EndsWith("?1"))
		Page(form, "$(""horizontal"").click()")
		WaitFor(Function() Page(form, "getPictureSrcById(""pic1"")").EndsWith("?2"))

		' The dialog text is matched exactly as the program writes it, spelling included.
		Assert.Equal("Succesfully sent 2 E-Mails", Send(form, "a@example.org;b@example.org", "c@example.org", "Holiday", "original", "1"))
		Assert.Equal("False", Page(form, "$(""send"").disabled"))

		Dim mails() As String = server.Take()
		' Sorted, as the order in which the mails arrive is not checked.
		Assert.Equal({"Holiday (part 1 of 2)", "Holiday (part 2 of 2)"}, mails.Select(Function(m) Header(m, "Subject")).OrderBy(Function(s) s))
		For Each mail As String In mails
			' The semicolon list typed into To comes out as a comma-separated header.
			Assert.Equal("a@example.org, b@example.org", Header(mail, "To"))
			Assert.Equal("c@example.org", Header(mail, "Cc"))
			Assert.Equal("""Ann Example"" <ann@example.org>", Header(mail, "From"))
		Next
		Dim sent As List(Of Bitmap) = mails.SelectMany(AddressOf Pictures).ToList()
		' One picture per mail, two in all.
		Assert.Equal(2, sent.Count)
		' The kept picture arrives at 900 by 700. The turned one is 700 by 900; turned right its
		' red spans x 350 to 700 and y 0 to 450, and mirrored it spans x 0 to 350, so (175, 225)
		' is its centre.
		Assert.Contains(New Size(900, 700), sent.Select(Function(p) p.Size))
		' Both edits reach the mail: turned right, then mirrored, the red corner is back top left.
		Assert.True(RedAt(sent.Single(Function(p) p.Size = New Size(700, 900)), 175, 225))

		' The sender and server typed into the page are expected in the user's registry key after
		' sending.
		Using own As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Norratro\CoolPictureMailer")
			Assert.Equal({"localhost", "Ann Example", "ann@example.org"}, {own.GetValue("SMTPServer"), own.GetValue("SenderName"), own.GetValue("SenderAddress")})
		End Using
		' The output folder under the thumbnails is expected to be empty once the send ends.
		Assert.Empty(Directory.GetFiles(Path.Combine(form.thumbnailsSavePath, "output")))
	End Sub

	''' <summary>
	''' Optimized sizing is expected to bring 1600 by 1200 to 480 by 360, still 4:3; one picture
	''' gives one mail, and its subject has no part number.
	''' </summary>
	<Fact>
	Sub OptimizedSendResizesThePictures()
		Dim form As MainForm = Open()
		AddFiles(form, 1, MakeJpeg(Path.Combine(NewFolder(), "large.jpg"), 1600, 1200, 12))

		Assert.Equal("Succesfully sent 1 E-Mail", Send(form, "a@example.org", "", "Trip", "optimized", "2"))

		Dim mail As String = server.Take().Single()
		Assert.Equal("Trip", Header(mail, "Subject"))
		Assert.Equal(New Size(480, 360), Pictures(mail).Single().Size)
	End Sub

	''' <summary>
	''' A To field without any address is refused before sending: the dialog says so, Send is
	''' enabled again and the server gets nothing.
	''' </summary>
	<Fact>
	Sub SendRefusesAToFieldWithoutAnAddress()
		Dim form As MainForm = Open()
		AddFiles(form, 1, MakeJpeg(Path.Combine(NewFolder(), "any.jpg"), 60, 40, 13))

		Assert.Equal("Enter one or more e-mail addresses at the 'To' field!", Send(form, "nobody", "", "Holiday", "original", "2"))
		Assert.Equal("False", Page(form, "$(""send"").disabled"))
		Assert.Empty(server.Take())
	End Sub

	<Fact>
	Sub SendShowsTheServersRefusal()
		Dim form As MainForm = Open()
		AddFiles(form, 1, MakeJpeg(Path.Combine(NewFolder(), "any.jpg"), 60, 40, 14))
		' Without its tmp folder the server answers the mail with an error reply.
		Directory.Delete(Path.Combine(server.Folder, "tmp"))
		' The Finally puts tmp back so that the shared server still stores mails for the later
		' tests.
		Try
			Assert.StartsWith("Sorry, but there was an error sending e-mail:", Send(form, "friend@example.org", "", "Holiday", "original", "2"))
		Finally
			Directory.CreateDirectory(Path.Combine(server.Folder, "tmp"))
		End Try
	End Sub

	''' <summary>
	''' Calls MailSender directly. New Byte(900000) holds 900001 bytes, and base64 in the mail grows
	''' that by a third; the count reported must match the two mails the server receives.
	''' </summary>
	<Fact>
	Sub PartCountMatchesTheMailsSentWhenTheFirstPictureIsOverTheLimit()
		Dim folder As String = NewFolder()
		Dim oversized As String = Path.Combine(folder, "oversized.jpg")
		Dim small As String = Path.Combine(folder, "small.jpg")
		File.WriteAllBytes(oversized, New Byte(900000) {})
		File.WriteAllBytes(small, New Byte(10000) {})
		Dim sender As New MailSender With {.SMTPServer = "localhost", .SenderName = "Ann", .SenderAddress = "ann@example.org", .Subject = "Split", .MaxMailSizeInMB = 1}
		sender.Recipients.Add("a@example.org")
		' Each attachment is given as two paths joined by a bar, here both the same file.
		sender.Attachments.AddRange({oversized & "|" & oversized, small & "|" & small})
		Dim work As New DoWorkEventArgs(Nothing)

		sender.Send(New BackgroundWorker With {.WorkerReportsProgress = True}, work)

		Dim result As MailSenderResult = work.Result
		' errStr becomes the failure message when mailOK is false.
		Assert.True(result.mailOK, result.errStr)
		Assert.Equal(2, result.sentCount)
		Assert.Equal({"Split (part 1 of 2)", "Split (part 2 of 2)"}, server.Take().Select(Function(m) Header(m, "Subject")).OrderBy(Function(s) s))
	End Sub

	''' <summary>
	''' Fills in the page, presses Send and returns the text of the dialog that ends the send.
	''' </summary>
	Private Function Send(form As MainForm, recipients As String, cc As String, subject As String, size As String, largestMail As String) As String
		' Values are spliced into double-quoted script strings, so they may hold no double quote
		' of their own.
		Page(form, "$(""to"").value = """ & recipients & """")
		Page(form, "$(""cc"").value = """ & cc & """")
		Page(form, "$(""subject"").value = """ & subject & """")
		Page(form, "setSenderName(""Ann Example"")")
		Page(form, "setSenderAddress(""ann@example.org"")")
		Page(form, "setMailServer(""localhost"")")
		Page(form, "$(""pictureSize"").value = """ & size & """")
		Page(form, "$(""maxMailSize"").value = """ & largestMail & """")
		Page(form, "$(""send"").click()")
		' The send is over once the dialog's class is exactly popup; its innerHTML is the message.
		WaitFor(Function() Page(form, "$(""dialog"").className") = "popup")
		Return Page(form, "$(""dialogText"").innerHTML")
	End Function

	Private Shared Function Header(mail As String, name As String) As String
		' Multiline lets ^ match at each line start, and the lazy group stops before an optional
		' CR, so "Subject: Trip" followed by CR gives Trip. A missing header gives an empty
		' string.
		Return Regex.Match(mail, "^" & name & ": (.*?)\r?$", RegexOptions.Multiline).Groups(1).Value
	End Function

	''' <summary>
	''' The attached pictures of a mail, decoded from their base64 parts.
	''' </summary>
	Private Shared Function Pictures(mail As String) As IEnumerable(Of Bitmap)
		' Takes each run of base64 characters and line breaks that follows a content-disposition
		' line and a blank line; FromBase64String skips the line breaks.
		Return Regex.Matches(mail, "content-disposition: [^\r\n]*\r?\n\r?\n([A-Za-z0-9+/=\r\n]+)").Cast(Of Match)().Select(
			Function(part) New Bitmap(New MemoryStream(Convert.FromBase64String(part.Groups(1).Value))))
	End Function
End Class
