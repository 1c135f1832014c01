Namespace Xmpp.Client
    ' This class represents a (DIGEST-MD5) challenge sent by the server during the authentication handshake.
    Public Class SaslChallenge
        Private ReadOnly _rawDecodedText As String

        ' @see RFC 2831, 3.1. Digest-challenge
        Private Shared ReadOnly _fields As New Dictionary(Of String, System.Reflection.FieldInfo)
        Dim _algorithm As String
        Dim _charset As String
        Dim _nonce As String
        ' optional
        Dim _qop As String
        Dim _realm As String

        ''' <summary>
        ''' Maps each private instance field, with its underscores trimmed, to its FieldInfo.
        ''' Challenge attribute names must match these keys exactly, case included, so renaming a
        ''' field changes what Parse sets.
        ''' </summary>
        Shared Sub New()
            For Each field As System.Reflection.FieldInfo In GetType(SaslChallenge).GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                Dim name As String = field.Name.Trim(New Char() {"_"c})
                _fields(name) = field
            Next
        End Sub

        ''' <summary>
        ''' This constructor leaves RawDecodedText as Nothing.
        ''' </summary>
        Public Sub New(algorithm As String, charset As String, nonce As String, qop As String, realm As String)
            _algorithm = algorithm
            _charset = charset
            _nonce = nonce
            _qop = qop
            _realm = realm

        End Sub
        Private Sub New(rawDecodedText As String)
            _rawDecodedText = rawDecodedText

            ' Each item is name=value or name="value", read as a digest response is; a quoted value
            ' may hold commas, and a name that has no field here, such as stale, is skipped.
            For Each attr As KeyValuePair(Of String, String) In XMPPAuth.SplitArgs(rawDecodedText)
                Dim field As System.Reflection.FieldInfo = Nothing

                ' set the appropriate private field
                If _fields.TryGetValue(attr.Key, field) Then
                    field.SetValue(Me, attr.Value)
                End If
            Next

        End Sub

        Public ReadOnly Property Realm As String
            Get
                Return _realm
            End Get
        End Property

        Public ReadOnly Property Nonce As String
            Get
                Return _nonce
            End Get
        End Property

        Public ReadOnly Property Qop As String
            Get
                Return _qop
            End Get
        End Property

        Public ReadOnly Property Charset As String
            Get
                Return _charset
            End Get
        End Property

        Public ReadOnly Property Algorithm As String
            Get
                Return _algorithm
            End Get
        End Property

        Public ReadOnly Property RawDecodedText As String
            Get
                Return _rawDecodedText
            End Get
        End Property

        ''' <summary>
        ''' Invalid Base64 throws FormatException. The text is read as UTF-8.
        ''' </summary>
        Public Shared Function Parse(ByVal encodedChallenge As String) As SaslChallenge
            ' convert input
            Dim rawData As Byte() = Convert.FromBase64String(encodedChallenge)
            Dim rawDecodedText As String = System.Text.Encoding.UTF8.GetString(rawData)

            Return New SaslChallenge(rawDecodedText)
        End Function
    End Class

End Namespace
