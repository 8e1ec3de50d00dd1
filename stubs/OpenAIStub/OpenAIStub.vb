' A stand-in for the OpenAI API, for the example and the tests: the Files upload and the Responses
' route only, with everything kept in memory. Each answer is computed from the file's own text.
Imports System.Collections.Concurrent
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.Extensions.Hosting
Imports Newtonsoft.Json.Linq
Imports UglyToad.PdfPig

Public Module OpenAIStub

    Private files As New ConcurrentDictionary(Of String, (Name As String, Bytes As Byte()))
    Private lastId As Integer

    Sub Main(args As String())
        Start(args).WaitForShutdown()
    End Sub

    ''' <summary>
    ''' Starts the server on the --urls given and returns it; the tests pass port 0 and read app.Urls.
    ''' </summary>
    Public Function Start(args As String()) As WebApplication
        Dim app = WebApplication.Create(args)
        app.Use(Function(ctx As HttpContext, nextStep As RequestDelegate)
                    Dim auth = ctx.Request.Headers.Authorization.ToString()
                    ' Any non-empty bearer value passes in this stub, whereas the OpenAI API
                    ' checks the key itself and rejects an unknown one with 401.
                    If Not auth.StartsWith("Bearer ") OrElse auth.Substring(7).Trim() = "" Then
                        Return Reply(ctx, 401, ErrorBody("Missing API key."))
                    End If
                    Return nextStep(ctx)
                End Function)
        app.MapPost("/v1/files", New RequestDelegate(AddressOf UploadFile))
        app.MapPost("/v1/responses", New RequestDelegate(AddressOf CreateResponse))
        app.StartAsync().Wait()
        Return app
    End Function

    Private Function Reply(ctx As HttpContext, status As Integer, body As JObject) As Task
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json"
        Return ctx.Response.WriteAsync(body.ToString())
    End Function

    Private Function ErrorBody(message As String) As JObject
        Return New JObject(New JProperty("error", New JObject(New JProperty("message", message))))
    End Function

    Private Async Function UploadFile(ctx As HttpContext) As Task
        Dim form = If(ctx.Request.HasFormContentType, Await ctx.Request.ReadFormAsync(), Nothing)
        Dim file = form?.Files("file")
        Dim purpose As String = form?("purpose")
        If file Is Nothing OrElse String.IsNullOrEmpty(purpose) Then
            Await Reply(ctx, 400, ErrorBody("The fields 'purpose' and 'file' are required."))
            Return
        End If
        Dim data As New IO.MemoryStream()
        Await file.CopyToAsync(data)
        ' Ids here are "file-" plus a counter that response ids share, so they run in sequence,
        ' unlike the OpenAI API, whose ids are opaque random strings.
        Dim id = "file-" & Interlocked.Increment(lastId)
        files(id) = (file.FileName, data.ToArray())
        Await Reply(ctx, 200, New JObject(
            New JProperty("id", id), New JProperty("object", "file"), New JProperty("bytes", data.Length),
            New JProperty("filename", file.FileName), New JProperty("purpose", purpose)))
    End Function

    Private Async Function CreateResponse(ctx As HttpContext) As Task
        Dim request = JObject.Parse(Await New IO.StreamReader(ctx.Request.Body).ReadToEndAsync())
        For Each named In request.SelectTokens("input[*].content[?(@.type == 'input_file')].file_id")
            If Not files.ContainsKey(named.ToString()) Then
                Await Reply(ctx, 404, ErrorBody("No such file: " & named.ToString()))
                Return
            End If
        Next
        Dim turn = request("input").Where(Function(item) item.Value(Of String)("role") = "user").Last()
        Dim prompt = String.Join(" ", turn.SelectTokens("content[?(@.type == 'input_text')].text"))
        Dim fileId = turn.SelectToken("content[?(@.type == 'input_file')].file_id")
        Dim sentences = Regex.Split(If(fileId Is Nothing, "", FileText(fileId.ToString())).Trim(), "(?<=[.!?])\s+")
        Dim text As String
        ' The answer is built from the file's own sentences by matching the prompt, unlike the
        ' OpenAI API, which returns text the model writes.
        If prompt.StartsWith("Summarize") Then
            Dim limit = Regex.Match(prompt, "Maximum (\d+) words")
            Dim maxWords = If(limit.Success, CInt(limit.Groups(1).Value), Integer.MaxValue)
            Dim words = 0
            text = String.Join(" ", sentences.TakeWhile(Function(s)
                                                            words += s.Split(" "c, StringSplitOptions.RemoveEmptyEntries).Length
                                                            Return words <= maxWords
                                                        End Function))
        Else
            Dim asked = Regex.Matches(prompt.ToLowerInvariant(), "[a-z]{4,}").Select(Function(m) m.Value).ToHashSet()
            text = String.Join(" ", sentences.Where(Function(s) Regex.Matches(s.ToLowerInvariant(), "[a-z]{4,}").Any(Function(m) asked.Contains(m.Value))))
            If text = "" Then text = "I can't find that in the attached file."
        End If
        If request.SelectTokens("input[*].content[?(@.type == 'input_text')].text").Any(Function(t) t.ToString().Contains("HTML")) Then
            text = "<p>" & text & "</p>"
        End If
        ' This reply has no usage or created_at fields, which the OpenAI API's response object
        ' carries.
        Await Reply(ctx, 200, New JObject(
            New JProperty("id", "resp_" & Interlocked.Increment(lastId)), New JProperty("object", "response"),
            New JProperty("status", "completed"), New JProperty("model", request("model")),
            New JProperty("output", New JArray(New JObject(
                New JProperty("type", "message"), New JProperty("role", "assistant"),
                New JProperty("content", New JArray(New JObject(
                    New JProperty("type", "output_text"), New JProperty("text", text)))))))))
    End Function

    ''' <summary>
    ''' A PDF's text as PdfPig reads it, page by page; any other file as UTF-8.
    ''' </summary>
    Private Function FileText(fileId As String) As String
        Dim stored = files(fileId)
        If Not stored.Name.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then Return Text.Encoding.UTF8.GetString(stored.Bytes)
        Using document = PdfDocument.Open(stored.Bytes)
            Return String.Join(" ", document.GetPages().Select(Function(page) page.Text))
        End Using
    End Function

End Module
