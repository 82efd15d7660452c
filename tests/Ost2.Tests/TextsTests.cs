/*
 * Checks, by reflection, every public static string property of every resource class in the texts
 * assembly.
 */
using System.Linq;
using System.Reflection;
using JaldaRel.Texts;
using Xunit;

namespace Ost2.Tests
{
    public class TextsTests
    {
        /// <summary>
        /// Every public text of every texts class resolves to a non-empty text that formats.
        /// </summary>
        [Fact]
        public void EveryTextResolves()
        {
            var classes = typeof(LogTexts).Assembly.GetTypes()
                .Where(t => t.GetProperty("ResourceManager", BindingFlags.Public | BindingFlags.Static) != null)
                .ToList();
            // This is the expected count of resource classes; adding or removing one means
            // changing this number.
            Assert.Equal(9, classes.Count);

            foreach (var property in classes.SelectMany(t => t.GetProperties(BindingFlags.Public | BindingFlags.Static))
                         .Where(p => p.PropertyType == typeof(string)))
            {
                var text = (string)property.GetValue(null);
                string name = property.DeclaringType.Name + "." + property.Name;
                Assert.False(string.IsNullOrWhiteSpace(text), name);
                // With ten null arguments, a placeholder index above nine or a malformed brace
                // throws a FormatException.
                string.Format(text, new object[10]);
            }
        }
    }
}
