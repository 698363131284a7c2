''' <summary>
''' Reads the encrypted document named on the command line and prints its row count and rows.
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        Dim document As ASDecrypt = New Decrypt()
        Dim rows As Integer = document.LoadFile(args(0))
        Console.WriteLine("Rows: " & rows)
        For row As Integer = 0 To rows - 1
            Console.WriteLine(document.getRow(row))
        Next
    End Sub
End Module
