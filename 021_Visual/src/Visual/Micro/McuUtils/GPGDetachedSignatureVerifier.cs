/*
 * Checks a file against a detached OpenPGP signature using BouncyCastle. isSigned looks for the
 * file name plus ".sig" beside the file and for public.gpg.key in idePath, then calls verify.
 * verify loads the key through readPublicKey and checks the first signature against the whole
 * signed file. isSigned turns a missing signature or any exception into false.
 */
using System;
using System.IO;
using Org.BouncyCastle.Bcpg.OpenPgp;
using Org.BouncyCastle.Utilities;
using System.Runtime.CompilerServices;

namespace Visual.Micro.McuUtils
{
	class GPGDetachedSignatureVerifier
	{
		/// <summary>
		/// Key to select from the key file; it is matched first as a user id, then as a hex key id
		/// suffix.
		/// </summary>
		private string keyId;

		public bool isSigned(FileInfo indexFile, string idePath)
		{
			FileInfo sigFile = new FileInfo(Path.Combine(indexFile.DirectoryName, indexFile.Name + ".sig"));
			if (!sigFile.Exists)
			{
				return false;
			}
			try
			{
				return verify(indexFile, sigFile, new FileInfo(Path.Combine(idePath, "public.gpg.key")));
			}
			catch (Exception)
			{
				return false;
			}
		}

		public GPGDetachedSignatureVerifier()
		{
			keyId = "7F294291";//this is the id fo the key we use to sign our indexes
		}

		public GPGDetachedSignatureVerifier(string keyId)
		{
			this.keyId = keyId;
		}

		/// <summary>
		/// The key is read before the try, so a missing or unmatched key throws to the caller; only
		/// the first signature in the list is checked.
		/// </summary>
		public bool verify(FileInfo signedFile, FileInfo signature, FileInfo publicKey)
		{
			// retrieve the public key
			PgpPublicKey pgpPub = readPublicKey(publicKey, keyId);
			try
			{
				PgpObjectFactory pgpFactory = new PgpObjectFactory(File.ReadAllBytes(signature.FullName));

				PgpObject o;
				try
				{
					o = pgpFactory.NextPgpObject();
					if (o == null)
						return false;
					else if (!(o is PgpSignatureList))
					{
						return false;
					}
				}
				catch (IOException)
				{
					return false;
				}

				PgpSignatureList p3 = (PgpSignatureList)o;

				PgpSignature pgpSig = p3[0];

				pgpSig.InitVerify(pgpPub);

				pgpSig.Update(File.ReadAllBytes(signedFile.FullName));
				return pgpSig.Verify();
			}
			finally
			{
			}
		}

		private PgpPublicKey readPublicKey(FileInfo file, String keyId)
		{
			Stream input = null;
			try
			{
				input = new FileStream(file.FullName, FileMode.Open);
				return readPublicKey(input, keyId);
			}
			finally
			{
				if (input != null)
				{
					input.Close();
				}
			}
		}

		private PgpPublicKey readPublicKey(Stream input, String keyId)
		{
			PgpPublicKeyRingBundle pgpPub = new PgpPublicKeyRingBundle(PgpUtilities.GetDecoderStream(input));

			// Returns the first public key of the first ring whose user id partially matches
			// keyId, ignoring case.
			foreach (PgpPublicKeyRing kRing in pgpPub.GetKeyRings(keyId, true, true))
			{
				foreach (PgpPublicKey k in kRing.GetPublicKeys())
				{
					return k;
				}
			}

			// Otherwise match keyId against the hex key id of each key, short or long form.
			foreach (PgpPublicKeyRing kRing in pgpPub.GetKeyRings())
			{
				foreach (PgpPublicKey k in kRing.GetPublicKeys())
				{
					// Key ids are formatted as 16 uppercase hex digits, so an 8-digit keyId
					// matches the last 8 digits in any case.
					if (k.KeyId.ToString("X16").EndsWith(keyId, StringComparison.OrdinalIgnoreCase))
						return k;
				}
			}

			throw new Exception("Can't find encryption key in key ring.");
		}
	}

}
