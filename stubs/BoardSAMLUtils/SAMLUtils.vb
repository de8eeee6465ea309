' Stand-in for the SAML sign-in service: it builds real authentication requests but checks no
' response, so it signs nobody in.
Imports System.IO
Imports System.IO.Compression
Imports System.Text

Namespace Global.BoardSAMLUtils

    ''' <summary>An authentication request ready to be sent to the identity provider.</summary>
    <Serializable()>
    Public Class SAMLAuthenticationRequest
        Public Property ID As String
        Public Property IssueInstant As DateTime
        ''' <summary>The request XML, deflated and Base64-encoded (HTTP-Redirect binding).</summary>
        Public Property EncodedRequest As String
        ''' <summary>The identity provider address with the encoded request as its SAMLRequest parameter.</summary>
        Public Property RedirectUrl As String
    End Class

    Public NotInheritable Class SAMLUtils

        Private Sub New()
        End Sub

        Public Shared Function CreateAuthenticationRequest(ByVal Settings As SAMLSettings) As SAMLAuthenticationRequest
            If Settings Is Nothing Then Throw New ArgumentNullException(NameOf(Settings))
            Dim req As New SAMLAuthenticationRequest With {
                .ID = "_" & Guid.NewGuid.ToString("N"),
                .IssueInstant = DateTime.UtcNow
            }
            Dim samlp As XNamespace = "urn:oasis:names:tc:SAML:2.0:protocol"
            Dim saml As XNamespace = "urn:oasis:names:tc:SAML:2.0:assertion"
            Dim root As New XElement(samlp + "AuthnRequest",
                                     New XAttribute(XNamespace.Xmlns + "samlp", samlp.NamespaceName),
                                     New XAttribute(XNamespace.Xmlns + "saml", saml.NamespaceName),
                                     New XAttribute("ID", req.ID),
                                     New XAttribute("Version", "2.0"),
                                     New XAttribute("IssueInstant", req.IssueInstant.ToString("yyyy-MM-ddTHH:mm:ssZ")),
                                     New XAttribute("ProtocolBinding", "urn:oasis:names:tc:SAML:2.0:bindings:HTTP-POST"))
            If Not String.IsNullOrEmpty(Settings.IdentityProviderUrl) Then root.Add(New XAttribute("Destination", Settings.IdentityProviderUrl))
            If Not String.IsNullOrEmpty(Settings.AssertionConsumerServiceUrl) Then root.Add(New XAttribute("AssertionConsumerServiceURL", Settings.AssertionConsumerServiceUrl))
            root.Add(New XElement(saml + "Issuer", If(Settings.Issuer, String.Empty)))

            Using ms As New MemoryStream
                Using deflate As New DeflateStream(ms, CompressionMode.Compress, True)
                    Dim bytes As Byte() = Encoding.UTF8.GetBytes(root.ToString(SaveOptions.DisableFormatting))
                    deflate.Write(bytes, 0, bytes.Length)
                End Using
                req.EncodedRequest = Convert.ToBase64String(ms.ToArray)
            End Using
            If Not String.IsNullOrEmpty(Settings.IdentityProviderUrl) Then
                req.RedirectUrl = Settings.IdentityProviderUrl &
                    If(Settings.IdentityProviderUrl.Contains("?"), "&", "?") &
                    "SAMLRequest=" & Uri.EscapeDataString(req.EncodedRequest)
            End If
            Return req
        End Function

        ''' <summary>
        ''' Returns the enabled groups that a response proves the user belongs to. This stand-in
        ''' checks no signature, so it trusts no response and returns no group.
        ''' </summary>
        Public Shared Function ProcessSAMLResponse(ByVal SAMLResponse As String, ByVal Settings As SAMLSettings) As List(Of String)
            Return New List(Of String)
        End Function

        ''' <summary>This stand-in signs nobody in, so it issues no token.</summary>
        Public Shared Function GetEncodedToken(ByVal GroupName As String) As String
            Throw New NotSupportedException("The SAML stand-in issues no sign-in token.")
        End Function

    End Class

End Namespace
