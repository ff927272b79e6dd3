Imports System.Security.Cryptography
Imports System.Text

Namespace DDLaminaria

    ''' <summary>
    ''' The DDaemon system user's identity on one SQL server.
    ''' </summary>
    Public Class Personality
        Private ReadOnly sServerName As String

        Public Sub New(ByVal serverName As String)
            sServerName = serverName
        End Sub

        ''' <summary>
        ''' Derived from the server name alone, so every run against the same server gives the
        ''' same password.
        ''' </summary>
        Public ReadOnly Property GetDDaemonPassword() As String
            Get
                Using sha As SHA1 = SHA1.Create()
                    Dim hash() As Byte = sha.ComputeHash(Encoding.UTF8.GetBytes("DDaemonSystemUser@" & sServerName.Trim().ToUpperInvariant()))
                    Return "Dd" & BitConverter.ToString(hash, 0, 8).Replace("-", "").ToLowerInvariant()
                End Using
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Encodes the values of the key request file. Only the encoding side is here: the file is
    ''' read by the software's maker.
    ''' </summary>
    Public Class Cancer
        Private ReadOnly rndWrk As New Random

        ''' <summary>
        ''' A fresh random key of the text's length, in hexadecimal.
        ''' </summary>
        Public Function FrontwaysOne(ByVal sText As String) As String
            Dim key(Math.Max(Len(sText), 1) - 1) As Byte
            rndWrk.NextBytes(key)
            Return BitConverter.ToString(key).Replace("-", "")
        End Function

        ''' <summary>
        ''' The text's UTF-8 bytes, each combined with the key's byte at the same place (the key
        ''' is repeated), in hexadecimal.
        ''' </summary>
        Public Function FrontwaysTwo(ByVal sText As String, ByVal sKey As String) As String
            Dim text() As Byte = Encoding.UTF8.GetBytes(If(sText, ""))
            Dim code As New StringBuilder
            For I As Integer = 0 To text.Length - 1
                Dim keyByte As Byte = Convert.ToByte(sKey.Substring((I Mod (sKey.Length \ 2)) * 2, 2), 16)
                code.Append((text(I) Xor keyByte).ToString("X2"))
            Next
            Return code.ToString()
        End Function
    End Class
End Namespace
