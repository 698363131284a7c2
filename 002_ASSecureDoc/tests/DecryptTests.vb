''' <summary>
''' Documents are encrypted here with the public half of the key that Decrypt holds.
''' </summary>
Public Class DecryptTests
    ''' <summary>
    ''' The first four lines are headers that the tests expect LoadFile to skip, so row 0 is
    ''' Lines(4) and the count is 3.
    ''' </summary>
    Private Shared ReadOnly Lines() As String = {"Header 1", "Header 2", "Header 3", "Header 4",
        "1,TSOA,RELAY1,Phase A to ground fault", "2,TSOB,RELAY2,Breaker failure", "3,TSOB,RELAY3,Channel check"}

    ''' <summary>Writes the text as '^'-separated chunks of chunkSize bytes, each RSA-encrypted and written as decimal byte values.</summary>
    Private Shared Function WriteDocument(ByVal text As String, ByVal chunkSize As Integer, ByVal ending As String) As String
        Dim rsa As New RSACryptoServiceProvider()
        rsa.FromXmlString(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PublicKey.xml")))
        Dim plain() As Byte = Encoding.ASCII.GetBytes(text)
        Dim chunks As New List(Of String)
        For start As Integer = 0 To plain.Length - 1 Step chunkSize
            ' False selects PKCS#1 v1.5 padding, so each chunk must stay at least 11 bytes below
            ' the key's modulus length or Encrypt throws.
            Dim cipher() As Byte = rsa.Encrypt(plain.Skip(start).Take(chunkSize).ToArray(), False)
            chunks.Add(String.Join(",", cipher.Select(Function(b) b.ToString())))
        Next
        Dim sPath As String = Path.GetTempFileName()
        ' Ending lets a test append a trailing '^' after the last chunk.
        File.WriteAllText(sPath, String.Join("^", chunks) & ending)
        Return sPath
    End Function

    <Fact>
    Public Sub LoadFileDecryptsEveryChunkAndReturnsTheRows()
        Dim document As ASDecrypt = New Decrypt()
        ' Chunks of 25 bytes split lines mid-way, so the rows match only if decrypted chunks are
        ' joined before splitting on line feeds.
        Assert.Equal(3, document.LoadFile(WriteDocument(String.Join(vbLf, Lines), 25, "")))
        For row As Integer = 0 To 2
            Assert.Equal(Lines(row + 4), document.getRow(row))
        Next
    End Sub

    <Fact>
    Public Sub GetRowAnswersForRowsItCannotGive()
        Dim document As ASDecrypt = New Decrypt()
        ' Before any load, getRow returns this marker instead of throwing.
        Assert.Equal("FILE NOT LOADED", document.getRow(0))
        document.LoadFile(WriteDocument(String.Join(vbLf, Lines), 100, ""))
        ' With three rows, index 3 is one past the last.
        Assert.Equal("INVALID ROW", document.getRow(3))
    End Sub

    <Fact>
    Public Sub LoadFileThrowsOnAMissingFile()
        Dim document As ASDecrypt = New Decrypt()
        ' A fresh GUID name gives a path that does not exist.
        Assert.ThrowsAny(Of IOException)(Function() document.LoadFile(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())))
        Assert.Equal("FILE NOT LOADED", document.getRow(0))
    End Sub

    <Fact>
    Public Sub ATrailingCaretAddsNothing()
        Dim document As ASDecrypt = New Decrypt()
        ' The trailing caret leaves an empty final chunk, which must not add a row.
        Assert.Equal(3, document.LoadFile(WriteDocument(String.Join(vbLf, Lines), 40, "^")))
        Assert.Equal(Lines(6), document.getRow(2))
    End Sub
End Class
