/*
 * Exposes the XML signing method to COM clients through a dual interface implemented by
 * ClsAssinarXML.
 */
using System;
using System.Runtime.InteropServices;

namespace AssinarXML
{
	[Guid("1195a5bd-89b5-4bef-83ee-0a0e0d69640d")]
	[InterfaceType(ComInterfaceType.InterfaceIsDual)]
	[ComVisible(true)]
	
	public interface IAssinaXML
	{
		/// <summary>
		/// ID is a certificate thumbprint; the challenge is signed and appended only when Login is
		/// "S".
		/// </summary>
		void AssinarXML(string XMLOriginal, string XMLAssinado, string Desafio, string ID, string Login);
	}
}
