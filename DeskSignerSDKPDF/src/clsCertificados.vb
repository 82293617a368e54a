Imports System.Security.Cryptography
Imports System.IO
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

''' <summary>
''' Checks an encrypted XML license and, if it passes, lists every certificate in the current user's
''' personal store as one XML string returned to COM callers. The license is Base64 DES ciphertext
''' set through Licenca. The nested Encryption64 helper derives a key from a password and decrypts
''' that text. The license fields then decide whether listing goes ahead or a numbered error XML
''' from ModuloGeral is returned. For each certificate a chain is built, the private key, CA flag
''' and policy type are read, and one Certificado element is appended, so Licenca must be set before
''' ListarCertificadosPessoais is called.
''' </summary>
<Microsoft.VisualBasic.ComClass("30be6c66-3925-4b75-bb1c-be8c9f6a3392", "6bdf3654-7e59-4c0f-8244-41d80ff64d9e", "6d12a3f4-aaff-452d-b01f-c24cbc8efc0f")> _
Public Class clsCertificados
    Implements IclsCertificados

#Region "COM GUIDs"
    ''' <summary>
    ''' These three GUID constants repeat the values in the ComClass attribute and must stay in step
    ''' with it, so COM clients see the same class, interface and event identifiers.
    ''' </summary>
    Public Const ClassId As String = "30be6c66-3925-4b75-bb1c-be8c9f6a3392"
    Public Const InterfaceId As String = "6bdf3654-7e59-4c0f-8244-41d80ff64d9e"
    Public Const EventsId As String = "6d12a3f4-aaff-452d-b01f-c24cbc8efc0f"
#End Region

#Region "Membros Públicos"
    ''' <summary>
    ''' Holds the Base64 ciphertext of the license XML; ListarCertificadosPessoais decrypts it again
    ''' on every call.
    ''' </summary>
    Private m_Licenca As String

    Public Property Licenca() As String
        Get
            Return m_Licenca
        End Get
        Set(ByVal value As String)
            m_Licenca = value
        End Set
    End Property
#End Region

#Region "Métodos Públicos"
    ''' <summary>
    ''' Returns either an error XML from RetornaStrXML (37 bad or expired license, 39 wrong system
    ''' code, 43 empty store, 44 unexpected failure) or a document with CodErro 0 and one
    ''' Certificado per store entry.
    ''' </summary>
    Public Function ListarCertificadosPessoais() As String Implements IclsCertificados.ListarCertificadosPessoais
        Dim sRetXML As String
        Dim sRetLicenca As String
        Dim oEncrypt As Encryption64
        Dim sValidade As String
        Dim sRazaoSoc As String
        Dim sTipoLic As String
        Dim sCodSist As String

        Dim oXMLDocRetLicenca As XmlDocument

        Try
            oEncrypt = New Encryption64()
            ' On bad Base64 or a wrong key the helper logs and returns an empty string, so LoadXml
            ' below throws and the outer Catch answers with code 44.
            sRetLicenca = oEncrypt.DecryptFromBase64String(m_Licenca, "LICENSE_DECRYPTION_KEY_PLACEHOLDER")


            oXMLDocRetLicenca = New XmlDocument()
            oXMLDocRetLicenca.LoadXml(sRetLicenca)

            ' SelectSingleNode returns Nothing when a tag is missing, and FirstChild is Nothing
            ' for an empty tag; either case throws here and ends in code 44.
            sValidade = oXMLDocRetLicenca.SelectSingleNode("//qslic/lic_validade").FirstChild.InnerText
            sRazaoSoc = oXMLDocRetLicenca.SelectSingleNode("//qslic/lic_nome_razsoc").FirstChild.InnerText
            sTipoLic = oXMLDocRetLicenca.SelectSingleNode("//qslic/lic_tipo").FirstChild.InnerText

            sCodSist = oXMLDocRetLicenca.SelectSingleNode("//qslic/sist_codigo").FirstChild.InnerText
            ' Plain string comparison of eight-digit yyyyMMdd values orders them as dates; the
            ' test is strict, so a license whose validity equals today still passes.
            If (sValidade < Format(Date.Today, "yyyyMMdd")) Then
                Return ModuloGeral.RetornaStrXML(37)
            End If
            If Trim(sRazaoSoc) = vbNullString Then
                Return ModuloGeral.RetornaStrXML(37)
            End If
            If Trim(sTipoLic) = vbNullString Then
                Return ModuloGeral.RetornaStrXML(37)
            End If
            ' License type 1 skips the system check; any other type must carry system code "4",
            ' where an empty code gives 37 and any other value gives 39.
            If sTipoLic = 1 Then
                'Integrador
            Else
                'Gerenciador
                If Trim(sCodSist) = vbNullString Then
                    Return ModuloGeral.RetornaStrXML(37)
                End If
                If sCodSist <> "4" Then
                    Return ModuloGeral.RetornaStrXML(39)
                End If
            End If
            sRetXML = ""
            Dim sValido As String = "N"
            Dim sTipoPadrao As String = "Não ICP-Brasil"
            Dim sChavePrivada As String = "N"
            Dim sAutoridadeCertificadora As String = "N"
            ' The store is opened read-only and closed on both the empty path and the normal path.
            Dim oStore As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            oStore.Open(OpenFlags.ReadOnly)
            If oStore.Certificates.Count <= 0 Then
                oStore.Close()
                Return ModuloGeral.RetornaStrXML(43)
            Else
                For Each oCert As X509Certificate2 In oStore.Certificates()
                    ' Type and CA flag are reset for each certificate, so a value found on one
                    ' certificate does not carry into the next when that one lacks the extensions.
                    sTipoPadrao = "Não ICP-Brasil"
                    sAutoridadeCertificadora = "N"
                    Try


                        Dim oChain As X509Chain = New X509Chain()

                        ' Offline mode uses only locally cached revocation data, and the flags
                        ' below keep unknown revocation status, time nesting and name mismatches
                        ' from failing the chain.
                        oChain.ChainPolicy.RevocationMode = X509RevocationMode.Offline

                        oChain.ChainPolicy.VerificationFlags = X509VerificationFlags.IgnoreCtlNotTimeValid Or _
                                                               X509VerificationFlags.IgnoreNotTimeNested Or _
                                                               X509VerificationFlags.IgnoreInvalidName Or _
                                                               X509VerificationFlags.IgnoreEndRevocationUnknown Or _
                                                               X509VerificationFlags.IgnoreCtlSignerRevocationUnknown Or _
                                                               X509VerificationFlags.IgnoreCertificateAuthorityRevocationUnknown Or _
                                                               X509VerificationFlags.IgnoreRootRevocationUnknown

                        If oChain.Build(oCert) Then
                            sValido = "S"
                        Else
                            sValido = "N"

                            ' Each failing status is logged under code 41 with its numeric status
                            ' and text; the certificate is still listed, with Valido N.
                            If oChain.ChainStatus.Length > 0 Then
                                Dim i As Integer = 0
                                For i = 0 To oChain.ChainStatus.Length - 1
                                    Call ModuloGeral.EscreveLOG(41, "Certificado não é valido. " & oChain.ChainStatus(i).Status & " - " & oChain.ChainStatus(i).StatusInformation, Nothing)
                                Next
                            End If
                        End If
                    Catch ex As Exception
                        ' A chain exception marks only this certificate invalid; the loop goes on
                        ' with the others.
                        Call ModuloGeral.EscreveLOG(42, "Erro ao Validar certificado.", ex)
                        sValido = "N"
                    End Try

                    Try
                        ' HasPrivateKey can throw when key access fails; that case is reported as
                        ' no private key.
                        If oCert.HasPrivateKey Then
                            sChavePrivada = "S"
                        Else
                            sChavePrivada = "N"
                        End If
                    Catch ex As Exception
                        sChavePrivada = "N"
                    End Try
                    For Each oExt As X509Extension In oCert.Extensions
                        ' For the basic constraints extension, its CA flag sets
                        ' AutoridadeCertificadora; a certificate without this extension keeps N.
                        If oExt.Oid.Value = "2.5.29.19" Then
                            Dim oBasicC As X509BasicConstraintsExtension = DirectCast(oExt, X509BasicConstraintsExtension)
                            If oBasicC.CertificateAuthority Then
                                sAutoridadeCertificadora = "S"
                            Else
                                sAutoridadeCertificadora = "N"
                            End If
                        End If
                        ' In the certificate policies extension, the formatted text is searched
                        ' for the two policy prefixes. InStr matches substrings, so
                        ' "2.16.76.1.2.1" also matches a longer identifier that starts with it,
                        ' and when both prefixes appear A3 wins because it is tested last.
                        If oExt.Oid.Value = "2.5.29.32" Then
                            Dim sExtend As String = oExt.Format(False)
                            sTipoPadrao = "Não ICP-Brasil"
                            If InStr(sExtend, "2.16.76.1.2.1", CompareMethod.Text) > 0 Then
                                sTipoPadrao = "A1"
                            End If
                            If InStr(sExtend, "2.16.76.1.2.3", CompareMethod.Text) > 0 Then
                                sTipoPadrao = "A3"
                            End If
                        End If
                    Next
                    ' Subject and Issuer are escaped because distinguished names can hold XML
                    ' special characters; Thumbprint and SerialNumber are hex strings and go in as
                    ' they are.
                    sRetXML = sRetXML & "<Certificado><IDCertificado>" & oCert.Thumbprint & "</IDCertificado>" & _
                                        "<Nome>" & System.Security.SecurityElement.Escape(oCert.Subject) & "</Nome>" & _
                                        "<Emissor>" & System.Security.SecurityElement.Escape(oCert.Issuer) & "</Emissor>" & _
                                        "<NumSerie>" & oCert.SerialNumber & "</NumSerie>" & _
                                        "<Valido>" & sValido & "</Valido>" & _
                                        "<ChavePrivadaDisponivel>" & sChavePrivada & "</ChavePrivadaDisponivel>" & _
                                        "<Tipo>" & sTipoPadrao & "</Tipo>" & _
                                        "<AutoridadeCertificadora>" & sAutoridadeCertificadora & "</AutoridadeCertificadora>" & _
                                        "<dtInicioValidade>" & ModuloGeral.RetornaDATAFormatada(oCert.NotBefore) & "</dtInicioValidade>" & _
                                        "<dtFinalValidade>" & ModuloGeral.RetornaDATAFormatada(oCert.NotAfter) & "</dtFinalValidade>" & _
                                        "<dtInicioValidadeUTC>" & ModuloGeral.RetornaDATAFormatada(New DateTime(oCert.NotBefore.Ticks).ToUniversalTime()) & "</dtInicioValidadeUTC>" & _
                                        "<dtFinalValidadeUTC>" & ModuloGeral.RetornaDATAFormatada(New DateTime(oCert.NotAfter.Ticks).ToUniversalTime()) & "</dtFinalValidadeUTC>" & _
                                        "</Certificado>"
                Next
                oStore.Close()
            End If
            Return "<?xml version=""1.0""?><DeskSignerSDKPDF><CodErro>0</CodErro><CertificadosPessoais>" & sRetXML & "</CertificadosPessoais></DeskSignerSDKPDF>"
        Catch ex As Exception
            ' Any failure outside the per-certificate Try blocks, including license parsing, ends
            ' here with code 44.
            Call ModuloGeral.EscreveLOG(44, "Erro ao listar certificado digitais", ex)
            Return ModuloGeral.RetornaStrXML(44)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' The key field is replaced on every call with one derived from the given password; the fixed
    ''' IV is eight bytes, matching the DES block size.
    ''' </summary>
    Private Class Encryption64

        'DES triple encryption key (Default)
        Private key As Byte() = New Byte(-1) {}
        Private IV As Byte() = New Byte() {&H12, &H34, &H56, &H78, _
            &H90, &HAB, &HCD, &HEF}

        ''' <summary>
        ''' Input must be Base64. The CryptoStream decrypts into the memory stream, and
        ''' FlushFinalBlock removes the padding. FlushFinalBlock throws on a wrong key or damaged
        ''' data, which gives an empty result and a log entry under code 37.
        ''' </summary>
        Public Function DecryptFromBase64String(ByVal stringToDecrypt As String, ByVal sEncryptionKey As String) As String
            Try
                Dim inputByteArray As Byte() = New Byte(stringToDecrypt.Length) {}
                key = GerarChave(sEncryptionKey)
                Dim des As New DESCryptoServiceProvider()
                inputByteArray = Convert.FromBase64String(stringToDecrypt)
                Dim ms As New MemoryStream()
                Dim cs As New CryptoStream(ms, des.CreateDecryptor(key, IV), CryptoStreamMode.Write)
                cs.Write(inputByteArray, 0, inputByteArray.Length)
                cs.FlushFinalBlock()
                Dim oEncoding As Encoding = Encoding.UTF8
                Return oEncoding.GetString(ms.ToArray())
            Catch ex As Exception
                Call ModuloGeral.EscreveLOG(37, "Erro ao Decriptografar Licença.", ex)
                Return ""
            End Try

        End Function

        ''' <summary>
        ''' Works as the inverse of DecryptFromBase64String: UTF-8 bytes are encrypted with the same
        ''' derived key and IV and returned as Base64, and failures likewise log code 37 and return
        ''' an empty string.
        ''' </summary>
        Public Function EncryptToBase64String(ByVal stringToEncrypt As String, ByVal SEncryptionKey As String) As String
            Try
                key = GerarChave(SEncryptionKey)
                Dim des As New DESCryptoServiceProvider()
                Dim inputByteArray As Byte() = Encoding.UTF8.GetBytes(stringToEncrypt)
                Dim ms As New MemoryStream()
                Dim cs As New CryptoStream(ms, des.CreateEncryptor(key, IV), CryptoStreamMode.Write)
                cs.Write(inputByteArray, 0, inputByteArray.Length)
                cs.FlushFinalBlock()
                Return Convert.ToBase64String(ms.ToArray())
            Catch ex As Exception
                Call ModuloGeral.EscreveLOG(37, "Erro ao Criptografar Licença.", ex)
                Return ""
            End Try


        End Function

        ''' <summary>
        ''' Asks PasswordDeriveBytes, with no salt and MD5 hashing, for a 64-bit key. That is eight
        ''' bytes, the DES key length, and the same password always gives the same key for both
        ''' directions.
        ''' </summary>
        Function GerarChave(ByVal Senha As String) As Byte()
            Dim DeR As New PasswordDeriveBytes(Senha, Nothing)
            Dim Tamanho As Integer = 64
            Dim Vetor As Byte() = {&H42, &H74, &H56, &H98, &H93, &HA1, &HC5, &HF}
            GerarChave = DeR.CryptDeriveKey("RC2", "MD5", Tamanho, Vetor)
        End Function

    End Class

End Class
