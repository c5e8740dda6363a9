using System;
using System.Security.Cryptography;
using System.Text;

using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Core.Security
{
    /// <summary>
    /// Standard security handler with AES encryption (AESV2 with 128 bit keys, AESV3 with 256 bit keys).
    /// </summary>
    public class PdfAesSecurityHandler : PdfStandardSecurityHandler
    {
        private static readonly byte[] aesSalt = new byte[] { 0x73, 0x41, 0x6C, 0x54 };

        private byte[] fileKey;
        private byte[] encryptedUserFileKey;
        private byte[] encryptedOwnerFileKey;
        private byte[] encryptedPermissions;

        /// <summary>
        /// Gets or sets whether the password is validated as in revision 6 (ISO 32000-2).
        /// </summary>
        internal bool UseEnhancedPasswordValidation { get; set; }

        /// <summary>
        /// Computes the 256 bit file key from /UE (user password) or /OE (owner password).
        /// </summary>
        internal void DisableDrive(bool userPasswordMatched, byte[] u, byte[] ue, byte[] o, byte[] oe, byte[] perms)
        {
            byte[] passwordBytes = PasswordBytes(userPasswordMatched ? this.UserPassword : this.OwnerPassword);
            byte[] userKey = null;
            if (!userPasswordMatched)
            {
                userKey = new byte[48];
                Array.Copy(u, 0, userKey, 0, 48);
            }

            byte[] key = PasswordSha256(passwordBytes, userPasswordMatched ? u : o, 40, userKey);
            if (this.UseEnhancedPasswordValidation)
            {
                key = this.ComputeStrongHash(passwordBytes, key, userKey);
            }

            using (Aes aes = Aes.Create())
            {
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.None;
                aes.Key = key;
                aes.IV = new byte[16];
                byte[] encryptedKey = userPasswordMatched ? ue : oe;
                this.fileKey = aes.CreateDecryptor().TransformFinalBlock(encryptedKey, 0, 32);
            }
        }

        /// <summary>
        /// Computes the keys before a file is written: for 256 bit keys those of revision 6
        /// (ISO 32000-2): a random file key, /U and /UE from the user password (algorithm 8), /O
        /// and /OE from the owner password (algorithm 9), /Perms (algorithm 10).
        /// </summary>
        internal override void EditSelection(byte[] ownerEntry)
        {
            if (this.KeySize != 256)
            {
                base.EditSelection(ownerEntry);
                return;
            }

            RandomNumberGenerator random = RandomNumberGenerator.Create();
            this.fileKey = new byte[32];
            random.GetBytes(this.fileKey);
            // Validation and key salts of the user, then of the owner password.
            byte[] salts = new byte[32];
            random.GetBytes(salts);

            this.userKey = this.ComputePasswordEntry(this.UserPassword, salts, 0, null, out this.encryptedUserFileKey);
            this.ownerKey = this.ComputePasswordEntry(this.OwnerPassword, salts, 16, this.userKey, out this.encryptedOwnerFileKey);

            // Permissions (low byte first), four 0xFF bytes, T or F for EncryptMetadata, "adb" and
            // four random bytes, encrypted with the file key.
            byte[] permissions = new byte[16];
            random.GetBytes(permissions);
            long flags = this.ListImage;
            for (int i = 0; i < 4; i++)
            {
                permissions[i] = (byte)(flags >> (8 * i));
                permissions[i + 4] = 0xFF;
            }
            permissions[8] = (byte)(this.EncryptMetadata ? 'T' : 'F');
            permissions[9] = (byte)'a';
            permissions[10] = (byte)'d';
            permissions[11] = (byte)'b';

            using (Aes aes = Aes.Create())
            {
                aes.Mode = CipherMode.ECB;
                aes.Padding = PaddingMode.None;
                aes.Key = this.fileKey;
                this.encryptedPermissions = aes.CreateEncryptor().TransformFinalBlock(permissions, 0, 16);
            }
        }

        /// <summary>
        /// Algorithms 8 and 9: the 48 byte /U or /O entry (hash of the password and the validation
        /// salt, then the validation and key salts) and, in encryptedFileKey, the file key
        /// encrypted with the hash of the password and the key salt. The owner's hashes take the
        /// /U entry too.
        /// </summary>
        private byte[] ComputePasswordEntry(string password, byte[] salts, int saltOffset, byte[] u, out byte[] encryptedFileKey)
        {
            byte[] passwordBytes = PasswordBytes(password);
            byte[] entry = new byte[48];
            Array.Copy(this.ComputePasswordHash(passwordBytes, salts, saltOffset, u), 0, entry, 0, 32);
            Array.Copy(salts, saltOffset, entry, 32, 16);

            using (Aes aes = Aes.Create())
            {
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.None;
                aes.Key = this.ComputePasswordHash(passwordBytes, salts, saltOffset + 8, u);
                aes.IV = new byte[16];
                encryptedFileKey = aes.CreateEncryptor().TransformFinalBlock(this.fileKey, 0, 32);
            }

            return entry;
        }

        /// <summary>
        /// Algorithm 2.B over the SHA-256 hash of the password, the 8 byte salt and the /U entry.
        /// </summary>
        private byte[] ComputePasswordHash(byte[] passwordBytes, byte[] salts, int saltOffset, byte[] u)
        {
            return this.ComputeStrongHash(passwordBytes, PasswordSha256(passwordBytes, salts, saltOffset, u), u);
        }

        /// <summary>
        /// The password as revision 6 takes it: prepared (SaslPrep.ShowTemplate), in UTF-8, at most 127 bytes.
        /// </summary>
        private static byte[] PasswordBytes(string password)
        {
            byte[] passwordBytes = Encoding.UTF8.GetBytes(SaslPrep.ShowTemplate(password ?? ""));
            if (passwordBytes.Length > 127)
            {
                Array.Resize(ref passwordBytes, 127);
            }

            return passwordBytes;
        }

        /// <summary>
        /// The SHA-256 hash of the password, the 8 byte salt at saltOffset and, when given, the 48 byte /U entry.
        /// </summary>
        private static byte[] PasswordSha256(byte[] passwordBytes, byte[] salts, int saltOffset, byte[] u)
        {
            byte[] input = new byte[passwordBytes.Length + 8 + (u != null ? 48 : 0)];
            Array.Copy(passwordBytes, 0, input, 0, passwordBytes.Length);
            Array.Copy(salts, saltOffset, input, passwordBytes.Length, 8);
            if (u != null)
            {
                Array.Copy(u, 0, input, passwordBytes.Length + 8, 48);
            }

            return new Sha256Digest().ComputeHash(input);
        }

        /// <summary>
        /// The encryption dictionary with the AES crypt filter: algorithm 4 revision 4 (AESV2) for
        /// 128 bit keys, algorithm 5 revision 6 (AESV3, with /UE /OE /Perms) for 256 bit keys.
        /// </summary>
        internal override PdfCosDictionaryContainer CreateEncryptionDictionary()
        {
            PdfCosDictionaryContainer encryptionDictionary = base.CreateEncryptionDictionary();
            bool revision6 = this.KeySize == 256;
            encryptionDictionary[PdfNames.V] = new PdfCosNumber(revision6 ? 5 : 4);
            encryptionDictionary[PdfNames.R] = new PdfCosNumber(revision6 ? 6 : 4);

            PdfCosDictionary cryptFilter = new PdfCosDictionary();
            cryptFilter["/CFM"] = new PdfCosName(revision6 ? "/AESV3" : "/AESV2");
            cryptFilter["/AuthEvent"] = new PdfCosName("/DocOpen");
            cryptFilter[PdfNames.Length] = new PdfCosNumber(this.KeySize / 8);
            PdfCosDictionary cryptFilters = new PdfCosDictionary();
            cryptFilters["/StdCF"] = cryptFilter;
            encryptionDictionary[PdfNames.CF] = cryptFilters;
            encryptionDictionary["/StmF"] = new PdfCosName("/StdCF");
            encryptionDictionary["/StrF"] = new PdfCosName("/StdCF");
            if (!this.EncryptMetadata)
            {
                encryptionDictionary["/EncryptMetadata"] = new PdfCosBoolean(false);
            }

            if (revision6)
            {
                encryptionDictionary["/UE"] = new PdfCosString(this.encryptedUserFileKey);
                encryptionDictionary["/OE"] = new PdfCosString(this.encryptedOwnerFileKey);
                encryptionDictionary[PdfNames.Perms] = new PdfCosString(this.encryptedPermissions);
            }

            return encryptionDictionary;
        }

        private byte[] GetKey(int objectNumber, int generationNumber)
        {
            return this.fileKey ?? this.GetObjectEncryptionKey(objectNumber, generationNumber, aesSalt);
        }

        internal override byte[] Encrypt(byte[] data, int objectNumber, int generationNumber)
        {
            if (data == null)
            {
                return data;
            }

            using (Aes aes = Aes.Create())
            {
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;
                aes.Key = this.GetKey(objectNumber, generationNumber);
                aes.GenerateIV();
                byte[] encrypted = aes.CreateEncryptor().TransformFinalBlock(data, 0, data.Length);
                byte[] result = new byte[16 + encrypted.Length];
                Array.Copy(aes.IV, 0, result, 0, 16);
                Array.Copy(encrypted, 0, result, 16, encrypted.Length);
                return result;
            }
        }

        internal override byte[] Decrypt(byte[] data, int objectNumber, int generationNumber)
        {
            // The first 16 bytes are the initialization vector.
            if (data == null || data.Length < 32)
            {
                return new byte[0];
            }

            using (Aes aes = Aes.Create())
            {
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;
                aes.Key = this.GetKey(objectNumber, generationNumber);
                byte[] iv = new byte[16];
                Array.Copy(data, 0, iv, 0, 16);
                aes.IV = iv;
                return aes.CreateDecryptor().TransformFinalBlock(data, 16, (data.Length - 16) & ~15);
            }
        }
    }
}
