' Computes the SASL DIGEST-MD5 response value from credentials and challenge values given at
' construction. GetResponse and GetFinalResponse both run generateResponseString, which hashes
' user, realm and password, appends the nonces to form A1, builds A2 from the digest URI, then
' hashes both with the nonce count, cnonce and qop into a lowercase hex string kept in m_response.
' The nonce count belongs to the instance and advances only through GetResponse.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Xmpp.Client
    Public Class MD5Processor

        Private m_response As String
        Private m_realm As String
        Private m_username As String
        Private m_password As String
        Private m_nonce As String
        Private m_cnonce As String
        ''' <summary>
        ''' Nonce count; m_ncString is its eight-digit zero-padded form used in the KD string.
        ''' </summary>
        Private m_nc As Integer
        Private m_ncString As String
        Private m_qop As String
        Private m_charset As String
        Private m_authzid As String
        Private m_uri As String

        ''' <summary>
        ''' Only the counter is set here; every string field stays Nothing, so a later response
        ''' comes out empty once m_qop is reached.
        ''' </summary>
        Public Sub New()
            m_nc = 0
        End Sub

        Public Sub New(ByVal UserName As String, ByVal Password As String, ByVal Realm As String, ByVal Nonce As String, ByVal CNonce As String, ByVal QOP As String, ByVal DigestURI As String, ByVal AuthzId As String)
            m_realm = Realm
            m_username = UserName
            m_password = Password
            m_cnonce = CNonce
            m_nonce = Nonce
            m_qop = QOP
            m_authzid = AuthzId
            m_uri = DigestURI

        End Sub

        ' A new hash object for each use, as threads can't share one
        Private Shared ReadOnly Property MD5 As MD5CryptoServiceProvider
            Get
                Return New MD5CryptoServiceProvider()
            End Get
        End Property
        ''' <summary>
        ''' UTF-8 is used only for the A1 parts; A2 and KD are hashed as ASCII.
        ''' </summary>
        Private Shared ReadOnly ENC As System.Text.Encoding = System.Text.Encoding.UTF8

        Public Shared Function MD5HashString(ByVal sInString As String) As String
            ' ASCIIEncoding turns any non-ASCII character into a question mark before hashing.
            Dim AE As New ASCIIEncoding()
            Dim inBuf As Byte() = MD5.ComputeHash(AE.GetBytes(sInString))

            Return HexString(inBuf).ToLower()
        End Function


        ''' <summary>
        ''' Any exception, such as a Nothing m_qop, leaves m_response as an empty string instead of
        ''' propagating.
        ''' </summary>
        Private Sub generateResponseString(Optional ByVal bIsFinal As Boolean = False)
            Try
                Dim AE As New ASCIIEncoding()
                Dim A1 As String
                Dim A2 As String

                Dim A2hashed As Byte()
                Dim X As Byte()
                Dim Y As Byte()

                Dim a1Hash As MemoryStream
                Dim a1Hashed As Byte()
                Dim a1Hex As String
                Dim a2Hex As String
                Dim KD As String

                Dim sb As New StringBuilder()
                'format: MD5("username:realm:password")
                If (Not bIsFinal) Then m_nc = m_nc + 1
                m_ncString = m_nc.ToString().PadLeft(8, "0"c)

                sb.Append(m_username)
                sb.Append(":")
                sb.Append(m_realm)
                sb.Append(":")
                sb.Append(m_password)
                ' The user name, realm and password are hashed as UTF-8, as is the authzid below.
                X = MD5.ComputeHash(ENC.GetBytes(sb.ToString()))

                sb.Remove(0, sb.Length)
                sb.Append(":")
                sb.Append(m_nonce)
                sb.Append(":")
                sb.Append(m_cnonce)


                ' A Nothing authzid is left out entirely, but an empty one still appends a
                ' trailing colon.
                If m_authzid IsNot Nothing Then
                    sb.Append(":")
                    sb.Append(m_authzid)
                End If

                A1 = sb.ToString()
                a1Hash = New MemoryStream()
                ' A1 starts with the raw 16-byte hash, not its hex text, followed by the UTF-8
                ' bytes of the colon-separated nonces.
                a1Hash.Write(X, 0, 16)

                Dim bb As Byte() = ENC.GetBytes(A1)
                a1Hash.Write(bb, 0, bb.Length)

                ' The stream must be rewound, or ComputeHash would read from the end and hash
                ' nothing.
                a1Hash.Seek(0, SeekOrigin.Begin)
                a1Hashed = MD5.ComputeHash(a1Hash)


                sb.Remove(0, sb.Length)
                ' The initial response prefixes the URI with AUTHENTICATE, while the final one
                ' uses only a colon, giving a different A2.
                If Not bIsFinal Then
                    sb.Append("AUTHENTICATE:")
                Else
                    sb.Append(":")
                End If
                sb.Append(m_uri)

                ' The comparison is exact and case-sensitive, so only the value auth skips the
                ' fixed suffix.
                If (m_qop.CompareTo("auth") <> 0) Then
                    sb.Append(":00000000000000000000000000000000")
                End If
                A2 = sb.ToString()
                A2hashed = AE.GetBytes(A2)
                A2hashed = MD5.ComputeHash(A2hashed)

                a1Hex = HexString(a1Hashed).ToLower()
                a2Hex = HexString(A2hashed).ToLower()

                sb.Remove(0, sb.Length)
                sb.Append(a1Hex)
                sb.Append(":")
                sb.Append(m_nonce)
                sb.Append(":")
                sb.Append(m_ncString)
                sb.Append(":")
                sb.Append(m_cnonce)
                sb.Append(":")
                sb.Append(m_qop)
                sb.Append(":")
                sb.Append(a2Hex)
                KD = sb.ToString()

                Y = MD5.ComputeHash(AE.GetBytes(KD))

                m_response = HexString(Y).ToLower()
            Catch ex As Exception
                m_response = ""
            End Try
        End Sub

        Public Function GetResponse() As String
            generateResponseString()
            Return m_response
        End Function

        Public Function GetFinalResponse() As String
            generateResponseString(True)
            Return m_response
        End Function

        Private Function validateResponseAuth() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Each byte becomes two lowercase hex digits, so a 16-byte hash gives 32 characters.
        ''' </summary>
        Protected Shared Function HexString(buf As Byte()) As String
            Dim strBuilder As StringBuilder = New StringBuilder()
            For Each b As Byte In buf

                strBuilder.Append(b.ToString("x2"))
            Next

            Return strBuilder.ToString()
        End Function
    End Class

End Namespace
