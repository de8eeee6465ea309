' Stand-in for the licence key library: it reads no key and always refuses. Whatever file, setting
' or date it is given, the key is reported as not valid, with no seats and no features.
Namespace Global.KeyFileController

    ''' <summary>
    ''' The licence key as the engine reads it. This stand-in never accepts a key: KeyMessageErr
    ''' carries the refusal, KeyMasterFileOK is False, every seat count is 0 and every feature flag is
    ''' off.
    ''' </summary>
    Public Class KeyController

        Private Const RefusalMessage As String = "Licence key refused: this build has no licence key support."

        Public Sub New(ByVal Application As BoardApplicationEnum, ByVal KeyFilePath As String)
        End Sub

        ''' <summary>The refusal message; never empty.</summary>
        Public ReadOnly Property KeyMessageErr As String
            Get
                Return RefusalMessage
            End Get
        End Property

        Public ReadOnly Property KeyMasterFileOK As Boolean
            Get
                Return False
            End Get
        End Property

        Public Function GetKeyErrorMessage() As String
            Return RefusalMessage
        End Function

        ''' <summary>The properties read from the key: none, as no key is read.</summary>
        Public Function GetKeyProperties() As Dictionary(Of String, String)
            Return New Dictionary(Of String, String)
        End Function

        Public ReadOnly Property LicenseMode As LicenseModeEnum
            Get
                Return LicenseModeEnum.None
            End Get
        End Property

        Public ReadOnly Property MDBenabled As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property RDBenabled As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property CMSfullNr As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property CMSuserNr As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property CMSlitpNr As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property CMSliteNr As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property CMSofficeNr As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property MobileUsersNr As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property UserNrFree As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property TryBuyLicense As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property MSOfficeForAll As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property MobileForAll As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property WebServices As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property SAPconnector As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property Broadcast As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property BEAM As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property Clustering As Boolean
            Get
                Return False
            End Get
        End Property

    End Class

End Namespace
