' Stand-in for the SecureBlackbox library, which no package registry serves here. It holds only the
' types and members that clsPDF.vb uses, in the namespaces it names. SetLicenseKey refuses every key:
' no licence for the library can be had here, so clsPDF.Assinar stops there with status 19 and nothing
' past it runs. The other members are the plainest bodies that compile: properties keep their value,
' methods throw NotSupportedException; there is no PDF, certificate or timestamp logic.

Namespace SBUtils
    Public Module SBUtils
        ''' <summary>
        ''' The real SecureBlackbox SetLicenseKey accepts a valid key and enables the library; this
        ''' one raises UnauthorizedAccessException for any key, valid or not.
        ''' </summary>
        Public Sub SetLicenseKey(ByVal Key As String)
            Throw New UnauthorizedAccessException("SecureBlackbox: licence key refused.")
        End Sub

        Public Function DigestToStr160(ByVal Digest As TMessageDigest160, ByVal LowerCase As Boolean) As String
            Throw New NotSupportedException("DigestToStr160")
        End Function
    End Module

    Public Structure TMessageDigest160
        Public Data As Byte()
    End Structure
End Namespace

Namespace SBClient
    Public Enum TSBCloseReason
        crError
    End Enum
End Namespace

Namespace SBX509
    Public Enum TSBCertificateValidity
        cvOk
        cvInvalid
    End Enum

    Public Class TName
        Public Property CommonName As String
    End Class

    Public Class TElExtendedKeyUsageExtension
        Public Property TimeStamping As Boolean
    End Class

    Public Class TElCertificateExtensions
        Public Property ExtendedKeyUsage As TElExtendedKeyUsageExtension
    End Class

    Public Class TElX509Certificate
        Public Property Extensions As TElCertificateExtensions
        Public Property SubjectName As TName
        Public Property CertificateBinary As Byte()

        Public Shared Function DetectCertFileFormat(ByVal Stream As IO.Stream) As Integer
            Throw New NotSupportedException("DetectCertFileFormat")
        End Function

        Public Function GetHashSHA1() As SBUtils.TMessageDigest160
            Throw New NotSupportedException("GetHashSHA1")
        End Function

        Public Sub LoadFromStream(ByVal Stream As IO.Stream, ByVal Count As Integer)
            Throw New NotSupportedException("LoadFromStream")
        End Sub

        Public Function LoadFromStreamPEM(ByVal Stream As IO.Stream, ByVal Password As String, ByVal Count As Integer) As Integer
            Throw New NotSupportedException("LoadFromStreamPEM")
        End Function

        Public Function LoadFromStreamPFX(ByVal Stream As IO.Stream, ByVal Password As String, ByVal Count As Integer) As Integer
            Throw New NotSupportedException("LoadFromStreamPFX")
        End Function
    End Class
End Namespace

Namespace SBCustomCertStorage
    Public Class TElCustomCertStorage
    End Class

    Public Class TElMemoryCertStorage
        Inherits TElCustomCertStorage

        Public Sub Clear()
            Throw New NotSupportedException("Clear")
        End Sub

        Public Sub Add(ByVal Certificate As SBX509.TElX509Certificate, ByVal CopyPrivateKey As Boolean)
            Throw New NotSupportedException("Add")
        End Sub
    End Class
End Namespace

Namespace SBWinCertStorage
    Public Class TElStoreNames
        Public Sub BeginUpdate()
            Throw New NotSupportedException("BeginUpdate")
        End Sub

        Public Sub EndUpdate()
            Throw New NotSupportedException("EndUpdate")
        End Sub

        Public Sub Clear()
            Throw New NotSupportedException("Clear")
        End Sub

        Public Sub Add(ByVal StoreName As String)
            Throw New NotSupportedException("Add")
        End Sub
    End Class

    Public Class TElWinCertStorage
        Inherits SBCustomCertStorage.TElCustomCertStorage

        Public Property SystemStores As TElStoreNames
        Public Property Count As Integer

        Public Function Certificates(ByVal Index As Integer) As SBX509.TElX509Certificate
            Throw New NotSupportedException("Certificates")
        End Function
    End Class
End Namespace

Namespace SBHTTPSClient
    Public Delegate Sub TSBCertificateNeededExEvent(ByVal Sender As Object, ByRef Certificate As SBX509.TElX509Certificate)
    Public Delegate Sub TSBCertificateValidateEvent(ByVal Sender As Object, ByVal X509Certificate As SBX509.TElX509Certificate, ByRef Validate As Boolean)
    Public Delegate Sub TSBCloseConnectionEvent(ByVal Sender As Object, ByVal CloseReason As SBClient.TSBCloseReason)
    Public Delegate Sub TSBErrorEvent(ByVal Sender As Object, ByVal ErrorCode As Integer, ByVal Fatal As Boolean, ByVal Remote As Boolean)

    Public Class TElHTTPSClient
        Implements IDisposable

        Public Event OnCertificateNeededEx As TSBCertificateNeededExEvent
        Public Event OnCertificateValidate As TSBCertificateValidateEvent
        Public Event OnCloseConnection As TSBCloseConnectionEvent
        Public Event OnError As TSBErrorEvent

        Public Property SSLEnabled As Boolean

        ''' <summary>
        ''' The real client's Dispose releases its resources without throwing; this one throws, so a
        ''' Using block around it would raise on exit.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Throw New NotSupportedException("Dispose")
        End Sub
    End Class
End Namespace

Namespace SBHTTPTSPClient
    Public Delegate Sub TSBTSPCertificateValidateEvent(ByVal Sender As Object, ByVal Certificate As SBX509.TElX509Certificate, ByVal AdditionalCertificates As SBCustomCertStorage.TElCustomCertStorage, ByRef Validity As SBX509.TSBCertificateValidity, ByRef Reason As Integer, ByRef DoContinue As Boolean)

    Public Class TElHTTPTSPClient
        Implements IDisposable

        Public Event OnCertificateValidate As TSBTSPCertificateValidateEvent

        Public Property URL As String
        Public Property HashAlgorithm As Integer
        Public Property HTTPClient As SBHTTPSClient.TElHTTPSClient

        Public Sub Dispose() Implements IDisposable.Dispose
            Throw New NotSupportedException("Dispose")
        End Sub
    End Class
End Namespace

Namespace SBPDFSecurity
    Public Module SBPDFSecurity
        Public Sub Initialize()
            Throw New NotSupportedException("SBPDFSecurity.Initialize")
        End Sub
    End Module

    Public Enum TSBPDFPublicKeySignatureType
        pstX509RSASHA1
    End Enum

    Public Class TElPDFPublicKeySecurityHandler
        Public Property CertStorage As SBCustomCertStorage.TElCustomCertStorage
        Public Property SignatureType As TSBPDFPublicKeySignatureType
        Public Property HashAlgorithm As Integer
        Public Property CustomName As String
        Public Property Detached As Boolean
        Public Property IgnoreTimestampFailure As Boolean
        Public Property TSPClient As SBHTTPTSPClient.TElHTTPTSPClient
    End Class
End Namespace

Namespace SBPDF
    Public Module SBPDF
        Public Sub Initialize()
            Throw New NotSupportedException("SBPDF.Initialize")
        End Sub
    End Module

    Public Enum TSBPDFImageType
        pitJPEG
    End Enum

    Public Enum TSBPDFWidgetBackgroundStyle
        pbsNoBackground
        pbsCustom
    End Enum

    Public Class TElPDFImage
        Public Property Data As Byte()
        Public Property ImageType As TSBPDFImageType
        Public Property Height As Integer
        Public Property Width As Integer
    End Class

    Public Class TElPDFSignatureWidgetProps
        Public Property Background As TElPDFImage
        Public Property BackgroundStyle As TSBPDFWidgetBackgroundStyle
        Public Property AutoFontSize As Boolean
        Public Property AutoText As Boolean
        Public Property AutoSize As Boolean
        Public Property AutoPos As Boolean
        Public Property ShowTimestamp As Boolean
        Public Property ShowOnAllPages As Boolean
        Public Property AlgorithmCaption As String
        Public Property SignerCaption As String
        Public Property SignerInfo As String
        Public Property TitleFontSize As Double
        Public Property TimestampFontSize As Double
        Public Property SectionTitleFontSize As Double
        Public Property SectionTextFontSize As Double
        Public Property OffsetX As Integer
        Public Property OffsetY As Integer
        Public Property Height As Integer
        Public Property Width As Integer
    End Class

    Public Class TElPDFSignature
        Public Property Handler As SBPDFSecurity.TElPDFPublicKeySecurityHandler
        Public Property SignatureType As Integer
        Public Property SigningTime As DateTime
        Public Property Reason As String
        Public Property Invisible As Boolean
        Public Property Page As Integer
        Public Property AuthorName As String
        Public Property WidgetProps As TElPDFSignatureWidgetProps
    End Class

    Public Class TElPDFPageInfo
        Public Property Width As Double
        Public Property Height As Double
    End Class

    Public Class TElPDFDocument
        Public Property Encrypted As Boolean
        Public Property PageInfoCount As Integer

        ''' <summary>
        ''' The real Open reads and parses the PDF from the stream and sets Encrypted and
        ''' PageInfoCount from it; here no stream is read, and those properties hold only what was
        ''' assigned.
        ''' </summary>
        Public Sub Open(ByVal Stream As IO.Stream)
            Throw New NotSupportedException("Open")
        End Sub

        Public Sub Close(ByVal Save As Boolean)
            Throw New NotSupportedException("Close")
        End Sub

        Public Function AddSignature() As Integer
            Throw New NotSupportedException("AddSignature")
        End Function

        Public Function Signatures(ByVal Index As Integer) As TElPDFSignature
            Throw New NotSupportedException("Signatures")
        End Function

        Public Function PageInfos(ByVal Index As Integer) As TElPDFPageInfo
            Throw New NotSupportedException("PageInfos")
        End Function
    End Class
End Namespace
