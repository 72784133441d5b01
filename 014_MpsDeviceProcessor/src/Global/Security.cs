/*
 * Encrypts and decrypts strings with AES in CBC mode with PKCS7 padding. The key is derived per
 * instance by hashing a fixed passphrase with SHA-256. Encrypt returns Base64 of a fresh random IV
 * followed by the ciphertext, and Decrypt expects exactly that layout. Every instance therefore
 * derives the same key and can read any other instance's output.
 */
using System.Security.Cryptography;
using System.Text;

namespace MpsDeviceProcessor.Global
{
	public class Security
	{
		private readonly byte[] key;
		private readonly string encryptHash = "<ENCRYPTION_PASSPHRASE>";

		public Security()
		{
			using var sha256 = SHA256.Create();
			// SHA-256 yields 32 bytes, so AES runs with a 256-bit key.
			key = sha256.ComputeHash(Encoding.UTF8.GetBytes(encryptHash)); // Derive key using SHA256
		}

		public string Encrypt(string data)
		{
			using var aesAlg = Aes.Create();
			aesAlg.Key = key;
			aesAlg.Mode = CipherMode.CBC;
			aesAlg.Padding = PaddingMode.PKCS7;

			aesAlg.GenerateIV(); // Generate random IV

			using var encryptor = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV);
			var plaintextBytes = Encoding.UTF8.GetBytes(data);
			// PKCS7 always pads: 5 plaintext bytes become 16 ciphertext bytes, and with the
			// 16-byte IV the result is 32 bytes, or 44 Base64 characters.
			var encryptedBytes = encryptor.TransformFinalBlock(plaintextBytes, 0, plaintextBytes.Length);

			// Combine IV + Ciphertext
			var combinedBytes = new byte[aesAlg.IV.Length + encryptedBytes.Length];
			Array.Copy(aesAlg.IV, 0, combinedBytes, 0, aesAlg.IV.Length);
			Array.Copy(encryptedBytes, 0, combinedBytes, aesAlg.IV.Length, encryptedBytes.Length);

			return Convert.ToBase64String(combinedBytes);
		}

		public string Decrypt(string encryptedData)
		{
			var combinedBytes = Convert.FromBase64String(encryptedData);

			using var aesAlg = Aes.Create();
			aesAlg.Key = key;
			aesAlg.Mode = CipherMode.CBC;
			aesAlg.Padding = PaddingMode.PKCS7;

			// Extract IV from the first 16 bytes
			var iv = new byte[16];
			// Input under 16 bytes makes this length negative and throws.
			var cipherText = new byte[combinedBytes.Length - iv.Length];
			Array.Copy(combinedBytes, iv, iv.Length);
			Array.Copy(combinedBytes, iv.Length, cipherText, 0, cipherText.Length);

			using var decryptor = aesAlg.CreateDecryptor(aesAlg.Key, iv);
			var decryptedBytes = decryptor.TransformFinalBlock(cipherText, 0, cipherText.Length);

			return Encoding.UTF8.GetString(decryptedBytes);
		}
	}
}
