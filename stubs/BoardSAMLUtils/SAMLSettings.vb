' Stand-in for the SAML sign-in service: settings read from the XML file beside the host program.
Imports System.IO
Imports System.Xml.Serialization

Namespace Global.BoardSAMLUtils

    ''' <summary>The SAML identity provider settings, read from SAMLSettings.xml.</summary>
    <Serializable()>
    <XmlRoot("SAMLSettings")>
    Public Class SAMLSettings
        ''' <summary>The identity provider's sign-in address, where the request is sent.</summary>
        Public Property IdentityProviderUrl As String
        ''' <summary>The name this server gives itself as the request issuer.</summary>
        Public Property Issuer As String
        ''' <summary>The address to which the identity provider posts its response.</summary>
        Public Property AssertionConsumerServiceUrl As String
    End Class

    Public NotInheritable Class SAMLSettingsUtils

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Reads the settings from the XML file at SettingsPath. A missing file keeps the settings
        ''' given (Nothing included); a file that is not valid throws.
        ''' </summary>
        Public Shared Function DeserializeSAMLSettings(ByVal Settings As SAMLSettings, ByVal SettingsPath As String) As SAMLSettings
            If String.IsNullOrEmpty(SettingsPath) OrElse Not File.Exists(SettingsPath) Then Return Settings
            Dim serializer As New XmlSerializer(GetType(SAMLSettings))
            Using reader As Stream = File.OpenRead(SettingsPath)
                Return CType(serializer.Deserialize(reader), SAMLSettings)
            End Using
        End Function

    End Class

End Namespace
