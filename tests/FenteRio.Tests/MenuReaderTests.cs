/*
 * Calls the add-in's internal menu reader through reflection on Env.Menu, written to a temporary
 * file that each test deletes after reading. One test checks the buttons of one language and the
 * engine name the reader returns through its third argument. The other checks the ribbon tree of
 * one language and environment.
 */
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using Xunit;

namespace FenteRio.Tests
{
    /// <summary>The menu XML reading (005's XaddinReader, an internal class, called by reflection).</summary>
    public class MenuReaderTests
    {
        /// <summary>
        /// true allows a non-public constructor. Each call creates a new reader, so GetMethod and
        /// Invoke run on different instances.
        /// </summary>
        private static object Reader() => System.Activator.CreateInstance(typeof(CXPlmAddin).Assembly.GetType("FenteRio.XaddinReader"), true);

        private static string MenuFile()
        {
            string f = Path.GetTempFileName();
            File.WriteAllText(f, Env.Menu);
            return f;
        }

        [Fact]
        public void ButtonsOfTheLanguageAndTheEngineNameAreRead()
        {
            string f = MenuFile();
            // args[2] starts empty. After Invoke it holds the engine name, because reflection
            // copies ref and out results back into the array.
            object[] args = { f, "EN", "" };
            var buttons = (Dictionary<string, Dictionary<string, string>>)Reader().GetType().GetMethod("XmlButtonReaderAddin").Invoke(Reader(), args);
            File.Delete(f);
            Assert.Equal("FenteRio.Tests.TestEngine", args[2]);
            Assert.Equal(new[] { "main", "plain", "more", "first", "second" }, buttons.Keys);
            Assert.Equal("preMacro", buttons["main"]["precallback"]);
            Assert.Equal("second", buttons["more"]["current"]);
        }

        [Fact]
        public void RibbonOfTheLanguageAndEnvironmentIsRead()
        {
            string f = MenuFile();
            // The language is given in lower case here and in upper case above, and both find the
            // en section.
            var ribbon = (Dictionary<string, Dictionary<string, List<Dictionary<string, object>>>>)Reader().GetType().GetMethod("XmlRibbonReaderAddin")
                .Invoke(Reader(), new object[] { f, "en", "Drawing" });
            File.Delete(f);
            Assert.Equal(new[] { "Test" }, ribbon.Keys);
            List<Dictionary<string, object>> rows = ribbon["Test"]["P1"];
            Assert.Equal(2, rows.Count);
            Assert.Equal(new[] { "main", "plain" }, rows[0].Keys);
            // A split button's children are stored in its row under "RibbonSplitButtonChildren"
            // plus its name, with the split button itself as the first key.
            var split = (Dictionary<string, Dictionary<string, string>>)rows[1]["RibbonSplitButtonChildrenmore"];
            Assert.Equal(new[] { "more", "first", "second" }, split.Keys);
        }
    }
}
