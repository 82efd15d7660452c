using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using JaldaRel.Texts;
using Xunit;

namespace Ost2.Tests
{
    public class TextsTests
    {
        /// <summary>
        /// Every "TextsClass.Key" that the sources outside 005 read resolves to a text that formats.
        /// </summary>
        [Fact]
        public void EveryTextTheCodeReadsResolves()
        {
            var classes = typeof(LogTexts).Assembly.GetTypes()
                .Where(t => t.GetProperty("ResourceManager", BindingFlags.Public | BindingFlags.Static) != null)
                .ToDictionary(t => t.Name);
            string root = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(root, "Ost2.sln")))
            {
                root = Path.GetDirectoryName(root);
            }
            var pattern = new Regex(@"\b(" + string.Join("|", classes.Keys) + @")\.(\w+)");
            var reads = Directory.GetFiles(root, "*.*", SearchOption.AllDirectories)
                .Where(f => (f.EndsWith(".vb") || f.EndsWith(".cs")) && !f.Contains("005_JaldaRelTexts")
                            && !f.Contains(Path.DirectorySeparatorChar + "tests" + Path.DirectorySeparatorChar)
                            && !f.Contains(Path.DirectorySeparatorChar + "obj" + Path.DirectorySeparatorChar))
                .SelectMany(f => pattern.Matches(File.ReadAllText(f)).Cast<Match>())
                .Select(m => m.Groups[1].Value + "." + m.Groups[2].Value)
                .Distinct().ToList();
            Assert.Contains("LogTexts.Errors_SettingsErr2", reads);

            foreach (string read in reads)
            {
                string[] parts = read.Split('.');
                var text = (string)classes[parts[0]].GetProperty(parts[1], BindingFlags.Public | BindingFlags.Static).GetValue(null);
                Assert.False(string.IsNullOrWhiteSpace(text), read);
                string.Format(text, new object[10]);
            }
        }
    }
}
