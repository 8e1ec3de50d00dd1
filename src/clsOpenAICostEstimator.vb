''' <summary>
''' Rough preflight cost of a Responses request: tokens are estimated at about four characters
''' (or file bytes) a token, and priced per million tokens by model.
''' </summary>
Public Class clsOpenAICostEstimator

    ''' <summary>
    ''' Characters, or file bytes, counted as one token.
    ''' </summary>
    Private charsPerToken As Integer = 4
    ''' <summary>
    ''' Prices are quoted in US dollars per this many tokens.
    ''' </summary>
    Private tokensPerPrice As Decimal = 1000000D

    ''' <summary>
    ''' Rounds up, so "200" gives 1 and "" gives 0.
    ''' </summary>
    Public Function EstimateTokensFromText(text As String) As Integer
        If String.IsNullOrEmpty(text) Then Return 0
        Return CInt(Math.Ceiling(text.Length / charsPerToken))
    End Function

    ''' <summary>
    ''' The estimated cost in US dollars of sending the file with the prompt: the file's tokens
    ''' and promptTokens as input, outputTokens as output. A model with no price throws.
    ''' </summary>
    Public Function EstimatePreflightCost(filePath As String, model As String, promptTokens As Integer, outputTokens As Integer) As Decimal
        Dim inputPrice, outputPrice As Decimal
        Select Case model
            Case "gpt-4o-mini" : inputPrice = 0.15D : outputPrice = 0.6D
            Case "gpt-4o" : inputPrice = 2.5D : outputPrice = 10D
            Case Else : Throw New Exception("No price is known for the model " & model & ".")
        End Select
        Dim fileTokens = CLng(Math.Ceiling(New IO.FileInfo(filePath).Length / charsPerToken))
        Return ((fileTokens + promptTokens) * inputPrice + outputTokens * outputPrice) / tokensPerPrice
    End Function

End Class
