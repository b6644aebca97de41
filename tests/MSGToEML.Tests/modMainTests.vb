Imports System.IO
Imports Xunit

''' <summary>
''' Tests the console converter end to end: each test gets a fresh random temp folder with an out
''' subfolder from the constructor, and Dispose deletes it, since xUnit builds a new instance per
''' test. Run calls modMain.Main with captured console output. MakeMsg builds an .msg with MsgKit,
''' then patches its compound file with OpenMcdf to add the SMTP addresses Exchange would store. The
''' tests check the usage text, a full conversion read back with MimeKit, and that failures print
''' one message and leave the output folder empty.
''' </summary>
Public Class modMainTests
    Implements IDisposable

    Private ReadOnly work As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly outDir As String = Path.Combine(work, "out") & Path.DirectorySeparatorChar

    Public Sub New()
        Directory.CreateDirectory(outDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(work, True)
    End Sub

    ' Runs the program as its start does and gives what it printed.
    Private Shared Function Run(ParamArray cmdArgs() As String) As String
        Dim console As New StringWriter()
        Dim saved As TextWriter = System.Console.Out
        ' Output is redirected before Main runs, and Finally restores it even if Main throws, so
        ' later tests do not write into this StringWriter.
        System.Console.SetOut(console)
        Try
            modMain.Main(cmdArgs)
        Finally
            System.Console.SetOut(saved)
        End Try
        Return console.ToString()
    End Function

    ' Makes an .msg file from a directory sender, with an attachment of each given name.
    Private Function MakeMsg(ParamArray attachmentNames() As String) As String
        Dim msgPath As String = Path.Combine(work, "message.msg")
        Dim directoryPath As String = "/O=EXAMPLE/OU=EXCHANGE ADMINISTRATIVE GROUP/CN=RECIPIENTS/CN="
        ' The sender and Bob carry only EX directory paths, so their SMTP addresses can come only
        ' from the streams written below.
        Using email As New MsgKit.Email(New MsgKit.Sender(directoryPath & "ANN", "Ann Sender", MsgKit.Enums.AddressType.Ex), "Quarterly report")
            email.Recipients.AddTo(directoryPath & "BOB", "Bob To", MsgKit.Enums.AddressType.Ex)
            email.Recipients.AddTo("cid@example.org", "Cid To")
            email.Recipients.AddCc("dee@example.org", "Dee Cc")
            email.Recipients.AddBcc("eve@example.org", "Eve Bcc")
            email.BodyHtml = "<html><body><p>Figures <b>attached</b>.</p></body></html>"
            ' Each attachment holds 1, 2, 3 and then its index, so the second one is {1, 2, 3, 1}
            ' and the two files with the same name can be told apart.
            For i As Integer = 0 To attachmentNames.Length - 1
                email.Attachments.Add(New MemoryStream(New Byte() {1, 2, 3, CByte(i)}), attachmentNames(i))
            Next
            email.Save(msgPath)
        End Using
        ' The message also carries the SMTP addresses of the sender (PR_SENDER_SMTP_ADDRESS) and of
        ' Bob (PR_SMTP_ADDRESS), as Exchange stores them.
        Using root As OpenMcdf.RootStorage = OpenMcdf.RootStorage.Open(msgPath, FileMode.Open)
            ' The count 30 is the UTF-16 length of the 15-character address, at 2 bytes per
            ' character.
            Using smtp As Stream = root.CreateStream("__substg1.0_5D01001F")
                smtp.Write(Text.Encoding.Unicode.GetBytes("ann@example.org"), 0, 30)
            End Using
            ' The storage numbered 00000000 is the first recipient, which is Bob because he is
            ' added first.
            Using smtp As Stream = root.OpenStorage("__recip_version1.0_#00000000").CreateStream("__substg1.0_39FE001F")
                smtp.Write(Text.Encoding.Unicode.GetBytes("bob@example.org"), 0, 30)
            End Using
        End Using
        Return msgPath
    End Function

    <Fact>
    Public Sub FewerThanTwoArgumentsPrintsUsage()
        Assert.Equal("Usage: MSGToEML.exe <msg_file> <output folder>" & Environment.NewLine, Run("message.msg"))
    End Sub

    <Fact>
    Public Sub ConvertsMsgToEml()
        ' Success prints nothing.
        Assert.Equal("", Run(MakeMsg("x.bin", "sub/x.bin"), outDir))

        Dim files As String() = Directory.GetFiles(outDir)
        Assert.Single(files)
        Assert.EndsWith(".eml", files(0))
        Dim eml As MimeKit.MimeMessage = MimeKit.MimeMessage.Load(files(0))
        Assert.Equal("""Ann Sender"" <ann@example.org>", eml.From.ToString())
        ' Bob shows his SMTP address, not his directory path, and the Bcc recipient Eve appears in
        ' neither To nor Cc.
        Assert.Equal("""Bob To"" <bob@example.org>, ""Cid To"" <cid@example.org>", eml.To.ToString())
        Assert.Equal("""Dee Cc"" <dee@example.org>", eml.Cc.ToString())
        Assert.Equal("Quarterly report", eml.Subject)
        Assert.Contains("<p>Figures <b>attached</b>.</p>", eml.HtmlBody)
        ' Only x.bin of sub/x.bin is attached (MsgKit already keeps no more in the .msg), beside
        ' the other x.bin.
        Dim attached As MimeKit.MimePart() = eml.Attachments.Cast(Of MimeKit.MimePart)().ToArray()
        Assert.Equal(2, attached.Length)
        For i As Integer = 0 To 1
            Assert.Equal("x.bin", attached(i).FileName)
            Dim data As New MemoryStream()
            attached(i).Content.DecodeTo(data)
            Assert.Equal(New Byte() {1, 2, 3, CByte(i)}, data.ToArray())
        Next
    End Sub

    <Fact>
    Public Sub FailurePrintsMessageAndWritesNothing()
        ' An attachment named ".." fails the whole conversion, so not even a partial .eml is left
        ' behind.
        Assert.Equal("Invalid attachment file name." & Environment.NewLine, Run(MakeMsg(".."), outDir))
        Assert.Empty(Directory.GetFileSystemEntries(outDir))

        ' The printed text for a missing file includes its name.
        Assert.Contains("nothing.msg", Run(Path.Combine(work, "nothing.msg"), outDir))
        Assert.Empty(Directory.GetFileSystemEntries(outDir))
    End Sub

End Class
