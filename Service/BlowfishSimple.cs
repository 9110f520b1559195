using System;
using System.Text;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Modes;
using Org.BouncyCastle.Crypto.Paddings;
using Org.BouncyCastle.Crypto.Parameters;

namespace Cylerio.Encryption
{
	/// <summary>
	/// Blowfish under a text key (its UTF-8 bytes). The cipher text is written as base64 of the
	/// UTF-8 plain text, PKCS7-padded, enciphered block by block.
	/// </summary>
	public class BlowfishSimple
	{
		private byte[] key;

		public BlowfishSimple(string key)
		{
			this.key = Encoding.UTF8.GetBytes(key);
		}

		public string Decrypt(string cipherText)
		{
			PaddedBufferedBlockCipher cipher = new PaddedBufferedBlockCipher(new EcbBlockCipher(new BlowfishEngine()));
			cipher.Init(false, new KeyParameter(key));
			return Encoding.UTF8.GetString(cipher.DoFinal(Convert.FromBase64String(cipherText)));
		}
	}
}
