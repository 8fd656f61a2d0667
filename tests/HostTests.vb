Public Class StartUpTests
    <Fact>
    Public Sub SendsTheSitesOfAnEnabledContinuousBlockFirst()
        FreshDatabases()
        SaveSettings("{blocks:{Work:" & Block("'example.com','news.org'") & "}}")
        Using host As New Host()
            Assert.Equal(New String() {"example.com", "news.org"}, host.Entry("Work")("blockList").ToObject(Of String()))
        End Using
    End Sub
End Class
