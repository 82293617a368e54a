Imports System.IO
Imports Microsoft.Win32
Imports Xunit

' Run with MONO_IOMAP=all: clsPDF and the log take paths with backslashes.
Public Class DeskSignerSDKPDFTests

    ' Good parameters for a visible signature with image and text, relative to the working folder.
    Private Const Base As String = "<DeskSignerSDKPDF><Caminho>entrada.pdf</Caminho><CaminhoSaida>saidas\assinado.pdf</CaminhoSaida>" &
        "<Certificado><IdCertif>0123456789ABCDEF0123456789ABCDEF01234567</IdCertif></Certificado>" &
        "<bPrimeiraPagina>S</bPrimeiraPagina><bUltimaPagina>N</bUltimaPagina><bTodasPaginas>N</bTodasPaginas>" &
        "<bVisivel>S<bImagem>S<CaminhoImagem>imagem.jp2</CaminhoImagem><TamImagem>100</TamImagem>" &
        "<ImagemAltura>50</ImagemAltura><ImagemLargura>80</ImagemLargura></bImagem>" &
        "<bTexto>S<bTextoCompleto>S</bTextoCompleto><TamFonteTitulo>10</TamFonteTitulo><TamFonteTexto>8</TamFonteTexto></bTexto>" &
        "<AssinaturaPosX>10</AssinaturaPosX><AssinaturaPosY>20</AssinaturaPosY></bVisivel></DeskSignerSDKPDF>"

    ' DES-CBC of a licence text under the key 0102030405060708, not the product's key.
    Private Const LicencaOutraChave As String = "f2qX+B9rIV+WTmEphN9fYeO5NZ7NFhyEt5yaDOmFwQhSbD/e0/F/1BCicLv4OLG844hIF45H/M0="

    ''' <summary>
    ''' xUnit builds a new instance for each test case, so these fixtures are rewritten in the
    ''' working folder before every case; the paths are relative, matching those in Base.
    ''' </summary>
    Public Sub New()
        File.WriteAllText("entrada.pdf", "%PDF-1.4")
        ' saidas must exist for Base's output path to pass; the row with ausente\assinado.pdf
        ' expects 3 because that folder is never created.
        Directory.CreateDirectory("saidas")
        ' Mono's File.Exists reads a backslash literally (MONO_IOMAP maps it only when a file is opened),
        ' so the existing output file takes that name, made outside Mono.
        Process.Start(New ProcessStartInfo("touch", "'saidas\existe.pdf'") With {.UseShellExecute = False}).WaitForExit()
        ' The two images differ in one byte. The Theory expects 9 only for a missing image and 45
        ' for semcabecalho.jp2, so the image content is checked, not just whether the file exists.
        File.WriteAllBytes("imagem.jp2", {0, 0, 0, 12, &H6A, &H50, &H20, &H20, 13, 10, &H87, 10})
        File.WriteAllBytes("semcabecalho.jp2", {0, 0, 0, 12, &H6A, &H50, &H20, &H21, 13, 10, &H87, 10})
    End Sub

    ''' <summary>
    ''' Parses the XML that Assinar or ListarCertificadosPessoais returns and reads its CodErro. A
    ''' result that is not XML, lacks the node or holds no integer throws here, so the test fails
    ''' with an exception instead of an Assert mismatch.
    ''' </summary>
    Private Shared Function CodErro(ByVal Retorno As String) As Integer
        Dim doc As New Xml.XmlDocument()
        doc.LoadXml(Retorno)
        Return CInt(doc.SelectSingleNode("/DeskSignerSDKPDF/CodErro").InnerText)
    End Function

    ''' <summary>
    ''' Each row breaks one item of Base while the items checked before it stay valid, so the
    ''' expected code shows which check fires first; for example, De &lt;TamImagem&gt;100 and Para
    ''' &lt;TamImagem&gt;501 turn the size into 501 and expect 10.
    ''' </summary>
    <Theory>
    <InlineData(Nothing, Nothing, 1)>
    <InlineData(Nothing, "   ", 1)>
    <InlineData(Nothing, "<DeskSignerSDKPDF><Caminho>", 36)>
    <InlineData("<Caminho>entrada.pdf</Caminho>", "", 2)>
    <InlineData("entrada.pdf", "ausente.pdf", 2)>
    <InlineData("<CaminhoSaida>saidas\assinado.pdf</CaminhoSaida>", "", 3)>
    <InlineData("saidas\assinado.pdf", "saidas\existe.pdf", 3)>
    <InlineData("saidas\assinado.pdf", "saidas\assinado", 3)>
    <InlineData("saidas\assinado.pdf", "saidas\.pdf", 3)>
    <InlineData("saidas\assinado.pdf", "assinado.pdf", 3)>
    <InlineData("saidas\assinado.pdf", "ausente\assinado.pdf", 3)>
    <InlineData("</IdCertif>", "</IdCertif><CaminhoPKCS12>entrada.pdf</CaminhoPKCS12>", 4)>
    <InlineData("<IdCertif>0123456789ABCDEF0123456789ABCDEF01234567</IdCertif>", "", 4)>
    <InlineData("<IdCertif>0123456789ABCDEF0123456789ABCDEF01234567</IdCertif>", "<CaminhoPKCS12>ausente.pfx</CaminhoPKCS12>", 5)>
    <InlineData("<bUltimaPagina>N", "<bUltimaPagina>X", 6)>
    <InlineData("</bTodasPaginas>", "</bTodasPaginas><Pagina>um</Pagina>", 6)>
    <InlineData("</bTodasPaginas>", "</bTodasPaginas><Pagina>2</Pagina>", 6)>
    <InlineData("</bTodasPaginas>", "</bTodasPaginas><Pagina>-1</Pagina>", 6)>
    <InlineData("<bTodasPaginas>N", "<bTodasPaginas>S", 6)>
    <InlineData("<bPrimeiraPagina>S", "<bPrimeiraPagina>N", 6)>
    <InlineData("<bVisivel>S", "<bVisivel>X", 7)>
    <InlineData("<bImagem>S", "<bImagem>X", 8)>
    <InlineData("<bVisivel>S", "<bVisivel>N", 8)>
    <InlineData("<bTexto>S", "<bTexto>X", 13)>
    <InlineData("<bImagem>S", "<bImagem>N", 13)>
    <InlineData("<bTextoCompleto>S", "<bTextoCompleto>X", 14)>
    <InlineData("<bTexto>S", "<bTexto>N", 14)>
    <InlineData("imagem.jp2", "ausente.jp2", 9)>
    <InlineData("imagem.jp2", "semcabecalho.jp2", 45)>
    <InlineData("<bImagem>S<CaminhoImagem>imagem.jp2</CaminhoImagem>", "<bImagem>N", 10)>
    <InlineData("<TamImagem>100", "<TamImagem>501", 10)>
    <InlineData("<TamImagem>100</TamImagem>", "", 10)>
    <InlineData("<ImagemAltura>50", "<ImagemAltura>0", 11)>
    <InlineData("<ImagemAltura>50", "<ImagemAltura>alta", 11)>
    <InlineData("<ImagemLargura>80", "<ImagemLargura>0", 12)>
    <InlineData("<ImagemLargura>80", "<ImagemLargura>larga", 12)>
    <InlineData("<TamFonteTitulo>10", "<TamFonteTitulo>0", 15)>
    <InlineData("<TamFonteTitulo>10</TamFonteTitulo>", "", 15)>
    <InlineData("<TamFonteTexto>8", "<TamFonteTexto>101", 16)>
    <InlineData("<TamFonteTexto>8</TamFonteTexto>", "", 16)>
    <InlineData("<AssinaturaPosX>10", "<AssinaturaPosX>96", 17)>
    <InlineData("<AssinaturaPosX>10</AssinaturaPosX>", "", 17)>
    <InlineData("<AssinaturaPosY>20", "<AssinaturaPosY>-1", 18)>
    <InlineData("<AssinaturaPosY>20</AssinaturaPosY>", "", 18)>
    Public Sub AssinarVerificaOsParametrosEmOrdem(ByVal De As String, ByVal Para As String, ByVal Esperado As Integer)
        ' Nothing for De means Para is the whole parameter text. String.Replace changes every
        ' match and rejects an empty search string, so De must be non-empty and occur once in Base
        ' to alter a single field.
        Dim Parametros As String = If(De Is Nothing, Para, Base.Replace(De, Para))

        ' No licence is set here, yet every row expects a code other than 37, which Base gives
        ' without a licence; so the parameter checks run before the licence check.
        Assert.Equal(Esperado, CodErro(New DeskSignerSDKPDF.clsPDF().Assinar(Parametros)))
    End Sub

    ''' <summary>
    ''' Both a missing licence and one encrypted under a key other than the product's must be
    ''' refused with 37.
    ''' </summary>
    <Theory>
    <InlineData(Nothing)>
    <InlineData(LicencaOutraChave)>
    Public Sub AssinarSemLicencaValidaRetorna37ENaoGrava(ByVal Licenca As String)
        Dim oPDF As New DeskSignerSDKPDF.clsPDF()
        oPDF.Licenca = Licenca

        Assert.Equal(37, CodErro(oPDF.Assinar(Base)))
        ' Forward slashes are used because File.Exists does not map backslashes under Mono; this
        ' is the name saidas\assinado.pdf resolves to when the file is opened.
        Assert.False(File.Exists("saidas/assinado.pdf"))
    End Sub

    <Theory>
    <InlineData(Nothing)>
    <InlineData(LicencaOutraChave)>
    Public Sub ListarCertificadosSemLicencaValidaRetorna44(ByVal Licenca As String)
        Dim oCertificados As New DeskSignerSDKPDF.clsCertificados()
        oCertificados.Licenca = Licenca

        ' The certificate listing reports a refused licence as 44, not the 37 that Assinar uses.
        Assert.Equal(44, CodErro(oCertificados.ListarCertificadosPessoais()))
    End Sub

    <Fact>
    Public Sub ErroVaiAoLogDoRegistroOuAoLogAoLadoDaDLL()
        Dim LogRegistro As String = Path.GetFullPath("registro.log")
        Dim LogPadrao As String = Path.Combine(Path.GetDirectoryName(GetType(DeskSignerSDKPDF.clsPDF).Assembly.Location), "DESKSIGNERSDKPDF.LOG")
        ' Both logs are deleted first so the Contains checks read only this run's lines and the
        ' Assert.False check can hold; File.Delete does not throw when the file is absent.
        File.Delete(LogRegistro)
        File.Delete(LogPadrao)

        ' The key under the name that ModuloGeral.LerRegistry opens: Mono keeps an opened key by its name,
        ' and a key opened under another spelling would not see this value.
        Dim Chave As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\\JALRERIA\\DESKSIGNERSDKPDF\\TRACE")
        Try
            Chave.SetValue("Caminho", LogRegistro)
            ' An unclosed root element, which Assinar reports as 36, is passed only to get an
            ' error written to the log.
            Call New DeskSignerSDKPDF.clsPDF().Assinar("<DeskSignerSDKPDF>")
        Finally
            ' Finally removes the value even if Assinar throws; the second half of this test
            ' relies on the value being gone to reach the default log.
            Chave.DeleteValue("Caminho")
            Chave.Close()
        End Try
        Assert.Contains("CodErro: 36", File.ReadAllText(LogRegistro))
        ' While the registry value is set, the log goes only to the path it names, not beside the
        ' DLL.
        Assert.False(File.Exists(LogPadrao))

        ' With the value gone, the same error falls back to DESKSIGNERSDKPDF.LOG in the assembly's
        ' folder.
        Call New DeskSignerSDKPDF.clsPDF().Assinar("<DeskSignerSDKPDF>")
        Assert.Contains("CodErro: 36", File.ReadAllText(LogPadrao))
    End Sub

End Class
