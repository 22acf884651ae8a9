// Stand-in for three cookie transforms of System.IdentityModel: DeflateCookieTransform,
// RsaEncryptionCookieTransform and RsaSignatureCookieTransform. Mono's System.IdentityModel holds the
// abstract CookieTransform but none of these three, so 010's RSASessionSecurityTokenHandler fails there
// in its type initializer (TypeLoadException). This file is compiled into 010 (Albezo.CommonServices.SSO)
// as source, internal, where it takes the place of the framework's classes (warning CS0436).
// Written from 010's calls (the constructors); Encode / Decode do each transform's work: deflate,
// encryption under a fresh AES key wrapped with the certificate's RSA key, an RSA SHA-256 signature.
// The byte layouts are this file's own.
using System.IO;
using System.IO.Compression;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace System.IdentityModel
{
    /// <summary>Compresses the cookie with deflate.</summary>
    internal class DeflateCookieTransform : CookieTransform
    {
        public override byte[] Encode(byte[] value)
        {
            if (value == null) throw new ArgumentNullException(nameof(value));
            using (var output = new MemoryStream())
            {
                using (var deflate = new DeflateStream(output, CompressionMode.Compress, true))
                {
                    deflate.Write(value, 0, value.Length);
                }
                return output.ToArray();
            }
        }

        public override byte[] Decode(byte[] encoded)
        {
            if (encoded == null) throw new ArgumentNullException(nameof(encoded));
            using (var deflate = new DeflateStream(new MemoryStream(encoded), CompressionMode.Decompress))
            using (var output = new MemoryStream())
            {
                deflate.CopyTo(output);
                return output.ToArray();
            }
        }
    }

    /// <summary>
    /// Encrypts the cookie with a new AES key and IV, which are encrypted with the certificate's public RSA
    /// key (OAEP): [length of the wrapped key, 2 bytes][wrapped key and IV][AES-CBC cipher text].
    /// Decoding needs the certificate's private key.
    /// </summary>
    internal class RsaEncryptionCookieTransform : CookieTransform
    {
        private readonly X509Certificate2 _certificate;

        public RsaEncryptionCookieTransform(X509Certificate2 certificate)
        {
            _certificate = certificate ?? throw new ArgumentNullException(nameof(certificate));
        }

        public override byte[] Encode(byte[] value)
        {
            if (value == null) throw new ArgumentNullException(nameof(value));
            using (var aes = Aes.Create())
            using (var rsa = _certificate.GetRSAPublicKey())
            {
                byte[] keyAndIV = new byte[aes.Key.Length + aes.IV.Length];
                Buffer.BlockCopy(aes.Key, 0, keyAndIV, 0, aes.Key.Length);
                Buffer.BlockCopy(aes.IV, 0, keyAndIV, aes.Key.Length, aes.IV.Length);
                byte[] wrapped = rsa.Encrypt(keyAndIV, RSAEncryptionPadding.OaepSHA1);

                using (var output = new MemoryStream())
                {
                    output.WriteByte((byte)(wrapped.Length >> 8));
                    output.WriteByte((byte)wrapped.Length);
                    output.Write(wrapped, 0, wrapped.Length);
                    using (var encryptor = aes.CreateEncryptor())
                    {
                        byte[] cipher = encryptor.TransformFinalBlock(value, 0, value.Length);
                        output.Write(cipher, 0, cipher.Length);
                    }
                    return output.ToArray();
                }
            }
        }

        public override byte[] Decode(byte[] encoded)
        {
            if (encoded == null) throw new ArgumentNullException(nameof(encoded));
            using (var rsa = _certificate.GetRSAPrivateKey())
            {
                if (rsa == null) throw new CryptographicException("The certificate has no private key to decrypt the cookie.");
                int wrappedLength = encoded.Length < 2 ? -1 : (encoded[0] << 8) | encoded[1];
                if (wrappedLength < 0 || 2 + wrappedLength > encoded.Length) throw new CryptographicException("The encrypted cookie is not valid.");

                byte[] wrapped = new byte[wrappedLength];
                Buffer.BlockCopy(encoded, 2, wrapped, 0, wrappedLength);
                byte[] keyAndIV = rsa.Decrypt(wrapped, RSAEncryptionPadding.OaepSHA1);

                using (var aes = Aes.Create())
                {
                    byte[] key = new byte[keyAndIV.Length - aes.BlockSize / 8];
                    byte[] iv = new byte[aes.BlockSize / 8];
                    Buffer.BlockCopy(keyAndIV, 0, key, 0, key.Length);
                    Buffer.BlockCopy(keyAndIV, key.Length, iv, 0, iv.Length);
                    using (var decryptor = aes.CreateDecryptor(key, iv))
                    {
                        return decryptor.TransformFinalBlock(encoded, 2 + wrappedLength, encoded.Length - 2 - wrappedLength);
                    }
                }
            }
        }
    }

    /// <summary>
    /// Signs the cookie with the certificate's private RSA key (SHA-256, PKCS#1):
    /// [length of the signature, 2 bytes][signature][cookie]. Decoding checks the signature with the public
    /// key and refuses a cookie whose bytes or signature were changed.
    /// </summary>
    internal class RsaSignatureCookieTransform : CookieTransform
    {
        private readonly X509Certificate2 _certificate;

        public RsaSignatureCookieTransform(X509Certificate2 certificate)
        {
            _certificate = certificate ?? throw new ArgumentNullException(nameof(certificate));
        }

        public override byte[] Encode(byte[] value)
        {
            if (value == null) throw new ArgumentNullException(nameof(value));
            using (var rsa = _certificate.GetRSAPrivateKey())
            {
                if (rsa == null) throw new CryptographicException("The certificate has no private key to sign the cookie.");
                byte[] signature = rsa.SignData(value, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
                byte[] signed = new byte[2 + signature.Length + value.Length];
                signed[0] = (byte)(signature.Length >> 8);
                signed[1] = (byte)signature.Length;
                Buffer.BlockCopy(signature, 0, signed, 2, signature.Length);
                Buffer.BlockCopy(value, 0, signed, 2 + signature.Length, value.Length);
                return signed;
            }
        }

        public override byte[] Decode(byte[] encoded)
        {
            if (encoded == null) throw new ArgumentNullException(nameof(encoded));
            int signatureLength = encoded.Length < 2 ? -1 : (encoded[0] << 8) | encoded[1];
            if (signatureLength < 0 || 2 + signatureLength > encoded.Length) throw new CryptographicException("The signed cookie is not valid.");

            byte[] signature = new byte[signatureLength];
            byte[] value = new byte[encoded.Length - 2 - signatureLength];
            Buffer.BlockCopy(encoded, 2, signature, 0, signatureLength);
            Buffer.BlockCopy(encoded, 2 + signatureLength, value, 0, value.Length);
            using (var rsa = _certificate.GetRSAPublicKey())
            {
                if (!rsa.VerifyData(value, signature, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1))
                {
                    throw new CryptographicException("The signature of the cookie is not valid.");
                }
            }
            return value;
        }
    }
}
