// Stands in for PemUtils (PemReader(Stream[, bool]).ReadRsaKey()), which reads an RSA key from
// PEM text into RSAParameters. It hands the parsing on to Portable.BouncyCastle's PEM reader,
// which takes PKCS#1 ("RSA PRIVATE KEY"), PKCS#8 ("PRIVATE KEY") and public keys.
using System;
using System.IO;
using System.Security.Cryptography;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Math;

namespace PemUtils
{
    public class PemReader
    {
        private readonly Stream stream;
        private readonly bool disposeStream;

        /// <param name="disposeStream">Whether ReadRsaKey closes the stream once the key is read.</param>
        public PemReader(Stream stream, bool disposeStream = false)
        {
            this.stream = stream;
            this.disposeStream = disposeStream;
        }

        public RSAParameters ReadRsaKey()
        {
            object pemObject = new Org.BouncyCastle.OpenSsl.PemReader(new StreamReader(stream)).ReadObject();
            if (disposeStream)
                stream.Dispose();

            AsymmetricCipherKeyPair pair = pemObject as AsymmetricCipherKeyPair;
            RsaKeyParameters key = (pair != null ? pair.Private : pemObject) as RsaKeyParameters;
            if (key == null)
                throw new InvalidDataException("The PEM data holds no RSA key.");

            // Byte arrays of the lengths RSA.ImportParameters expects: D as long as the modulus,
            // the CRT values half as long.
            int size = (key.Modulus.BitLength + 7) / 8;
            int half = (size + 1) / 2;
            RsaPrivateCrtKeyParameters priv = key as RsaPrivateCrtKeyParameters;
            if (priv == null)
                return new RSAParameters { Modulus = Fixed(key.Modulus, size), Exponent = key.Exponent.ToByteArrayUnsigned() };
            return new RSAParameters
            {
                Modulus = Fixed(priv.Modulus, size),
                Exponent = priv.PublicExponent.ToByteArrayUnsigned(),
                D = Fixed(priv.Exponent, size),
                P = Fixed(priv.P, half),
                Q = Fixed(priv.Q, half),
                DP = Fixed(priv.DP, half),
                DQ = Fixed(priv.DQ, half),
                InverseQ = Fixed(priv.QInv, half)
            };
        }

        private static byte[] Fixed(BigInteger value, int length)
        {
            byte[] bytes = value.ToByteArrayUnsigned();
            if (bytes.Length >= length)
                return bytes;
            byte[] padded = new byte[length];
            Buffer.BlockCopy(bytes, 0, padded, length - bytes.Length, bytes.Length);
            return padded;
        }
    }
}
