' Each test checks the summarizer's visible result against the whole sentences the server picks
' out of Report, so every expected string can be traced by hand.
Imports Xunit

''' <summary>
''' Runs the public calls against the stand-in server, started once on a free loopback port. Each
''' test writes its own file, so the shared summary cache ties no test to another's order.
''' </summary>
Public Class SummarizerTests

    ''' <summary>
    ''' Port 0 lets the system choose a free port, and Urls.First() reads the bound address once
    ''' StartAsync has run. "/v1" is appended because the server maps its routes under that prefix.
    ''' </summary>
    Private Shared ReadOnly BaseUrl As String = OpenAIStub.Start({"--urls", "http://127.0.0.1:0"}).Urls.First() & "/v1"
    ''' <summary>
    ''' The server splits this text after each full stop, giving sentences of 7, 8 and 3 words.
    ''' </summary>
    Private Const Report As String = "Revenue grew by ten percent this quarter. The board approved a new warehouse in Leeds. Costs stayed flat."

    Private Shared Function WriteReport(Optional size As Integer = 0) As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".txt")
        ' A size of 0 writes Report; any other size writes that many one-byte "x" characters. The
        ' GUID name gives each call its own path.
        IO.File.WriteAllText(path, If(size = 0, Report, New String("x"c, size)))
        Return path
    End Function

    <Fact>
    Public Async Function SummarizesAFileOnceThenAnswersFromTheCache() As Task
        Dim path = WriteReport()
        Dim summarizer As New clsOpenAISummarizer("test-key", BaseUrl)
        Dim summary = Await summarizer.SummarizeFileViaFilesAPI(path, "", False)
        Assert.StartsWith("Revenue grew by ten percent this quarter.", summary)
        Assert.StartsWith("file-", summarizer._fileId)

        Dim second As New clsOpenAISummarizer("test-key", BaseUrl)
        ' Summarizing another file first means the next call does not simply reuse the last
        ' result, so a matching summary and file id must come from the shared cache. A fresh
        ' upload would get a new counter id.
        Await second.SummarizeFileViaFilesAPI(WriteReport(), "", False)
        Assert.Equal(summary, Await second.SummarizeFileViaFilesAPI(path, "", False))
        Assert.Equal(summarizer._fileId, second._fileId)
    End Function

    <Fact>
    Public Async Function SummarizesAsHtml() As Task
        Dim summary = Await New clsOpenAISummarizer("test-key", BaseUrl).SummarizeFileViaFilesAPI(WriteReport(), "", True)
        Assert.StartsWith("<p>Revenue grew", summary)
    End Function

    <Fact>
    Public Async Function RefusesAFileOverTheSizeLimit() As Task
        Dim summarizer As New clsOpenAISummarizer("test-key", BaseUrl)
        Dim tooBig = Await Assert.ThrowsAsync(Of Exception)(Function() summarizer.SummarizeFileViaFilesAPI(WriteReport(5242881)))
        Assert.Contains("exceeds the maximum file size", tooBig.Message)
        Assert.Equal("", summarizer._fileId)
    End Function

    <Fact>
    Public Async Function SummarizesAnUploadedFileAndReportsErrorStatuses() As Task
        Dim summarizer As New clsOpenAISummarizer("test-key", BaseUrl)
        Await summarizer.SummarizeFileViaFilesAPI(WriteReport(), "", False)
        ' With "Maximum 10 words", the first sentence brings the count to 7. The second sentence
        ' raises it to 15, which is over 10, so TakeWhile stops after the first.
        Assert.Equal("Revenue grew by ten percent this quarter.",
                     Await summarizer.SummarizeWithResponses(summarizer._fileId, "Summarize this. Maximum 10 words."))

        ' "file-none" was never issued, so the server's file check answers 404 before it builds
        ' any text.
        Dim unknownFile = Await Assert.ThrowsAsync(Of Exception)(Function() summarizer.SummarizeWithResponses("file-none", "Summarize this."))
        Assert.StartsWith("OpenAI error 404", unknownFile.Message)
        ' An empty key fails the server's bearer check, so 401 comes back before routing.
        Dim noKey = Await Assert.ThrowsAsync(Of Exception)(Function() New clsOpenAISummarizer("", BaseUrl).SummarizeWithResponses(summarizer._fileId, "Summarize this."))
        Assert.StartsWith("OpenAI error 401", noKey.Message)
    End Function

    <Fact>
    Public Async Function AnswersFollowUpsFromTheFile() As Task
        Dim summarizer As New clsOpenAISummarizer("test-key", BaseUrl)
        Dim summary = Await summarizer.SummarizeFileViaFilesAPI(WriteReport(), "", False)
        ' The prompt's words of four or more letters are "where" and "warehouse". Only the second
        ' sentence contains one of them.
        Assert.Equal("The board approved a new warehouse in Leeds.",
                     Await summarizer.AskFollowUpWithResponses(summarizer._fileId, "Where is the warehouse?", summary))
        ' "auditor" appears in no sentence, so the fallback text comes back. The server adds the
        ' <p> wrapping only when some input text contains "HTML".
        Assert.Equal("<p>I can't find that in the attached file.</p>",
                     Await summarizer.AskFollowUpWithResponses(summarizer._fileId, "Who is the auditor?", summary, True))
    End Function

End Class
