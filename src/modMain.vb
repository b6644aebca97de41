Imports System.IO
Imports System.Reflection

Module modMain

#Region " PUBLIC API "

    '  Entry point of application.
    Public Sub Main(ByVal cmdArgs() As String)

        ' Both the message path and the output folder are required; any further arguments are
        ' ignored.
        If cmdArgs.Length > 1 Then
            Try

                ' Open the MSG file, dump the bulk data and save it as an EML file.
                Dim objOL As Object
                Dim objNS As Object
                Dim fMsgs As Object
                objOL = CreateObject("Outlook.Application")
                objNS = objOL.GetNamespace("MAPI")
                fMsgs = objNS.GetDefaultFolder(16)
                Dim oMsg As Object
                oMsg = objOL.CreateItemFromTemplate(cmdArgs(0), fMsgs)
                Dim mail As Net.Mail.MailMessage = New Net.Mail.MailMessage()
                ' A directory ("EX") address is no e-mail address; the directory gives the SMTP one.
                mail.From = New Net.Mail.MailAddress(If(oMsg.Sender.Type = "EX", oMsg.Sender.GetExchangeUser().PrimarySmtpAddress, oMsg.SenderEmailAddress), oMsg.SenderName)
                mail.Subject = oMsg.Subject
                mail.IsBodyHtml = True
                mail.Body = oMsg.HTMLBody
                Dim r, att As Object
                ' Outlook collections start at 1.
                For r = 1 To oMsg.Recipients.Count
                    ' Types 1, 2 and 3 go to To, CC and Bcc; recipients of any other type are
                    ' dropped.
                    Dim address As Object = If(oMsg.Recipients.Item(r).AddressEntry.Type = "EX", oMsg.Recipients.Item(r).AddressEntry.GetExchangeUser().PrimarySmtpAddress, oMsg.Recipients.Item(r).Address)
                    If oMsg.Recipients.Item(r).Type = 1 Then
                        mail.To.Add(New Net.Mail.MailAddress(address, oMsg.Recipients.Item(r).Name))
                    ElseIf oMsg.Recipients.Item(r).Type = 2 Then
                        mail.CC.Add(New Net.Mail.MailAddress(address, oMsg.Recipients.Item(r).Name))
                    ElseIf oMsg.Recipients.Item(r).Type = 3 Then
                        mail.Bcc.Add(New Net.Mail.MailAddress(address, oMsg.Recipients.Item(r).Name))
                    End If
                Next r
                Dim msgfiles As New Collection()
                For att = 1 To oMsg.Attachments.Count
                    Dim attName As String = Path.GetFileName(CStr(oMsg.Attachments.Item(att).Filename))
                    ' GetFileName drops any directory part. A blank, "." or ".." name stops the
                    ' whole conversion.
                    If String.IsNullOrEmpty(attName) OrElse attName = "." OrElse attName = ".." Then
                        Throw New IOException("Invalid attachment file name.")
                    End If
                    ' The folder argument is joined to the name with no separator, so it must end
                    ' in one. The file is saved and attached under this same path, which the
                    ' attachment's number keeps apart from another of the same name; the mail
                    ' keeps the name.
                    Dim attPath As String = cmdArgs(1) & att & "_" & attName
                    msgfiles.Add(attPath)
                    oMsg.Attachments.Item(att).SaveAsFile(attPath)
                    mail.Attachments.Add(New Net.Mail.Attachment(attPath) With {.Name = attName})
                Next att
                ' Removes the item created from the template.
                oMsg.Delete()
                objNS = Nothing
                objOL = Nothing
                Dim smtp As New Net.Mail.SmtpClient()
                smtp.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.SpecifiedPickupDirectory
                smtp.PickupDirectoryLocation = cmdArgs(1)
                smtp.Send(mail)
                ' The attachments hold their files open, so dispose before deleting them.
                mail.Dispose()
                Dim i As Integer
                For i = 1 To msgfiles.Count
                    File.Delete(msgfiles(i))
                Next

            Catch ex As Exception
                Console.WriteLine(ex.Message)
                Environment.ExitCode = 1
            End Try
        Else
            Console.WriteLine("Usage: MSGToEML.exe <msg_file> <output folder>")
        End If


    End Sub

#End Region

End Module
