' Stand-in for Windows Simple MAPI and the mail program it opens, which don't exist here: the
' message that would be handed to the mail program is written to standard output.
Imports System.Collections.Generic

Public Class MAPI
    Private ReadOnly mRecipients As New List(Of String)
    Private ReadOnly mAttachments As New List(Of String)

    Public Sub AddAttachment(ByVal fileName As String)
        mAttachments.Add(fileName)
    End Sub

    Public Sub AddRecipientTo(ByVal address As String)
        mRecipients.Add(address)
    End Sub

    Public Sub SendMailPopup(ByVal subject As String, ByVal body As String)
        Console.WriteLine("MAPI mail" & vbLf & "To: " & String.Join("; ", mRecipients) & vbLf & "Subject: " & subject & vbLf & "Body: " & body)
        For Each fileName As String In mAttachments
            Console.WriteLine("Attachment: " & fileName)
        Next
    End Sub
End Class
