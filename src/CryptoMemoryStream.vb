Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' Encrypts a string to bytes and back with any SymmetricAlgorithm. It uses the shared key and
''' vector below instead of the algorithm's own Key and IV.
''' </summary>
Friend Class CryptoMemoryStream

    'Platzhalter: Initialisierungsvektor und Schlüssel hier eintragen
    Private Shared Vector() As Byte = {8, 7, 6, 5, 4, 3, 2, 1}
    Private Shared TheKey() As Byte = {1, 2, 3, 4, 5, 6, 7, 8}

    ''' <summary>
    ''' WriteLine appends a line terminator. Closing the writer flushes the final block through the
    ''' CryptoStream, which has to happen before ToArray or the last block is missing.
    ''' </summary>
    Public Shared Function Encrypt(ByVal PlainText As String, ByVal key As SymmetricAlgorithm) As Byte()
        Dim ms As New MemoryStream
        Dim cs As New CryptoStream(ms, key.CreateEncryptor(TheKey, Vector), CryptoStreamMode.Write)
        Dim sw As New StreamWriter(cs)
        sw.WriteLine(PlainText)
        sw.Close()
        cs.Close()
        Dim ergebnis() As Byte = ms.ToArray()
        ms.Close()
        Return ergebnis
    End Function

    ''' <summary>
    ''' Reads only the first line, matching Encrypt's WriteLine, so plain text containing a line
    ''' break comes back cut off at it.
    ''' </summary>
    Public Shared Function Decrypt(ByVal CypherText() As Byte, ByVal key As SymmetricAlgorithm) As String
        Dim ms As New MemoryStream(CypherText)
        Dim cs As New CryptoStream(ms, key.CreateDecryptor(TheKey, Vector), CryptoStreamMode.Read)
        Dim sr As New StreamReader(cs)
        Dim klartext As String = sr.ReadLine()
        sr.Close()
        cs.Close()
        ms.Close()
        Return klartext
    End Function
End Class
