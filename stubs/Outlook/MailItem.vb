' Stand-in for the mail item of the mail program ("Outlook.Application", not served). Only the
' members that 004_CyteVik calls. Display writes the mail as an .eml file through MimeKit into the
' folder Outlook under the temp path, so a run shows what would have been sent.
Imports System.IO
Imports MimeKit

Namespace Outlook

    Public Class MailItem
        Private ReadOnly m_Recipients As New Recipients
        Private ReadOnly m_Attachments As New Attachments

        Friend Sub New()
        End Sub

        Public Property Subject As String = String.Empty

        Public Property HTMLBody As String = String.Empty

        Public ReadOnly Property Recipients As Recipients
            Get
                Return m_Recipients
            End Get
        End Property

        Public ReadOnly Property Attachments As Attachments
            Get
                Return m_Attachments
            End Get
        End Property

        ''' <summary>
        ''' Writes the mail to an .eml file in the mail folder.
        ''' </summary>
        Public Sub Display()
            Dim message As New MimeMessage
            For Each recipient In m_Recipients.List
                If recipient.Address.Length > 0 Then
                    message.To.Add(New MailboxAddress(recipient.Name, recipient.Address))
                Else
                    ' An unresolved name stays as a group of that name with no address.
                    message.To.Add(New GroupAddress(recipient.Name))
                End If
            Next
            message.Subject = Subject
            message.Date = DateTimeOffset.Now

            Dim body As New BodyBuilder With {.HtmlBody = HTMLBody}
            For Each attachment In m_Attachments.List
                body.Attachments.Add(attachment.FileName)
            Next
            message.Body = body.ToMessageBody

            Directory.CreateDirectory(Application.MailFolder)
            message.WriteTo(Path.Combine(Application.MailFolder, "Mail " & DateTime.Now.ToString("yyyyMMdd-HHmmss-fff") & ".eml"))
        End Sub
    End Class

    ''' <summary>
    ''' The recipients of a mail; a name is looked up among the contacts by full name.
    ''' </summary>
    Public Class Recipients
        Friend ReadOnly List As New List(Of Recipient)

        Friend Sub New()
        End Sub

        Public Sub Add(Name As String)
            Dim contact = Application.ReadContacts.FirstOrDefault(Function(x) x.FullName = Name AndAlso x.Email.Length > 0)
            Dim address = If(contact IsNot Nothing, contact.Email, If(Name.Contains("@"), Name, String.Empty))
            List.Add(New Recipient(Name, address))
        End Sub
    End Class

    Friend Class Recipient
        Friend ReadOnly Name As String
        Friend ReadOnly Address As String

        Friend Sub New(name As String, address As String)
            Me.Name = name
            Me.Address = address
        End Sub
    End Class

    ''' <summary>
    ''' The files attached to a mail, in the order they were added.
    ''' </summary>
    Public Class Attachments
        Friend ReadOnly List As New List(Of Attachment)

        Friend Sub New()
        End Sub

        ''' <summary>
        ''' Attaches a copy of the file Source under its own file name. Type, Position (a place in
        ''' the body text, which an HTML mail does not use) and DisplayName do not go into the file.
        ''' </summary>
        Public Sub Add(Source As String, Type As Object, Position As Object, DisplayName As Object)
            List.Add(New Attachment(Source))
        End Sub
    End Class

    Friend Class Attachment
        Friend ReadOnly FileName As String

        Friend Sub New(fileName As String)
            Me.FileName = fileName
        End Sub
    End Class

End Namespace
