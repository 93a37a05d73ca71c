using System;
using System.Security.Cryptography;
using Visual.Micro.RSAKey;
using Xunit;

public class RSAKeyTests
{
    public RSAKeyTests()
    {
        // Encrypt/DecryptString switch the whole process to the machine key store; each test
        // starts as a fresh process does, with the user's store.
        RSACryptoServiceProvider.UseMachineKeyStore = false;
    }

    [Fact]
    public void ContainerKeyEncryptsAndDecryptsLicenceText()
    {
        string name = "RSAKeyTests-" + Guid.NewGuid().ToString("N");
        try
        {
            string made = KeyStorage.GenKey_SaveInContainer(name, true).ToXmlString(true);
            var key = KeyStorage.GetKeyFromContainer(name, true);
            Assert.Equal(made, key.ToXmlString(true));

            string licence = "<Licence><MachineName>" + Environment.MachineName + "</MachineName></Licence>";
            string cipher = KeyCryption.EncryptString(key.ToXmlString(false), licence);
            Assert.NotEqual(licence, cipher);
            Assert.Equal(licence, KeyCryption.DecryptString(key.ToXmlString(true), cipher));
        }
        finally
        {
            RSACryptoServiceProvider.UseMachineKeyStore = false;
            KeyStorage.DeleteKeyFromContainer(name);
        }
    }

    [Fact]
    public void DeletedContainerGivesANewKey()
    {
        string name = "RSAKeyTests-" + Guid.NewGuid().ToString("N");
        string first = KeyStorage.GenKey_SaveInContainer(name).ToXmlString(false);
        KeyStorage.DeleteKeyFromContainer(name);
        string second = KeyStorage.GetKeyFromContainer(name).ToXmlString(false);
        KeyStorage.DeleteKeyFromContainer(name);
        Assert.NotEqual(first, second);
    }

    [Fact]
    public void FailuresAreReportedWithTheCryptoError()
    {
        var key = new RSACryptoServiceProvider(2048);
        // PKCS#1 v1.5 with a 2048-bit key takes at most 245 bytes.
        var tooLong = Assert.Throws<Exception>(() => KeyCryption.EncryptString(key.ToXmlString(false), new string('x', 246)));
        Assert.IsAssignableFrom<CryptographicException>(tooLong.InnerException);
        Assert.Equal("Unable to encrypt data", tooLong.Message);

        // A cipher text that is no block of this key (e.g. a damaged licence file).
        var damaged = Assert.Throws<Exception>(() => KeyCryption.DecryptString(key.ToXmlString(true), Convert.ToBase64String(new byte[300])));
        Assert.IsAssignableFrom<CryptographicException>(damaged.InnerException);
        Assert.Equal("Unable to decrypt data", damaged.Message);
    }
}
