/*
 * Turns one input string into seven casing styles on separate outputs. SolveInstance writes
 * lowercase, UPPERCASE and Title Case from the whole string with its separators kept. It then
 * splits the string into alphanumeric words and rebuilds camelCase, PascalCase, snake_case and
 * kebab-case from them, using Capitalize for the capitalised words.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Text.RegularExpressions;
using static Parakeet.ArabesquePattern;
using Grasshopper.Kernel;

namespace Parakeet
{
    /// <summary>
    /// Converts a text string into common naming conventions.
    /// </summary>
    public class CaseFormatter : GH_Component
    {
        public CaseFormatter()
          : base("Case Formatter", "CaseFmt",
                "Converts a string into multiple common text casing styles.",
                "Parakeet", "Util")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddTextParameter("Text", "T", "Input text to format", GH_ParamAccess.item);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddTextParameter("lowercase", "low", "all lowercase", GH_ParamAccess.item);
            pManager.AddTextParameter("UPPERCASE", "UP", "ALL UPPERCASE", GH_ParamAccess.item);
            pManager.AddTextParameter("Title Case", "Title", "First Letter Of Each Word Capitalized", GH_ParamAccess.item);
            pManager.AddTextParameter("camelCase", "camel", "firstWordLower, restCapitalized", GH_ParamAccess.item);
            pManager.AddTextParameter("PascalCase", "Pascal", "AllWordsCapitalized", GH_ParamAccess.item);
            pManager.AddTextParameter("snake_case", "snake", "words_joined_by_underscores", GH_ParamAccess.item);
            pManager.AddTextParameter("kebab-case", "kebab", "words-joined-by-hyphens", GH_ParamAccess.item);
        }

        /// <summary>
        /// When TimeChecking fails, an error is shown and no output is set. Missing, empty or
        /// whitespace-only text leaves the outputs unset without a message.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time time = new Time();
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, time.GetMessage());
                return;
            }

            string input = "";
            if (!DA.GetData(0, ref input)) return;
            if (string.IsNullOrWhiteSpace(input)) return;

            // Split input into words at any common separator or whitespace
            string[] words = Regex.Split(input.Trim(), @"[^A-Za-z0-9]+").Where(w => w.Length > 0).ToArray();

            // The first three outputs use the whole input and the current culture's casing rules.
            // The last four use the split words, where any character outside A–Z, a–z and 0–9,
            // accented letters included, separates words, so "hello_world-42 foo" gives hello,
            // world, 42 and foo.
            DA.SetData(0, input.ToLower());
            DA.SetData(1, input.ToUpper());
            // Lowercasing first matters because ToTitleCase leaves all-uppercase words as they
            // are; this way "NASA rocket" comes out as "Nasa Rocket".
            DA.SetData(2, System.Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(input.ToLower()));
            // Regex.Split yields an empty first element when the trimmed text begins with a
            // separator, e.g. "-foo bar" gives "", "foo", "bar"; such empty pieces are dropped.
            DA.SetData(3, words.Length > 0
                ? words[0].ToLower() + string.Concat(words.Skip(1).Select(w => Capitalize(w)))
                : "");
            // For the words above, camel is "helloWorld42Foo", Pascal is "HelloWorld42Foo", snake
            // is "hello_world_42_foo" and kebab is "hello-world-42-foo".
            DA.SetData(4, string.Concat(words.Select(w => Capitalize(w))));
            DA.SetData(5, string.Join("_", words.Select(w => w.ToLower())));
            DA.SetData(6, string.Join("-", words.Select(w => w.ToLower())));
        }

        /// <summary>
        /// Upper-cases the first character and lower-cases the rest, so "XMLParser" becomes
        /// "Xmlparser"; null or empty gives an empty string.
        /// </summary>
        private string Capitalize(string word)
        {
            if (string.IsNullOrEmpty(word)) return "";
            if (word.Length == 1) return word.ToUpper();
            return char.ToUpper(word[0]) + word.Substring(1).ToLower();
        }

        protected override Bitmap Icon => Properties.Resources.caseformatter24;
        public override Guid ComponentGuid => new Guid("D4F6CA13-5E9F-4A7B-0C3D-1F8A4B2E5C69");
    }
}
