' Signs a PDF file in response to an XML parameter string and returns a result XML string built by
' ModuloGeral.RetornaStrXML from a numeric code, with 0 on success. Assinar runs strictly in
' order: it reads every parameter tag, validates them and their combinations, decrypts and checks
' the license held in Licenca, copies the input PDF to a temporary file, loads the signing
' certificate from the Windows "MY" store or from a certificate file, configures a visible or
' invisible signature, saves the signed temp file and copies it to the output path. Each failure
' exits at once with its own code, and most failures are also logged through EscreveLOG. When a
' timestamp URL is given, Assinar creates the WithEvents fields TSPClient and HTTPClient, so the
' event handlers at the end of the class run during the save and can accept or reject the
' timestamp server and its HTTPS certificate.
Imports System.Runtime.InteropServices
Imports System.IO
Imports SBSimpleSSL
Imports SBUtils
Imports System.Math
Imports SBCustomCertStorage
Imports SBX509
Imports SBWinCertStorage
Imports SBStrUtils
Imports SBRDN
Imports SBSSLConstants
Imports SBTSPCommon
Imports SBTSPClient
Imports SBHTTPTSPClient
Imports SBSSLCommon
Imports SBPDFSecurity
Imports SBPDF
Imports System.Security.Cryptography.X509Certificates

Imports SBHTTPSClient


''' <summary>
''' COM-visible class; the three GUID constants below fix the registered identities of the class,
''' its interface and its event interface, so changing any of them breaks COM clients built against
''' the current registration.
''' </summary>
<ComClass(clsPDF.ClassId, clsPDF.InterfaceId, clsPDF.EventsId)> _
Public Class clsPDF
    Implements IclsPDF

    ''' <summary>
    ''' GUID of the COM class itself.
    ''' </summary>
    Public Const ClassId As String = "9876fd3a-d4a1-46e3-beca-84219b7b1730"
    ''' <summary>
    ''' GUID of the COM interface that exposes Assinar and Licenca.
    ''' </summary>
    Public Const InterfaceId As String = "7c6691ef-468f-440c-8c70-6e92f199c799"
    ''' <summary>
    ''' GUID of the COM events interface.
    ''' </summary>
    Public Const EventsId As String = "f7574fe3-726f-4471-aca1-901f05feb449"

    'Propriedades
    Private m_Licenca As String

    ''' <summary>
    ''' Encrypted license string that Assinar decrypts on every call; it must be set before Assinar,
    ''' otherwise the license step fails and the call returns code 37 or 36.
    ''' </summary>
    Public Property Licenca() As String
        Get
            ' Returns the stored value unchanged; decryption happens only inside Assinar.
            Licenca = m_Licenca
        End Get
        Set(ByVal value As String)
            ' Stores the value as given; it is not checked until Assinar runs.
            m_Licenca = value
        End Set
    End Property

#Region "'Definição da classe'"


    ''' <summary>
    ''' Assinar o pdf
    ''' </summary>
    ''' <param name="Parametros"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Assinar(ByVal Parametros As String) As String Implements IclsPDF.Assinar


        ' Outer handler: any exception not caught by a nearer block, such as malformed parameter
        ' or license XML, is logged and returned as code 36.
        Try


#Region "Inicializacao de variaveis"

            ' A null, empty or whitespace-only parameter string is rejected with code 1 before any
            ' XML parsing.
            If Trim(Parametros) = vbNullString Then
                Assinar = ModuloGeral.RetornaStrXML(1)
                Exit Function
            End If

            ' Every parameter is held as a string and converted with IsNumeric/CInt/CDbl only
            ' after validation; a tag that is absent becomes "" (Pagina becomes "0").
            Dim Caminho As String = Nothing
            Dim IdCert As String = Nothing
            Dim CaminhoPKCS12 As String = Nothing
            Dim PKCS12Senha As String = Nothing
            Dim CaminhoSaida As String = Nothing
            Dim PrimeiraPagina As String = Nothing
            Dim UltimaPagina As String = Nothing
            Dim TodasPagina As String = Nothing
            Dim Descricao As String = Nothing
            Dim Pagina As String = Nothing
            Dim Visivel As String = Nothing
            Dim Bvisivel_b_imagem As String = Nothing
            Dim ImagemPath As String = Nothing
            Dim TamImagem As String = Nothing
            Dim ImagemAltura As String = Nothing
            Dim ImagemLargura As String = Nothing
            Dim Bvisivel_b_texto As String = Nothing
            Dim Btexto_b_texto_comp As String = Nothing
            Dim TamFonteTitulo As String = Nothing
            Dim TamFonteTexto As String = Nothing
            Dim AssinaturaPosX As String = Nothing
            Dim AssinaturaPosY As String = Nothing
            Dim TimeStampURL As String = Nothing
            ' Only the exact text "SIM" in the Detached tag turns this on; any other value, or no
            ' tag, leaves it False.
            Dim bDetached As Boolean = Nothing
#End Region

#Region "Checa parametros"

            ' The parameter document is parsed once, and each value is then read from it by XPath
            ' through LerTAGparam.
            Dim xmldocParam As New Xml.XmlDocument
            ' Whitespace-only text nodes are dropped while loading, so indentation in the caller's
            ' XML does not turn into separate nodes.
            xmldocParam.PreserveWhitespace = False
            ' With no resolver, external DTDs and entities referenced by the parameter XML are not
            ' fetched.
            xmldocParam.XmlResolver = Nothing
            ' This parse lies outside the inner Try, so malformed XML ends in the outer handler
            ' with code 36 rather than code 1.
            xmldocParam.LoadXml(Parametros)

            'Verifica caminho do PDF para indetificar se foi passado no xml
            Try
                ' The input path is required; a missing or empty Caminho tag returns code 2.
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/Caminho") = vbNullString Then
                    Assinar = ModuloGeral.RetornaStrXML(2)
                    Exit Function
                Else
                    ' Each tag is read twice, once for the emptiness test and once for the value;
                    ' both reads go through the same XPath.
                    Caminho = LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/Caminho")
                End If

                'IdCert
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/Certificado/IdCertif") = vbNullString Then
                    ' IdCert and CaminhoPKCS12 may both default to "" here; the rule that exactly
                    ' one of them is filled is enforced further down.
                    IdCert = ""
                Else
                    IdCert = LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/Certificado/IdCertif")
                End If
                'CaminhoPKCS12
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/Certificado/CaminhoPKCS12") = vbNullString Then
                    CaminhoPKCS12 = ""
                Else
                    CaminhoPKCS12 = LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/Certificado/CaminhoPKCS12")
                End If
                'PKCS12Senha
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/Certificado/SenhaPKCS12") = vbNullString Then
                    PKCS12Senha = ""
                Else
                    PKCS12Senha = LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/Certificado/SenhaPKCS12")
                End If
                'CaminhoSaida
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/CaminhoSaida") = vbNullString Then
                    ' The output path is also required; a missing tag returns code 3.
                    Assinar = ModuloGeral.RetornaStrXML(3)
                    Exit Function
                Else
                    CaminhoSaida = LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/CaminhoSaida")
                End If
                'PrimeiraPagina  
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bPrimeiraPagina") = vbNullString Then
                    ' Empty here fails the S/N validation below, so the page-flag tags are in
                    ' practice mandatory.
                    PrimeiraPagina = ""
                Else
                    PrimeiraPagina = LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bPrimeiraPagina")
                End If
                'UltimaPagina 
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bUltimaPagina") = vbNullString Then
                    UltimaPagina = ""
                Else
                    UltimaPagina = LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bUltimaPagina")
                End If
                'TodasPagina
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bTodasPaginas") = vbNullString Then
                    TodasPagina = ""
                Else
                    TodasPagina = LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bTodasPaginas")
                End If
                'Descricao
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/Descricao") = vbNullString Then
                    Descricao = ""
                Else
                    Descricao = LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/Descricao")
                End If
                '*****************************************************************************
                'Pagina
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/Pagina") = vbNullString Then
                    ' Pagina defaults to "0", meaning no explicit page; a value above zero is a
                    ' one-based page number.
                    Pagina = "0"
                Else
                    Pagina = LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/Pagina")
                End If
                'Visivel
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel") = vbNullString Then
                    ' Empty fails the S/N validation below with code 7, so bVisivel must always be
                    ' sent.
                    Visivel = ""
                Else
                    Visivel = LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel")
                End If
                'Bvisivel_b_imagem
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel/bImagem") = vbNullString Then
                    ' The image and text switches are read as children of bVisivel, so their XPath
                    ' depends on that nesting.
                    Bvisivel_b_imagem = ""
                Else
                    Bvisivel_b_imagem = LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel/bImagem")
                End If
                'Caminho da imagem
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel/bImagem/CaminhoImagem") = vbNullString Then
                    ImagemPath = ""
                Else
                    ImagemPath = LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel/bImagem/CaminhoImagem")
                End If
                'Tamanho da imagem
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel/bImagem/TamImagem") = vbNullString Then
                    ' TamImagem is a percentage scale applied to ImagemAltura and ImagemLargura
                    ' when the widget size is set.
                    TamImagem = ""
                Else
                    TamImagem = LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel/bImagem/TamImagem")
                End If


                'Altura imagem
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel/bImagem/ImagemAltura") = vbNullString Then
                    ImagemAltura = ""
                Else
                    ImagemAltura = LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel/bImagem/ImagemAltura")
                End If
                'largura imagem
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel/bImagem/ImagemLargura") = vbNullString Then
                    ImagemLargura = ""
                Else
                    ImagemLargura = LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel/bImagem/ImagemLargura")
                End If

                'Bvisivel_b_texto
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel/bTexto") = vbNullString Then
                    Bvisivel_b_texto = ""
                Else
                    Bvisivel_b_texto = LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel/bTexto")
                End If
                'bTexto_b_texto_comp
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel/bTexto/bTextoCompleto") = vbNullString Then
                    Btexto_b_texto_comp = ""
                Else
                    Btexto_b_texto_comp = LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel/bTexto/bTextoCompleto")
                End If
                'bTexto_b_texto_tam_fonte1
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel/bTexto/TamFonteTitulo") = vbNullString Then
                    TamFonteTitulo = ""
                Else
                    TamFonteTitulo = LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel/bTexto/TamFonteTitulo")
                End If
                'bTexto_b_texto_tam_fonte2
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel/bTexto/TamFonteTexto") = vbNullString Then
                    TamFonteTexto = ""
                Else
                    TamFonteTexto = LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel/bTexto/TamFonteTexto")
                End If
                'bTexto_b_texto_pos_X
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel/AssinaturaPosX") = vbNullString Then
                    ' Both coordinates are percentages of the first page's width and height,
                    ' validated to 0..95 below.
                    AssinaturaPosX = ""
                Else
                    AssinaturaPosX = LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel/AssinaturaPosX")
                End If
                'bTexto_b_texto_pos_Y
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel/AssinaturaPosY") = vbNullString Then
                    AssinaturaPosY = ""
                Else
                    AssinaturaPosY = LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/bVisivel/AssinaturaPosY")
                End If
                'TimeStamp
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/CarimboTempo/URL") = vbNullString Then
                    ' An empty URL means no timestamp client is created and the signature carries
                    ' no timestamp.
                    TimeStampURL = ""
                Else
                    TimeStampURL = LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/CarimboTempo/URL")
                End If

                'bDetached
                If LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/Detached") = vbNullString Then
                    bDetached = False
                Else
                    ' Comparison is case-sensitive, so "sim" or "S" leaves bDetached False.
                    bDetached = (LerTAGparam(xmldocParam, "//DeskSignerSDKPDF/Detached") = "SIM")
                End If


            Catch ex As Exception

                ' Any failure while reading tags is logged and reported with the same code as an
                ' empty parameter string.
                EscreveLOG(1, "Erro ao ler parametros.", ex)
                Assinar = ModuloGeral.RetornaStrXML(1)
                Exit Function
            End Try


            'Validacoes**************************

            'Valida primairapagina
            If Not PrimeiraPagina = "S" And Not PrimeiraPagina = "N" Then
                ' Rejects every value other than "S" or "N", including the "" produced by a
                ' missing tag; all three page flags share code 6.
                Assinar = ModuloGeral.RetornaStrXML(6)
                Exit Function
            End If
            'Valida ultimapagina
            If Not UltimaPagina = "S" And Not UltimaPagina = "N" Then
                Assinar = ModuloGeral.RetornaStrXML(6)
                Exit Function
            End If
            'Valida Todas paginas
            If Not TodasPagina = "S" And Not TodasPagina = "N" Then
                Assinar = ModuloGeral.RetornaStrXML(6)
                Exit Function
            End If
            'Valida Visivel
            If Not Visivel = "S" And Not Visivel = "N" Then
                ' The visibility flag must likewise be exactly "S" or "N"; anything else returns
                ' code 7.
                Assinar = ModuloGeral.RetornaStrXML(7)
                Exit Function
            End If
            'Valida Bvisivel_b_imagem
            If Not Bvisivel_b_imagem = "S" And Not Bvisivel_b_imagem = "N" Then
                ' Image switch must be "S" or "N", else code 8.
                Assinar = ModuloGeral.RetornaStrXML(8)
                Exit Function
            End If

            'Valida Bvisivel_b_texto
            If Not Bvisivel_b_texto = "S" And Not Bvisivel_b_texto = "N" Then
                ' Text switch must be "S" or "N", else code 13.
                Assinar = ModuloGeral.RetornaStrXML(13)
                Exit Function
            End If
            'Valida bTexto_b_texto_comp
            If Not Btexto_b_texto_comp = "S" And Not Btexto_b_texto_comp = "N" Then
                ' Full-text switch must be "S" or "N", else code 14.
                Assinar = ModuloGeral.RetornaStrXML(14)
                Exit Function
            End If
            'Valida Caminho
            If Trim(Caminho) = vbNullString Then
                ' Re-checks the input path after trimming, so a path made only of spaces is
                ' rejected too.
                Assinar = ModuloGeral.RetornaStrXML(2)
                Exit Function
            End If
            'Valida se o PDF de entrada existe
            If Not File.Exists(Caminho) Then
                ' A path that does not name an existing file also returns code 2.
                Assinar = ModuloGeral.RetornaStrXML(2)
                Exit Function
            End If
            'Valida caminho de saida
            If Trim(CaminhoSaida) = vbNullString Then
                ' Output path made only of spaces returns code 3.
                Assinar = ModuloGeral.RetornaStrXML(3)
                Exit Function
            End If
            'Valida se o arquivo de saida ja existe
            If File.Exists(CaminhoSaida) Then
                ' An existing output file is never overwritten; the call stops with code 3
                ' instead.
                Assinar = ModuloGeral.RetornaStrXML(3)
                Exit Function
            End If

            'verifica se o caminho do arquivo de saída é um caminho válido
            Dim FPath As String
            ' Positions of the last backslash and last dot decide whether the output path has a
            ' directory part and a file name with an extension.
            Dim PosBarra, PosPonto As Integer
            FPath = CaminhoSaida
            PosBarra = FPath.LastIndexOf("\")
            PosPonto = FPath.LastIndexOf(".")

            ' No dot anywhere, e.g. "C:\out\signed", returns code 3.
            If PosPonto = -1 Then
                Assinar = ModuloGeral.RetornaStrXML(3)
                Exit Function
            ElseIf PosPonto < (PosBarra + 2) Then
                Assinar = ModuloGeral.RetornaStrXML(3)
                Exit Function
            ElseIf PosBarra = -1 Then
                Assinar = ModuloGeral.RetornaStrXML(3)
                Exit Function
            Else
                ' Cuts the path at the last backslash to get its directory, e.g.
                ' "C:\out\signed.pdf" becomes "C:\out", which must already exist.
                FPath = FPath.Remove(PosBarra)
                If Not Directory.Exists(FPath) Then
                    Assinar = ModuloGeral.RetornaStrXML(3)
                    Exit Function
                End If
            End If

            'verifica se foram informados os dois parametros IdCert e CaminhoPKCS12
            If Not Trim(IdCert) = vbNullString And Not Trim(CaminhoPKCS12) = vbNullString Then
                ' A store thumbprint and a certificate file must not be given together; code 4.
                Assinar = ModuloGeral.RetornaStrXML(4)
                Exit Function
            End If

            'verifica se nenhum dos parametros IdCert e CaminhoPKCS12 foi informado
            If Trim(IdCert) = vbNullString And Trim(CaminhoPKCS12) = vbNullString Then
                ' Giving neither is also code 4, so exactly one certificate source reaches the
                ' signing code.
                Assinar = ModuloGeral.RetornaStrXML(4)
                Exit Function
            End If


            'verifica se o certificado existe
            If Trim(CaminhoPKCS12) <> vbNullString Then
                ' A certificate file path must point to an existing file, else code 5.
                If Not File.Exists(CaminhoPKCS12) Then
                    Assinar = ModuloGeral.RetornaStrXML(5)
                    Exit Function
                End If
            End If

            'verifica se Pagina é numerico
            If Not IsNumeric(Pagina) Then
                Assinar = ModuloGeral.RetornaStrXML(6)
                Exit Function
            End If

            'verifica se Pagina esta setada, e se as booleanas primeirapagina, ultima pagina e todaspaginas estao certas
            If CInt(Pagina) > 0 Then
                ' Uses Or, so a single flag that is not "N" is enough to reject.
                If Not Trim(PrimeiraPagina) = "N" Or Not Trim(UltimaPagina) = "N" Or Not Trim(TodasPagina) = "N" Then
                    Assinar = ModuloGeral.RetornaStrXML(6)
                    Exit Function
                End If
            End If

            'Verifica se não foi passado mais de uma das 3 booleanas (primeira,ultima,todas)
            Dim QtdBooleanasPagina As Integer = 0
            If PrimeiraPagina = "S" Then QtdBooleanasPagina += 1
            If UltimaPagina = "S" Then QtdBooleanasPagina += 1
            If TodasPagina = "S" Then QtdBooleanasPagina += 1

            ' Two or three flags set, e.g. first and last page together, return code 6.
            If QtdBooleanasPagina > 1 Then
                Assinar = ModuloGeral.RetornaStrXML(6)
                Exit Function
            ElseIf QtdBooleanasPagina = 1 Then
                ' With exactly one flag set Pagina must stay 0, because the flag alone chooses the
                ' page.
                If Not CInt(Pagina) = 0 Then
                    Assinar = ModuloGeral.RetornaStrXML(6)
                    Exit Function
                End If
            Else
                'caso pagina seja 0 e esteja visível
                If CInt(Pagina) = 0 And Visivel = "S" Then
                    Assinar = ModuloGeral.RetornaStrXML(6)
                    Exit Function
                End If
            End If

            'Verifica se a imagem foi pedida sem assinatura visivel
            If Bvisivel_b_imagem = "S" And Visivel <> "S" Then
                Assinar = ModuloGeral.RetornaStrXML(8)
                Exit Function
            End If

            'Verifica se o arquivo da imagem existe
            If Bvisivel_b_imagem = "S" Then
                ' Image switch on with a missing file returns code 9.
                If Not File.Exists(ImagemPath) Then
                    Assinar = ModuloGeral.RetornaStrXML(9)
                    Exit Function
                End If
                'verifica a assinatura do arquivo de imagem (bytes 4 a 7 = "jP  ")
                Try
                    ' Reads the first bytes of the image file and compares four of them with fixed
                    ' values; a mismatch returns code 45 and any read error returns code 46.
                    Dim fMed As FileStream
                    fMed = New FileStream(ImagemPath, FileMode.Open, FileAccess.Read)
                    ' The array declared with bound 10 has 11 elements, and Read asks for 10
                    ' bytes, so indexes 4 to 7 are filled for any file of at least 8 bytes.
                    Dim size As Integer = 10
                    Dim buffer(size) As Byte
                    size = fMed.Read(buffer, 0, size)
                    If buffer(4) = &H6A And buffer(5) = &H50 And buffer(6) = &H20 And buffer(7) = &H20 Then
                        'imagem é um jpg valido
                        fMed.Close()
                    Else
                        fMed.Close()
                        'imagem não é um jpg valido
                        Assinar = ModuloGeral.RetornaStrXML(45)
                        Exit Function
                    End If
                Catch ex As Exception
                    Assinar = ModuloGeral.RetornaStrXML(46)
                    Exit Function
                End Try
            End If

            'Verifica se o tamanho da imagem foi passado mas o caminho da imagem não
            '****************************************************************************
            'O caminho da imagem não é obrigatorio,
            'quando este não é passado, uma imagem com borda sera gerada como assinatura
            '****************************************************************************
            If Trim(ImagemPath) = vbNullString Then
                'Nao foi passado o caminho de imagem, fica sem imagem
                If Not Trim(TamImagem) = vbNullString Then
                    'foi passado um tamanho de imagem mas nao foi passado um caminho, então n pode ter tamanho
                    Assinar = ModuloGeral.RetornaStrXML(10)
                    ' A scale without an image path is reported as an image-size error (code 10).
                    Exit Function

                End If
            Else
                ' These size checks run whenever ImagemPath is filled, even when the image switch
                ' is "N".
                If Not IsNumeric(TamImagem) Then
                    Assinar = ModuloGeral.RetornaStrXML(10)
                    Exit Function
                End If
                ' Scale is limited to 10..500 percent; e.g. 50 halves the image dimensions when
                ' the widget size is computed.
                If CInt(TamImagem) < 10 Or CInt(TamImagem) > 500 Then
                    Assinar = ModuloGeral.RetornaStrXML(10)
                    Exit Function
                End If

                'verifica se a altura da imagem é numerico
                If Not IsNumeric(ImagemAltura) Then
                    Assinar = ModuloGeral.RetornaStrXML(11)
                    Exit Function
                End If

                ' Height must be a positive number, else code 11.
                If CInt(ImagemAltura) <= 0 Then
                    Assinar = ModuloGeral.RetornaStrXML(11)
                    Exit Function
                End If

                'verifica se a largura da imagem é numerico
                If Not IsNumeric(ImagemLargura) Then
                    Assinar = ModuloGeral.RetornaStrXML(12)
                    Exit Function
                End If

                ' Width must be a positive number, else code 12.
                If CInt(ImagemLargura) <= 0 Then
                    Assinar = ModuloGeral.RetornaStrXML(12)
                    Exit Function
                End If
            End If

            'verifica se a bTexto esta setada
            If Bvisivel_b_texto = "S" Then
                ' Text needs both a visible widget and the image switch; without either it returns
                ' code 13.
                If Not Visivel = "S" Or Not Bvisivel_b_imagem = "S" Then
                    Assinar = ModuloGeral.RetornaStrXML(13)
                    Exit Function
                End If
            End If

            'verifica se a bTexto_b_texto_comp esta setada caso a bTexto_b_texto esteja setada
            If Btexto_b_texto_comp = "S" Then
                ' Full-text mode is only valid when text is on; code 14 otherwise.
                If Not Bvisivel_b_texto = "S" Then
                    Assinar = ModuloGeral.RetornaStrXML(14)
                    Exit Function
                End If
            End If

            'verifica se o tamanho da fonte do titulo esta setada
            If Bvisivel_b_texto = "S" Then
                If Trim(TamFonteTitulo) = vbNullString Then
                    ModuloGeral.RetornaStrXML(15)
                End If

                ' An empty title size also fails IsNumeric, so a missing value ends with code 15
                ' here.
                If Not IsNumeric(TamFonteTitulo) Then
                    Assinar = ModuloGeral.RetornaStrXML(15)
                    Exit Function
                End If

                ' Title font size must lie in 1..100.
                If CInt(TamFonteTitulo) < 1 Or CInt(TamFonteTitulo) > 100 Then
                    Assinar = ModuloGeral.RetornaStrXML(15)
                    Exit Function
                End If
            End If

            'verifica se o tamanho da fonte esta setada
            If Bvisivel_b_texto = "S" Then
                If Trim(TamFonteTexto) = vbNullString Then
                    ModuloGeral.RetornaStrXML(16)
                End If

                ' An empty body size fails IsNumeric and returns code 16.
                If Not IsNumeric(TamFonteTexto) Then
                    Assinar = ModuloGeral.RetornaStrXML(16)
                    Exit Function
                End If

                ' Body font size must lie in 1..100.
                If CInt(TamFonteTexto) < 1 Or CInt(TamFonteTexto) > 100 Then
                    Assinar = ModuloGeral.RetornaStrXML(16)
                    Exit Function
                End If
            End If


            'verifica se AssinaturaPosX esta setada
            If Visivel = "S" Then
                If Trim(AssinaturaPosX) = vbNullString Then
                    ModuloGeral.RetornaStrXML(17)
                End If

                ' For visible signatures an empty or non-numeric X position returns code 17.
                If Not IsNumeric(AssinaturaPosX) Then
                    Assinar = ModuloGeral.RetornaStrXML(17)
                    Exit Function
                End If

                ' X is a percentage of page width, limited to 0..95 so the widget's origin stays
                ' inside the page.
                If CInt(AssinaturaPosX) < 0 Or CInt(AssinaturaPosX) > 95 Then
                    Assinar = ModuloGeral.RetornaStrXML(17)
                    Exit Function
                End If
            End If

            'verifica se AssinaturaPosY esta setada
            If Visivel = "S" Then
                If Trim(AssinaturaPosY) = vbNullString Then
                    ModuloGeral.RetornaStrXML(18)
                End If

                ' For visible signatures an empty or non-numeric Y position returns code 18.
                If Not IsNumeric(AssinaturaPosY) Then
                    Assinar = ModuloGeral.RetornaStrXML(18)
                    Exit Function
                End If

                ' Y is a percentage of page height, also limited to 0..95.
                If CInt(AssinaturaPosY) < 0 Or CInt(AssinaturaPosY) > 95 Then
                    Assinar = ModuloGeral.RetornaStrXML(18)
                    Exit Function
                End If
            End If

#End Region

#Region "Obtem Status de Licenca"
            '' pagina é baseada em 0, diminuindo 1
            Pagina = Pagina - 1

            '************************************************************************
            'VALIDA_LICENCA_INICIO
            '************************************************************************

            Dim LicencaDesc As String

            ' Helper from ModuloGeral that decrypts the Base64 license string held in m_Licenca.
            Dim oEncryption As New ModuloGeral.Encryption64

            ' The decrypted text is either the literal "37" or a license XML document; the first
            ' is handled as an invalid license just below.
            LicencaDesc = oEncryption.DecryptFromBase64String(m_Licenca, "<LICENSE_DECRYPTION_KEY>")

            '************************************************************************
            'VALIDA_LICENCA_FIM
            '************************************************************************

            If LicencaDesc = "37" Then
                ' The literal "37" in place of license XML is returned as code 37, the same code
                ' used for every license rejection.
                Assinar = ModuloGeral.RetornaStrXML(37)
                Exit Function

            End If
            Dim xmlLicenca As New Xml.XmlDocument
            ' External resources referenced by the license XML are not resolved.
            xmlLicenca.XmlResolver = Nothing
            ' Malformed license XML throws here and ends in the outer handler with code 36, not
            ' 37.
            xmlLicenca.LoadXml(LicencaDesc)

            Dim Validade As String
            Dim NomeRazao As String
            Dim TipoCert As String
            Dim CodSistema As String


            ' Each field is the text of the first child of a fixed node; a missing node raises an
            ' exception that ends with code 36.
            Validade = xmlLicenca.SelectSingleNode("//qslic/lic_validade").FirstChild.InnerText
            NomeRazao = xmlLicenca.SelectSingleNode("//qslic/lic_nome_razsoc").FirstChild.InnerText
            TipoCert = xmlLicenca.SelectSingleNode("//qslic/lic_tipo").FirstChild.InnerText
            CodSistema = xmlLicenca.SelectSingleNode("//qslic/sist_codigo").FirstChild.InnerText

            'Verifica se a licenca esta vencida
            If Validade < Format(Date.Today, "yyyyMMdd") Then
                Assinar = ModuloGeral.RetornaStrXML(37)
                Exit Function
            End If

            ' The license must carry a holder name.
            If Trim(NomeRazao) = vbNullString Then
                Assinar = ModuloGeral.RetornaStrXML(37)
                Exit Function
            End If

            ' The license must carry a type.
            If Trim(TipoCert) = vbNullString Then
                Assinar = ModuloGeral.RetornaStrXML(37)
                Exit Function
            End If

            ' Compares the string with the number 1 using VB's implicit conversion; for any other
            ' type the license must also name system code "4", otherwise code 37.
            If TipoCert <> 1 Then
                If Trim(CodSistema) = vbNullString Then
                    Assinar = ModuloGeral.RetornaStrXML(37)
                    Exit Function
                Else
                    If Not CodSistema = "4" Then
                        Assinar = ModuloGeral.RetornaStrXML(37)
                        Exit Function
                    End If
                End If
            End If
#End Region       'Licensa

#Region "Inicializacao ponteiros"

            ' Library objects are declared before the Try so the cleanup code in each later error
            ' branch can reach them.
            Dim doc As TElPDFDocument = Nothing
            Dim handler As TElPDFPublicKeySecurityHandler = Nothing
            Dim store As TElMemoryCertStorage = Nothing
            Dim certificado As TElX509Certificate = Nothing
            Dim CaminhoTemp As String = ""
            Dim f As FileStream = Nothing
            Dim AIndex As Integer = 0
            Dim sign As TElPDFSignature = Nothing
            Dim CertStorage As TElWinCertStorage = Nothing


            Try

                'Use this call to set LicenseKey at design time
                SetLicenseKey("<SECUREBLACKBOX_LICENSE_KEY>")

                ' Both library units are initialized before any PDF or security-handler object is
                ' created below.
                SBPDF.Initialize()
                SBPDFSecurity.Initialize()

                'recupera todos os certificados
                CertStorage = New TElWinCertStorage()

                ' One document object, one public-key security handler and one in-memory
                ' certificate store are used for a single signature.
                doc = New TElPDFDocument()
                handler = New TElPDFPublicKeySecurityHandler()
                store = New TElMemoryCertStorage()
                certificado = New TElX509Certificate()

            Catch ex As Exception
                ' Initialization failures release every reference and return code 19.
                CertStorage = Nothing
                doc = Nothing
                handler = Nothing
                store = Nothing
                certificado = Nothing
                EscreveLOG(19, "Erro na inicialização.", ex)
                Assinar = ModuloGeral.RetornaStrXML(19)
                Exit Function
            End Try

            ' The input file is copied to a temporary file and only the copy is opened and signed,
            ' so Caminho is never changed.
            Try
                'cria um arquivo temporario
                CaminhoTemp = Path.GetTempFileName()
                'copia o arquivo original para o local do temporario
                File.Copy(Caminho, CaminhoTemp, True)
                ' The stream stays open for read/write until after doc.Close(True) because the
                ' signature is written into this same stream.
                f = New FileStream(CaminhoTemp, FileMode.Open, FileAccess.ReadWrite)

                ' A file that the library cannot open as a PDF returns code 20, after the stream
                ' is closed.
                Try
                    'cria o acesso ao arquivo PDF original
                    doc.Open(f)
                Catch ex As Exception
                    EscreveLOG(20, "Erro ao abrir arquivo PDF de entrada.", ex)
                    f.Close()
                    CertStorage = Nothing
                    doc = Nothing
                    handler = Nothing
                    store = Nothing
                    certificado = Nothing
                    f = Nothing
                    Assinar = ModuloGeral.RetornaStrXML(20)
                    Exit Function
                End Try
            Catch ex As Exception
                ' Failures in creating or copying the temporary file return code 21.
                EscreveLOG(21, "Erro ao abrir arquivo temporario.", ex)
                CertStorage = Nothing
                doc = Nothing
                handler = Nothing
                store = Nothing
                certificado = Nothing
                f = Nothing
                Assinar = ModuloGeral.RetornaStrXML(21)
                Exit Function
            End Try

#End Region      'Definindo Arquivos e Backup temporario

#Region "Verifica se o arquivo é criptografado, pra nao assinar (assim nao vai funcionar)"
            ' Encrypted PDFs are refused with code 22; a failure while checking this returns code
            ' 23.
            Try
                'Checks if encrypted, strongly consider this
                If doc.Encrypted Then
                    EscreveLOG(22, "PDF criptografado não pode ser assinado.", Nothing)
                    f.Close()
                    doc.Close(False)

                    CertStorage = Nothing
                    doc = Nothing
                    handler = Nothing
                    store = Nothing
                    certificado = Nothing
                    f = Nothing
                    Assinar = ModuloGeral.RetornaStrXML(22)
                    Exit Function
                End If
            Catch ex As Exception
                EscreveLOG(23, "Erro ao verificar criptografia do PDF.", Nothing)
                f.Close()
                doc.Close(False)

                CertStorage = Nothing
                doc = Nothing
                handler = Nothing
                store = Nothing
                certificado = Nothing
                f = Nothing
                Assinar = ModuloGeral.RetornaStrXML(23)
                Exit Function
            End Try
#End Region

#Region "TESTE CERTIFICADO VALIDOS"
            ' Set to True only when a certificate has been found or loaded; the check after this
            ' region returns code 29 if it stays False.
            Dim bCertValido As Boolean = False

            Try
                ' A non-empty IdCert selects the Windows certificate store; otherwise the
                ' certificate comes from the file in CaminhoPKCS12.
                If IdCert.Length > 0 Then
                    ' Restricts the store to the current user's "MY" store; the Finally makes sure
                    ' EndUpdate runs even if Clear or Add throws.
                    CertStorage.SystemStores.BeginUpdate()
                    Try
                        CertStorage.SystemStores.Clear()
                        CertStorage.SystemStores.Add("MY")
                    Finally
                        CertStorage.SystemStores.EndUpdate()
                    End Try
                    ' Linear scan of the store; the first certificate whose thumbprint matches
                    ' IdCert is taken.
                    For j As Integer = 0 To CertStorage.Count - 1

                        ' Gettings certificate and its thumbprint

                        Dim thumbprintcert As TMessageDigest160

                        ' The SHA-1 hash of the certificate is the value compared with IdCert.
                        thumbprintcert = CertStorage.Certificates(j).GetHashSHA1()

                        Dim thumbprintStrcert As String

                        thumbprintStrcert = SBUtils.DigestToStr160(thumbprintcert, True)
                        ' Case-insensitive comparison, so IdCert must be the hex thumbprint with
                        ' no separators, in either upper or lower case.
                        If UCase(thumbprintStrcert) = UCase(IdCert) Then
                            'achei o certificado
                            certificado = CertStorage.Certificates(j)
                            'VALIDA O CHAIN
                            Try
                                ' The same certificate is looked up again in the .NET store of the
                                ' current user so that its chain can be checked with X509Chain.
                                Dim x5storecert As New X509Store(StoreName.My, StoreLocation.CurrentUser)
                                x5storecert.Open(OpenFlags.ReadOnly)
                                ' Procura o certificado pelo thumbprint
                                Dim certsCol As X509Certificate2Collection = x5storecert.Certificates.Find(X509FindType.FindByThumbprint, IdCert, False)

                                ' The chain is checked only when exactly one certificate matches;
                                ' with zero or several matches this check is skipped and the
                                ' certificate found above is still used.
                                If certsCol.Count = 1 Then
                                    Dim certsign As X509Certificate2 = certsCol.Item(0)
                                    'validando o certificado
                                    Try
                                        Dim clienteCertChain As New X509Chain()

                                        ' Revocation is checked only against locally cached data,
                                        ' and the flags below stop unknown revocation status and
                                        ' some time and name problems from failing the build.
                                        clienteCertChain.ChainPolicy.RevocationMode = X509RevocationMode.Offline
                                        ' retodas checagens desnecessarias
                                        clienteCertChain.ChainPolicy.VerificationFlags = X509VerificationFlags.IgnoreCtlNotTimeValid Or X509VerificationFlags.IgnoreNotTimeNested Or X509VerificationFlags.IgnoreInvalidName _
                                        Or X509VerificationFlags.IgnoreEndRevocationUnknown Or X509VerificationFlags.IgnoreCtlSignerRevocationUnknown Or X509VerificationFlags.IgnoreCertificateAuthorityRevocationUnknown _
                                        Or X509VerificationFlags.IgnoreRootRevocationUnknown

                                        ' A chain that does not build is refused with code 41,
                                        ' after each chain status is logged.
                                        If clienteCertChain.Build(certsign) = False Then
                                            x5storecert.Close()
                                            f.Close()
                                            doc.Close(False)
                                            ' Each entry of ChainStatus is written as a separate
                                            ' log line with its status and description.
                                            If clienteCertChain.ChainStatus.Length > 0 Then
                                                Dim iStatus As Integer = 0
                                                For iStatus = 0 To clienteCertChain.ChainStatus.Length - 1
                                                    EscreveLOG(41, "Certificado não é valido. " & clienteCertChain.ChainStatus(iStatus).Status & " - " & clienteCertChain.ChainStatus(iStatus).StatusInformation, Nothing)
                                                Next
                                            End If
                                            Assinar = ModuloGeral.RetornaStrXML(41)
                                            Exit Function
                                        End If
                                    Catch ex As Exception
                                        ' Exceptions while building the chain return code 42.
                                        EscreveLOG(42, "Erro ao Validar certificado.", ex)
                                        x5storecert.Close()
                                        f.Close()
                                        doc.Close(False)
                                        Assinar = ModuloGeral.RetornaStrXML(42)
                                        Exit Function

                                    End Try
                                End If
                                ' Reached when the chain check passes or was skipped; only then is
                                ' the store closed on this path.
                                x5storecert.Close()
                            Catch ex As Exception
                                ' Failures while opening or searching the .NET store also return
                                ' code 42.
                                EscreveLOG(42, "Erro ao validar certificado.", ex)
                                f.Close()
                                doc.Close(False)
                                Assinar = ModuloGeral.RetornaStrXML(42)
                                Exit Function
                            End Try


                            'A partir daqui, é assinatura
                            bCertValido = True

                            ' Stops the scan at the first match; if nothing matches, bCertValido
                            ' stays False and the check after this region returns code 29.
                            Exit For
                        End If
                    Next
                Else
                    Dim f1 As FileStream = Nothing

                    ' Test format not to write exceptions in log file on wrong file format.
                    Dim formatoCert As Integer = 0

                    ' Opening certificate file.
                    Try
                        ' An unopenable certificate file returns code 24, even though its
                        ' existence was checked during validation.
                        f1 = New FileStream(CaminhoPKCS12, FileMode.Open, FileAccess.Read)
                    Catch ex As Exception
                        EscreveLOG(24, "Arquivo PKCS12 não existe.", Nothing)
                        f.Close()
                        doc.Close(False)
                        CertStorage = Nothing
                        doc = Nothing
                        handler = Nothing
                        store = Nothing
                        certificado = Nothing
                        f = Nothing
                        Assinar = ModuloGeral.RetornaStrXML(24)
                        Exit Function
                    End Try

                    Try
                        ' The format is detected from the file contents, and the position is then
                        ' reset to 0 because detection has read from the stream.
                        formatoCert = TElX509Certificate.DetectCertFileFormat(f1)

                        f1.Position = 0
                        Select Case formatoCert
                            ' Format 1 is loaded without using the password.
                            Case 1
                                certificado.LoadFromStream(f1, 0)
                                bCertValido = True

                            Case 2
                                ' Format 2 is loaded through the PEM loader with the password; a
                                ' non-zero result is an error code from the library.
                                Dim ErrCode As Integer = certificado.LoadFromStreamPEM(f1, PKCS12Senha, 0)
                                If ErrCode <> 0 Then
                                    Select Case ErrCode
                                        ' Error 7955 is reported as code 25 and every other load
                                        ' error as code 26.
                                        Case 7955
                                            f1.Close()
                                            f.Close()
                                            doc.Close(False)
                                            CertStorage = Nothing
                                            doc = Nothing
                                            handler = Nothing
                                            store = Nothing
                                            certificado = Nothing
                                            f = Nothing
                                            Assinar = ModuloGeral.RetornaStrXML(25)
                                            Exit Function
                                        Case Else
                                            f1.Close()
                                            f.Close()
                                            doc.Close(False)
                                            CertStorage = Nothing
                                            doc = Nothing
                                            handler = Nothing
                                            store = Nothing
                                            certificado = Nothing
                                            f = Nothing
                                            Assinar = ModuloGeral.RetornaStrXML(26)
                                            Exit Function
                                    End Select
                                Else
                                    bCertValido = True
                                End If
                            Case 3
                                ' Format 3 is loaded through the PFX loader with the password,
                                ' with the same mapping of 7955 to code 25 and other errors to
                                ' code 26.
                                Dim ErrCode As Integer = certificado.LoadFromStreamPFX(f1, PKCS12Senha, 0)
                                If ErrCode <> 0 Then
                                    Select Case ErrCode
                                        Case 7955
                                            f.Close()
                                            doc.Close(False)
                                            Assinar = ModuloGeral.RetornaStrXML(25)
                                            Exit Function
                                        Case Else
                                            f1.Close()
                                            f.Close()
                                            doc.Close(False)
                                            CertStorage = Nothing
                                            doc = Nothing
                                            handler = Nothing
                                            store = Nothing
                                            certificado = Nothing
                                            f = Nothing
                                            Assinar = ModuloGeral.RetornaStrXML(26)
                                            Exit Function
                                    End Select
                                Else
                                    bCertValido = True
                                End If


                            ' Any other detected format returns code 27.
                            Case Else
                                'formato invalido
                                f1.Close()
                                f.Close()
                                doc.Close(False)
                                CertStorage = Nothing
                                doc = Nothing
                                handler = Nothing
                                store = Nothing
                                certificado = Nothing
                                f = Nothing
                                Assinar = ModuloGeral.RetornaStrXML(27)
                                Exit Function
                        End Select

                    Finally
                        ' The Finally closes the certificate file on every path, including the
                        ' Exit Function branches above.
                        f1.Close()
                    End Try

                End If
            Catch ex As Exception
                ' Any other failure while finding or loading the certificate returns code 28.
                EscreveLOG(28, "Erro ao procurar/obter certificado.", Nothing)
                f.Close()
                doc.Close(False)
                CertStorage = Nothing
                doc = Nothing
                handler = Nothing
                store = Nothing
                certificado = Nothing
                f = Nothing
                Assinar = ModuloGeral.RetornaStrXML(28)
                Exit Function
            End Try
#End Region

#Region "Carrega certificado, ou seja, confere se o certificado existe... e carrega o arquivo do certificado!"

            ' Final guard before signing: without a loaded certificate the temp file and document
            ' are closed and code 29 is returned.
            If certificado Is Nothing Or Not bCertValido Then
                f.Close()
                doc.Close(False)

                CertStorage = Nothing
                doc = Nothing
                handler = Nothing
                store = Nothing
                certificado = Nothing
                f = Nothing
                Assinar = ModuloGeral.RetornaStrXML(29)
                Exit Function
            End If
#End Region

            'Inicio --------------------------------------------------------
            'Define componente handler que conhece como assinar aquele arquivo :)
            'cria uma assinatura no PDF


            Try
                'adiciona uma nova assinatura
                AIndex = doc.AddSignature()
                ' AddSignature returns the index of the new signature, which is used to get the
                ' object to configure.
                sign = doc.Signatures(AIndex)
                ' The signature is linked to the public-key handler, which receives the
                ' certificate store below.
                sign.Handler = handler
                sign.SignatureType = 1
                sign.SigningTime = DateTime.Now
                ' The Descricao parameter becomes the signature's reason, empty when the tag was
                ' absent.
                sign.Reason = Descricao

                'PAGINA... QUAL VAI ASSINAR

                If Visivel = "S" Then
                    ' The widget properties below apply only to visible signatures; invisible ones
                    ' skip layout and page selection.
                    sign.Invisible = False

                    If Bvisivel_b_imagem = "S" Then            'renderizar a imagem na assinatura
                        'carrega a imagem
                        Dim fImagem As System.IO.FileStream
                        Dim DadosImagem As Byte() = Nothing
                        Try
                            ' The whole image file is read into memory in a single Read call sized
                            ' to the file length.
                            fImagem = New FileStream(ImagemPath, FileMode.Open, FileAccess.Read)
                            ReDim DadosImagem(fImagem.Length - 1)
                            fImagem.Read(DadosImagem, 0, DadosImagem.Length)
                            fImagem.Close()
                        Catch ex As Exception
                            ' Failures reading the image return code 30.
                            EscreveLOG(30, "Erro ao ler imagem.", Nothing)
                            f.Close()
                            doc.Close(False)
                            CertStorage = Nothing
                            doc = Nothing
                            handler = Nothing
                            store = Nothing
                            certificado = Nothing
                            f = Nothing
                            Assinar = ModuloGeral.RetornaStrXML(30)
                            Exit Function
                        End Try
                        ' The image bytes become the widget background, declared as JPEG and drawn
                        ' in the custom background style.
                        sign.WidgetProps.Background.Data = DadosImagem             ' Set signature background image data  
                        sign.WidgetProps.Background.ImageType = TSBPDFImageType.pitJPEG    ' Type of image is JPEG
                        ' The background keeps the image's stated height and width; scaling to the
                        ' widget is set separately by TamImagem further down.
                        sign.WidgetProps.Background.Height = CInt(ImagemAltura)
                        sign.WidgetProps.Background.Width = CInt(ImagemLargura)
                        sign.WidgetProps.BackgroundStyle = TSBPDFWidgetBackgroundStyle.pbsCustom      ' Draw image as widget background
                    Else
                        ' Without an image the widget has no background.
                        sign.WidgetProps.BackgroundStyle = TSBPDFWidgetBackgroundStyle.pbsNoBackground      ' Sem imagem de fundo
                    End If

                    If Bvisivel_b_texto = "S" Then            'renderizar o texto na assinatura
                        '' Set this properly if you want this to be the signature text
                        If Btexto_b_texto_comp = "S" Then         'renderiza as informaçoes (comprimido)
                            ' Full-text mode lets the library generate its descriptive text and
                            ' shows the timestamp.
                            sign.WidgetProps.AutoFontSize = False
                            sign.WidgetProps.AutoText = True    ' Generate a verbose descriptive multi-section text?
                            sign.WidgetProps.ShowTimestamp = True   ' Include Timestamp?
                        Else          'renderiza as informaçoes MAS NAO comprimido
                            sign.WidgetProps.AutoFontSize = False
                            ' Short mode turns off generated text, clears the captions and shows
                            ' only the certificate's common name as signer information, plus the
                            ' timestamp.
                            sign.WidgetProps.AutoText = False
                            sign.WidgetProps.ShowTimestamp = True   ' Include Timestamp?

                            sign.WidgetProps.AlgorithmCaption = ""
                            sign.WidgetProps.SignerInfo = certificado.SubjectName.CommonName
                            sign.WidgetProps.SignerCaption = ""

                        End If

                        ' The title size is used for both the title and the timestamp line, and
                        ' the text size for both section titles and section text.
                        sign.WidgetProps.TitleFontSize = CDbl(TamFonteTitulo)
                        sign.WidgetProps.TimestampFontSize = CDbl(TamFonteTitulo)

                        sign.WidgetProps.SectionTitleFontSize = CDbl(TamFonteTexto)
                        sign.WidgetProps.SectionTextFontSize = CDbl(TamFonteTexto)
                    Else

                        ' Without text the widget shows no generated text, no timestamp and empty
                        ' captions.
                        sign.WidgetProps.AutoText = False   ' Generate a verbose descriptive multi-section text?
                        sign.WidgetProps.ShowTimestamp = False  ' Include Timestamp?
                        sign.WidgetProps.AlgorithmCaption = ""
                        sign.WidgetProps.SignerCaption = ""

                    End If
                    ' Automatic size and position are off, so the offsets and dimensions computed
                    ' below are used as given.
                    sign.WidgetProps.AutoSize = False           ' Adjust widget size according to aligned text?
                    sign.WidgetProps.AutoPos = False            ' Adjust widget           position?
                    Try
                        ' Offsets are computed from the first page's size whatever page is signed;
                        ' integer division truncates them, e.g. width 595 at 10 percent gives 5950
                        ' \ 100 = 59.
                        sign.WidgetProps.OffsetX = (doc.PageInfos(0).Width * CDbl(AssinaturaPosX)) \ 100
                        sign.WidgetProps.OffsetY = (doc.PageInfos(0).Height * CDbl(AssinaturaPosY)) \ 100
                    Catch ex As Exception
                        ' An exception here, such as a document with no page information, returns
                        ' code 31.
                        EscreveLOG(31, "Erro ao calcular posição da assinatura.", Nothing)
                        f.Close()
                        doc.Close(False)
                        CertStorage = Nothing
                        doc = Nothing
                        handler = Nothing
                        store = Nothing
                        certificado = Nothing
                        f = Nothing
                        Assinar = ModuloGeral.RetornaStrXML(31)
                        Exit Function
                    End Try


                    If Bvisivel_b_imagem = "S" Then
                        ' Widget size is the image size scaled by TamImagem percent, e.g. height
                        ' 200 at 50 percent gives 100.
                        sign.WidgetProps.Height = Val(ImagemAltura) * (CDbl(TamImagem) / 100)
                        sign.WidgetProps.Width = Val(ImagemLargura) * (CDbl(TamImagem) / 100)
                    Else
                        ' With no image the widget dimensions are set to zero.
                        sign.WidgetProps.Height = 0
                        sign.WidgetProps.Width = 0
                    End If

                    ' Page order of precedence: first page, then all pages, then last page, then
                    ' the explicit page; validation has already allowed at most one of these.
                    If PrimeiraPagina = "S" Then
                        sign.Page = 0
                    Else
                        If TodasPagina = "S" Then
                            ' All-pages mode leaves sign.Page unchanged and asks the widget to
                            ' appear on every page.
                            sign.WidgetProps.ShowOnAllPages = True
                        Else
                            If UltimaPagina = "S" Then
                                ' Page indexes are zero-based, so the last page is PageInfoCount -
                                ' 1.
                                sign.Page = doc.PageInfoCount - 1
                            Else
                                ' Pagina was reduced by one after validation, so it is zero-based
                                ' here: page "3" becomes index 2 and needs more than 2 pages in
                                ' the document; a larger number returns code 32.
                                If doc.PageInfoCount > CDbl(Pagina) Then
                                    sign.Page = CInt(Pagina)
                                Else
                                    f.Close()
                                    doc.Close(False)
                                    CertStorage = Nothing
                                    doc = Nothing
                                    handler = Nothing
                                    store = Nothing
                                    certificado = Nothing
                                    f = Nothing
                                    Assinar = ModuloGeral.RetornaStrXML(32)
                                    Exit Function

                                End If


                            End If
                        End If
                    End If
                Else

                    ' An invisible signature has no widget, so no page or layout settings are
                    ' needed.
                    sign.Invisible = True ' Sign/no sign?  
                End If

                'chave publica e tambem certificador (emissor do certificado)
                Try
                    ' The author name shown in the signature is the certificate's common name.
                    sign.AuthorName = certificado.SubjectName.CommonName
                    ' The store is emptied first so that only the chosen certificate is given to
                    ' the handler.
                    store.Clear()
                    store.Add(certificado, True)
                    handler.CertStorage = store
                    handler.SignatureType = TSBPDFPublicKeySignatureType.pstX509RSASHA1    ' Select certificate based signature
                    handler.HashAlgorithm = 28932                                               ' Sign with SHA-256
                    handler.CustomName = "Adobe.PPKMS"                                          ' Use PPKMS private key provider

                    ' Copies the Detached parameter read at the start onto the handler.
                    handler.Detached = bDetached

                    ' The timestamp client is created only when a URL was given, and is created
                    ' again on each call that has one.
                    If TimeStampURL.Length > 0 Then

                        ' Cria o cliente TSP
                        TSPClient = New TElHTTPTSPClient()

                        ' Set to False so that timestamp failures are not ignored by the handler.
                        handler.IgnoreTimestampFailure = False

                        ' Cria o cliente HTTP
                        HTTPClient = New TElHTTPSClient()


                        TSPClient.URL = TimeStampURL   ' Set URL of a TSP server
                        TSPClient.HashAlgorithm = 28932           ' Use SHA-256 hashing algorithm when constructing requests
                        ' SSL is enabled on the HTTP client used for the timestamp requests.
                        HTTPClient.SSLEnabled = True

                        ' The HTTP client is attached to the timestamp client, which in turn is
                        ' attached to the handler, so the requests go through this client and its
                        ' events.
                        TSPClient.HTTPClient = HTTPClient

                        handler.TSPClient = TSPClient
                    End If


                Catch ex As Exception
                    ' Any failure configuring the certificate, handler or timestamp clients
                    ' returns code 33.
                    EscreveLOG(33, "Erro ao associar certificado na assinatura.", Nothing)
                    f.Close()
                    doc.Close(False)

                    CertStorage = Nothing
                    doc = Nothing
                    handler = Nothing
                    store = Nothing
                    certificado = Nothing
                    f = Nothing
                    Assinar = ModuloGeral.RetornaStrXML(33)
                    Exit Function
                End Try


                Try
                    ' Close(True) saves the document with the new signature into the temporary
                    ' stream; a failure here returns code 34.
                    doc.Close(True)
                Catch ex As Exception
                    EscreveLOG(34, "Erro ao assinar o PDF.", Nothing)
                    f.Close()
                    doc.Close(False)
                    CertStorage = Nothing
                    doc = Nothing
                    handler = Nothing
                    store = Nothing
                    certificado = Nothing
                    f = Nothing
                    Assinar = ModuloGeral.RetornaStrXML(34)
                    Exit Function
                End Try
                ' The stream is closed before the copy so the temporary file is no longer held
                ' open.
                f.Close()


                Try
                    ' The signed temporary file becomes the output; overwrite is allowed, although
                    ' validation already refused an output that existed.
                    File.Copy(CaminhoTemp, CaminhoSaida, True)
                Catch ex As Exception
                    EscreveLOG(35, "Erro ao copiar arquivo assinado para o destino.", Nothing)
                    ' A failed copy returns code 35.
                    Assinar = ModuloGeral.RetornaStrXML(35)
                    Exit Function
                End Try


                ' Both timestamp clients are disposed and cleared after a successful copy, so the
                ' next call starts with new ones.
                If Not IsNothing(HTTPClient) Then
                    HTTPClient.Dispose()
                    HTTPClient = Nothing
                End If

                If Not IsNothing(TSPClient) Then
                    TSPClient.Dispose()
                    TSPClient = Nothing
                End If

                CertStorage = Nothing
                doc = Nothing
                handler = Nothing
                store = Nothing
                certificado = Nothing
                f = Nothing
                Try
                    ' Deleting the temporary file is best effort: any error is ignored and does
                    ' not change the result.
                    File.Delete(CaminhoTemp)
                Catch
                End Try

            Catch ex As Exception
                ' Any exception not handled in the signing steps returns code 36, after closing
                ' the stream and the document.
                EscreveLOG(36, "Erro interno ao assinar PDF.", Nothing)
                f.Close()
                doc.Close(False)
                CertStorage = Nothing
                doc = Nothing
                handler = Nothing
                store = Nothing
                certificado = Nothing
                f = Nothing
                Assinar = ModuloGeral.RetornaStrXML(36)
                Exit Function
            End Try

            ' Code 0 is returned only when every step, including the copy to CaminhoSaida, has
            ' finished.
            Assinar = ModuloGeral.RetornaStrXML(0)

        Catch ex As Exception
            ' Last-resort handler for exceptions raised outside the inner Try blocks, such as a
            ' malformed parameter or license XML.
            EscreveLOG(36, "Erro interno ao assinar PDF.", ex)
            Assinar = ModuloGeral.RetornaStrXML(36)
            Exit Function
        End Try

    End Function        'Assinar PDF
#End Region 'Fim função assinar PDF    

#Region "TimeStamp"

#Region "FUNÇÕES TIMESTAMP"

    ' methods

    Private Sub TSPClient_OnCertificateValidate(ByVal Sender As Object, ByVal Certificate As TElX509Certificate, ByVal AdditionalCertificates As TElCustomCertStorage, ByRef Validity As TSBCertificateValidity, ByRef Reason As Integer, ByRef DoContinue As Boolean) Handles TSPClient.OnCertificateValidate
        ' The timestamp server's certificate is accepted only if its extended key usage includes
        ' timestamping; otherwise it is marked invalid with reason 83972, the timestamp stops and
        ' code 47 is logged.
        If Not Certificate.Extensions.ExtendedKeyUsage.TimeStamping Then
            Validity = TSBCertificateValidity.cvInvalid
            Reason = 83972
            DoContinue = False
            EscreveLOG(47, "ACT utilizada não tem carimbo de tempo como utilização da chave", Nothing)
        Else
            ' A certificate with the timestamping usage is marked valid and the exchange
            ' continues.
            Validity = TSBCertificateValidity.cvOk
            Reason = 0
            DoContinue = True
        End If
    End Sub

    ''' <summary>
    ''' Handles the HTTPS client's request for a client certificate and sets the shared flag
    ''' bCertificadosEnviados to True.
    ''' </summary>
    Private Sub HTTPClient_OnCertificateNeededEx(ByVal Sender As Object, ByRef Certificate As TElX509Certificate) Handles HTTPClient.OnCertificateNeededEx
        Do While Not bCertificadosEnviados
            Certificate = Cert
            bCertificadosEnviados = True
        Loop
        ' The Certificate value the client receives when the handler returns is Nothing.
        Certificate = Nothing
        bCertificadosEnviados = True
    End Sub

    ''' <summary>
    ''' The server certificate from the HTTPS connection is converted to a .NET certificate and its
    ''' chain is built with the default policy; the connection is accepted only if Build returns
    ''' True.
    ''' </summary>
    Private Sub HTTPClient_OnCertificateValidate(ByVal Sender As Object, ByVal X509Certificate As TElX509Certificate, ByRef Validate As Boolean) Handles HTTPClient.OnCertificateValidate
        Try
            Dim certServidor As New X509Certificate2(X509Certificate.CertificateBinary)
            Dim cadeiaServidor As New X509Chain()
            Validate = cadeiaServidor.Build(certServidor)
        Catch ex As Exception
            ' Any conversion or chain-building exception rejects the server certificate.
            Validate = False
        End Try
    End Sub

    ''' <summary>
    ''' Only closes caused by an error are logged, under code 36; normal closes are not logged.
    ''' </summary>
    Private Sub HTTPClient_OnCloseConnection(ByVal Sender As Object, ByVal CloseReason As SBClient.TSBCloseReason) Handles HTTPClient.OnCloseConnection
        ' Compares the close reason against the error member of the SBClient enumeration.
        If CloseReason = SBClient.TSBCloseReason.crError Then
            EscreveLOG(36, "HTTPClient_OnCloseConnection conexao fechado com erro", Nothing)
        End If
    End Sub

    Private Sub HTTPClient_OnError(ByVal Sender As Object, ByVal ErrorCode As Integer, ByVal Fatal As Boolean, ByVal Remote As Boolean) Handles HTTPClient.OnError
        ' Every error from the HTTPS client is logged under code 36 with its error code and the
        ' fatal and remote flags.
        EscreveLOG(36, "HTTPClient_OnError ERRO = " & ErrorCode & " fatal = " & Fatal & "remote =" & Remote, Nothing)
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Instance-level flag set by HTTPClient_OnCertificateNeededEx; nothing in this class sets it
    ''' back to False.
    ''' </summary>
    Dim bCertificadosEnviados As Boolean = False
    ''' <summary>
    ''' Certificate field read by HTTPClient_OnCertificateNeededEx.
    ''' </summary>
    Dim Cert As TElX509Certificate = Nothing

    ''' <summary>
    ''' WithEvents fields, so that the Handles clauses above stay attached to whatever clients
    ''' Assinar assigns to them.
    ''' </summary>
    Private WithEvents TSPClient As SBHTTPTSPClient.TElHTTPTSPClient = Nothing
    ''' <summary>
    ''' HTTPS client used by TSPClient for timestamp requests; Assinar creates it per call and
    ''' disposes it after a successful signature.
    ''' </summary>
    Private WithEvents HTTPClient As SBHTTPSClient.TElHTTPSClient = Nothing


End Class
