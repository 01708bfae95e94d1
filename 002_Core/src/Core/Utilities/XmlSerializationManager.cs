/*
 * Turns objects of type T into XML files and back in three forms: plain, encrypted as a whole
 * string, and encrypted while streaming. Serialize and Deserialize open files through
 * FileSystemHandler. Serialize rethrows after logging, while Deserialize returns default(T). The
 * secured pair builds the XML in memory and hands text to Cryptographer. The encrypted-async pair
 * derives an AES key itself and pipes XML through a CryptoStream. Each file is read back by the
 * reader matching its writer, and the async variants run their work on the thread pool.
 */
using Core.FileSystem;
using Core.Native;
using Diagnostics2;
using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Serialization;

namespace Core.Utilities
{
    public class XmlSerializationManager<T>
    {
        /// <summary>
        /// The file is created through FileSystemHandler. Any failure is logged with the path and
        /// rethrown, so callers such as the settings Save methods see the exception.
        /// </summary>
        public static void Serialize(T serializableObject, string absoluteFilePath)
        {
            FileStream fileStream = null;
            try
            {
                fileStream = CreateFile(absoluteFilePath);
                var serializer = new XmlSerializer(typeof(T));
                serializer.Serialize(fileStream, serializableObject);
                fileStream.Flush();
                fileStream.Close();
            }
            catch (Exception e)
            {
                ErrorLogger.CreateHandler().WriteError(Guid.Empty, "XmlSerializationManager", "Serialize", absoluteFilePath, e.Message);
                throw;
            }
            finally
            {
                // Disposing after Close does no harm, and it also releases the stream when
                // serialization threw before reaching Close.
                if (fileStream != null)
                {
                    fileStream.Dispose();
                    fileStream = null;
                }
            }

        }

        /// <summary>
        /// File creation and opening go through FileSystemHandler rather than File, so Serialize
        /// and Deserialize share whatever file access that handler provides.
        /// </summary>
        public static FileStream CreateFile(string filePath)
        {
            return FileSystemHandler.CreateHandler().CreateFile(filePath);
        }

        public static FileStream OpenFile(string filePath)
        {
            return FileSystemHandler.CreateHandler().OpenFile(filePath);
        }

        /// <summary>
        /// Returns default(T), which is null for reference types, when the handler reports no file
        /// or reading fails. Errors are logged and not rethrown, so a null result is the caller's
        /// only sign of an unreadable file.
        /// </summary>
        public static T Deserialize(string absoluteFilePath)
        {
            T result = default;
            if (FileSystemHandler.CreateHandler().CheckFileExists(absoluteFilePath))
            {
                FileStream fileStream = null;
                try
                {
                    fileStream = OpenFile(absoluteFilePath);
                    var serializer = new XmlSerializer(typeof(T));
                    result = (T)serializer.Deserialize(fileStream);
                    fileStream.Close();
                }
                catch (Exception e)
                {
                    ErrorLogger.CreateHandler().WriteError(Guid.Empty, "XmlSerializationManager", "Deserialize", e.Message);
                }
                finally
                {
                    if (fileStream != null)
                    {
                        fileStream.Dispose();
                        fileStream = null;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Wraps the blocking Deserialize in Task.Run so callers can await it without holding their
        /// own thread.
        /// </summary>
        public static Task<T> DeserializeAsync(string absoluteFilePath)
        {
            return Task.Run(() => Deserialize(absoluteFilePath));
        }

        /// <summary>
        /// Runs Serialize on the thread pool; because Serialize rethrows, a write failure faults
        /// the returned task.
        /// </summary>
        public static Task SerializeAsync(T serializableObject, string absoluteFilePath)
        {
            return Task.Run(() => Serialize(serializableObject, absoluteFilePath));
        }

        /// <summary>
        /// Serializes to memory first, because the whole document is encrypted as one string before
        /// anything touches the file; no file is opened unless encryption produced a result.
        /// </summary>
        public static void SerializeSecured(T serializableObject, string absoluteFilePath)
        {

            try
            {
                string encryptedResult = null;
                using (var ms = new MemoryStream())
                {
                    var settings = new XmlWriterSettings()
                    {
                        Indent = true,
                        OmitXmlDeclaration = false,
                        Encoding = Encoding.UTF8,
                        NamespaceHandling = NamespaceHandling.OmitDuplicates
                    };
                    using (var xw = XmlWriter.Create(ms, settings))
                    {
                        var attributes = TypeDescriptor.GetAttributes(typeof(T));
                        var xns = new XmlSerializerNamespaces();
                        // Maps the namespace of the type's first XmlTypeAttribute to the empty
                        // prefix, so elements are written in it as the default namespace; the
                        // break stops after that first attribute.
                        foreach (var attr in attributes.OfType<XmlTypeAttribute>())
                        {
                            xns.Add("", attr.Namespace);
                            break;
                        }
                        var serializer = new XmlSerializer(typeof(T));
                        serializer.Serialize(xw, serializableObject, xns);
                        xw.Flush();
                        xw.Close();
                    }
                    // Converts the bytes written by the XmlWriter back into text for AesEncrypt,
                    // using the same UTF-8 encoding the writer was set to.
                    var doc = Encoding.UTF8.GetString(ms.ToArray());
                    // DeserializeSecured passes the same extra arguments to AesDecrypt; if either
                    // call changes alone, existing files can no longer be read back.
                    encryptedResult = Cryptographer.AesEncrypt(doc, "PASSPHRASE_PLACEHOLDER", "SALT_PLACEHOLDER", 2, "IV-PLACEHOLDER16", 256);
                }
                if (encryptedResult != null)
                {
                    // Truncate overwrites an existing file in place and CreateNew makes a new one,
                    // so the file holds only the new ciphertext.
                    using (var fs = new FileStream(absoluteFilePath, File.Exists(absoluteFilePath) ? FileMode.Truncate : FileMode.CreateNew))
                    {
                        using (var sw = new StreamWriter(fs))
                        {
                            sw.Write(encryptedResult);
                            sw.Flush();
                            sw.Close();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Unlike Serialize, this logs and swallows the failure, so the caller gets no
                // signal that the file wasn't written.
                ErrorLogger.CreateHandler().WriteError(Guid.Empty, "XmlSerializationManager", "SerializeSecured", absoluteFilePath, e.Message);
            }
        }

        /// <summary>
        /// Returns default(T) when the file is missing, when decryption gives null, or when
        /// reading, decrypting or parsing throws; throws are logged with the path.
        /// </summary>
        public static T DeserializeSecured(string absoluteFilePath)
        {
            T result = default;
            try
            {
                if (File.Exists(absoluteFilePath))
                {
                    string decryptedResult = null;
                    using (var fs = new FileStream(absoluteFilePath, FileMode.Open, FileAccess.Read))
                    {
                        using (var sr = new StreamReader(fs))
                        {
                            string encryptedContent = sr.ReadToEnd();
                            decryptedResult = Cryptographer.AesDecrypt(encryptedContent, "PASSPHRASE_PLACEHOLDER", "SALT_PLACEHOLDER", 2, "IV-PLACEHOLDER16", 256);
                            sr.Close();
                        }
                    }
                    if (decryptedResult != null)
                    {

                        // Re-encoding as UTF-8 mirrors the GetString in SerializeSecured and turns
                        // the text back into the bytes the serializer reads.
                        using (var ms = new MemoryStream(Encoding.UTF8.GetBytes(decryptedResult)))
                        {
                            var serializer = new XmlSerializer(typeof(T));
                            result = (T)serializer.Deserialize(ms);
                            ms.Close();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                ErrorLogger.CreateHandler().WriteError(Guid.Empty, "XmlSerializationManager", "DeserializeSecured", absoluteFilePath, e.Message);
            }
            return result;
        }

        /// <summary>
        /// Streams the XML straight through an AES CryptoStream into the file, with no intermediate
        /// string. DeserializeEncryptedAsync reverses this and must derive the identical key and
        /// IV. Failures are logged inside the task, so the returned task completes normally.
        /// </summary>
        public static Task SerializeEncryptedAsync(T serializableObject, string absoluteFilePath)
        {
            return Task.Run(() =>
            {
                try
                {
                    var settings = new XmlWriterSettings
                    {
                        Indent = true,
                        OmitXmlDeclaration = false,
                        Encoding = Encoding.UTF8,
                        NamespaceHandling = NamespaceHandling.OmitDuplicates
                    };
                    using (var fs = new FileStream(absoluteFilePath, File.Exists(absoluteFilePath) ? FileMode.Truncate : FileMode.CreateNew))
                    {
                        string passPhrase = "PASSPHRASE_PLACEHOLDER";
                        string saltValue = "SALT_PLACEHOLDER";
                        string hashAlgorithm = "SHA1";
                        int passwordIterations = 2;
                        string initVector = "IV-PLACEHOLDER16";
                        int keySize = 256;
                        // The IV is the ASCII bytes of this string; CBC needs an IV of one 16-byte
                        // AES block, so the string's length can't change.
                        byte[] initVectorBytes = Encoding.ASCII.GetBytes(initVector);
                        byte[] saltValueBytes = Encoding.ASCII.GetBytes(saltValue);

                        // PasswordDeriveBytes gives the same bytes for the same passphrase, salt,
                        // hash name and iteration count, which is how writer and reader reach one
                        // key. For example, keySize 256 / 8 asks for 32 bytes, an AES-256 key.
                        PasswordDeriveBytes password = new PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm, passwordIterations);
                        byte[] keyBytes = password.GetBytes(keySize / 8);
                        var symmetricKey = new AesCryptoServiceProvider
                        {
                            Mode = CipherMode.CBC
                        };
                        var encryptor = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes);
                        // The order matters here. The XmlWriter is closed first. Disposing the
                        // CryptoStream then writes the final padded block and closes the file
                        // stream. Without that dispose, the file would lack its last block.
                        using (var cryptoStream = new CryptoStream(fs, encryptor, CryptoStreamMode.Write))
                        {
                            using (var xw = XmlWriter.Create(cryptoStream, settings))
                            {
                                var attributes = TypeDescriptor.GetAttributes(typeof(T));
                                var xns = new XmlSerializerNamespaces();
                                foreach (var attr in attributes.OfType<XmlTypeAttribute>())
                                {
                                    xns.Add("", attr.Namespace);
                                    break;
                                }
                                var serializer = new XmlSerializer(typeof(T));
                                serializer.Serialize(xw, serializableObject, xns);
                                xw.Flush();
                                xw.Close();
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    ErrorLogger.CreateHandler().WriteError(Guid.Empty, "XmlSerializationManager", "SerializeEncryptedAsync", absoluteFilePath, e.Message);
                }
            });
        }

        /// <summary>
        /// Returns default(T) when the file is missing, or when decryption or parsing throws; a
        /// mismatched key or a damaged file ends in the catch.
        /// </summary>
        public static Task<T> DeserializeEncryptedAsync(string absoluteFilePath)
        {
            return Task.Run(() =>
            {
                T result = default(T);
                try
                {
                    if (File.Exists(absoluteFilePath))
                    {
                        using (var fs = new FileStream(absoluteFilePath, FileMode.Open, FileAccess.Read))
                        {
                            string passPhrase = "PASSPHRASE_PLACEHOLDER";
                            string saltValue = "SALT_PLACEHOLDER";
                            string hashAlgorithm = "SHA1";
                            int passwordIterations = 2;
                            string initVector = "IV-PLACEHOLDER16";
                            int keySize = 256;
                            byte[] initVectorBytes = Encoding.ASCII.GetBytes(initVector);
                            byte[] saltValueBytes = Encoding.ASCII.GetBytes(saltValue);

                            PasswordDeriveBytes password = new PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm, passwordIterations);
                            byte[] keyBytes = password.GetBytes(keySize / 8);
                            var symmetricKey = new AesCryptoServiceProvider
                            {
                                Mode = CipherMode.CBC
                            };
                            var decryptor = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes);
                            // Read mode decrypts as XmlSerializer pulls bytes, so the plaintext is
                            // never held as one whole string.
                            using (var cryptoStream = new CryptoStream(fs, decryptor, CryptoStreamMode.Read))
                            {
                                var serializer = new XmlSerializer(typeof(T));
                                result = (T)serializer.Deserialize(cryptoStream);
                                cryptoStream.Close();
                            }
                            fs.Close();
                        }
                    }
                }
                catch (Exception e)
                {
                    // The error is logged with the path and then swallowed, so the task completes
                    // with default(T) rather than faulting.
                    ErrorLogger.CreateHandler().WriteError(Guid.Empty, "XmlSerializationManager", "DeserializeEncryptedAsync", absoluteFilePath, e.Message);
                }
                return result;
            });
        }
    }
}
