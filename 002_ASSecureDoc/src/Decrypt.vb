' Reads a file of caret-separated RSA ciphertext blocks, each written as comma-separated decimal
' byte values. Each block is decrypted with a fixed key, and the plaintexts are joined and split
' on line feeds into the row array held in lDecryptArray. LoadFile must run before getRow, which
' otherwise returns "FILE NOT LOADED". Each later LoadFile replaces the rows.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Class Decrypt : Implements ASDecrypt

    ''' <summary>
    ''' RSA key parameters in XML form, loaded into a new provider for every block that DecryptData
    ''' handles.
    ''' </summary>
    Private Const KeyData As String = "<RSAKeyValue><Modulus>tKP2UQ0/cap/fcyUe3mIlzuifxdNjwYQcB8S4FLhOzWrzH9Rvh6DqvEts/GbSQYfE8aTSk1EOTwFYwQEUJJgUips7vQ4ndTQ4Zgi5s6U1ZX2GZi46oIoWp1BwPfDtP3UdOoJG2u5hDP/CvJKjYHrGIAtfYDK7F/8CxC2THeOqpk=</Modulus><Exponent>AQAB</Exponent><P>ykpxsA7VgSPfod3uyw8jhT2JMxJSdUSmRa8Gqtv1fgB3mPt4EHwuIBJJEdacl3wsqC6n2TGnnffPqOO4GeNnUw==</P><Q>5Jn2Oy9Xy84DwQs1p+hnQ8f94zN+KT4PnBRpkf7nBobwS2eVzoXtwtaeE49e3HdmfpRvwQGb/hFXZsdQ36hE4w==</Q><DP>ot1kwrZuttZHCm8//kRl+LQebfvmX3ux0pCj8ZO+BoAhyg1MERmpmTCfm7kJwfy7h3xorrkHlmsZyYPtiQpI+Q==</DP><DQ>rHlVA9Z2YTgwMOfqNaLstoEfltn0590BHftwo0w0tgH9LocaydTWTFhsr8lOAvy7AemwX2h9bzVaQhtDc1ubjQ==</DQ><InverseQ>pMLuaFSPbVF/vYwAJlULaI+QNrn7qJCdoVocJEUpJ/EmZc3ECjtKtoZQf9F+Ugea4KgSMIwiLs7T5ddzS6nc+w==</InverseQ><D>oz7RqOnJ/hTQ5oTtYrCwScuwzB3pD2mxjUHnsyXzOakFOueMnb3By8ftP4MGjHWlvB9mmG0/TGH7lEHbDF1cAR/CgBYTDYMceKrtKcHVYfXXKvAMyMa7uSVfv+FJ7+efRDdomzIhxXoSAgR2Q6+vkqj9yF0djXyXkomG/lVwqyk=</D></RSAKeyValue>"

    ''' <summary>
    ''' Holds the array of decrypted lines after LoadFile succeeds and is Nothing before that, which
    ''' getRow detects with IsArray.
    ''' </summary>
    Private lDecryptArray As Object

    ''' <summary>
    ''' Number of leading lines skipped, so row 0 is array element 4, and LoadFile subtracts it from
    ''' the line count.
    ''' </summary>
    Private Const HeaderOffset As Integer = 4

    Public Function getRow(ByVal rowid As Integer) As String Implements ASDecrypt.getRow
        If IsArray(lDecryptArray) Then
            ' For 10 lines, UBound is 9, so rowid 5 reads element 9 and rowid 6 gives INVALID ROW,
            ' which matches the count of 6 that LoadFile returns.
            If rowid + HeaderOffset > UBound(lDecryptArray) Then
                Return "INVALID ROW"
            Else
                Return lDecryptArray(rowid + HeaderOffset)
            End If
        Else
            Return "FILE NOT LOADED"
        End If
    End Function

    Public Function LoadFile(ByVal sPath As String) As Integer Implements ASDecrypt.LoadFile
        Dim oReader As StreamReader
        Dim sReadBuffer As String = String.Empty
        Dim sDataBuffer As New System.Text.StringBuilder()
        Try
            oReader = New StreamReader(sPath)
            sReadBuffer = oReader.ReadToEnd()
            oReader.Close() : oReader.Dispose() : oReader = Nothing

            'Split on caret character because this is actually multiply encoded RSA with a max encoded length of ~130 chars.
            Dim sReadArray() As String
            sReadArray = Split(sReadBuffer, "^")
            sReadBuffer = String.Empty
            For Each line As String In sReadArray
                ' Blocks are decrypted one at a time and joined in file order before the line
                ' split, so a line does not have to match a block.
                sDataBuffer.Append(DecryptData(line))
            Next


            'Now split on the line feed it should have reconstructed back to.
            lDecryptArray = sDataBuffer.ToString().Split(vbLf)
            'base zero version so split array does not contain a header line.

            LoadFile = lDecryptArray.Length - HeaderOffset
            sDataBuffer.Length = 0 : sDataBuffer = Nothing
            sReadBuffer = Nothing
        Catch ex As Exception
            LoadFile = 0
            Throw ex
        End Try
    End Function

    Private Function DecryptData(ByVal theData As String) As String
        Dim oRSA As RSACryptoServiceProvider = New RSACryptoServiceProvider
        Dim sReadArray() As String
        Dim DataBuffer As New System.Text.StringBuilder
        Try
            ' An empty segment, such as one after a trailing caret, is passed through as empty
            ' text instead of being decrypted.
            If theData <> "" Then
                'Assign key
                oRSA.FromXmlString(KeyData)
                sReadArray = Split(theData, ",")
                Dim bytes() As Byte
                ReDim bytes(UBound(sReadArray))

                For X As Integer = 0 To UBound(sReadArray)
                    ' Val parses each field as a number, and CByte throws if it falls outside 0 to
                    ' 255.
                    bytes(X) = CByte(Val(sReadArray(X)))
                Next

                ' False selects PKCS#1 v1.5 padding rather than OAEP.
                Dim finalarray As Byte() = oRSA.Decrypt(bytes, False)

                For X As Long = 0 To UBound(finalarray)
                    ' Chr turns each byte into one character, and values above 127 go through the
                    ' current ANSI code page.
                    DataBuffer.Append(Chr(finalarray(X)))
                Next
            Else
                DataBuffer.Append(theData)
            End If
        Catch ex As Exception
            Throw ex
        End Try
        DecryptData = DataBuffer.ToString
    End Function

End Class
