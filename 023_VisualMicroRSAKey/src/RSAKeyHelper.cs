using System;
using System.Text;
using System.Security.Cryptography;

namespace Visual.Micro.RSAKey
{
    /**
     * KeyStorage saves the key to the CSP key container,
     * which is saved in the registry.
     * The default key size is 2048-bit.
     */
    public class KeyStorage
    {
        public KeyStorage()
        {
        }

        // Import Key.
        private const int keySize = 2048;

        public static RSAParameters ImportParams()
        {
            RSACryptoServiceProvider rsaObj = new RSACryptoServiceProvider(keySize);
            RSAParameters rsaParam = rsaObj.ExportParameters(false);
            rsaObj.ImportParameters(rsaParam);
            return rsaParam;
        }

        // Export Key.
        public static RSAParameters ExportParams()
        {
            RSACryptoServiceProvider rsaObj = new RSACryptoServiceProvider(keySize);
            // A fresh key is generated on every call, and only its public part is returned.
            RSAParameters rsaParam = rsaObj.ExportParameters(false);
            return rsaParam;
        }

        // Save key with public key only.
        public static RSACryptoServiceProvider GenKey_SaveInContainer(string ContainerName)
        {
            return GenKey_SaveInContainer(ContainerName, false);
        }

        // Generate a public/private key pair.
        // Save the key in the container.
        public static RSACryptoServiceProvider GenKey_SaveInContainer(string ContainerName, bool IncPrivate)
        {
            // Create the CspParameters object and set the key container name used to store the RSA key pair.
            CspParameters cp = new CspParameters();
            cp.KeyContainerName = ContainerName;

            // Create a new instance of RSACryptoServiceProvider that accesses
            // the given key container.
            RSACryptoServiceProvider rsa = new RSACryptoServiceProvider(keySize, cp);
            // Only the public parameters are printed, because the argument is false.
            Console.WriteLine("Key added to container: \n  {0}", rsa.ToXmlString(false));
            return rsa;
        }


        // Get key from given container, fetch the key associated with the container.
        public static RSACryptoServiceProvider GetKeyFromContainer(string ContainerName)
        {
            return GetKeyFromContainer(ContainerName, false);
        }

        // Get key from given container, fetch the key associated with the container.
        public static RSACryptoServiceProvider GetKeyFromContainer(string ContainerName, bool IncPrivate)
        {
            // Create the CspParameters object and set the key container name used to store the RSA key pair.
            CspParameters cp = new CspParameters();
            cp.KeyContainerName = ContainerName;

            // Create a new instance of RSACryptoServiceProvider that accesses the given key container.
            RSACryptoServiceProvider rsa = new RSACryptoServiceProvider(keySize, cp);

            // Constructing the provider above creates and stores a new key when the container is
            // empty, so this lookup never finds nothing.
            Console.WriteLine("Key retrieved from container : \n {0}", rsa.ToXmlString(false));
            return rsa;
        }

        // Delete the key pair in the specified CSP container.
        public static void DeleteKeyFromContainer(string ContainerName)
        {
            CspParameters cp = new CspParameters();
            cp.KeyContainerName = ContainerName;

            // Create a new instance of RSACryptoServiceProvider that accesses the given key container.
            RSACryptoServiceProvider rsa = new RSACryptoServiceProvider(keySize, cp);

            // Delete the key entry in the container.
            rsa.PersistKeyInCsp = false;

            // Call Clear to release resources and delete the key from the container.
            rsa.Clear();

            Console.WriteLine("Key deleted.");
        }
    }

    /**
     * KeyCryption ecrypt or decrypt a string given key and string value.
     */
    public class KeyCryption
    {
        // define the keysize
        static int dwKeySize=2048;


        public static string EncryptString(string pk_xml, string dataString)
        {
            // Set to true to enable machine store. For example, if you're web hosting,
            // and you need all accounts to have access to the key, set this to true.
            RSACryptoServiceProvider.UseMachineKeyStore = true;

            // The size passed here does not limit anything, because FromXmlString replaces the
            // generated key with the supplied one.
            RSACryptoServiceProvider rsaEnc = new System.Security.Cryptography.RSACryptoServiceProvider(dwKeySize);
            // Leading and trailing whitespace is removed before the XML is parsed.
            rsaEnc.FromXmlString(pk_xml.Trim());


            try
            {
                // Convert the data to an array of bytes.
                ASCIIEncoding byteConverter = new ASCIIEncoding();
                // Characters outside ASCII become '?', so they do not survive the round trip. With
                // PKCS#1 v1.5 padding a 2048-bit key takes at most 256 - 11 = 245 bytes; longer
                // input throws CryptographicException.
                byte[] dataToEncrypt = byteConverter.GetBytes(dataString);

                // Encrypt the data with RSACryptoServiceProvider.
                byte[] nonceEncrypted = rsaEnc.Encrypt(dataToEncrypt, false);

                // return encrypted string
                return Convert.ToBase64String(nonceEncrypted);
                
            }
            catch (CryptographicException e)
            {
                Console.WriteLine(e.Message);

                throw new System.Exception("Unable to encrypt data", e);

            }
        }

        // Decrypt a string given the key and encrypted string value.
        public static string DecryptString(string pk_xml, string encryptedString)
        {
            // Set to true to enable machine store. For example, if you're web hosting,
            // and you need all accounts to have access to the key, set this to true.
            RSACryptoServiceProvider.UseMachineKeyStore = true;
            RSACryptoServiceProvider rsaDec = new RSACryptoServiceProvider(2048);
            // Decryption needs the private parameters, so this XML must have been exported with
            // private data included.
            rsaDec.FromXmlString(pk_xml);
            try
            {
                // Converter between bytes and string.
                ASCIIEncoding byteConverter = new ASCIIEncoding();

                byte[] nonceDecrypted;

                // Decrypt the data with RSACryptoServiceProvider.
                // Pass the cipher as type byte array.
                byte[] qqqq = Convert.FromBase64String(encryptedString);
                // The padding flag must match the one used by EncryptString; both use PKCS#1 v1.5,
                // so ciphertext made with OAEP will not decrypt here.
                nonceDecrypted = rsaDec.Decrypt(qqqq, false);

                // Convert and return the decrypted array as string.
                return byteConverter.GetString(nonceDecrypted);

            }
            catch (CryptographicException e)
            {
                Console.WriteLine(e.Message);

                // The original exception is kept as the inner exception.
                throw new System.Exception("Unable to decrypt data", e);
            }
        }

    }

}
