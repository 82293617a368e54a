/*
 * xUnit tests run ClsAssinarXML.AssinarXML with a certificate that CertificadoFixture installs
 * once for the class. They reload the written file to check the enveloped signature, the embedded
 * certificate, the absence of an XML declaration, and the signed challenge that appears only with
 * login "S". A third test passes an unknown thumbprint, closes the window this opens, and checks
 * that no file was written.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using Xunit;

namespace AssinarXML.Tests
{
	// Puts the test certificate, with its private key, into Mono's user store "My", reachable as "MY"
	// (Mono names stores case-sensitively), and creates the folder of the copy that the code writes.
	public class CertificadoFixture
	{
		public readonly X509Certificate2 Cert = new X509Certificate2("teste.pfx", "teste");

		public CertificadoFixture()
		{
			Executar("certmgr", "-add -c -p teste My teste.pfx");
			Executar("certmgr", "-importKey -c -p teste My teste.pfx");
			string stores = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "certs");
			// This is skipped when MY already exists, because ln would then exit nonzero and fail
			// the Assert in Executar.
			if (!Directory.Exists(Path.Combine(stores, "MY")))
				Executar("ln", "-s My " + Path.Combine(stores, "MY"));
			Directory.CreateDirectory("C:/Sydavia/Sia7/XML_Peticionamento");
		}

		private static void Executar(string programa, string argumentos)
		{
			// Output is read to the end before WaitForExit so a full pipe cannot block the child;
			// a nonzero exit fails the fixture and with it every test.
			using (Process p = Process.Start(new ProcessStartInfo(programa, argumentos) { UseShellExecute = false, RedirectStandardOutput = true }))
			{
				p.StandardOutput.ReadToEnd();
				p.WaitForExit();
				Assert.Equal(0, p.ExitCode);
			}
		}
	}

	public class ClsAssinarXMLTests : IClassFixture<CertificadoFixture>
	{
		private const string Original = "<?xml version=\"1.0\" encoding=\"utf-8\"?><Message><MessageBody><Dado>1</Dado></MessageBody></Message>";
		private readonly X509Certificate2 Cert;

		public ClsAssinarXMLTests(CertificadoFixture fixture)
		{
			Cert = fixture.Cert;
		}

		private XmlDocument Assinar(string desafio, string login)
		{
			// GetTempFileName creates the file, so it is deleted to give AssinarXML an unused
			// path; PreserveWhitespace keeps the signed text unchanged for verification.
			string saida = Path.GetTempFileName();
			File.Delete(saida);
			new ClsAssinarXML().AssinarXML(Original, saida, desafio, Cert.Thumbprint, login);
			XmlDocument doc = new XmlDocument { PreserveWhitespace = true };
			doc.Load(saida);
			File.Delete(saida);
			return doc;
		}

		[Fact]
		public void AssinaturaEnvelopadaComCertificadoSemDeclaracao()
		{
			XmlDocument doc = Assinar("", "N");

			Assert.IsNotType<XmlDeclaration>(doc.FirstChild);
			SignedXml signed = new SignedXml(doc);
			signed.LoadXml((XmlElement)doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)[0]);
			// Passing true checks only the signature value, so the test certificate need not chain
			// to a trusted root.
			Assert.True(signed.CheckSignature(Cert, true));
			Assert.Equal(Convert.ToBase64String(Cert.RawData), doc.GetElementsByTagName("X509Certificate", SignedXml.XmlDsigNamespaceUrl)[0].InnerText);
		}

		[Fact]
		public void DesafioAssinadoSoComLoginS()
		{
			XmlNode desafio = Assinar("desafio 123", "S").SelectSingleNode("//MessageBody/DesafioAssinado");
			Assert.NotNull(desafio);
			RSACryptoServiceProvider chave = (RSACryptoServiceProvider)Cert.PublicKey.Key;
			// The challenge must be a Base64 RSA signature with SHA-1 over its UTF-8 bytes.
			Assert.True(chave.VerifyData(Encoding.UTF8.GetBytes("desafio 123"), new SHA1CryptoServiceProvider(), Convert.FromBase64String(desafio.InnerText)));

			Assert.Null(Assinar("desafio 123", "N").SelectSingleNode("//DesafioAssinado"));
		}

		[Fact]
		public void CertificadoDesconhecidoMostraErroENaoGrava()
		{
			string saida = Path.Combine(Path.GetTempPath(), "nao-assinado.xml");
			File.Delete(saida);
			bool caixaFechada = false;
			// A WinForms Timer ticks only while a message loop runs, such as a modal window's;
			// every 500 ms it closes the first open form and records that it did.
			Timer timer = new Timer { Interval = 500 };
			timer.Tick += (s, e) =>
			{
				if (Application.OpenForms.Count == 0) return;
				Application.OpenForms[0].Close();
				caixaFechada = true;
				timer.Stop();
			};
			timer.Start();

			new ClsAssinarXML().AssinarXML(Original, saida, "", "0000000000000000000000000000000000000000", "N");

			timer.Dispose();
			Assert.True(caixaFechada);
			Assert.False(File.Exists(saida));
		}
	}
}
