using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Linq;

namespace SolmeTro
{
    /// <summary>
    /// The framework's configuration: every xml/Properties*.xml and xml/Messages*.xml under the root folder
    /// (env FenraTraRootDir, else the folder of CalroTec.dll). Shared by the utilities and the application objects.
    /// </summary>
    public static class XPlmConfiguration
    {
        public const string RootDirVariable = "FenraTraRootDir";
        private static readonly object sync = new object();
        private static Dictionary<string, string> properties;
        private static Dictionary<string, string> messages;

        /// <summary>The folder of CalroTec.dll (the install folder bin/); its original folder where the assembly runs from a shadow copy.</summary>
        public static string InstallDir
        {
            get
            {
                var a = typeof(XPlmConfiguration).Assembly;
                try { return Path.GetDirectoryName(new Uri(a.CodeBase).LocalPath); }
                catch (Exception) { return Path.GetDirectoryName(a.Location); }
            }
        }

        /// <summary>The root folder: FenraTraRootDir when set, else the install folder.</summary>
        public static string RootDir
        {
            get
            {
                string env = Environment.GetEnvironmentVariable(RootDirVariable);
                return string.IsNullOrEmpty(env) ? InstallDir : env;
            }
        }

        /// <summary>The framework's xml folder.</summary>
        public static string XmlDir => Path.Combine(RootDir, "xml");

        /// <summary>Reads (again) every Properties*.xml and Messages*.xml; Properties.xml and Messages.xml first, later files win.</summary>
        public static void Read()
        {
            var props = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            var msgs = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (string file in Files("Properties"))
                foreach (XElement e in XDocument.Load(file).Root.Elements())
                {
                    string name = e.Name.LocalName == "Property" || e.Name.LocalName == "Field" ? (string)e.Attribute("Name") : e.Name.LocalName;
                    if (name != null) props[name] = FieldValue(e);
                }
            foreach (string file in Files("Messages"))
                foreach (XElement e in XDocument.Load(file).Root.Elements())
                {
                    string id = (string)e.Attribute("Id") ?? (string)e.Attribute("Name");
                    if (id != null) msgs[id] = e.Value;
                }
            lock (sync)
            {
                properties = props;
                messages = msgs;
            }
        }

        private static IEnumerable<string> Files(string kind)
        {
            if (!Directory.Exists(XmlDir)) return Enumerable.Empty<string>();
            return Directory.GetFiles(XmlDir, kind + "*.xml")
                .OrderBy(f => string.Equals(Path.GetFileName(f), kind + ".xml", StringComparison.OrdinalIgnoreCase) ? 0 : 1)
                .ThenBy(f => Path.GetFileName(f), StringComparer.OrdinalIgnoreCase);
        }

        private static void EnsureRead()
        {
            if (properties == null) Read();
        }

        /// <summary>The property's value, or null when it is absent.</summary>
        public static string GetProperty(string name)
        {
            EnsureRead();
            return name != null && properties.TryGetValue(name, out string v) ? v : null;
        }

        /// <summary>The message text, or null when the id is absent.</summary>
        public static string GetMessage(string id)
        {
            EnsureRead();
            return id != null && messages.TryGetValue(id, out string v) ? v : null;
        }

        /// <summary>An element's text; decrypted when it carries x3nc="true".</summary>
        internal static string FieldValue(XElement e) =>
            string.Equals((string)e.Attribute("x3nc"), "true", StringComparison.OrdinalIgnoreCase) ? Decrypt(e.Value) : e.Value;

        // The suite's value cipher: AES-256-CBC, key from a fixed suite phrase, random IV in front, base64.
        private static byte[] Key => SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("FenraTra suite value key"));

        public static string Encrypt(string plain)
        {
            using (Aes aes = Aes.Create())
            {
                aes.Key = Key;
                aes.GenerateIV();
                byte[] data = Encoding.UTF8.GetBytes(plain ?? "");
                using (ICryptoTransform t = aes.CreateEncryptor())
                {
                    byte[] cipher = t.TransformFinalBlock(data, 0, data.Length);
                    return Convert.ToBase64String(aes.IV.Concat(cipher).ToArray());
                }
            }
        }

        public static string Decrypt(string encrypted)
        {
            byte[] all = Convert.FromBase64String(encrypted.Trim());
            using (Aes aes = Aes.Create())
            {
                aes.Key = Key;
                aes.IV = all.Take(16).ToArray();
                using (ICryptoTransform t = aes.CreateDecryptor())
                    return Encoding.UTF8.GetString(t.TransformFinalBlock(all, 16, all.Length - 16));
            }
        }
    }
}
