Partial Class MainForm
	Inherits System.Windows.Forms.Form

	Private components As System.ComponentModel.IContainer
	Private workerMailer As System.ComponentModel.BackgroundWorker
	Private openFile As System.Windows.Forms.OpenFileDialog
	Private workerResizer As System.ComponentModel.BackgroundWorker
	Private workerScanner As System.ComponentModel.BackgroundWorker
	Private folderBrowser As System.Windows.Forms.FolderBrowserDialog
	Private web As System.Windows.Forms.WebBrowser


	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing AndAlso (components IsNot Nothing) Then
			components.Dispose()
		End If
		MyBase.Dispose(disposing)
	End Sub


	Private Sub InitializeComponent()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
		Me.web = New System.Windows.Forms.WebBrowser
		Me.folderBrowser = New System.Windows.Forms.FolderBrowserDialog
		Me.workerScanner = New System.ComponentModel.BackgroundWorker
		Me.workerResizer = New System.ComponentModel.BackgroundWorker
		Me.openFile = New System.Windows.Forms.OpenFileDialog
		Me.workerMailer = New System.ComponentModel.BackgroundWorker
		Me.SuspendLayout()
		' 
		' web
		' 
		Me.web.Dock = System.Windows.Forms.DockStyle.Fill
		Me.web.IsWebBrowserContextMenuEnabled = false
		Me.web.Location = New System.Drawing.Point(0, 0)
		Me.web.MinimumSize = New System.Drawing.Size(20, 20)
		Me.web.Name = "web"
		Me.web.ScrollBarsEnabled = false
		Me.web.Size = New System.Drawing.Size(942, 734)
		Me.web.TabIndex = 0
		AddHandler Me.web.Navigating, AddressOf Me.WebNavigating
		AddHandler Me.web.DocumentCompleted, AddressOf Me.WebDocumentCompleted
		' 
		' workerScanner
		' 
		Me.workerScanner.WorkerReportsProgress = true
		Me.workerScanner.WorkerSupportsCancellation = true
		AddHandler Me.workerScanner.DoWork, AddressOf Me.WorkerScannerDoWork
		AddHandler Me.workerScanner.RunWorkerCompleted, AddressOf Me.WorkerScannerRunWorkerCompleted
		AddHandler Me.workerScanner.ProgressChanged, AddressOf Me.WorkerScannerProgressChanged
		' 
		' workerResizer
		' 
		Me.workerResizer.WorkerReportsProgress = true
		Me.workerResizer.WorkerSupportsCancellation = true
		AddHandler Me.workerResizer.DoWork, AddressOf Me.WorkerResizerDoWork
		AddHandler Me.workerResizer.RunWorkerCompleted, AddressOf Me.WorkerResizerRunWorkerCompleted
		AddHandler Me.workerResizer.ProgressChanged, AddressOf Me.WorkerResizerProgressChanged
		' 
		' openFile
		' 
		Me.openFile.Filter = "JPG files|*.jpg;*.jpeg"
		' 
		' workerMailer
		' 
		Me.workerMailer.WorkerReportsProgress = true
		AddHandler Me.workerMailer.DoWork, AddressOf Me.WorkerMailerDoWork
		AddHandler Me.workerMailer.RunWorkerCompleted, AddressOf Me.WorkerMailerRunWorkerCompleted
		AddHandler Me.workerMailer.ProgressChanged, AddressOf Me.WorkerMailerProgressChanged
		' 
		' MainForm
		' 
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(942, 734)
		Me.Controls.Add(Me.web)
		Me.Icon = (CType((resources.GetObject("$this.Icon")), System.Drawing.Icon))
		Me.Name = "MainForm"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "Cool Picture Mailer! - (C) 2008 Norratro"
		AddHandler Me.FormClosed, AddressOf Me.MainFormFormClosed
		AddHandler Me.SizeChanged, AddressOf Me.MainFormSizeChanged
		AddHandler Load, AddressOf Me.MainFormLoad
		Me.ResumeLayout(false)
	End Sub
End Class
