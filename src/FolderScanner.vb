''' <summary>
''' Collects files matching fileMask under rootFolder, optionally recursing, then drops any path
''' that contains an ignoreDirs entry.
''' </summary>
Public Class FolderScanner

#Region "Public members"
	Public rootFolder As String					'* the main folder
	Public scanSubFolders As Boolean		'* scan including subdirs?
	Public fileMask As String = "*.jpg"	'* filemask to look for
	Public ignoreDirs As New Specialized.StringCollection()	'* subdirs to ignore

#End Region

#Region "Private members"
' report every 120ms
	Dim LastReport As Date

#End Region


#Region "Scan - main scanner function"
	Public Sub Scan(ByVal worker As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs)
		Dim foundFiles() As String
		Dim files As New Specialized.StringCollection()
		Dim curDir As String
		Dim i As Integer

		'* Init report time
		LastReport = Now

		'* Find the files in root and subdirs
		foundFiles = findFiles(rootFolder, Me.fileMask, scanSubFolders, worker, e)
		If Not (foundFiles Is Nothing) AndAlso Not (foundFiles(0) Is Nothing) Then files.AddRange(foundFiles)

		'* Ignore unwanted subdirectories
		For Each curDir In ignoreDirs
			' Walk backwards so RemoveAt does not shift entries still to be checked.
			For i = files.Count - 1 To 0 Step -1
				' Case-insensitive substring test on the whole path, so an entry also matches file
				' names and any folder whose name contains it.
				If (InStr(files(i), curDir, CompareMethod.Text) > 0) Then
					files.RemoveAt(i)
				End If
			Next
		Next

		e.Result = files
	End Sub
#End Region

#Region "findFiles :: find matching files in a folder"
	Private Function findFiles(ByVal startDir As String, ByVal fileMask As String, ByVal scanSubDirs As Boolean, ByRef worker As System.ComponentModel.BackgroundWorker, ByRef e As System.ComponentModel.DoWorkEventArgs) As String()
		Dim d As New IO.DirectoryInfo(startDir)
		Dim files As New Specialized.StringCollection()
		Dim subDirFiles() As String
		'* Try to find matching files
		On Error Resume Next

		If (scanSubDirs) Then
			For Each s As IO.DirectoryInfo In d.GetDirectories()
				'* check for error, clear and skip
				If (Err.Number > 0) Then
					Err.Clear()
				Else
					'* scan subdir; one that cannot be read adds nothing and its error is cleared
					subDirFiles = Nothing
					subDirFiles = findFiles(s.FullName, fileMask, scanSubDirs, worker, e)
					Err.Clear()

					'* add results to stringcollection
					If Not (subDirFiles Is Nothing) Then
						' An empty folder returns one Nothing element and a cancelled scan returns
						' Nothing; neither is added.
						If Not (subDirFiles(0) Is Nothing) Then files.AddRange(subDirFiles)
					End If
				End If

				'* are we still ok to run?
				If (worker.CancellationPending) Then
					e.Cancel = True
					Return Nothing
				End If
			Next
		End If
		On Error GoTo 0

'* add current status to UI
		If ((Now - LastReport).TotalMilliseconds > 120) Then
			Dim state As New CurrentState
			state.curDir = d.FullName
			worker.ReportProgress(0, state)
			LastReport = Now
		End If

		For Each fi As IO.FileInfo In d.GetFiles(fileMask)

			'* bail out
			If (worker.CancellationPending) Then
				e.Cancel = True
				Return Nothing
			End If

			'* add to stringcollection
			files.Add(fi.FullName)
		Next

		Dim f() As String
		If Not (files.Count > 0) Then
			' Yields one Nothing element instead of an empty array; the recursive caller tests
			' element 0 for this.
			ReDim f(0)
		Else
			ReDim f(files.Count - 1)
			files.CopyTo(f, 0)
		End If

		Return f
	End Function
#End Region

'* current state sent to UI
	Public Class CurrentState
		Public curDir As String
	End Class
End Class
