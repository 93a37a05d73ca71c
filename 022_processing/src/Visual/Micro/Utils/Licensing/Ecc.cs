/*
 * Signs and verifies byte messages with elliptic-curve keys whose bit size is chosen by
 * Ecc.KeyType. PrivateKey and PublicKey convert a key between bytes and BigInt through Ecc's array
 * helpers and record its bit size. Signer works with a PrivateKey and Verifier with a PublicKey.
 * Each hashes the message with SHA-1 and asks EccBase for a Schnorr signature when a hash size
 * between zero and the key size is set, or a DSA signature otherwise. The signature packs r above
 * s in one number, so signer and verifier must agree on key type, hash size and signature length.
 */
namespace Visual.Micro.Utils.Licensing
{
    internal class PrivateKey
    {
        // Data
        private Ecc.KeyType keyType;
        private uint keySize;
        private BigInt key;

        // Constructor/Destructor
        public PrivateKey()
        {
        }
        private PrivateKey(Ecc.KeyType keyType, byte[] keyData)
        {
            Load(keyType, keyData);
        }
        ~PrivateKey()
        {
        }

        /// <summary>
        /// Converts the bytes to 32-bit words, loads them into a new BigInt, then records the key
        /// type and its bit size.
        /// </summary>
        public void Load(Ecc.KeyType keyType, byte[] keyData)
        {
            uint []pData;

            Ecc.ByteArrayToUintArray(keyData, out pData);
            key = new BigInt();
            key.Load(pData, (uint)pData.Length);
            SetKeyType(keyType);
        }

        /// <summary>
        /// Reverse of Load: writes the key's words back to bytes sized by the BigInt's bit length.
        /// </summary>
        public void Store(Ecc.KeyType type, out byte[] buf)
        {
            type = keyType;
            uint[] pData;
            key.Store(out pData);
            Ecc.UintArrayToByteArray(pData, key.Bits, out buf);
        }
      
        /// <summary>
        /// Maps each listed key type to its bit size; a type not listed leaves keySize unchanged,
        /// which is zero on a new key, and KeySize feeds the signature bit layout.
        /// </summary>
        private void SetKeyType(Ecc.KeyType type)
        {
            keyType = type;
            switch (keyType) {
                case Ecc.KeyType.Ecc54: keySize = 54; break;
                case Ecc.KeyType.Ecc73: keySize = 73; break;
                case Ecc.KeyType.Ecc79: keySize = 79; break;
                case Ecc.KeyType.Ecc91: keySize = 91; break;
                case Ecc.KeyType.Ecc97: keySize = 97; break;
                case Ecc.KeyType.Ecc100: keySize = 100; break;
                case Ecc.KeyType.Ecc120: keySize = 120; break;
                case Ecc.KeyType.Ecc131: keySize = 131; break;
                case Ecc.KeyType.Ecc141: keySize = 141; break;
                case Ecc.KeyType.Ecc161: keySize = 161; break;
            }
        }

        public uint KeySize 
        { 
            get { 
                return keySize; 
            } 
        }

        public BigInt Key 
        {
            get { 
                return key; 
            }
            set { 
                key = value;
            }
        }

        public Ecc.KeyType KeyType
        {
            get {
                return keyType;
            }
            set {
                SetKeyType(value);
            }
        }
    }

    internal class PublicKey
    {
        // Data
        private Ecc.KeyType keyType;
        private uint keySize;
        private BigInt key;

        // Constructor/Destructor
        public PublicKey()
        {
        }
        /// <summary>
        /// Copies the type, size and key fields so the new object starts with the same settings.
        /// </summary>
        public PublicKey(PublicKey _key)
        {
            keyType = _key.keyType;
            keySize = _key.keySize;
            key = _key.key;
        }
        public PublicKey(Ecc.KeyType keyType, byte[] keyData)
        {
            Load(keyType, keyData);
        }
        ~PublicKey()
        {
        }
        
        public void Load(Ecc.KeyType keyType, byte[] keyData)
        {
            uint []pData;
            Ecc.ByteArrayToUintArray(keyData, out pData);
            key = new BigInt();
            key.Load(pData, (uint)pData.Length);
            SetKeyType(keyType);
        }

        public void Store(Ecc.KeyType type, out byte[] buf)
        {
            type = keyType;
            uint[] pData;
            key.Store(out pData);
            Ecc.UintArrayToByteArray(pData, key.Bits, out buf);
        }
        
        private void SetKeyType(Ecc.KeyType type)
        {
            keyType = type;
            switch (keyType) {
                case Ecc.KeyType.Ecc54: keySize = 54; break;
                case Ecc.KeyType.Ecc73: keySize = 73; break;
                case Ecc.KeyType.Ecc79: keySize = 79; break;
                case Ecc.KeyType.Ecc91: keySize = 91; break;
                case Ecc.KeyType.Ecc97: keySize = 97; break;
                case Ecc.KeyType.Ecc100: keySize = 100; break;
                case Ecc.KeyType.Ecc120: keySize = 120; break;
                case Ecc.KeyType.Ecc131: keySize = 131; break;
                case Ecc.KeyType.Ecc141: keySize = 141; break;
                case Ecc.KeyType.Ecc161: keySize = 161; break;
            }
        }

        public uint KeySize 
        { 
            get { 
                return keySize; 
            } 
        }

        public BigInt Key 
        { 
            get { 
                return key; 
            }
            set { 
                key = value;
            }
        }

        public Ecc.KeyType KeyType
        {
            get {
                return keyType;
            }
            set {
                SetKeyType(value);
            }
        }
    }

    internal class Signer
    {
        private PrivateKey privateKey;
        private System.Security.Cryptography.SHA1CryptoServiceProvider sha1 = new System.Security.Cryptography.SHA1CryptoServiceProvider();
        private uint hashBits;

        public Signer()
        {
        }
        ~Signer()
        {
        }

        public void SetPrivateKey(PrivateKey privKey)
        {
            privateKey = privKey;
        }

        public void SetHashSize(int hashBits)
        {
            this.hashBits = (uint)hashBits;
        }

        /// <summary>
        /// EccBase callback that serializes x to bytes using its bit length, takes the SHA-1 digest
        /// and reduces it modulo p. Verifier.Hash performs the same steps, and signatures verify
        /// only while the two stay identical.
        /// </summary>
        private BigInt Hash(BigInt x, BigInt p)
        {
            uint[] t;
            x.Store(out t);
            byte[] bb;
            Ecc.UintArrayToByteArray(t, x.Bits, out bb);
            byte[] d = sha1.ComputeHash(bb);
            uint[] g;
            Ecc.ByteArrayToUintArray(d, out g);
            BigInt f = new BigInt();
            f.Load(g, (uint)g.Length);
            return f % p;
        }

        public void Sign(byte[] msg, out byte[] sig, out int sigBits)
        {
            EccBase ekp = new EccBase((int)privateKey.KeyType);
            BigInt x = new BigInt();
            BigInt r;
            Pair R = new Pair();

            msg = sha1.ComputeHash(msg);
            // Signature is of size KeySize << 1 (double) if hashBits not set
            // Number of bits = KeySize + hashBits
            sigBits = (int)((hashBits > 0 && hashBits < privateKey.KeySize) ? (hashBits + privateKey.KeySize) : privateKey.KeySize << 1);
            uint[] t;
            Ecc.ByteArrayToUintArray(msg, out t);
            x.Load(t, (uint)t.Length);
            // Uses the same test as sigBits, so the scheme and the signature length always agree.
            R = (hashBits > 0 && hashBits < privateKey.KeySize) ?
                ekp.SchnorrSign(x, privateKey.Key, new EccBase.HashCallback(Hash), hashBits) :
                ekp.DsaSign(x, privateKey.Key, new EccBase.HashCallback(Hash));
            // r is shifted above the low KeySize bits and s added beneath it, so Verify can split
            // them apart again by shifting and masking.
            r = R.r << (int)privateKey.KeySize;
            r += R.s;
            r.Store(out t);
            // Serialized to exactly sigBits bits, the value that must be passed to Verify as
            // sigLenBits.
            Ecc.UintArrayToByteArray(t, (uint)sigBits, out sig);
        }
    }

    internal class Verifier
    {
        private uint hashBits;
        private PublicKey publicKey;
        private System.Security.Cryptography.SHA1CryptoServiceProvider sha1 = new System.Security.Cryptography.SHA1CryptoServiceProvider();

        public Verifier()
        {
        }
        ~Verifier()
        {
        }

        private BigInt Hash(BigInt x, BigInt p)
        {
            uint[] t;
            x.Store(out t);
            byte[] bb;
            Ecc.UintArrayToByteArray(t, x.Bits, out bb);

            byte[] d = sha1.ComputeHash(bb);
            uint[] g;
            Ecc.ByteArrayToUintArray(d, out g);
            BigInt f = new BigInt();
            f.Load(g, (uint)g.Length);
            return f % p;
        }

        /// <summary>
        /// Keeps its own copy, so later KeyType changes on the caller's object do not alter this
        /// verifier's key size.
        /// </summary>
        public void SetPublicKey(PublicKey pubKey)
        {
            publicKey = new PublicKey(pubKey);
        }

        public void SetHashSize(uint hashBits)
        {
            this.hashBits = hashBits;
        }

        public bool Verify(byte[] msg, byte[] sig, uint sigLenBits)
        {
            EccBase ekp = new EccBase((int)publicKey.KeyType);
            BigInt x = new BigInt();
            Pair R = new Pair();
            bool valid;

            msg = sha1.ComputeHash(msg);
            uint[] t;
            Ecc.ByteArrayToUintArray(msg, out t);
            uint[] s;
            Ecc.ByteArrayToUintArray(sig, out s);
            x.Load(t, (uint)t.Length);
            R.r.Load(s, (uint)s.Length);
            // Unpacks what Sign packed: r is the part above KeySize, masked to sigLenBits minus
            // KeySize bits, and s is the low KeySize bits. With a 54-bit key and sigLenBits 108,
            // both masks keep 54 bits.
            R.r = R.r >> (int)publicKey.KeySize;
            R.r &= BigInt.Pow2(sigLenBits - publicKey.KeySize) - 1;
            R.s.Load(s, (uint)s.Length);
            R.s &= BigInt.Pow2(publicKey.KeySize) - 1;
            // Picks Schnorr or DSA by the same hashBits test as Signer, so the verifier must be
            // given the signer's hash size.
            valid = (hashBits > 0 && hashBits < publicKey.KeySize) ?
                    ekp.SchnorrVerify(x, R, publicKey.Key, new EccBase.HashCallback(Hash), hashBits) :
                    ekp.DsaVerify(x, R, publicKey.Key, new EccBase.HashCallback(Hash));

            return valid;
        }
    }
}
