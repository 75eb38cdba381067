Imports Xunit

Public Class JobSendTests
    Inherits AddInTest

    <Fact>
    Public Sub SendProtectedGoesOutAsCarrierWithContainer()
        StartAs("alice")
        SendAliceToBob("Plan")

        Dim carrier = Items("Bob/Inbox").Single()
        Assert.Equal("Plan", carrier.Subject)
        Assert.Equal("bob@b.example", carrier.Recipients.Single().SmtpAddress)
        Assert.EndsWith(".rgf", carrier.Attachments.Single().FileName)
        Assert.NotEmpty(carrier.Attachments.Single().Data)
        Assert.Contains("Alice Example", carrier.HTMLBody)
        ' The saved original is closed and deleted; one copy of the carrier stays in Sent Items.
        Assert.Empty(Items("Alice/Drafts"))
        Assert.Empty(Items("Alice/Deleted Items"))
        Assert.Single(Items("Alice/Sent Items"))
    End Sub
End Class
