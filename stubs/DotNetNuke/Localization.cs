// Stands in for the DotNetNuke platform's DotNetNuke.Services.Localization.Localization (string look-up only).
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace DotNetNuke.Services.Localization
{
    public class Localization
    {
        /// <summary>
        /// Reads the value of data element <paramref name="key"/> (or key + ".Text") from the .resx file at
        /// <paramref name="resourceFile"/> ("~/" means the application's folder); Nothing when not found.
        /// </summary>
        public static string GetString(string key, string resourceFile)
        {
            if (string.IsNullOrEmpty(key) || string.IsNullOrEmpty(resourceFile)) return null;
            string path = resourceFile.StartsWith("~/")
                ? Path.Combine(AppDomain.CurrentDomain.BaseDirectory, resourceFile.Substring(2))
                : resourceFile;
            if (!File.Exists(path)) return null;
            var data = XDocument.Load(path).Root.Elements("data").ToList();
            foreach (string name in new[] { key, key + ".Text" })
            {
                var found = data.FirstOrDefault(d => (string)d.Attribute("name") == name);
                if (found != null) return (string)found.Element("value") ?? "";
            }
            return null;
        }
    }
}
