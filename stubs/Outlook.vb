' Stand-in for Outlook (Microsoft.Office.Interop.Outlook), a host program with no COM here. It holds
' only the types and members that MainForm calls; Send hands the mail to SmtpClient, which writes it
' as an .eml file into the pickup folder "outbox" in the system's temp folder.
Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlItemType
        olMailItem = 0
    End Enum

    Public Enum OlBodyFormat
        olFormatHTML = 2
    End Enum

    Public Class Application
        Public Function CreateItem(ItemType As OlItemType) As MailItem
            Return New MailItem()
        End Function
    End Class

    Public Class MailItem
        Public Property BodyFormat As OlBodyFormat
        Public Property Body As String
        Public Property Subject As String
        Public ReadOnly Property Attachments As New Attachments()
        Public ReadOnly Property Recipients As New Recipients()

        Private Shared ReadOnly Outbox As String = Path.Combine(Path.GetTempPath(), "outbox")

        Public Sub Send()
            Directory.CreateDirectory(Outbox)
            Using message As New System.Net.Mail.MailMessage()
                message.From = New System.Net.Mail.MailAddress(Environment.UserName & "@localhost")
                For Each recipient In Recipients.Items
                    message.To.Add(recipient.Name)
                Next
                message.Subject = Subject
                message.Body = Body
                For Each attachment In Attachments.Items
                    message.Attachments.Add(New System.Net.Mail.Attachment(New MemoryStream(attachment.Content), attachment.Name))
                Next
                Using client As New System.Net.Mail.SmtpClient()
                    client.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.SpecifiedPickupDirectory
                    client.PickupDirectoryLocation = Outbox
                    client.Send(message)
                End Using
            End Using
        End Sub
    End Class

    Public Class Attachments
        Friend ReadOnly Items As New List(Of Attachment)

        Public Function Add(Source As Object, Optional Type As Object = Nothing, Optional Position As Object = Nothing, Optional DisplayName As Object = Nothing) As Attachment
            Dim result As New Attachment(CStr(Source))
            Items.Add(result)
            Return result
        End Function
    End Class

    ''' <summary>The file's name and content, read when it is attached, as Outlook copies it into the item.</summary>
    Public Class Attachment
        Friend ReadOnly Name As String
        Friend ReadOnly Content As Byte()

        Friend Sub New(pathName As String)
            Name = Path.GetFileName(pathName)
            Content = File.ReadAllBytes(pathName)
        End Sub
    End Class

    Public Class Recipients
        Friend ReadOnly Items As New List(Of Recipient)

        Public Function Add(Name As String) As Recipient
            Dim result As New Recipient(Name)
            Items.Add(result)
            Return result
        End Function
    End Class

    Public Class Recipient
        Friend ReadOnly Property Name As String

        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        ''' <summary>True when the name is a mail address; Send refuses one that is not.</summary>
        Public Function Resolve() As Boolean
            Try
                Dim address As New System.Net.Mail.MailAddress(Name)
                Return True
            Catch ex As FormatException
                Return False
            End Try
        End Function
    End Class

End Namespace
