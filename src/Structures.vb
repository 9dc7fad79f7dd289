''' <summary>
''' Plain data carriers. Resize returns a PictureResizerResult made of PicInfo entries, and
''' MailSenderResult holds the outcome of a mail send.
''' </summary>
Public Structure PictureResizerResult
   Public output_files() As PicInfo
   Public threadContextId As String
End Structure

Public Structure PicInfo
   Public ResizedFile As String
   Public OriginalFile As String
   Public resizeHeight As Integer
   Public resizeWidth As Integer
   Public fileAlreadyExisted As Boolean
End Structure

Public Structure MailSenderResult
   Public mailOK As Boolean
   Public sentCount As Integer
   Public errStr As String
End Structure
