Imports System.Xml
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
Imports Microsoft.Win32

Module ModuloGeral

    ''' <summary>
    ''' Rotina de escrita no LOG
    ''' </summary>
    Public Function EscreveLOG(ByVal CodErro As Integer, ByVal Obs As String, Optional ByVal objException As Exception = Nothing) As Short

        Dim Log As String = ""
        Dim ArquivoLOG As IO.StreamWriter

        Try
            EscreveLOG = 0

            'Verifica se é uma exception
            If objException Is Nothing Then
                Log = " CodErro: " & CodErro & " - " & Obs
            Else
                Log = objException.TargetSite.ReflectedType.Name & " - " & objException.TargetSite.Name & " - CodErro: " & CodErro & " - " & objException.Message & " - " & objException.Source & " - " & objException.StackTrace & " - " & Obs
            End If

            'Se o arquivo não existe ele cria senão apenas anexa o conteudo
            If File.Exists(CaminhoLOG) Then
                ArquivoLOG = New StreamWriter(CaminhoLOG, True)
            Else
                ArquivoLOG = File.CreateText(CaminhoLOG)
            End If

            'Escreve as informações
            ArquivoLOG.WriteLine(Date.Now.ToString() & " - " & Log)

            'Fecha o arquivo
            ArquivoLOG.Close()
        Catch ex As Exception
            EscreveLOG = -1
        End Try

    End Function

    Public Function LerRegistry(ByVal Campo As String) As String

        Dim objekey As RegistryKey = Registry.LocalMachine
        Dim Conteudo As Object
        Dim Resultado As String = String.Empty

        objekey = objekey.OpenSubKey("SOFTWARE\\JALRERIA\\DESKSIGNERSDKPDF\\TRACE")

        If IsNothing(objekey) Then Return String.Empty 'Não há chave no registro

        Conteudo = objekey.GetValue(Campo)

        Resultado = Conteudo

        objekey = Nothing
        Conteudo = Nothing
        GC.Collect()

        Return Resultado

    End Function

    ''' <summary>
    ''' Retornar o caminho e nome do LOG
    ''' </summary>
    ''' <returns>Retorna a Caminho e nome do LOG</returns>
    Private Function CaminhoLOG() As String

        CaminhoLOG = LerRegistry("Caminho")

        If String.IsNullOrEmpty(CaminhoLOG) Then CaminhoLOG = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\DESKSIGNERSDKPDF.LOG"

    End Function

    ''' <summary>
    ''' Recebe a string, a tag raiz e retorno o Parâmetro
    ''' </summary>
    ''' <param name="Str">String a ser manipulada</param>
    ''' <returns>Retorna a string já manipulada</returns>
    Public Function RetornaStrXML(ByVal Str As String) As String

        RetornaStrXML = "<?xml version=""1.0""?><DeskSignerSDKPDF><CodErro>" & Str & "</CodErro></DeskSignerSDKPDF>"

    End Function

    ''' <summary>
    ''' Recebe uma variável XmlDocument, a tag a ser lida e retorna o conteudo dela do objeto XmlDocument
    ''' </summary>
    ''' <param name="qsXMLParam">Variável XmlDocument</param>
    ''' <param name="TAG">TAG do valor do qsXMLParam a ser lida</param>
    ''' <returns>Retorna o Conteudo de uma tag</returns>
    Public Function LerTAGparam(ByVal qsXMLParam As XmlDocument, ByVal TAG As String) As String

        Try
            'Verifica se existe a tag
            If IsNothing(qsXMLParam.SelectSingleNode(TAG)) = True Then Return Nothing

            'Verifica o valor da tag
            If IsNothing(qsXMLParam.SelectSingleNode(TAG).FirstChild) = True Then Return Nothing

            Return Trim(qsXMLParam.SelectSingleNode(TAG).FirstChild.InnerText)

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recebe uma DATA e retorna no formato de DD/MM/YYYY HH24:MI:SS
    ''' </summary>
    ''' <param name="DataEntrada">Data a ser formatada</param>
    ''' <returns>Retorna a string formatada</returns>
    Public Function RetornaDATAFormatada(ByVal DataEntrada As DateTime) As String

        RetornaDATAFormatada = ""

        'Retorna a data
        RetornaDATAFormatada = Format(DataEntrada.Day, "00") & "/" & _
                                Format(DataEntrada.Month, "00") & "/" & _
                                Format(DataEntrada.Year, "0000") & " "

        'Retona o horario
        RetornaDATAFormatada = RetornaDATAFormatada & Format(DataEntrada.Hour, "00") & ":" & _
                                Format(DataEntrada.Minute, "00") & ":" & _
                                Format(DataEntrada.Second, "00")

    End Function

    '''<summary>
    ''' Class Encryption64 permite a criptografia e a descriptografia de strings.
    ''' ** Efetua a criptografia Base64 da string, ou seja os dados criptografados resultantes
    ''' também são strings.
    ''' 
    ''' ** Método de uso**
    ''' ' Encriptando
    ''' Encryption64 crc64 = new Encryption64();
    ''' string strDadosCriptografados = crc64.EncryptToBase64String(strDados,"MinhaSenha");
    ''' 
    ''' ' Decriptando
    ''' Encryption64 crc64 = new Encryption64();
    ''' string strDados = crc64.DecryptFromBase64String(strDadosCriptografados,"MinhaSenha");
    ''' </summary>
    Public Class Encryption64


        Dim key() As Byte
        Dim IV() As Byte

        Public Sub New()
            key = {}
            IV = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
        End Sub
        Public Function DecryptFromBase64String(ByVal stringToDecrypt As String, ByVal sEncryptionKey As String) As String
            Try
                Dim inputByteArray(stringToDecrypt.Length) As Byte
                key = GerarChave(sEncryptionKey)
                Dim des As New DESCryptoServiceProvider()
                inputByteArray = Convert.FromBase64String(stringToDecrypt)
                Dim ms As New MemoryStream()
                Dim cs As New CryptoStream(ms, des.CreateDecryptor(key, IV), CryptoStreamMode.Write)
                cs.Write(inputByteArray, 0, inputByteArray.Length)
                cs.FlushFinalBlock()
                Dim codificacao As Encoding = Encoding.UTF8
                Return codificacao.GetString(ms.ToArray())
            Catch ex As System.Exception
                EscreveLOG(37, "Erro ao Decriptografar Licença.", ex)
                DecryptFromBase64String = "37"
                Exit Function
            End Try
        End Function
        Public Function EncryptToBase64String(ByVal stringToEncrypt As String, ByVal SEncryptionKey As String) As String
            Try
                key = GerarChave(SEncryptionKey)
                Dim des As New DESCryptoServiceProvider()
                Dim inputByteArray() As Byte
                inputByteArray = Encoding.UTF8.GetBytes(stringToEncrypt)
                Dim ms As New MemoryStream()
                Dim cs As New CryptoStream(ms, des.CreateEncryptor(key, IV), CryptoStreamMode.Write)
                cs.Write(inputByteArray, 0, inputByteArray.Length)
                cs.FlushFinalBlock()
                Return Convert.ToBase64String(ms.ToArray)
            Catch ex As System.Exception
                EscreveLOG(37, "Erro ao Criptografar Licença.", ex)
                EncryptToBase64String = "37"
                Exit Function
            End Try
        End Function

        Public Function GerarChave(ByVal Senha As String) As Byte()
            Dim CryptoKey() As Byte
            Dim pdb As New PasswordDeriveBytes(Senha, Nothing)

            CryptoKey = pdb.CryptDeriveKey("RC2", "MD5", 64, {&H42, &H74, &H56, &H98, &H93, &HA1, &HC5, &HF})
            GerarChave = CryptoKey

        End Function

    End Class

End Module
