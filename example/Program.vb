''' <summary>
''' Summarizes the file given as the first argument, then asks the second argument about it. The key
''' comes from OPENAI_API_KEY and the base address from OPENAI_BASE_URL, if set.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        Try
            Dim apiKey = Environment.GetEnvironmentVariable("OPENAI_API_KEY")
            Dim baseUrl = Environment.GetEnvironmentVariable("OPENAI_BASE_URL")
            Dim summarizer = If(String.IsNullOrEmpty(baseUrl), New clsOpenAISummarizer(apiKey), New clsOpenAISummarizer(apiKey, baseUrl))
            Dim summary = summarizer.SummarizeFileViaFilesAPI(args(0), "", False).GetAwaiter().GetResult()
            Console.WriteLine("Summary: " & summary)
            Console.WriteLine("Answer: " & summarizer.AskFollowUpWithResponses(summarizer._fileId, args(1), summary).GetAwaiter().GetResult())
            Return 0
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

End Module
