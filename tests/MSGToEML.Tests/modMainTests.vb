Imports System.IO
Imports Xunit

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
        System.Console.SetOut(console)
        Try
            modMain.Main(cmdArgs)
        Finally
            System.Console.SetOut(saved)
        End Try
        Return console.ToString()
    End Function

    ' Makes an .msg file with one attachment of the given name.
    Private Function MakeMsg(ByVal attachmentName As String) As String
        Dim msgPath As String = Path.Combine(work, "message.msg")
        Using email As New MsgKit.Email(New MsgKit.Sender("ann@example.org", "Ann Sender"), "Quarterly report")
            email.Recipients.AddTo("bob@example.org", "Bob To")
            email.Recipients.AddTo("cid@example.org", "Cid To")
            email.Recipients.AddCc("dee@example.org", "Dee Cc")
            email.Recipients.AddBcc("eve@example.org", "Eve Bcc")
            email.BodyHtml = "<html><body><p>Figures <b>attached</b>.</p></body></html>"
            email.Attachments.Add(New MemoryStream(New Byte() {1, 2, 3, 4}), attachmentName)
            email.Save(msgPath)
        End Using
        Return msgPath
    End Function

    <Fact>
    Public Sub FewerThanTwoArgumentsPrintsUsage()
        Assert.Equal("Usage: MSGToEML.exe <msg_file> <output folder>" & Environment.NewLine, Run("message.msg"))
    End Sub

    <Fact>
    Public Sub ConvertsMsgToEml()
        Assert.Equal("", Run(MakeMsg("sub/x.bin"), outDir))

        Dim files As String() = Directory.GetFiles(outDir)
        Assert.Single(files)
        Assert.EndsWith(".eml", files(0))
        Dim eml As MimeKit.MimeMessage = MimeKit.MimeMessage.Load(files(0))
        Assert.Equal("""Ann Sender"" <ann@example.org>", eml.From.ToString())
        Assert.Equal("""Bob To"" <bob@example.org>, ""Cid To"" <cid@example.org>", eml.To.ToString())
        Assert.Equal("""Dee Cc"" <dee@example.org>", eml.Cc.ToString())
        Assert.Equal("Quarterly report", eml.Subject)
        Assert.Contains("<p>Figures <b>attached</b>.</p>", eml.HtmlBody)
        ' Only x.bin of sub/x.bin is attached (MsgKit already keeps no more in the .msg).
        Dim attached As MimeKit.MimePart = Assert.Single(eml.Attachments)
        Assert.Equal("x.bin", attached.FileName)
        Dim data As New MemoryStream()
        attached.Content.DecodeTo(data)
        Assert.Equal(New Byte() {1, 2, 3, 4}, data.ToArray())
    End Sub

    <Fact>
    Public Sub FailurePrintsMessageAndWritesNothing()
        Assert.Equal("Invalid attachment file name." & Environment.NewLine, Run(MakeMsg(".."), outDir))
        Assert.Empty(Directory.GetFileSystemEntries(outDir))

        Assert.Contains("nothing.msg", Run(Path.Combine(work, "nothing.msg"), outDir))
        Assert.Empty(Directory.GetFileSystemEntries(outDir))
    End Sub

End Class
