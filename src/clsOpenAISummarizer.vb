Imports System.Net
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports System.Threading
''' <summary>
''' Wraps two OpenAI API routes. The public methods use the Responses endpoint with a file uploaded
''' through the Files endpoint. The private methods cover the Assistants thread steps: add a
''' message, start a run, poll it, then read the reply. Each instance holds its own key, while the
''' summary cache is shared by all instances.
''' </summary>
Public Class clsOpenAISummarizer

    ''' <summary>
    ''' Sent as the Bearer token on every request, and set only by the constructor.
    ''' </summary>
    Private apiKey As String = ""
    ''' <summary>
    ''' The base address that every request URL starts with, and set only by the constructor.
    ''' </summary>
    Private apiBaseUrl As String
    ''' <summary>
    ''' Holds the id from the most recent upload, so a caller can pass it to
    ''' AskFollowUpWithResponses. A cache hit sets it to the id that the cached path was uploaded
    ''' under.
    ''' </summary>
    Public _fileId As String = ""
    ''' <summary>
    ''' Appended word for word to every summarize prompt. The leading period closes the prompt's
    ''' last sentence, so "Summarize this PDF. Concise, professional" becomes "...Concise,
    ''' professional. Maximum 200 words."
    ''' </summary>
    Private maxSummary As String = ". Maximum 200 words."

    ''' <summary>
    ''' Compared with FileInfo.Length, so the limit is a byte count. The test is strictly
    ''' greater-than: a file of exactly this size passes, and one byte more throws.
    ''' </summary>
    Private maxFileSize As Long = 5242880

    Public Sub New(_apiKey As String, Optional _apiBaseUrl As String = "https://api.openai.com/v1")
        apiKey = _apiKey
        apiBaseUrl = _apiBaseUrl
    End Sub

    Private Function GetMimeType(filePath As String) As String
        ' Lower-casing makes ".PDF" and ".pdf" match. An unknown extension, or none at all, falls
        ' to the generic binary type.
        Dim ext = IO.Path.GetExtension(filePath).ToLowerInvariant()
        Select Case ext
            Case ".pdf" : Return "application/pdf"
            Case ".txt" : Return "text/plain"
            Case ".csv" : Return "text/csv"
            Case ".tsv" : Return "text/tab-separated-values"
            Case ".xlsx" : Return "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
            Case ".xls" : Return "application/vnd.ms-excel"
            Case ".docx" : Return "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
            Case ".doc" : Return "application/msword"
            Case ".md" : Return "text/markdown"
            Case ".json" : Return "application/json"
            Case Else : Return "application/octet-stream"
        End Select
    End Function

    Private Function UploadPdfFile(filePath As String) As String
        ' The boundary is the current tick count in hex. It separates the parts in the body and
        ' must match the value declared in the Content-Type header.
        Dim boundary = "------------------------" & DateTime.Now.Ticks.ToString("x")

        ' Create the request
        Dim request = DirectCast(WebRequest.Create(apiBaseUrl & "/files"), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "multipart/form-data; boundary=" & boundary
        request.Headers.Add("Authorization", "Bearer " & apiKey)
        request.Headers.Add("OpenAI-Beta", "assistants=v2")


        ' Read file bytes
        Dim fileData As Byte() = File.ReadAllBytes(filePath)
        ' Only the bare file name goes into the filename header, so the local folder path is not
        ' sent.
        Dim fileName As String = Path.GetFileName(filePath)

        Using memStream As New MemoryStream()
            ' Header text and raw file bytes share one MemoryStream. The writer holds text in its
            ' buffer, so the flushes must happen at the right points for the order to be headers,
            ' bytes, then closing boundary.
            Using writer As New StreamWriter(memStream)
                ' Write the "purpose" field
                writer.Write("--" & boundary & vbCrLf)
                writer.Write("Content-Disposition: form-data; name=""purpose""" & vbCrLf & vbCrLf)
                writer.Write("assistants" & vbCrLf)

                ' Write the file part
                writer.Write("--" & boundary & vbCrLf)
                writer.Write("Content-Disposition: form-data; name=""file""; filename=""" & fileName & """" & vbCrLf)
                writer.Write(String.Format("Content-Type: {0}", GetMimeType(filePath)) & vbCrLf & vbCrLf)

                ' Flushing here pushes the part headers into memStream before the file bytes are
                ' written directly. Without it, the headers would land after the bytes.
                writer.Flush()
                memStream.Write(fileData, 0, fileData.Length)

                ' End boundary
                writer.Write(vbCrLf & "--" & boundary & "--" & vbCrLf)
                ' The second flush pushes the closing boundary out, so the length read next covers
                ' the whole body.
                writer.Flush()
                ' ContentLength has to be set before GetRequestStream is called.
                request.ContentLength = memStream.Length
                ' Rewinds after writing. Otherwise CopyTo would start at the end and send an empty
                ' body.
                memStream.Position = 0

                ' Send request
                Using requestStream = request.GetRequestStream()
                    memStream.CopyTo(requestStream)
                End Using
            End Using
        End Using

        ' Get response
        Using response = DirectCast(request.GetResponse(), HttpWebResponse)
            Using reader As New StreamReader(response.GetResponseStream())
                Dim json = JObject.Parse(reader.ReadToEnd())
                ' The upload response's "id" is the file id that the summarize and follow-up calls
                ' reference.
                Return json("id").ToString()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Posts a user message that attaches the file with the file_search tool. The JSON is built by
    ''' string interpolation with doubled braces, so fileId is inserted as-is. The parsed reply is
    ''' not used. An error status surfaces as a WebException from GetResponse.
    ''' </summary>
    Private Sub AddMessageToThread(threadId As String, fileId As String)
        Dim request = DirectCast(WebRequest.Create($"{apiBaseUrl}/threads/{threadId}/messages"), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/json"
        request.Headers.Add("Authorization", "Bearer " & apiKey)

        Dim body =
$"{{  ""role"": ""user"",   ""content"": [{{ ""type"": ""text"", ""text"": ""Please summarize the attached PDF for an email. Keep it concise and professional."" }}],  ""attachments"": [    {{ ""file_id"": ""{fileId}"", ""tools"": [{{ ""type"": ""file_search"" }}] }}  ]}}"
        Dim data = Encoding.UTF8.GetBytes(body)

        Using stream = request.GetRequestStream()
            stream.Write(data, 0, data.Length)
        End Using

        Using response = DirectCast(request.GetResponse(), HttpWebResponse)
            Using reader As New StreamReader(response.GetResponseStream())
                Dim json = JObject.Parse(reader.ReadToEnd())
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Starts a run on the thread for the named assistant. The returned run id is what
    ''' WaitForRunToComplete polls.
    ''' </summary>
    Private Function RunThread(threadId As String) As String
        Dim request = DirectCast(WebRequest.Create($"{apiBaseUrl}/threads/{threadId}/runs"), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/json"
        request.Headers.Add("Authorization", "Bearer " & apiKey)
        request.Headers.Add("OpenAI-Beta", "assistants=v2")

        Dim body As New JObject(New JProperty("assistant_id", "asst_YOUR_ASSISTANT_ID"))
        Dim data = Encoding.UTF8.GetBytes(body.ToString())

        Using stream = request.GetRequestStream()
            stream.Write(data, 0, data.Length)
        End Using

        Using response = DirectCast(request.GetResponse(), HttpWebResponse)
            Using reader As New StreamReader(response.GetResponseStream())
                Dim json = JObject.Parse(reader.ReadToEnd())
                Return json("id").ToString()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Waits two seconds before every poll, including the first. The loop has no attempt limit: it
    ''' ends only when the status leaves "queued"/"in_progress" or a request throws.
    ''' </summary>
    Private Sub WaitForRunToComplete(threadId As String, runId As String)
        Dim status = ""
        Dim url = $"{apiBaseUrl}/threads/{threadId}/runs/{runId}"

        Do
            Threading.Thread.Sleep(2000)
            Dim request = DirectCast(WebRequest.Create(url), HttpWebRequest)
            request.Method = "GET"
            request.Headers.Add("Authorization", "Bearer " & apiKey)

            Using response = DirectCast(request.GetResponse(), HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream())
                    Dim json = JObject.Parse(reader.ReadToEnd())
                    status = json("status").ToString()
                End Using
            End Using
        Loop While status = "queued" OrElse status = "in_progress"

        ' Any final status other than "completed" becomes an exception carrying that status, for
        ' example "failed" or "cancelled".
        If status <> "completed" Then
            Throw New Exception("Thread run did not complete successfully. Status: " & status)
        End If
    End Sub

    ''' <summary>
    ''' Returns the text of the first block of the first assistant-role message, in the order the
    ''' list endpoint returns them. If there is none, it returns a fixed notice rather than
    ''' throwing.
    ''' </summary>
    Private Function GetThreadResponse(threadId As String) As String
        Dim request = DirectCast(WebRequest.Create($"{apiBaseUrl}/threads/{threadId}/messages"), HttpWebRequest)
        request.Method = "GET"
        request.Headers.Add("Authorization", "Bearer " & apiKey)

        Using response = DirectCast(request.GetResponse(), HttpWebResponse)
            Using reader As New StreamReader(response.GetResponseStream())
                Dim json = JObject.Parse(reader.ReadToEnd())
                Dim messages = json("data")

                For Each msg In messages
                    If msg("role").ToString() = "assistant" Then
                        Return msg("content")(0)("text")("value").ToString()
                    End If
                Next
            End Using
        End Using

        Return "No assistant message found."
    End Function

    ''' <summary>
    ''' Summarize a PDF that has already been uploaded to OpenAI Files API (Responses path),
    ''' so the file bytes are NOT sent again in this request.
    ''' </summary>
    Public Async Function SummarizeWithResponses(fileId As String, customPrompt As String) As Task(Of String)
        ' TLS + decompression
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        ' The line above sets TLS 1.2 for the whole process, which affects every later
        ' ServicePointManager connection. The handler decompresses gzip or deflate replies before
        ' they are read as text.
        Dim handler As New System.Net.Http.HttpClientHandler() With {
            .AutomaticDecompression = System.Net.DecompressionMethods.GZip Or System.Net.DecompressionMethods.Deflate
        }

        ' Builds one user turn holding the prompt text and a reference to the already uploaded
        ' file. It posts that turn once and returns the model's text.
        Using client As New System.Net.Http.HttpClient(handler)
            client.DefaultRequestHeaders.Clear()
            client.DefaultRequestHeaders.Add("Authorization", "Bearer " & apiKey)
            client.DefaultRequestHeaders.Add("Accept", "application/json")

            ' Build Responses payload that *references* the uploaded file
            Dim contentArr As New JArray From {
                New JObject(
                    New JProperty("type", "input_text"),
                    New JProperty("text", customPrompt)
                ),
                New JObject(
                    New JProperty("type", "input_file"),
                    New JProperty("file_id", fileId)
                )
            }
            Dim payload As New JObject(
                New JProperty("model", "gpt-4o-mini"),
                New JProperty("input", New JArray(
                    New JObject(
                        New JProperty("role", "user"),
                        New JProperty("content", contentArr)
                    )
                ))
            )

            Dim body As String = payload.ToString()
            Dim httpContent = New System.Net.Http.StringContent(body, System.Text.Encoding.UTF8, "application/json")

            ' The body is read whatever the status, so an error's message text can go into the
            ' exception below.
            Dim resp = Await client.PostAsync(apiBaseUrl & "/responses", httpContent).ConfigureAwait(False)
            Dim raw = Await resp.Content.ReadAsStringAsync().ConfigureAwait(False)

            If Not resp.IsSuccessStatusCode Then
                Throw New Exception($"OpenAI error {CInt(resp.StatusCode)}: {raw}")
            End If

            ' Prefer output_text helper, fallback to first content block
            Dim json = JObject.Parse(raw)
            ' A top-level "output_text" is used when present and non-empty.
            Dim outputText As String = CType(json.SelectToken("output_text"), String)
            If Not String.IsNullOrEmpty(outputText) Then Return outputText

            ' Otherwise the code takes the text of the first content block of the first output
            ' item. If that path is missing too, it returns a fixed notice.
            Dim alt As JToken = json.SelectToken("output[0].content[0].text")
            Return If(alt Is Nothing, "No summary found.", alt.ToString())
        End Using
    End Function

    ''' <summary>
    ''' Sends up to three input items in this order: instructions, an optional prior summary, then
    ''' the question with the file attached. asHtml only changes the instructions text. The model
    ''' defaults to gpt-4o-mini.
    ''' </summary>
    Public Async Function AskFollowUpWithResponses(
    fileID As String,
    question As String,
    Optional priorSummary As String = Nothing,
    Optional asHtml As Boolean = False,
    Optional model As String = "gpt-4o-mini"
) As Task(Of String)
        ' TLS + decompression
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        Dim handler As New System.Net.Http.HttpClientHandler() With {
            .AutomaticDecompression = System.Net.DecompressionMethods.GZip Or System.Net.DecompressionMethods.Deflate
        }

        ' A little guardrail so the model stays grounded in the attached file
        Dim instructions As String =
            If(asHtml,
               "You are answering follow-up questions about a report. Return an HTML fragment only (no <html>/<body>). " &
               "Use short <p> blocks and <ul><li> if helpful. Answer only from the attached file; if unknown, say you can’t find it.",
               "You are answering follow-up questions about a report. Answer concisely and only from the attached file; if unknown, say you can’t find it."
              )

        Using client As New System.Net.Http.HttpClient(handler)
            client.DefaultRequestHeaders.Clear()
            client.DefaultRequestHeaders.Add("Authorization", "Bearer " & apiKey)
            client.DefaultRequestHeaders.Add("Accept", "application/json")

            ' Build a 3-block input:
            '  1) instructions (developer/system style)
            '  2) prior summary (assistant context)  <-- optional but recommended
            '  3) user question + file ref           <-- actual follow-up turn
            Dim inputArr As New JArray()

            ' 1) instructions (treated as a system/developer hint)
            inputArr.Add(New JObject(
                New JProperty("role", "user"),
                New JProperty("content", New JArray(
                    New JObject(
                        New JProperty("type", "input_text"),
                        New JProperty("text", instructions)
                    )
                ))
            ))

            ' 2) prior summary (if you have it from the first summarize step)
            If Not String.IsNullOrWhiteSpace(priorSummary) Then
                ' Added only when priorSummary has visible text. It goes in as an assistant turn
                ' of type output_text, so the model sees it as its own earlier answer.
                inputArr.Add(New JObject(
                    New JProperty("role", "assistant"),
                    New JProperty("content", New JArray(
                        New JObject(
                            New JProperty("type", "output_text"),
                            New JProperty("text", "Previous summary of the report: " & priorSummary)
                        )
                    ))
                ))
            End If

            ' 3) actual question — include the file via input_file
            inputArr.Add(New JObject(
                New JProperty("role", "user"),
                New JProperty("content", New JArray(
                    New JObject(
                        New JProperty("type", "input_text"),
                        New JProperty("text", question)
                    ),
                    New JObject(
                        New JProperty("type", "input_file"),
                        New JProperty("file_id", fileID)
                    )
                ))
            ))

            ' The model comes from the caller here, unlike SummarizeWithResponses, which always
            ' uses gpt-4o-mini.
            Dim payload As New JObject(
                New JProperty("model", model),
                New JProperty("input", inputArr)
            )

            Dim body As String = payload.ToString()
            Dim httpContent = New System.Net.Http.StringContent(body, System.Text.Encoding.UTF8, "application/json")

            Dim resp = Await client.PostAsync(apiBaseUrl & "/responses", httpContent).ConfigureAwait(False)
            Dim raw = Await resp.Content.ReadAsStringAsync().ConfigureAwait(False)
            If Not resp.IsSuccessStatusCode Then
                Throw New Exception($"OpenAI error {CInt(resp.StatusCode)}: {raw}")
            End If

            Dim json = JObject.Parse(raw)
            Dim outputText As String = CType(json.SelectToken("output_text"), String)
            ' Whitespace-only output_text also triggers the fallback, which is stricter than the
            ' summarize method's empty check.
            If String.IsNullOrWhiteSpace(outputText) Then
                ' Fallback if output_text isn't present
                outputText = CType(json.SelectToken("output[0].content[0].text"), String)
            End If

            ' Returns "" when both paths are missing, where SummarizeWithResponses returns a
            ' notice string.
            Return If(outputText, "")
        End Using
    End Function

    ''' <summary>
    ''' Shared across every instance, keyed by the exact path string, and created on the first
    ''' successful summary. Different spellings of the same file are separate keys.
    ''' </summary>
    Public Shared SummariesDictionary As Dictionary(Of String, String)
    ''' <summary>
    ''' The upload id of each path in SummariesDictionary, so a cache hit can restore _fileId.
    ''' </summary>
    Private Shared FileIdsDictionary As New Dictionary(Of String, String)

    ''' <summary>
    ''' Builds the prompt, enforces the size limit and runs a cost estimate. It then returns a
    ''' cached summary if one exists; otherwise it uploads, summarizes and caches.
    ''' </summary>
    Public Async Function SummarizeFileViaFilesAPI(pdfPath As String,
                                              Optional customPrompt As String = "",
                                              Optional asHtml As Boolean = True) As Task(Of String)
        ' With an empty prompt and asHtml True, the final prompt is the default text, then
        ' maxSummary, then the HTML instructions, joined with no separator.
        If String.IsNullOrEmpty(customPrompt) Then customPrompt = "Summarize this PDF. Concise, professional"
        customPrompt += maxSummary
        If asHtml Then customPrompt += "Return a clean HTML *fragment* only (no <html> or <body>). Use short <p> paragraphs, a bold one-line heading, and <ul><li> bullets for key points. No external CSS or scripts; inline, minimal, professional."
        Dim fi As New FileInfo(pdfPath)
        ' Throws before any network call, so an oversized file never reaches the upload.
        If fi.Length > maxFileSize Then
            Throw New Exception("The provided document exceeds the maximum file size that can currently be summarized by AI.")
        End If


        Dim estimator As New clsOpenAICostEstimator
        Dim model As String = "gpt-4o-mini" ' or "gpt-4o", etc.
        ' The estimate gets the prompt's token estimate, plus an output estimate computed from the
        ' text "200". Its result is not kept. It runs before the cache check, so it also runs for
        ' cached paths.
        estimator.EstimatePreflightCost(
                 pdfPath,
                 model,
                 estimator.EstimateTokensFromText(customPrompt),
                 estimator.EstimateTokensFromText("200"))

        ' The cache is checked after the prompt is built but ignores it. A second call for the
        ' same path returns the first summary even if customPrompt or asHtml differ.
        If Not IsNothing(SummariesDictionary) Then
            If SummariesDictionary.ContainsKey(pdfPath) Then
                FileIdsDictionary.TryGetValue(pdfPath, _fileId)
                Return SummariesDictionary(pdfPath)
            End If
        End If
        ' Only the upload step is used here; the Responses call references the file by id instead
        ' of sending the bytes again.
        Dim fileId = UploadPdfFile(pdfPath)
        _fileId = fileId
        ' _fileId is assigned before this check, so an empty id is stored there even when the
        ' exception follows.
        If String.IsNullOrEmpty(fileId) Then Throw New Exception("Failed to upload PDF file.")

        Dim summary = Await SummarizeWithResponses(fileId, customPrompt)
        If IsNothing(SummariesDictionary) Then SummariesDictionary = New Dictionary(Of String, String)
        ' Uses Add, which throws if the key already exists. It is reached only after the cache
        ' check found no entry for the path.
        SummariesDictionary.Add(pdfPath, summary)
        FileIdsDictionary(pdfPath) = fileId
        Return summary
    End Function

End Class
