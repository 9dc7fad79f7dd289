Imports Microsoft.Win32

''' <summary>
''' The start (J1) and the logo (J8).
''' </summary>
Public Class StartTests
	Inherits WindowTests

	''' <summary>
	''' The key under which the program keeps the sender and server.
	''' </summary>
	Private Const OwnKey As String = "Software\Norratro\CoolPictureMailer"

	''' <summary>
	''' A missing thumbnail folder is created at start, and one left from an earlier run is emptied
	''' by the next start.
	''' </summary>
	<Fact>
	Sub StartMakesOrEmptiesTheThumbnailFolder()
		Dim programFolder As String = Path.GetDirectoryName(Application.ExecutablePath)
		Dim thumbs As String = Path.Combine(programFolder, "www", "thumbs")
		' Removed first, so the first start has to create it.
		If Directory.Exists(thumbs) Then Directory.Delete(thumbs, True)

		Dim form As MainForm = Open()
		Assert.Equal(thumbs, form.thumbnailsSavePath)
		Assert.True(Directory.Exists(thumbs))
		CloseWindow(form)

		File.WriteAllText(Path.Combine(thumbs, "earlier.jpg"), "from an earlier run")
		CloseWindow(Open())
		Assert.False(File.Exists(Path.Combine(thumbs, "earlier.jpg")))
		' On Linux a backslash is an ordinary character, so a path joined with it would appear as
		' a single odd entry in the program folder.
		Assert.DoesNotContain(Directory.GetFileSystemEntries(programFolder), Function(entry) entry.Contains("\"))
	End Sub

	<Fact>
	Sub StartFillsInTheSavedSender()
		' Clears the whole key so that no value from another test remains; False means no error
		' when it is absent.
		Registry.CurrentUser.DeleteSubKeyTree("Software\Norratro", False)
		Using own As RegistryKey = Registry.CurrentUser.CreateSubKey(OwnKey)
			own.SetValue("SenderName", "Ann Example")
			own.SetValue("SenderAddress", "ann@example.org")
			own.SetValue("SMTPServer", "mail.example.org")
		End Using

		Dim form As MainForm = Open()
		Assert.Equal("Ann Example", Page(form, "getSenderName()"))
		Assert.Equal("ann@example.org", Page(form, "getSenderAddress()"))
		Assert.Equal("mail.example.org", Page(form, "getMailServer()"))
	End Sub

	''' <summary>
	''' With no saved server, other mail programs' registry keys are asked in turn; each step
	''' changes one key and opens a new window, which reads the registry again.
	''' </summary>
	<Fact>
	Sub WithoutASavedServerTheOtherMailProgramsAreAskedInTurn()
		Registry.CurrentUser.DeleteSubKeyTree("Software\Norratro", False)
		Using iam As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\IAM\Accounts\00000001"),
			  manager As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Internet Account Manager\Accounts\00000001")
			iam.SetValue("Connection Type", "3")
			iam.SetValue("SMTP Server", "iam.example.org")
			manager.SetValue("SMTP Server", "manager.example.org")
		End Using
		' Identities come first, but one without accounts and an account without SendValid are passed over.
		Registry.CurrentUser.CreateSubKey("Software\IncrediMail\Identities\first").Close()
		' This identity has an account but no SendValid yet, so it is passed over for now.
		Registry.CurrentUser.CreateSubKey("Software\IncrediMail\Identities\second\Accounts\mail").SetValue("SMTPServer", "incredimail.example.org")
		Try
			Dim form As MainForm = Open()
			' Thus the IAM account, of connection type 3, is chosen.
			Assert.Equal("iam.example.org", Page(form, "getMailServer()"))

			' Only an IAM account of connection type 3 counts.
			Registry.CurrentUser.CreateSubKey("Software\Microsoft\IAM\Accounts\00000001").SetValue("Connection Type", "2")
			' The earlier window stays open until WindowTests.Dispose closes it.
			form = Open()
			Assert.Equal("manager.example.org", Page(form, "getMailServer()"))

			' Now the identity's account counts and, as identities come first, it wins over both
			' others.
			Registry.CurrentUser.CreateSubKey("Software\IncrediMail\Identities\second\Accounts\mail").SetValue("SendValid", "1")
			form = Open()
			Assert.Equal("incredimail.example.org", Page(form, "getMailServer()"))
		Finally
			' Removed even when an assertion fails, so later tests find none of these accounts.
			Registry.CurrentUser.DeleteSubKeyTree("Software\IncrediMail", False)
			Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\IAM", False)
			Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\Internet Account Manager", False)
		End Try
	End Sub

	''' <summary>
	''' BROWSER points to a script that writes its first argument to a file, so the address opened
	''' can be read back.
	''' </summary>
	<Fact>
	Sub LogoOpensTheMakersAddressInTheBrowser()
		Dim folder As String = NewFolder()
		Dim recorder As String = Path.Combine(folder, "browser")
		Dim opened As String = Path.Combine(folder, "opened")
		' echo ends its output with a newline, so waiting for that newline waits for the whole
		' write.
		File.WriteAllText(recorder, "#!/bin/sh" & vbLf & "echo ""$1"" > " & opened & vbLf)
		Diagnostics.Process.Start("chmod", "+x " & recorder).WaitForExit()
		Environment.SetEnvironmentVariable("BROWSER", recorder)

		Dim form As MainForm = Open()
		Page(form, "$(""logo"").click()")
		WaitFor(Function() File.Exists(opened) AndAlso File.ReadAllText(opened).EndsWith(vbLf))
		' Trim drops that newline before comparing.
		Assert.Equal("http://www.norratro.nl", File.ReadAllText(opened).Trim())
	End Sub
End Class
