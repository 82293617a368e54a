/*
 * Command-line entry that reads the original XML text and passes it, the output path, the
 * challenge, the thumbprint and the login flag to ClsAssinarXML.AssinarXML.
 */
using System;
using System.IO;

namespace AssinarXMLExample
{
	// Uso: original.xml assinado.xml thumbprint [desafio] [login]
	public static class Program
	{
		public static int Main(string[] args)
		{
			if (args.Length < 3)
			{
				Console.Error.WriteLine("Uso: AssinarXMLExample original.xml assinado.xml thumbprint [desafio] [login]");
				return 1;
			}
			// A missing challenge becomes empty, and a missing login becomes "N".
			string desafio = args.Length > 3 ? args[3] : "";
			string login = args.Length > 4 ? args[4] : "N";
			new AssinarXML.ClsAssinarXML().AssinarXML(File.ReadAllText(args[0]), args[1], desafio, args[2], login);
			return 0;
		}
	}
}
