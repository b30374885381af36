' J69: text encryption (DES, named MD5 in the code) and VML split/compose.
Public Class UtilityTests
    <Fact>
    Public Sub J69_EncryptsToKnownHexAndBack()
        ' The expected value is fixed hex, so any change to the key, the cipher settings or the
        ' text encoding breaks this line.
        Assert.Equal("763F628F7FAF2BD7", ModWBZZB.MD5Encrypt("abc123"))
        ' The round trip covers Chinese characters, a space and an apostrophe, so the encoding
        ' must keep non-ASCII characters and quotes intact.
        Assert.Equal("中文 text'1", ModWBZZB.MD5Decrypt(ModWBZZB.MD5Encrypt("中文 text'1")))
    End Sub

    <Fact>
    Public Sub EmptyTextEncryptsAndDecryptsToEmpty()
        Assert.Equal("", ModWBZZB.MD5Encrypt(""))
        ' Decrypting Nothing must return an empty string, not throw.
        Assert.Equal("", ModWBZZB.MD5Decrypt(Nothing))
    End Sub

    <Fact>
    Public Sub VmlSplitsAfterEachTagAndComposesBack()
        Dim vml As New CProcVml
        Dim parts() As String = vml.splitVmlObj("<a><b>")
        ' Every tag after the first starts with a line feed, and a lone line feed comes last, so
        ' "<a><b>" gives three parts.
        Assert.Equal(New String() {"<a>", vbLf & "<b>", vbLf}, parts)
        ' Composing joins the parts back together, which yields each tag followed by a line feed.
        Assert.Equal("<a>" & vbLf & "<b>" & vbLf, vml.composeVml(parts))
    End Sub
End Class
