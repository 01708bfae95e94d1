/*
 * Parses comma-separated "key:value" job strings into a job id, an initialization vector and
 * content, and decrypts AES-CBC data into strings or whole files. Each parse route splits the text
 * on commas and then on colons, and matches each item's leading segment against JobId, IV and
 * Content in that order. One route fills a dictionary, one fills this instance's public fields,
 * and one fills out parameters. The static pair derives its key from a pass phrase with PBKDF2,
 * while Decrypt and DecryptFileAsync take raw key bytes and a Base64 IV.
 */
namespace Core.Utilities
{
    using System.IO;
    using System.Security.Cryptography;
    using System.Text;
    using System.Threading.Tasks;
    using Diagnostics2;
    using System;
    using System.Collections.Generic;
    using System.Linq;

    public class Cryptographer
    {
        #region Properties

        /// <summary>
        /// These three fields hold the values last parsed by GetIVorContentValueAsync. Each call
        /// resets all three to empty first, so a key missing from the input ends up empty rather
        /// than keeping an earlier value.
        /// </summary>
        public string _jobId = string.Empty;
        public string IV = string.Empty;
        public string Content = string.Empty;

        #endregion Properties

        #region Methods

        /// <summary>
        /// Splits on commas before anything else, so "JobId:7,IV:abc,Content:xyz" becomes three
        /// items and a dictionary with those three keys; empty items from doubled commas are
        /// dropped.
        /// </summary>
        public async Task<Dictionary<string, string>> SplitStringToGetJobContent(string encryptedValue)
        {
            var splitArray =await splitStringValue(encryptedValue, ',');
            return  await GetIVorContentValue(splitArray);
        }

        /// <summary>
        /// Derives the key with PBKDF2 (Rfc2898DeriveBytes) from passPhrase and the ASCII salt;
        /// keySize is in bits, so 256 takes 32 bytes. initVector is ASCII-encoded and must give 16
        /// bytes, the AES block size, or CreateEncryptor throws. The result is the Base64 of the
        /// padded CBC ciphertext.
        /// </summary>
        public static string AesEncrypt(string plainText, string passPhrase, string saltValue, int passwordIterations, string initVector, int keySize)
        {
            var initVectorBytes = Encoding.ASCII.GetBytes(initVector);
            var saltValueBytes = Encoding.ASCII.GetBytes(saltValue);
            var plainTextBytes = Encoding.UTF8.GetBytes(plainText);
            var password = new Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations);
            var keyBytes = password.GetBytes(keySize / 8);
            var symmetricKey = new AesCryptoServiceProvider { Mode = CipherMode.CBC };
            var encryptor = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes);
            var memoryStream = new MemoryStream();
            var cryptoStream = new CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write);
            cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length);
            // FlushFinalBlock pads and writes the last block; calling ToArray before it would
            // return the ciphertext without that block.
            cryptoStream.FlushFinalBlock();
            var cipherTextBytes = memoryStream.ToArray();
            memoryStream.Close();
            cryptoStream.Close();
            return Convert.ToBase64String(cipherTextBytes);
        }

        /// <summary>
        /// Mirrors AesEncrypt: the same passPhrase, salt, iterations, initVector and keySize must
        /// be passed to rebuild the same key, and cipherText must be valid Base64 or
        /// FromBase64String throws.
        /// </summary>
        public static string AesDecrypt(string cipherText, string passPhrase, string saltValue, int passwordIterations, string initVector, int keySize)
        {
            var initVectorBytes = Encoding.ASCII.GetBytes(initVector);
            var saltValueBytes = Encoding.ASCII.GetBytes(saltValue);
            var cipherTextBytes = Convert.FromBase64String(cipherText);
            var password = new Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations);
            var keyBytes = password.GetBytes(keySize / 8);
            var symmetricKey = new AesCryptoServiceProvider { Mode = CipherMode.CBC };
            var decryptor = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes);
            var memoryStream = new MemoryStream(cipherTextBytes);
            var cryptoStream = new CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read);
            // PKCS7 padding adds at least one byte, so the plaintext is at most one byte shorter
            // than the ciphertext and fits this buffer; only the count bytes returned by Read are
            // decoded.
            var plainTextBytes = new byte[cipherTextBytes.Length - 1];
            var count = cryptoStream.Read(plainTextBytes, 0, plainTextBytes.Length);
            memoryStream.Close();
            cryptoStream.Close();

            return Encoding.UTF8.GetString(plainTextBytes, 0, count);
        }

        /// <summary>
        /// Wraps the synchronous Split in an already completed task. RemoveEmptyEntries means
        /// "a,,b" yields two items, and a string of only separators yields an empty array.
        /// </summary>
        private async Task<string[]> splitStringValue(string value, char splitChar)
        {
            return await Task.FromResult(value.Split(new[] { splitChar }, StringSplitOptions.RemoveEmptyEntries));
        }

        /// <summary>
        /// Synchronous twin of splitStringValue, used by the out-parameter overload of
        /// GetIVorContentValue.
        /// </summary>
        private string[] my_splitStringValue(string value, char splitChar)
        {
            return value.Split(new[] { splitChar }, StringSplitOptions.RemoveEmptyEntries);
        }

        /// <summary>
        /// Keys are matched with Contains on the text before the first colon, and JobId is tested
        /// before IV and Content. The value is the text after the last colon, so "IV:ab:cd" yields
        /// "cd". An item with no colon yields the item itself. A second item for the same key makes
        /// Dictionary.Add throw.
        /// </summary>
        public async Task<Dictionary<string,string>> GetIVorContentValue(string[] value)
        {
            var contentList = new Dictionary<string, string>();
            
            foreach (var item in value)
            {
                if (item.Split(':').First().Contains("JobId"))
                {
                    var jobId = await splitStringValue(item, ':');
                    contentList.Add("JobId", jobId.LastOrDefault());
                }
                else if (item.Split(':').First().Contains("IV"))
                {
                    var ivValue = await splitStringValue(item, ':');
                    contentList.Add("IV", ivValue.LastOrDefault());
                }
                else if (item.Split(':').First().Contains("Content"))
                {
                    var contentValue =await splitStringValue(item, ':');
                    contentList.Add("Content", contentValue.LastOrDefault());
                }
            }

            return contentList;
        }

        /// <summary>
        /// Unlike the dictionary overload, a repeated key overwrites the earlier value instead of
        /// throwing, and the match is made on the first non-empty colon segment.
        /// </summary>
        public async Task GetIVorContentValueAsync(string encryptedValue)
        {
            var splitArray = await splitStringValue(encryptedValue, ',');
            this._jobId = string.Empty;
            this.IV = string.Empty;
            this.Content = string.Empty;
            foreach (var item in splitArray)
            {
                var ivOrContent = await splitStringValue(item, ':');
                if ((ivOrContent.FirstOrDefault().Contains("JobId")))
                {
                    this._jobId = ivOrContent.LastOrDefault();
                }
                else if (ivOrContent.FirstOrDefault().Contains("IV"))
                {
                    this.IV = ivOrContent.LastOrDefault();
                }
                else if (ivOrContent.FirstOrDefault().Contains("Content"))
                {
                    this.Content = ivOrContent.LastOrDefault();
                }
            }
        }

        /// <summary>
        /// Returns true only when both IV and Content are non-blank; Key is filled when present but
        /// is not required. For items "JobId:7" and "IV:abc" it returns false, with Key set to "7"
        /// and Content left empty. Repeated keys overwrite earlier values.
        /// </summary>
        public bool GetIVorContentValue(IEnumerable<string> content, out string Key, out string IV, out string Content)
        {
            var retVal = false;
            IV = string.Empty;
            Content = string.Empty;
            Key = string.Empty;
            foreach (var item in content)
            {
                if (item.Split(':').First().Contains("JobId"))
                {
                    var jobIdValue = my_splitStringValue(item, ':');
                    Key = jobIdValue.LastOrDefault();
                }
                else if (item.Split(':').First().Contains("IV"))
                {
                    var ivValue = my_splitStringValue(item, ':');
                    IV = ivValue.LastOrDefault();
                }
                else if (item.Split(':').First().Contains("Content"))
                {
                    var contentValue = my_splitStringValue(item, ':');
                    Content = contentValue.LastOrDefault();
                }
            }

            if (!string.IsNullOrWhiteSpace(IV) && !string.IsNullOrWhiteSpace(Content))
            {
                retVal = true;
            }

            return retVal;
        }

        /// <summary>
        /// The IV and ciphertext arrive as Base64, and key is raw bytes that must be 16, 24 or 32
        /// bytes long. The decrypting stream removes PKCS7 padding, and StreamReader decodes the
        /// plaintext as UTF-8 unless a byte-order mark says otherwise.
        /// </summary>
        public async Task<string> Decrypt(byte[] key, string initVector, string encryptedText)
        {
            var decryptedText = string.Empty;
            var ivArray = Convert.FromBase64String(initVector);
            var encryptedValue = Convert.FromBase64String(encryptedText);

            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
            {
                aes.KeySize = 256;
                aes.Mode = CipherMode.CBC;
                aes.Key = key;
                aes.IV = ivArray;
                aes.Padding = PaddingMode.PKCS7;

                var decryptor = aes.CreateDecryptor(aes.Key, aes.IV);

                using (MemoryStream msDecrypt = new MemoryStream(encryptedValue))
                {
                    using (CryptoStream csDecrypt = new CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read))
                    {
                        using (StreamReader srDecrypt = new StreamReader(csDecrypt))
                        {
                            decryptedText =await srDecrypt.ReadToEndAsync();
                        }
                    }
                }

                return decryptedText;
            }
        }

        #endregion Methods

        /// <summary>
        /// Streams sourcePath through an AES-CBC decryptor into destinationPath, using the
        /// provider's default PKCS7 padding. The source is opened with FileShare.ReadWrite so that
        /// other writers do not block it. The destination is created or truncated before decryption
        /// starts, so a failure can leave it partly written. Any exception is logged and reported
        /// as false.
        /// </summary>
        public async Task<bool> DecryptFileAsync(string sourcePath, string destinationPath, string initVector, byte[] encryptionKey)
        {
            try
            {
                using (var myAes = new AesCryptoServiceProvider())
                {
                    myAes.Mode = CipherMode.CBC;
                    myAes.Key = encryptionKey;
                    myAes.IV = Convert.FromBase64String(initVector);
                    var decryptor = myAes.CreateDecryptor(myAes.Key, myAes.IV);
                    using (var sourceStream = File.Open(sourcePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    {
                        using (var destinationStream = File.Open(destinationPath, FileMode.Create, FileAccess.Write, FileShare.None))
                        {
                            using (var cryptoStream = new CryptoStream(destinationStream, decryptor, CryptoStreamMode.Write))
                            {
                                await sourceStream.CopyToAsync(cryptoStream);
                                await sourceStream.FlushAsync();
                                // Writes the last block and strips its padding; a wrong key or IV
                                // typically shows up here as a CryptographicException, which the
                                // catch below logs.
                                cryptoStream.FlushFinalBlock();
                            }
                        }
                    }

                    return true;
                }
            }
            catch (Exception e)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, nameof(Cryptographer), nameof(DecryptFileAsync), e.Message);
                return false;
            }
        }
    }
}
