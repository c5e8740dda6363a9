/*
 * Handles the password side of standard PDF encryption. It stores user and owner passwords and a
 * permission bit set, and for revisions 2–4 it uses MD5 and RC4 to derive the document key and the
 * O and U entries. It checks a supplied password against the file's U and O entries, using SHA-256
 * and an iterated AES and SHA hash for 256-bit keys. On reading, JoinSymbol calls ListConnection
 * to validate the encryption dictionary and build an RC4 or AES subclass, then tries the password
 * as user password (ProcessStub) and then as owner password (AllocateMenuItem). On writing,
 * PrepareEncryption computes the keys and CreateEncryptionDictionary emits them. The RC4 routines
 * share one state array, so every encryption must be preceded by its own SetupRC4.
 */
using System;
using System.Linq;
using System.Text;

using System.IO;

using Mivoza.Pdf;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Exceptions;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Core.Security
{
    /// <summary>
    /// Abstract base: ListConnection instantiates PdfRc4SecurityHandler or PdfAesSecurityHandler,
    /// and the protected key derivation and RC4 members are available to them.
    /// </summary>
    public abstract class PdfStandardSecurityHandler : PdfSecurityHandler
    {

        /// <summary>
        /// Used by the constructor and by the EncryptMetadata setter when it raises a 40-bit size.
        /// </summary>
        private const int _defaultKeySize = 128;

        /// <summary>
        /// The BIT names count from 1, so BIT3 is 4 (1 &lt;&lt; 2) and BIT12 is 2048 (1 &lt;&lt;
        /// 11).
        /// </summary>
        private const long BIT3 = 4L;
        private const long BIT4 = 8L;
        private const long BIT5 = 16L;
        private const long BIT6 = 32L;
        private const long BIT9 = 256L;
        private const long BIT10 = 512L;
        private const long BIT11 = 1024L;
        private const long BIT12 = 2048L;

        private bool _encryptMetadata;
        private String _userPwd;
        private String _ownerPwd;
        private int _keySizeBits;
        private int _mode;
        private bool _disableDataProcessing;
        private long _permitionFlags;
        private byte[] _algorithmKey;
        private int _hash_iter;
        /// <summary>
        /// Replaced with a fresh instance by EditSelection and AllocateMenuItem, so
        /// GetObjectEncryptionKey works only after one of those has run.
        /// </summary>
        internal Md5Digest KeyHasher;
        /// <summary>
        /// Encoded user password; the UserPassword setter fills it, and AllocateMenuItem overwrites
        /// it with the 32 bytes recovered from the O entry.
        /// </summary>
        private byte[] _computedUserPassword;
        /// <summary>
        /// Fixed 32-byte table used to pad short passwords and, for U, as the data that gets
        /// encrypted.
        /// </summary>
        private byte[] _passwordPadding = new byte[] { 0x28, 0xBF, 0x4E, 0x5E, 0x4E, 0x75, 0x8A, 0x41, 0x64, 0x00, 0x4E, 0x56, 0xFF, 0xFA, 0x01, 0x08, 0x2E, 0x2E, 0x00, 0xB6, 0xD0, 0x68, 0x3E, 0x80, 0x2F, 0x0C, 0xA9, 0xFE, 0x64, 0x53, 0x69, 0x7A };

        /// <summary>
        /// Each EncryptRC4 call keeps permuting this array, so a fresh SetupRC4 is needed before
        /// every independent encryption.
        /// </summary>
        protected byte[] stateRC4 = new byte[256];
        /// <summary>
        /// The 32-byte O and U values; CreateEncryptionDictionary writes both, and the password
        /// checks compare against the file's copies.
        /// </summary>
        protected byte[] ownerKey = new byte[32];
        private byte[] _paddedOwnerPassword = new byte[32];
        protected byte[] userKey = new byte[32];
        private byte[] _paddedUserPassword = new byte[32];

        public PdfStandardSecurityHandler()
        {
            // 4294967292 is 2^32 − 4: every bit from 3 to 32 is set and bits 1–2 are clear, so
            // every Enable getter starts out true.
            _permitionFlags = 4294967292L;
            _userPwd = null;
            _ownerPwd = null;
            _keySizeBits = _defaultKeySize;
            _encryptMetadata = true;
        }

        /// <summary>
        /// Gets if the document metadata will be encrypted.
        /// </summary>
        public bool EncryptMetadata
        {
            get { return _encryptMetadata; }
            // Only switching it on while the size is 40 changes KeySize; false leaves the size
            // alone and makes ComputeEncryptionKey append four 0xFF bytes.
            set
            {
                _encryptMetadata = value;
                if (_encryptMetadata && _keySizeBits == 40) //revision 4 require at least 128 bit key size
                {
                    _keySizeBits = _defaultKeySize;
                }
            }
        }
        /// <summary>
        /// Gets or sets user password.
        /// </summary>
        public string UserPassword
        {
            get { return _userPwd; }
            set
            {
                _userPwd = value;
                // The encoded bytes are cached here so PadPasswords can use them; null clears the
                // cache, and the password is then padded entirely from the table.
                _computedUserPassword = _userPwd == null ? null : PdfDocEncoding.Instance.GetBytes(_userPwd);
            }
        }
        /// <summary>
        /// Gets or sets owner password.
        /// </summary>
        public string OwnerPassword
        {
            get { return _ownerPwd; }
            set { _ownerPwd = value; }
        }
        public virtual int KeySize
        {
            get { return _keySizeBits; }
            set { _keySizeBits = value; }
        }

        /// <summary>
        /// Gets or sets if document print is enabled.
        /// </summary>
        public bool EnablePrint
        {
            // Example: with the default flags 4294967292, 4294967292 & 4 equals 4, so printing
            // reads as enabled until the setter clears the bit.
            get { return (_permitionFlags & BIT3) == BIT3; }
            set
            {
                if (value)
                {
                    _permitionFlags |= BIT3;
                }
                else
                {
                    _permitionFlags &= ~BIT3;
                }
            }
        }
        /// <summary>
        /// Gets or sets if high quality document print is enabled.
        /// </summary>
        public bool HighQualityPrint
        {
            get { return (_permitionFlags & BIT12) == BIT12; }
            set
            {
                if (value)
                {
                    _permitionFlags |= BIT12;
                }
                else
                {
                    _permitionFlags &= ~BIT12;
                }
            }
        }
        /// <summary>
        /// Gets or sets if document modify is enabled.
        /// </summary>
        public bool EnableDocumentChange
        {
            get { return (_permitionFlags & BIT4) == BIT4; }
            set
            {
                if (value)
                {
                    _permitionFlags |= BIT4;
                }
                else
                {
                    _permitionFlags &= ~BIT4;
                }
            }
        }
        /// <summary>
        /// Gets or sets if document annotations and fields modify is enabled.
        /// </summary>
        public bool EnableAnnotationsAndFieldsEdit
        {
            get { return (_permitionFlags & BIT6) == BIT6; }
            set
            {
                if (value)
                {
                    _permitionFlags |= BIT6;
                }
                else
                {
                    _permitionFlags &= ~BIT6;
                }
            }
        }
        /// <summary>
        /// Gets or sets if document form fill is enabled.
        /// </summary>
        public bool EnableFormsFill
        {
            get { return (_permitionFlags & BIT9) == BIT9; }
            set
            {
                if (value)
                {
                    _permitionFlags |= BIT9;
                }
                else
                {
                    _permitionFlags &= ~BIT9;
                }
            }
        }
        /// <summary>
        /// Gets or sets if document assemble is enabled.
        /// </summary>
        public bool EnableDocumentAssembly
        {
            get { return (_permitionFlags & BIT11) == BIT11; }
            set
            {
                if (value)
                {
                    _permitionFlags |= BIT11;
                }
                else
                {
                    _permitionFlags &= ~BIT11;
                }
            }
        }
        /// <summary>
        /// Gets or sets if content extraction is enabled.
        /// </summary>
        public bool EnableContentExtraction
        {
            get { return (_permitionFlags & BIT5) == BIT5; }
            set
            {
                if (value)
                {
                    _permitionFlags |= BIT5;
                }
                else
                {
                    _permitionFlags &= ~BIT5;
                }
            }
        }
        /// <summary>
        /// Gets or sets if content extraction for accessibility is enabled.
        /// </summary>
        public bool EnableContentExtractionForAccessibility
        {
            get { return (_permitionFlags & BIT10) == BIT10; }
            set
            {
                if (value)
                {
                    _permitionFlags |= BIT10;
                }
                else
                {
                    _permitionFlags &= ~BIT10;
                }
            }
        }
        /// <summary>
        /// Holds the /R revision from ListConnection; mode 3 forces the revision-3 computations
        /// even at 40 bits, and mode 6 adds ComputeStrongHash to the 256-bit checks.
        /// </summary>
        internal int OrderCommand
        {
            get { return _mode; }
            set { _mode = value; }
        }
        internal bool DisableConfig
        {
            get { return _disableDataProcessing; }
            set { _disableDataProcessing = value; }
        }
        /// <summary>
        /// Raw /P flags; only the low 32 bits enter the key, and CreateEncryptionDictionary casts
        /// them to int.
        /// </summary>
        internal long ListImage
        {
            get { return _permitionFlags; }
            set { _permitionFlags = value; }
        }

        internal override void PrepareEncryption()
        {
            // A null owner entry makes ComputeOwnerKey build O from the passwords instead of
            // copying it from a file.
            EditSelection(null);
        }

        /// <summary>
        /// Order matters: ComputeEncryptionKey hashes ownerKey, and ComputeUserKey encrypts with
        /// _algorithmKey, so each step needs the previous one's result.
        /// </summary>
        internal virtual void EditSelection(byte[] ownerEntry)
        {
            KeyHasher = new Md5Digest();

            PadPasswords();
            ComputeOwnerKey(ownerEntry);
            ComputeEncryptionKey();
            ComputeUserKey();

            // _hash_iter is the per-object key length used by GetObjectEncryptionKey: the file key
            // length plus 5, capped at 16 (5 + 5 = 10 for 40-bit keys, 16 for 128-bit keys).
            if (_keySizeBits == 128)
            {
                _hash_iter = 16;
            }
            else
            {
                _hash_iter = 10;
            }
        }

        /// <summary>
        /// Each padded buffer holds the password bytes first, and the rest of the 32 bytes come
        /// from the start of the padding table; passwords longer than 32 bytes are cut to 32.
        /// </summary>
        private void PadPasswords()
        {
            if (_computedUserPassword == null)
            {
                Array.Copy(_passwordPadding, 0, _paddedUserPassword, 0, 32);
            }
            else
            {
                Array.Copy(_computedUserPassword, 0, _paddedUserPassword, 0, Math.Min(_computedUserPassword.Length, 32));
                if (_computedUserPassword.Length < 32)
                {
                    Array.Copy(_passwordPadding, 0, _paddedUserPassword, _userPwd.Length, 32 - _computedUserPassword.Length);
                }
            }

            byte[] computedOwnerPassword = _ownerPwd == null ? null : PdfDocEncoding.Instance.GetBytes(_ownerPwd);

            // An owner password that is null or empty is replaced wholly by the padding table.
            if (computedOwnerPassword == null || computedOwnerPassword.Length == 0)
            {
                Array.Copy(_passwordPadding, 0, _paddedOwnerPassword, 0, 32);
            }
            else
            {
                Array.Copy(computedOwnerPassword, 0, _paddedOwnerPassword, 0, Math.Min(computedOwnerPassword.Length, 32));
                if (_ownerPwd.Length < 32)
                {
                    Array.Copy(_passwordPadding, 0, _paddedOwnerPassword, _ownerPwd.Length, 32 - _ownerPwd.Length);
                }
            }
        }

        private void ComputeEncryptionKey()
        {
            // 16 bytes for a 128-bit size; any other size, including 40, gets 5 bytes.
            _algorithmKey = new byte[_keySizeBits == 128 ? 16 : 5];

            MemoryStream mkeyStream = new MemoryStream();
            mkeyStream.Write(_paddedUserPassword, 0, _paddedUserPassword.Length);
            mkeyStream.Write(ownerKey, 0, ownerKey.Length);
            long lP = this.ListImage;
            // The low four bytes of P in little-endian order; for P = −4 they are FC FF FF FF.
            byte[] pBytes = new byte[] { (byte)lP, (byte)(lP >> 8), (byte)(lP >> 16), (byte)(lP >> 24) };
            mkeyStream.Write(pBytes, 0, 4);

            if (documentID != null)
            {
                mkeyStream.Write(documentID, 0, documentID.Length);
            }

            if (!_encryptMetadata)
            {
                mkeyStream.WriteByte(0xFF); mkeyStream.WriteByte(0xFF);
                mkeyStream.WriteByte(0xFF); mkeyStream.WriteByte(0xFF);
            }

            byte[] mkey = KeyHasher.ComputeHash(mkeyStream.ToArray());

            Array.Copy(mkey, 0, _algorithmKey, 0, _algorithmKey.Length);
            
            //revision 3 and higher, extra 50 calculations
            if (_keySizeBits == 128 || _mode == 3)
            {
                // Revision 3 and later rehash only the truncated key bytes, so each of the 50
                // rounds hashes 16 bytes and keeps 16.
                for (int x = 0; x < 50; x++)
                {
                    Array.Copy(KeyHasher.ComputeHash(_algorithmKey), 0, _algorithmKey, 0, _algorithmKey.Length);
                    KeyHasher.Reset();
                }
            }
        }

        /// <summary>
        /// With an entry from a file, the 32 bytes are copied as they are; otherwise O is built by
        /// RC4-encrypting the padded user password under a key hashed from the padded owner
        /// password.
        /// </summary>
        private void ComputeOwnerKey(byte[] ownerEntry)
        {
            if (ownerEntry == null)
            {
                byte[] oSrc = KeyHasher.ComputeHash(_paddedOwnerPassword);

                if (_keySizeBits == 128 || _mode == 3)
                {
                    for (int x = 0; x < 50; x++)
                    {
                        oSrc = KeyHasher.ComputeHash(oSrc);
                    }
                }

                byte[] oKey = new byte[_keySizeBits == 128 ? 16 : 5];
                Array.Copy(oSrc, 0, oKey, 0, oKey.Length);

                SetupRC4(oKey, 0, oKey.Length);
                EncryptRC4(_paddedUserPassword, 0, ownerKey.Length, ownerKey);
                
                //revision 3 and higher, extra 19 calculations
                if (_keySizeBits == 128 || _mode == 3)
                {
                    // Each pass XORs the original hash bytes oSrc with the pass number, not the
                    // previous key, and AllocateMenuItem reverses the passes by running x from 19
                    // down to 0.
                    for (int x = 1; x <= 19; x++)
                    {
                        for (int i = 0; i < oKey.Length; i++)
                        {
                            oKey[i] = (byte)(oSrc[i] ^ x);
                        }

                        SetupRC4(oKey, 0, oKey.Length);
                        EncryptRC4(ownerKey, 0, ownerKey.Length, ownerKey);
                    }
                }
            }
            else
            {
                Array.Copy(ownerEntry, 0, ownerKey, 0, ownerKey.Length);
            }
         }

        /// <summary>
        /// Revision 3 encrypts an MD5 of the padding table plus document ID; revision 2 encrypts
        /// the padding table itself, and all 32 of its bytes are then significant.
        /// </summary>
        private void ComputeUserKey()
        {
            if (_keySizeBits == 128 || _mode == 3)
            {
                //set up revision 3 or higher calculations.

                MemoryStream ukeyStream = new MemoryStream();

                ukeyStream.Write(_passwordPadding, 0, _passwordPadding.Length);
                if (documentID != null)
                {
                    ukeyStream.Write(documentID, 0, documentID.Length);
                }
                byte[] ukeySrc = KeyHasher.ComputeHash(ukeyStream.ToArray());

                // Only the first 16 bytes are encrypted for revision 3, and ProcessStub compares
                // only those 16.
                Array.Copy(ukeySrc, 0, userKey, 0, 16);

                //revision 3: 20 runs of RC4
                SetupRC4(_algorithmKey, 0, _algorithmKey.Length);
                EncryptRC4(userKey, 0, userKey.Length, userKey);

                // Passes 1–19 reuse ukeySrc as a key buffer, and only its first
                // _algorithmKey.Length bytes are rewritten and passed to SetupRC4.
                for (int x = 1; x < 20; x++)
                {
                    for (int i = 0; i < _algorithmKey.Length; i++)
                    {
                        ukeySrc[i] = (byte)(_algorithmKey[i] ^ x);
                    }

                    SetupRC4(ukeySrc, 0, _algorithmKey.Length);
                    EncryptRC4(userKey, 0, 16, userKey);
                }

                //set remaining 16 bytes to random.

                Random random = new Random();

                for (int i = 16; i < 32; i++)
                {
                    userKey[i] = (byte)random.Next(256);
                }
            }
            else
            {
                //set up revision 2 calculations.

                SetupRC4(_algorithmKey, 0, _algorithmKey.Length);
                EncryptRC4(_passwordPadding, 0, _passwordPadding.Length, userKey);
            }
        }

        /// <summary>
        /// Per-object key: MD5 of the file key, the low 3 bytes of the object number and the low 2
        /// bytes of the generation, each little-endian, plus an optional salt. For example, object
        /// 0x012345 gives 45 23 01.
        /// </summary>
        protected byte[] GetObjectEncryptionKey(int objectID, int generationNumber, byte[] salt)
        {
            byte[] numInfo = new byte[5];

            numInfo[0] = (byte)(objectID);
            numInfo[1] = (byte)(objectID >> 8);
            numInfo[2] = (byte)(objectID >> 16);
            numInfo[3] = (byte)(generationNumber);
            numInfo[4] = (byte)(generationNumber >> 8);

            MemoryStream keyPreStream = new MemoryStream();

            keyPreStream.Write(_algorithmKey, 0, _algorithmKey.Length);
            keyPreStream.Write(numInfo, 0, numInfo.Length);

            if (salt != null)
            {
                keyPreStream.Write(salt, 0, salt.Length);
            }

            byte[] keySrc = KeyHasher.ComputeHash(keyPreStream.ToArray());

            byte[] encryptionKey = new byte[_hash_iter];

            // Keeps the first _hash_iter bytes of the 16-byte MD5 result, so it needs
            // EditSelection to have set _hash_iter.
            Array.Copy(keySrc, 0, encryptionKey, 0, _hash_iter);

            return encryptionKey;
        }

        /// <summary>
        /// RC4 key schedule; n1 cycles through the key bytes from offset, wrapping at length, so a
        /// 5-byte key is reused about 51 times over the 256 steps.
        /// </summary>
        protected void SetupRC4(byte[] key, int offset, int length)
        {
            int n1 = 0;
            int n2 = 0;

            for (int i = 0; i < 256; i++)
            {
                stateRC4[i] = (byte)i;
            }

            {
                for (int i = 0; i < 256; i++)
                {
                    n2 = ((key[n1 + offset] + stateRC4[i] + n2) % 256);

                    byte b = stateRC4[i];
                    stateRC4[i] = stateRC4[n2];
                    stateRC4[n2] = b;

                    n1 = (n1 + 1) % length;
                }
            }
        }

        /// <summary>
        /// The output is written from index 0 no matter the offset, and x and y restart at 0 on
        /// every call, so the same array can be both input and output, as the callers use it.
        /// </summary>
        protected void EncryptRC4(byte[] dataIn, int offset, int length, byte[] dataOut)
        {
            length = length + offset;

            int x = 0, y = 0, i = offset;

            byte swapByte;

            while (i < length)
            {
                x = (x + 1) % 256;
                y = ((stateRC4[x]) + y) % 256;

                swapByte = stateRC4[x];
                stateRC4[x] = stateRC4[y];
                stateRC4[y] = swapByte;

                dataOut[i - offset] = (byte)(dataIn[i] ^ stateRC4[(stateRC4[x] + stateRC4[y]) % 256]);

                i++;
            }
        }

        /// <summary>
        /// User-password check. For 256-bit keys, the SHA-256 of the prepared password and U's
        /// validation salt is compared with U's first 32 bytes; otherwise U is recomputed and
        /// compared.
        /// </summary>
        internal bool ProcessStub(byte[] userEntry, byte[] ownerEntry)
        {
            bool passmatch = true;

            if (_keySizeBits == 256)
            {
                //revision 6 encryption
                byte[] validationSalt = new byte[8];
                byte[] keySalt = new byte[8];

                // U bytes 32–39 are the validation salt and 40–47 the key salt, so U must hold at
                // least 48 bytes, which ListConnection checks.
                Array.Copy(userEntry, 32, validationSalt, 0, 8);
                Array.Copy(userEntry, 40, keySalt, 0, 8);

                string pwd = _userPwd ?? "";

                string validationPwd = SaslPrep.ShowTemplate(pwd);
                byte[] validationPwdBytes = Encoding.UTF8.GetBytes(validationPwd);
                // Password bytes are capped at 127; a 200-byte UTF-8 password uses only its first
                // 127 bytes, both in this hash and in the truncated copy below.
                int validationPWByteCount = (validationPwdBytes.Length > 127 ? 127 : (int)validationPwdBytes.Length);
                byte[] validationptrIN = new byte[validationPWByteCount + 8];

                Array.Copy(validationPwdBytes, 0, validationptrIN, 0, validationPWByteCount);
                Array.Copy(validationSalt, 0, validationptrIN, validationPWByteCount, 8);

                Sha256Digest md5_sha = new Sha256Digest();
                byte[] validationHash = md5_sha.ComputeHash(validationptrIN);
                if (_mode == 6) //encryption revision 6
                {
                    if (validationPWByteCount < validationPwdBytes.Length)
                    {
                        byte[] inputpwdBytesTruncated = new byte[validationPWByteCount];
                        System.Buffer.BlockCopy(validationPwdBytes, 0, inputpwdBytesTruncated, 0, validationPWByteCount);
                        validationPwdBytes = inputpwdBytesTruncated;
                    }

                    // For revision 6 the single SHA-256 becomes the starting k of the iterated
                    // hash, with no U bytes since this is the user check.
                    validationHash = ComputeStrongHash(validationPwdBytes, validationHash, null);//computing the hash value defined on 7.5.2
                }

                for (int m = 0; m < 32; m++)
                {
                    if (userEntry[m] != validationHash[m])
                    {
                        passmatch = false;
                        break;
                    }
                }
            }
            else //encryption revision 2 - 4
            {
                // Recomputes every key with the file's O copied into ownerKey, so userKey is
                // derived from the current password and the file's own O.
                EditSelection(ownerEntry);

                // 16 bytes for revision 3 and 128-bit keys, where the rest of U is filler; all 32
                // for revision 2.
                int len = (_keySizeBits == 128 || _mode == 3) ? 16 : 32;

                for (int i = 0; i < len; i++)
                {
                    if (userEntry[i] != userKey[i])
                    {
                        passmatch = false;
                        break;
                    }
                }
            }

            return passmatch;
        }


        /// <summary>
        /// Owner-password check. For 256-bit keys it mirrors ProcessStub with O's salts and also
        /// hashes 48 bytes of U. For older revisions it decrypts O with the owner password and then
        /// rechecks U with the result as the user password.
        /// </summary>
        internal bool AllocateMenuItem(byte[] userEntry, byte[] ownerEntry)
        {
            if (_keySizeBits == 256)
            {
                //revision 6 encryption
                byte[] validationSalt = new byte[8];
                byte[] keySalt = new byte[8];

                System.Array.Copy(ownerEntry, 32, validationSalt, 0, 8);
                System.Array.Copy(ownerEntry, 40, keySalt, 0, 8);

                string pwd = _ownerPwd ?? "";

                string validationPwd = SaslPrep.ShowTemplate(pwd);
                byte[] validationPwdBytes = Encoding.UTF8.GetBytes(validationPwd);
                int validationPWByteCount = (validationPwdBytes.Length > 127 ? 127 : (int)validationPwdBytes.Length);
                byte[] validationInput = new byte[validationPWByteCount + 8 + 48];

                System.Array.Copy(validationPwdBytes, 0, validationInput, 0, validationPWByteCount);
                System.Array.Copy(validationSalt, 0, validationInput, validationPWByteCount, 8);
                // The owner hash covers password, salt and the first 48 bytes of U, in that order,
                // which is why the buffer is sized count + 8 + 48.
                System.Array.Copy(userEntry, 0, validationInput, validationPWByteCount + 8, 48);

                Sha256Digest md5_sha = new Sha256Digest();
                byte[] validationHash = md5_sha.ComputeHash(validationInput);
                if (_mode == 6) //encryption revision 6
                {
                    // Only the first 48 bytes of U take part in the strong hash, matching the
                    // single SHA-256 input above.
                    if (userEntry.Length > 48)
                    {
                        byte[] inputUTokenBytesTruncated = new byte[48];
                        System.Buffer.BlockCopy(userEntry, 0, inputUTokenBytesTruncated, 0, 48);
                        userEntry = inputUTokenBytesTruncated;
                    }

                    if (validationPWByteCount < validationPwdBytes.Length)
                    {
                        byte[] inputpwdBytesTruncated = new byte[validationPWByteCount];
                        System.Buffer.BlockCopy(validationPwdBytes, 0, inputpwdBytesTruncated, 0, validationPWByteCount);
                        validationPwdBytes = inputpwdBytesTruncated;
                    }
                    //processing of the validation bytes from the input parameters           
                    validationHash = ComputeStrongHash(validationPwdBytes, validationHash, userEntry);
                }

                bool passmatch = true;

                for (int m = 0; m < 32; m++)
                {
                    if (ownerEntry[m] != validationHash[m])
                    {
                        passmatch = false; break;
                    }
                }
                return passmatch;
            }

            //revision 2,3,4 encryption
            //calculating key value differs on different revision.
            KeyHasher = new Md5Digest();
            PadPasswords();
            byte[] oKeySrc = KeyHasher.ComputeHash(_paddedOwnerPassword);
            if (_keySizeBits == 128 || _mode == 3)
            {
                for (int x = 0; x < 50; x++)
                {
                    oKeySrc = KeyHasher.ComputeHash(oKeySrc);
                }
            }

            byte[] oKey = new byte[_keySizeBits == 128 ? 16 : 5];
            Array.Copy(oKeySrc, 0, oKey, 0, oKey.Length);

            byte[] cdigest = new byte[32];

            // Revision 2 needs one RC4 pass, since RC4 decryption is the same XOR as encryption.
            if (_keySizeBits == 40 && _mode != 3)
            {
                //revision 2
                SetupRC4(oKey, 0, oKey.Length);
                EncryptRC4(ownerEntry, 0, cdigest.Length, cdigest);
            }
            else
            {
                //revision 3 or higher - 20 runs of RC4
                Array.Copy(ownerEntry, 0, cdigest, 0, cdigest.Length);

                for (int x = 19; x >= 0; x--)
                {
                    for (int i = 0; i < oKey.Length; i++)
                    {
                        oKey[i] = (byte)(oKeySrc[i] ^ x);
                    }

                    SetupRC4(oKey, 0, oKey.Length);
                    EncryptRC4(cdigest, 0, cdigest.Length, cdigest);
                }
            }

            // The recovered 32 bytes stand in for the user password, so PadPasswords copies them
            // whole and ProcessStub tests them against U.
            _computedUserPassword = cdigest;
            return ProcessStub(userEntry, ownerEntry);
        }
        /// <summary>
        /// Iterated hash: each round repeats password + k + u 64 times, encrypts that with AES
        /// using the first 32 bytes of k as key and IV, and hashes the ciphertext with one of three
        /// digests.
        /// </summary>
        protected byte[] ComputeStrongHash(byte[] password, byte[] k, byte[] u)
        {
            MessageDigest[] hasher = new MessageDigest[3];
            hasher[0] = new Sha256Digest();
            hasher[1] = new Sha512Digest(384);
            hasher[2] = new Sha512Digest(512);

            byte[] k1 = new byte[65536];
            byte[] aesKey = new byte[16];
            byte[] aesInitializationVector = new byte[16];
            int k1Elements = 0;
            int k1Offset = 1;
            byte[] results = new byte[65536];

            // At least 64 rounds run; after that, rounds continue while the last ciphertext byte
            // exceeds round − 32. For example, last byte 40 continues at round 64 and stops at
            // round 72.
            for (int i = 0; i < 64 || i - 32 < results[k1Offset - 1]; i++)
            {
                k1Elements = 0;
                for (int j = 0; j < 64; j++)
                {
                    // Because the block is repeated 64 times, its total length is always a
                    // multiple of 16, so the AES loop below covers it in whole blocks.
                    Buffer.BlockCopy(password, 0, k1, k1Elements, password.Length);
                    k1Elements += password.Length;
                    Buffer.BlockCopy(k, 0, k1, k1Elements, k.Length);
                    k1Elements += k.Length;
                    if (u != null)
                    {
                        Buffer.BlockCopy(u, 0, k1, k1Elements, u.Length);
                        k1Elements += u.Length;
                    }
                }
                k1Offset = k1Elements;
                Buffer.BlockCopy(k, 0, aesKey, 0, 16);
                Buffer.BlockCopy(k, 16, aesInitializationVector, 0, 16);
                AesBlockCipher cipher = new AesBlockCipher();
                cipher.Init(true, aesInitializationVector, aesKey);
                for (k1Elements = 0; k1Elements < k1Offset; k1Elements += 16)
                {
                    cipher.ProcessBlock(k1, k1Elements, results, k1Elements);
                }

                int mod3 = 0;
                // Summing the first 16 ciphertext bytes mod 3 equals the 128-bit value mod 3,
                // since 256 ≡ 1 mod 3; bytes 5, 7, then zeros give (2 + 1) mod 3 = 0, picking
                // hasher[0].
                for (int r = 0; r < 16; r++)
                {
                    mod3 %= 3;
                    mod3 += (results[r]) % 3;
                    mod3 %= 3;
                }

                // The new k can be 32, 48 or 64 bytes long depending on the digest, which changes
                // the block length of the next round.
                k = hasher[mod3].ComputeHash(results, 0, k1Offset);
            }
            // Callers compare exactly 32 bytes, so longer results are cut to their first 32.
            if (k.Length > 32)
            {
                byte[] resultsTruncated = new byte[32];
                Buffer.BlockCopy(k, 0, resultsTruncated, 0, 32);
                k = resultsTruncated;
            }

            return k;
        }


        internal override byte[] Encrypt(byte[] data, int objectNumber, int generationNumber)
        {
            return data;
        }

        internal override byte[] Decrypt(byte[] data, int objectNumber, int generationNumber)
        {
            return data;
        }

        /// <summary>
        /// Describes the RC4 keys built by EditSelection; the values are only meaningful after
        /// PrepareEncryption.
        /// </summary>
        internal override PdfCosDictionaryContainer CreateEncryptionDictionary()
        {
            PdfCosDictionaryContainer encryptionDictionary = new PdfCosDictionaryContainer();
            encryptionDictionary[PdfNames.Filter] = PdfNames.Standard;
            encryptionDictionary[PdfNames.Length] = new PdfCosNumber(_keySizeBits);
            encryptionDictionary[PdfNames.O] = new PdfCosString(ownerKey);
            encryptionDictionary[PdfNames.U] = new PdfCosString(userKey);
            // The cast keeps the low 32 bits, so the default 4294967292 is written as −4.
            encryptionDictionary[PdfNames.P] = new PdfCosNumber((int)this.ListImage);

            //algorithm and revision of the keys above: revision 2 for 40-bit keys, revision 3 for
            //128-bit keys (the AES handler writes revisions 4 and 6).
            encryptionDictionary[PdfNames.V] = new PdfCosNumber(_keySizeBits == 40 ? 1 : 2);
            encryptionDictionary[PdfNames.R] = new PdfCosNumber(_keySizeBits == 40 && _mode != 3 ? 2 : 3);

            return encryptionDictionary;
        }

        /// <summary>
        /// A missing dictionary yields a handler without encryption; otherwise the password is
        /// tried as user password first and, only if that fails, as owner password.
        /// </summary>
        internal static PdfSecurityHandler JoinSymbol(PdfCosDictionaryContainer encryptionDictionary, byte[] documentId, string password)
        {
            if (encryptionDictionary == null)
            {
                return new PdfNoSecurityHandler();
            }

            byte[] U, O, UE, OE, Perms;

            PdfStandardSecurityHandler securityHandler = ListConnection(encryptionDictionary, documentId, password, out U, out O, out UE, out OE, out Perms);

            bool passmatch = securityHandler.ProcessStub(U, O);//decrypt U key to see if document user password was entered
            if (!passmatch)
            {
                bool ownerPassmatch = securityHandler.AllocateMenuItem(U, O);//decrypt O key to see if document owner password was entered
                if (!ownerPassmatch)
                {
                    throw new PdfInvalidPasswordException("Can not decrypt pdf file. Invalid password.");
                }
            }
            // The 256-bit path hands off to the AES handler with passmatch, so it knows whether
            // the user or the owner password matched.
            if ((int)securityHandler.KeySize == 256)
            {
                (securityHandler as PdfAesSecurityHandler).DisableDrive(passmatch, U, UE, O, OE, Perms);
            }
            return securityHandler;
        }
        /// <summary>
        /// Validates the dictionary, builds the matching subclass, and loads flags, revision,
        /// password and document ID into it; the same password is set as both user and owner
        /// password.
        /// </summary>
        internal static PdfStandardSecurityHandler ListConnection(PdfCosDictionaryContainer encryptionDictionary, byte[] documentId, string password, out byte[] U, out byte[] O, out byte[] UE, out byte[] OE, out byte[] Perms)
        {
            string filterName = encryptionDictionary.GetKeyValueAsString("/Filter", "");

            if (filterName != "/Standard")
            {
                throw new PdfEncryptionException("Unknown encryption filter.");
            }

            int algType = encryptionDictionary.GetKeyValueAsInteger("/V", -1);

            // Only the listed V/R pairs are accepted; absent entries read as −1 and fail this
            // check.
            int revision = encryptionDictionary.GetKeyValueAsInteger("/R", -1);

            //bad algorithm:revision pair - exception.
            if (!((algType == 1 && revision == 2) || (algType == 1 && revision == 3)
               || (algType == 2 && revision == 3) || (algType == 2 && revision == 2)
               || (algType == 5 && revision == 5) || (algType == 5 && revision == 6)
               || (algType == 4 && revision == 4)))
            {
                throw new PdfEncryptionException("Unknown encryption algorithm.");
            }

            long permitionFlags = (long)encryptionDictionary.GetKeyValueAsNumber("/P", -1);

            int keySizeBits = encryptionDictionary.GetKeyValueAsInteger("/Length", -1);

            //O and U keys are mandatory.
            U = encryptionDictionary.GetKeyValueAsBytes("/U", null);
            if (U == null)
            {
                throw new PdfEncryptionException("/U key is mising.");
            }

            O = encryptionDictionary.GetKeyValueAsBytes("/O", null);
            if (O == null)
            {
                throw new PdfEncryptionException("/O key is missing.");
            }

            UE = encryptionDictionary.GetKeyValueAsBytes("/UE", null);
            OE = encryptionDictionary.GetKeyValueAsBytes("/OE", null);

            Perms = encryptionDictionary.GetKeyValueAsBytes("/Perms", null);

            PdfStandardSecurityHandler securityHandler = null;

            // For V4 and V5, the crypt filter named by /StmF inside /CF decides the handler: AESV2
            // or AESV3 selects AES, while any other CFM selects RC4.
            if ((algType == 4 && revision == 4) || (algType == 5 && revision == 6) || (algType == 5 && revision == 5))
            {
                //get standard security filter name.
                string stmFName = encryptionDictionary.GetKeyValueAsString("/StmF", "");

                PdfCosDictionary CFDictionary = encryptionDictionary[PdfNames.CF] as PdfCosDictionary;

                if (CFDictionary != null)
                {
                    PdfCosDictionary stdCFDictionary = CFDictionary[stmFName] as PdfCosDictionary;

                    if (stdCFDictionary != null)
                    {
                        string cfm = stdCFDictionary.GetKeyValueAsString("/CFM", "");

                        if (cfm == "/AESV2" || cfm == "/AESV3")
                        {
                            securityHandler = new PdfAesSecurityHandler();

                            if (revision == 6)
                            {
                                (securityHandler as PdfAesSecurityHandler).UseEnhancedPasswordValidation = true;
                            }
                        }
                        else
                        {
                            securityHandler = new PdfRc4SecurityHandler();
                        }
                    }
                }

                // A missing /CF or filter entry leaves no handler, which is reported as an unknown
                // algorithm.
                if (securityHandler == null)
                {
                    throw new PdfEncryptionException("Unknown encryption algorithm.");
                }

                //get EncryptMetadata value. Default is true
                securityHandler.EncryptMetadata = encryptionDictionary.GetKeyValueAsBool("/EncryptMetadata", true);
            }
            else
            {
                securityHandler = new PdfRc4SecurityHandler();
            }

            securityHandler.ListImage = permitionFlags;
            securityHandler.OrderCommand = revision;
            securityHandler.UserPassword = password;
            securityHandler.OwnerPassword = password;
            securityHandler.DocumentId = documentId;

            // V1 implies a 40-bit key whatever /Length says; other versions take /Length, which
            // may be −1 if absent.
            if (algType == 1)
            {
                //always 40-bit
                securityHandler.KeySize = 40;
            }
            else
            {
                securityHandler.KeySize = keySizeBits;
            }

            if (securityHandler.KeySize == 256 && !(securityHandler is PdfAesSecurityHandler))
            {
                throw new PdfEncryptionException("Unknown encryption algorithm.");
            }

            // 256-bit entries need 48 bytes for the salts read in ProcessStub and
            // AllocateMenuItem; older revisions compare and copy 32.
            int entryLength = securityHandler.KeySize == 256 ? 48 : 32;
            if (U.Length < entryLength || O.Length < entryLength)
            {
                throw new PdfEncryptionException("Invalid /U or /O key length.");
            }

            return securityHandler;
        }
    }
}
