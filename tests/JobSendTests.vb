Imports Xunit

Public Class JobSendTests
    Inherits AddInTest

    <Fact>
    Public Sub SendProtectedGoesOutAsCarrierWithContainer()
        StartAs("alice")
        Dim data = SendAliceToBob("Plan")

        Dim carrier = Items("Bob/Inbox").Single()
        Assert.Equal("Plan", carrier.Subject)
        Assert.EndsWith(".rgf", carrier.Attachments.Single().FileName)
        Assert.Contains("Alice Example", carrier.HTMLBody)
        Assert.Empty(Items("Alice/Drafts"))
        Assert.Single(Items("Alice/Sent Items"))

        Configure("bob")
        Host.SelectItems("Bob/Inbox", 1)
        Host.Click("ConvertSelnemexMain")
        Dim copy = Items("Bob/Inbox").Single(Function(i) i.Subject = "Plan (decrypted)")
        Assert.Equal("Secret body", copy.Body)
        Assert.Equal(data, copy.Attachments.Single().Data)
    End Sub
End Class
