Public Class MainTests

    <Fact>
    Public Sub FormatMsgFillsTagsFromTheHash()
        Dim tags As New MyHash
        tags.Update("name", "Dana")
        Dim text As String = Main.Format_Msg("Dear [[name]], your [[item,order]] {0} is ready", tags, 42)
        Assert.Equal("Dear Dana, your order 42 is ready", text)
    End Sub

End Class
