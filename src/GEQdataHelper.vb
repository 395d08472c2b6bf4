' Reads a customer number from a licence file. GetGEQLICfilePath finds the file through two
' registry path values, DecryptFile loads its bytes, DoDecrypt reverses a repeating-key XOR, and
' GetKDNR parses the result as XML. Failures along this path surface as IxreLinException. No state
' is shared, so the calls need no particular order.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Xml

Public NotInheritable Class GEQdataHelper

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Returns "1111111111" when no licence file is found; throws IxreLinException when the file
    ''' cannot be read or has no kdnr node.
    ''' </summary>
    Public Shared Function GetKDNR() As String
        Dim filename As String
        filename = GetGEQLICfilePath()
        If Not String.IsNullOrEmpty(filename) AndAlso File.Exists(filename) Then
            Dim doc As String
            doc = DecryptFile(filename)
            Dim xmldoc As New XmlDocument
            ' InStr is 1-based while Substring is 0-based, hence the minus one. Any text ahead of
            ' the root tag is cut off before parsing; for example, a match at position 4 gives
            ' Substring(3).
            xmldoc.LoadXml(doc.Substring(InStr(doc, "<GEQLIC>") - 1))
            Dim kdnr As XmlNode
            kdnr = xmldoc.SelectSingleNode("/GEQLIC/data/kdnr")
            If kdnr Is Nothing Then
                Throw New IxreLinException("Beschädigte Lizenzdatei.")
            Else
                Return kdnr.FirstChild.Value
            End If
        Else
            Return "1111111111"
        End If
    End Function

    Public Shared Function GetGEQLICfilePath() As String
        Dim muster As String = ""
        Dim filename As String = ""
        Try
            ' The licence directory is tried before the data directory, and the file name is the
            ' same in both.
            If RegistryHelper.ReadRegKey("pfad", "lizenzpfad", muster) AndAlso Not String.IsNullOrEmpty(muster) Then
                filename = System.IO.Path.Combine(muster, "geqlic.geql")
            End If
            If Not String.IsNullOrEmpty(muster) AndAlso File.Exists(filename) Then
                Return filename
            Else
                If RegistryHelper.ReadRegKey("pfad", "datenpfad", muster) AndAlso Not String.IsNullOrEmpty(muster) Then
                    filename = System.IO.Path.Combine(muster, "geqlic.geql")
                End If
                If Not String.IsNullOrEmpty(muster) AndAlso File.Exists(filename) Then
                    Return filename
                End If
                ' An empty result means neither directory holds the file, and GetKDNR treats that
                ' as no licence.
                Return ""
            End If

        Catch ex As Exception
            ' Registry or file-system errors are rethrown as IxreLinException, with the cause kept
            ' as the inner exception.
            Throw New IxreLinException("Lizenzdatei nicht verfügbar.", ex)
        End Try

    End Function

    Private Shared Function DecryptFile(pFilePathSource As String) As String
        Try
            Return DoDecrypt(File.ReadAllBytes(pFilePathSource))
        Catch ex As Exception
            Throw New IxreLinException(pFilePathSource & " ist keine gültige LORDARIA Lizenzdatei!", ex)
        End Try

    End Function

    Private Shared Function DoDecrypt(cipherBytes As Byte()) As String
        Dim changepos As Integer = 0
        Dim endbtpos As Integer
        Dim pwbytes As Byte() = Encoding.UTF8.GetBytes("cipher_pwd")
        Dim bytesbuffer As New MemoryStream
        Dim outstring As New StringBuilder
        Dim decryptBytes As Byte()

        endbtpos = pwbytes.Length
        ' The key repeats over the input. With its 10 bytes, input bytes 0–9 use key bytes 0–9; at
        ' byte 10 changepos resets to 0, so byte 11 uses key byte 1.
        For Each myByte As Byte In cipherBytes
            If endbtpos <> changepos Then
                bytesbuffer.WriteByte(Convert.ToByte(myByte Xor pwbytes(changepos)))
                changepos = changepos + 1
            Else
                changepos = 0
                bytesbuffer.WriteByte(Convert.ToByte(myByte Xor pwbytes(changepos)))
                changepos = changepos + 1
            End If
        Next
        decryptBytes = bytesbuffer.ToArray
        Return System.Text.Encoding.GetEncoding(Encoding.UTF8.CodePage).GetString(decryptBytes)

    End Function

End Class
