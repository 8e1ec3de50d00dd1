' Checks the estimator's rounding and per-model pricing against a temp file of known length, and
' that an unpriced model throws with its name in the message.
Imports Xunit

Public Class CostEstimatorTests

    <Fact>
    Public Sub EstimatesTokensRoundedUpAndPricesTheFileByModel()
        Dim estimator As New clsOpenAICostEstimator
        Assert.Equal(1, estimator.EstimateTokensFromText("200"))
        Assert.Equal(0, estimator.EstimateTokensFromText(""))
        ' 398 bytes round up to 100 tokens; with 20 prompt tokens that is 120 input tokens.
        Dim path = IO.Path.GetTempFileName()
        ' File.WriteAllText writes UTF-8 without a byte order mark, so 398 ASCII characters make a
        ' 398-byte file, the length the estimator reads.
        IO.File.WriteAllText(path, New String("a"c, 398))
        ' gpt-4o-mini: (120 x 0.15 + 50 x 0.60) / 1,000,000 = 48 / 1,000,000
        Assert.Equal(0.000048D, estimator.EstimatePreflightCost(path, "gpt-4o-mini", 20, 50))
        ' gpt-4o: (120 x 2.50 + 50 x 10.00) / 1,000,000 = 800 / 1,000,000
        Assert.Equal(0.0008D, estimator.EstimatePreflightCost(path, "gpt-4o", 20, 50))
        Dim unknown = Assert.Throws(Of Exception)(Function() estimator.EstimatePreflightCost(path, "gpt-x", 20, 50))
        Assert.Contains("gpt-x", unknown.Message)
    End Sub

End Class
