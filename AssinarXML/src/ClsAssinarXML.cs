using System;
using System.Windows.Forms;
using System.Text;
using System.Xml;
using System.Xml.Schema;
using System.Security.Cryptography;
using System.Security.Cryptography.Xml;
using System.Security.Cryptography.X509Certificates;
using System.Runtime.InteropServices;

namespace AssinarXML
{
	[ClassInterface(ClassInterfaceType.None), Guid("abecd5b8-59ec-49ab-83e6-48338a3e1268")]
	[ComVisible(true)]
	
	public class ClsAssinarXML : IAssinaXML
	{
		public ClsAssinarXML() { } 

		private string AssinarString(string STR, X509Certificate2 Certificado)
		{
			System.Security.Cryptography.SHA1Managed Hasher = new SHA1Managed();
			byte[] HashValue, SignedHashValue;
			//Converter texto em byte array para o Hash
			UTF8Encoding utf8Encoding = new UTF8Encoding();
			byte[] STRByte = utf8Encoding.GetBytes(STR);
			//Calcular o hash do texto
			HashValue = Hasher.ComputeHash(STRByte);
			//Recuperar a chave privada RSA do cerificado digital
			System.Security.Cryptography.RSACryptoServiceProvider Key;
			Key = (RSACryptoServiceProvider)Certificado.PrivateKey;
			//Assinar o hash
			SignedHashValue = Key.SignHash(HashValue, CryptoConfig.MapNameToOID("SHA1"));
			//converter a assinatura (SignedHashValue) em Base64
			return System.Convert.ToBase64String(SignedHashValue);
		}

		public void AssinarXML(string XMLOriginal, string XMLAssinado, string Desafio, string ID, string Login)
		{
			// Abrir a store dos certificados e identificar o certificado a ser aberto
			X509Store Store = new X509Store("MY", StoreLocation.CurrentUser);
			Store.Open(OpenFlags.OpenExistingOnly);
			X509Certificate2Collection CertCol = Store.Certificates;
			X509Certificate2Collection CertFil = CertCol.Find(X509FindType.FindByThumbprint, ID, false);
			Store.Close();
			if (CertFil.Count == 0)
			{
				// Não achou o certificado
				MessageBox.Show("AssinaXML.dll Erro: Certificado não localizado.", "Erro.", MessageBoxButtons.OK, MessageBoxIcon.Error);
				return;
			}

			// Pegar o certificado que estará na posição cert[0]
			X509Certificate2 Cert = CertFil[0];

			// Criar um objeto XMLDocument na memória
			XmlDocument doc = new XmlDocument();
			// Abrir / carregar um XML
			doc.LoadXml(XMLOriginal);
			doc.PreserveWhitespace = false;
			// Salvar o documento na cópia temporária
			String tempfilename;
			tempfilename = @"C:\Sydavia\Sia7\XML_Peticionamento\XMLORIGINAL.XML";
			XmlTextWriter originalFile = new XmlTextWriter(tempfilename, new UTF8Encoding(false));
			doc.WriteTo(originalFile);
			originalFile.Close();

			// Deal com o desafio, gerar a assinatura e incluir a tag no meio do XML

			if (Desafio.Trim() != "")
			{
				XmlNode nMensagem = doc.SelectSingleNode("//MessageBody");
				if (nMensagem != null)
				{
					if (Login == "S")
					{
						XmlElement xAssinatura = doc.CreateElement("DesafioAssinado");
						xAssinatura.InnerText = AssinarString(Desafio, Cert);
						nMensagem.AppendChild(xAssinatura);
					}
				}
			}

			// Assinar
			SignedXml signedXml = new SignedXml(doc);
			RSACryptoServiceProvider key = (RSACryptoServiceProvider)Cert.PrivateKey;
			// Informar o certificado na assinatura.
			signedXml.SigningKey = key;
			signedXml.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigExcC14NTransformUrl;
			XmlDsigExcC14NTransform canMethod = (XmlDsigExcC14NTransform)signedXml.SignedInfo.CanonicalizationMethodObject;
			canMethod.InclusiveNamespacesPrefixList = @"http://www.w3.org/2001/10/xml-exc-c14n#";

			// Configurar a referência, para qual parte do arquivo o certificado será aplicado
			Reference reference = new Reference();
			// Aplicar no arquivo todo
			reference.Uri = "";
			// Aplicar o certificado no arquivo no modo Enveloped que é o formato dos XML do SPED
			XmlDsigEnvelopedSignatureTransform env = new XmlDsigEnvelopedSignatureTransform();
			reference.AddTransform(env);
			// Adicionar a referência ao documento
			signedXml.AddReference(reference);
			// Gerar informações sobre o Certificado (X509)
			KeyInfo keyInfo = new KeyInfo();
			// Inserir a chave RSA no KeyInfo
			keyInfo.AddClause(new RSAKeyValue(key));
			// Adicionar as informações do Certificado ao Documento a ser assinado
			signedXml.KeyInfo = keyInfo;
			keyInfo.AddClause(new KeyInfoX509Data(Cert));
			// Calcular a Assinatura
			signedXml.ComputeSignature();


			// Montar um nó de assinatura a partir do cálculo da assinatura
			XmlElement signatureElement = doc.CreateElement("Signature", "http://www.w3.org/2000/09/xmldsig#");
			XmlElement xSignedInfo = signedXml.SignedInfo.GetXml();
			XmlElement xKeyInfo = signedXml.KeyInfo.GetXml();

			XmlElement certnode = doc.CreateElement("X509Certificate", signatureElement.NamespaceURI);
			string val = System.Convert.ToBase64String(signedXml.Signature.SignatureValue);
			XmlText textnode = doc.CreateTextNode(val);
			certnode.AppendChild(textnode);
			signatureElement.AppendChild(certnode);
			signatureElement.AppendChild(doc.ImportNode(xSignedInfo, true));
			signatureElement.AppendChild(doc.ImportNode(xKeyInfo, true));

			// Incluir a Assinatura no XML
			XmlElement xmlDigitalSignature = signedXml.GetXml();
			doc.DocumentElement.AppendChild(doc.ImportNode(xmlDigitalSignature, true));
			// Caso exista a declaração XML remover, sob pena de causar erros na validação do arquivo pela prefeitura de São Paulo
			if (doc.FirstChild is XmlDeclaration)
			{
				doc.RemoveChild(doc.FirstChild);
			}
			// Salvar no disco o arquivo XML agora assinado
			XmlTextWriter writer = new XmlTextWriter(XMLAssinado, new UTF8Encoding(false));
			doc.WriteTo(writer);
			writer.Close();
		}


	}// Fim do Objeto
}
