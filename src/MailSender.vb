Imports System.Net.Mail

''' <summary>
''' Mails the Attachments to all recipients, splitting them over numbered messages so each stays
''' under MaxMailSizeInMB by estimated encoded size.
''' </summary>
Public Class MailSender

#Region "Public objects"
	Public SMTPServer As String
	Public SMTPPort As Integer = 25
	Public SenderName As String
	Public SenderAddress As String
	Public Recipients As New Specialized.StringCollection()
	Public CC As New Specialized.StringCollection()
	Public Subject As String
	Public Attachments As New Specialized.StringCollection()
	Public MaxMailSizeInMB As Integer = 2

#End Region

#Region "Private objects"
	'* report every 120ms
	Private LastReport As Date
	Private _worker As System.ComponentModel.BackgroundWorker
	Private _MaxMailSizeInBytes As Long = 0

#End Region

#Region "Send - main function"
	Public Sub Send(ByVal worker As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs)
		Dim mail As New MailMessage()
		Dim s As New SmtpClient(SMTPServer, SMTPPort)
		Dim f As String		'* file obj
		Dim originalFile As String		'* original file obj
		Dim fi As IO.FileInfo
		Dim attSize As Long		'* current attachment size
		Dim curTotalSize As Long
		Dim pkgNr As Integer = 1
		Dim pkgOf As Integer = 1
		Dim timeOutMS As Long = 0

		'* @return var
		Dim result As New MailSenderResult()
		result.mailOK = False
		result.errStr = "no error"
		result.sentCount = 0

		_worker = worker	'* set global var for reporting progress
		_MaxMailSizeInBytes = 1024 * MaxMailSizeInMB
		' The second multiply runs in Long, e.g. 2 MB gives 2048, then 2,097,152 bytes.
		_MaxMailSizeInBytes = _MaxMailSizeInBytes * 1024

		s.Timeout = 300000	'* timeout after 5 minutes!

		Try
			For Each address In Recipients
				If (address <> "" And InStr(1, address, "@", CompareMethod.Text) > 0) Then mail.To.Add(address)
			Next
			For Each address In CC
				If (address <> "" And InStr(1, address, "@", CompareMethod.Text) > 0) Then mail.CC.Add(address)
			Next

			mail.Subject = Subject
			mail.Body = "Sent with Cool Picture Mailer! - www.picture-mailer.example/cpm"
			mail.IsBodyHtml = True
			mail.Sender = New System.Net.Mail.MailAddress(SenderAddress, SenderName)
			mail.From = mail.Sender

			'* count current total size of attachments
			curTotalSize = 0
			pkgOf = 1
			' Dry run of the split rule below, so every part's subject can carry the total count.
			For Each att In Attachments
				f = getAttachmentFile(att)
				fi = New System.IO.FileInfo(f)
				attSize = getAttachmentSize(fi.Length)

				'* check against max mail size setting
				If ((curTotalSize + attSize > _MaxMailSizeInBytes) And curTotalSize > 0) Then
					'* the added attachment would exceed the MAX MAIL SIZE!
					'* it starts the next mail part
					curTotalSize = attSize
					pkgOf += 1

				Else
					curTotalSize += attSize	'* add up
				End If
			Next

			curTotalSize = 0
			attSize = 0

			For Each att In Attachments
				f = getAttachmentFile(att)
				originalFile = getOriginalFile(att)
				fi = New System.IO.FileInfo(f)
				attSize = getAttachmentSize(fi.Length)

				'* check against max mail size setting
				If ((curTotalSize + attSize > _MaxMailSizeInBytes) And mail.Attachments.Count > 0) Then
					'* the added attachment would exceed the MAX MAIL SIZE!
					'* SEND THIS MAIL FIRST!
					'* send mail
					'* report progress 
					setProgress("Sending E-Mail (Part " & pkgNr.ToString & " of " & pkgOf.ToString & ")...")

					'* estimate timeout time for this mailpart
					timeOutMS = (_MaxMailSizeInBytes / 1024) / 5 * 1000								'* estimate KB/ms speed, should be around 5kB/ms in worst case scenario...

					' SmtpClient.Timeout is an Integer, so the estimate is clamped below its
					' maximum. For 2 MB it is 2048 / 5 * 1000 = 409,600 ms.
					If (timeOutMS > 2147483646) Then
						s.Timeout = 2147483646
					Else
						s.Timeout = timeOutMS
					End If

					'* set subject for this part
					mail.Subject = Subject & " (part " & pkgNr.ToString & " of " & pkgOf.ToString & ")"

					' Only reached when the mail already holds attachments, so one attachment
					' above the limit still goes out alone, never as an empty mail.
					s.Send(mail)

					'* reset packet size
					curTotalSize = 0
					' The same message and recipients are reused for the next part; the sent
					' attachments are disposed so their files are released.
					For Each sent As System.Net.Mail.Attachment In mail.Attachments
						sent.Dispose()
					Next
					mail.Attachments.Clear()
					pkgNr += 1
				End If

				'* add attachment to the current group
				'* add file attachment
				Dim attachment As New System.Net.Mail.Attachment(f)
				Dim ctDisp As System.Net.Mime.ContentDisposition = attachment.ContentDisposition
				' The original file supplies the shown name and creation date; the attached file
				' supplies the content and size.
				Dim fi2 As New IO.FileInfo(originalFile)

				If (fi2.Exists) Then
					'* set original file details
					ctDisp.FileName = fi2.Name
					ctDisp.CreationDate = fi2.CreationTime
					ctDisp.Size = fi.Length

					If (fi.Extension = ".jpg") Then attachment.ContentType.MediaType = "image/jpeg"
				End If

				mail.Attachments.Add(attachment)

				curTotalSize += attSize
			Next

			'* are we still ok to run?
			If (worker.CancellationPending) Then
				'* bail out
				e.Cancel = True
				' Finally still runs, so e.Result is set with mailOK False.
				Return
			End If

			If (mail.Attachments.Count > 0) Then
				'* send mail
				'* report progress 
				If (pkgNr > 1) Then
					setProgress("Sending E-Mail (Part " & pkgNr.ToString & " of " & pkgOf.ToString & ")...")
					mail.Subject = Subject & " (part " & pkgNr.ToString & " of " & pkgOf.ToString & ")"

				Else
					setProgress("Sending E-Mail...")
					mail.Subject = Subject
				End If

				s.Send(mail)
			End If

			result.sentCount = pkgNr
			result.mailOK = True

		Catch ex As Exception
			'* catch exception and return result as false
			result.errStr = ex.Message

		Finally
			'* cleanup
			mail.Dispose()
			s.Dispose()
			e.Result = result
		End Try
	End Sub
#End Region

#Region "getAttachmentFile, getOriginalFile, setProgress, getAttachmentSize"
	''' <summary>
	''' Entries are "attachedFile|originalFile"; an entry without a pipe gives "", which makes the
	''' FileInfo in Send throw and ends the send with an error.
	''' </summary>
	Private Function getAttachmentFile(ByVal pipestr As String) As String
		Dim x As Integer = InStr(1, pipestr, "|", CompareMethod.Text)

		If (x < 1) Then Return ""
		Return Mid(pipestr, 1, x - 1)
	End Function

	Private Function getOriginalFile(ByVal pipestr As String) As String
		Dim x As Integer = InStr(1, pipestr, "|", CompareMethod.Text)

		If (x < 1) Then Return ""
		Return Mid(pipestr, x + 1)
	End Function

	Private Sub setProgress(ByVal text As String)
		'* report progress 
		Dim state As New CurrentState
		state.progressText = text
		_worker.ReportProgress(0, state)
		LastReport = Now
	End Sub

	'* get estimated encoded size of attachment in bytes
	Private Function getAttachmentSize(ByVal fileSize As Long) As Long
		' Adds 37% for Base64 growth and line breaks, e.g. 1,000,000 bytes counts as 1,370,000.
		Return Math.Abs((fileSize / 100) * 137)
	End Function
#End Region

	Public Class CurrentState
		Public progressText As String
	End Class
End Class
