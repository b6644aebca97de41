' Stand-in for Outlook's automation object, which is not on these machines: CreateObject finds
' it by its ProgId. It holds only the members that modMain calls; the .msg file is read by the
' MsgReader package.
Imports MsgReader.Outlook

Namespace Outlook

    <Runtime.InteropServices.ProgId("Outlook.Application")>
    Public Class Application

        Private ReadOnly mapi As New [NameSpace]()

        Public Function GetNamespace(ByVal type As String) As [NameSpace]
            Return mapi
        End Function

        '  Reads the .msg file at templatePath into a new item of inFolder.
        Public Function CreateItemFromTemplate(ByVal templatePath As String, ByVal inFolder As Folder) As MailItem
            Return New MailItem(templatePath, inFolder)
        End Function

    End Class

    Public Class [NameSpace]

        Private ReadOnly drafts As New Folder()

        '  16 is Outlook's number for the Drafts folder, the only one kept here.
        Public Function GetDefaultFolder(ByVal folderType As Integer) As Folder
            If folderType <> 16 Then Throw New ArgumentOutOfRangeException("folderType")
            Return drafts
        End Function

    End Class

    Public Class Folder
        Public ReadOnly Items As New List(Of MailItem)
    End Class

    Public Class MailItem

        Private ReadOnly parent As Folder
        Public ReadOnly Property SenderEmailAddress As String
        Public ReadOnly Property SenderName As String
        Public ReadOnly Property Sender As AddressEntry
        Public ReadOnly Property Subject As String
        Public ReadOnly Property HTMLBody As String
        ' Outlook's collections count from 1, as Collection does.
        Public ReadOnly Property Recipients As New Collection()
        Public ReadOnly Property Attachments As New Collection()

        Friend Sub New(ByVal path As String, ByVal folder As Folder)
            Using msg As New Storage.Message(path)
                ' As in Outlook, an address is the one stored for its type (an "EX" one is a
                ' directory path); MsgReader's Email is the SMTP address that the message carries.
                SenderEmailAddress = msg.GetMapiProperty("0C1F")
                SenderName = msg.Sender.DisplayName
                Sender = New AddressEntry With {.Type = msg.GetMapiProperty("0C1E"), .SmtpAddress = msg.Sender.Email}
                Subject = msg.Subject
                ' A plain-text message gives its text as HTML.
                HTMLBody = If(msg.BodyHtml, "<html><body><pre>" & Net.WebUtility.HtmlEncode(msg.BodyText) & "</pre></body></html>")
                For Each r As Storage.Recipient In msg.Recipients
                    Recipients.Add(New Recipient With {.Type = CInt(r.Type.GetValueOrDefault()), .Address = r.GetMapiProperty("3003"), .Name = r.DisplayName,
                                   .AddressEntry = New AddressEntry With {.Type = r.AddressType, .SmtpAddress = r.Email}})
                Next
                For Each a As Object In msg.Attachments
                    Dim data As New IO.MemoryStream()
                    If TypeOf a Is Storage.Message Then a.Save(data) Else data.Write(a.Data, 0, a.Data.Length)
                    Attachments.Add(New Attachment With {.Filename = a.FileName, .Data = data.ToArray()})
                Next
            End Using
            parent = folder
            folder.Items.Add(Me)
        End Sub

        Public Sub Delete()
            parent.Items.Remove(Me)
        End Sub

    End Class

    Public Class Recipient
        ' 1 To, 2 CC, 3 Bcc, as MAPI numbers them.
        Public Type As Integer
        Public Address As String
        Public Name As String
        Public AddressEntry As AddressEntry
    End Class

    '  There is no Exchange directory here: an entry's Exchange user has the SMTP address that
    '  the message carries for it.
    Public Class AddressEntry

        Public Type As String
        Friend SmtpAddress As String

        Public Function GetExchangeUser() As ExchangeUser
            Return New ExchangeUser With {.PrimarySmtpAddress = SmtpAddress}
        End Function

    End Class

    Public Class ExchangeUser
        Public PrimarySmtpAddress As String
    End Class

    Public Class Attachment

        Public Filename As String
        Friend Data As Byte()

        Public Sub SaveAsFile(ByVal path As String)
            IO.File.WriteAllBytes(path, Data)
        End Sub

    End Class

End Namespace
