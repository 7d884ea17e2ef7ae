/*
 * Reads and writes INI-style files in two ways. Static wrappers call the Windows profile functions
 * in kernel32 for single keys. LoadFromFile and SaveToFile parse and rewrite a whole file through
 * an in-memory map of section names to key/value dictionaries. LoadFromFile must run before the
 * instance getters and setters, which otherwise have no map to work on. Surrounding quotes can
 * optionally be removed on read and added on write.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.IO;

namespace SolidworksPCBCommon.Helpers
{
    public class ConfigReaderHelper
    {
        [DllImport("kernel32", CharSet = CharSet.Unicode)]
        private static extern long WritePrivateProfileString(string Section, string Key, string Value, string FilePath);
        [DllImport("kernel32", CharSet = CharSet.Unicode)]
        private static extern int GetPrivateProfileString(string Section, string Key, string Default, StringBuilder RetVal, int Size, string FilePath);

        /// <summary>
        /// Stays null until LoadFromFile runs. Section names are compared case-sensitively by the
        /// default string comparer.
        /// </summary>
        private Dictionary<string, ConfigSection> _configData;

        public Dictionary<string, ConfigSection> ConfigData { get { return _configData; } }

        public static string ReadWinAPI(string path, string section, string key)
        {
            // The buffer holds 255 characters including the terminator, so longer values come back
            // cut off.
            StringBuilder temp = new StringBuilder(255);
            // The empty default makes a missing key or section read as "".
            GetPrivateProfileString(section, key, "", temp, 255, path);
            return temp.ToString();

        }

        public static long WriteWinAPI(string path, string section, string key, string value)
        {
            return WritePrivateProfileString(section, key, value, path);
        }

        public static bool KeyExistsWinAPI(string path, string section, string key)
        {
            // A key that is present but has an empty value is reported as absent.
            return ReadWinAPI(path, section, key).Length > 0;
        }

        public void LoadFromFile(string fileName)
        {
            // Each load replaces the whole map, so earlier sections and any SetProperty changes
            // are dropped.
            _configData = new Dictionary<string, ConfigSection>();
            // Read initialization file (which contain *key=value pairs)
            string[] lines = File.ReadAllLines(fileName);

            // Holds the section opened by the latest header line. The key lines that follow it are
            // stored in that section.
            ConfigSection field = null;
            foreach (string line in lines)
            {
                // Skip comment lines
                if (!line.StartsWith("#"))
                {
                    // New 'Section' found
                    if (line.StartsWith("["))
                    {
                        // Drops the first and last characters, so "[General]" gives "General".
                        var sectionName = line.Substring(1, line.Length - 2);

                        // A header that appears twice merges into the section already created
                        // rather than replacing it.
                        if (!_configData.TryGetValue(sectionName, out field))
                        {
                            field = new ConfigSection(sectionName);
                            _configData.Add(sectionName, field);
                        }
                    }
                    // Add new *key=value pair to section
                    else if (line.Contains("="))
                    {
                        // Splits at the first '=' only, so "Path=a=b" gives key "Path" and value
                        // "a=b". Nothing is trimmed, and a later duplicate key overwrites an
                        // earlier one.
                        string[] pair = line.Split(new[] { '=' }, 2);
                        SetProperty(field, pair[0], pair[1]);
                    }
                }
            }
        }

        public void SaveToFile(string fileName)
        {
            FileStream fileStream = null;
            // When the file exists, the StreamWriter opened on the path overwrites it from the
            // start.
            if (!File.Exists(fileName))
            {
                fileStream = File.Create(fileName);
            }
            StreamWriter writer = fileStream != null ? new StreamWriter(fileStream) : new StreamWriter(fileName);
            // Writes only section headers and key=value pairs, so comment lines from the loaded
            // file are not written back.
            foreach (var section in _configData.Values.ToArray())
            {
                writer.WriteLine(String.Format("[{0}]", section.SectionName));
                foreach (var property in section.SectionProperties)
                {
                    writer.WriteLine(String.Format("{0}={1}", property.Key, property.Value));
                }
            }
            writer.Close();
        }



        public string GetProperty(string sectionName, string propertyName, bool stripQuotes = false)
        {
            // Indexing throws KeyNotFoundException when the section or the property is missing.
            return GetProperty(_configData[sectionName], propertyName, stripQuotes);
        }

        public string GetProperty(ConfigSection section, string propertyName, bool stripQuotes = false)
        {
            var val = section.SectionProperties[propertyName];
            // Quotes are removed only when both ends have one, e.g. "\"abc\"" becomes abc.
            if (stripQuotes && val.StartsWith("\"") && val.EndsWith("\""))
            {
                val = val.Substring(1, val.Length - 2);
            }
            return val;
        }

        public void SetProperty(string sectionName, string propertyName, string propertyValue, bool setQuotes = false)
        {
            SetProperty(_configData[sectionName], propertyName, propertyValue, setQuotes);
        }

        public void SetProperty(ConfigSection section, string propertyName, string propertyValue, bool setQuotes = false)
        {
            // Wraps the value, e.g. abc becomes "abc". An existing key is overwritten.
            if (setQuotes) propertyValue = '\"' + propertyValue + '\"';
            section.SectionProperties[propertyName] = propertyValue;
        }
    }

    public class ConfigSection
    {
        public string SectionName;
        public Dictionary<string, string> SectionProperties = new Dictionary<string, string>();
        public ConfigSection(string sectionName)
        {
            this.SectionName = sectionName;
        }
    }
}
