/*
 * Tests for indexed name generation and for the number of format arguments that text resources
 * accept.
 */
using System.Collections.Generic;
using JaldaRel.Helpers;
using Xunit;

namespace JaldaRel.Tests
{
    public class HelperTests
    {
        [Fact]
        public void IndexedNamesAreDistinctFromTheNamesPresent()
        {
            var names = new List<string> { "Work", "work (1)" };
            Assert.Equal("Home", NameHelper.GetIndexedName("Home", names));
            // "work (1)" already takes index 1 even though its case differs, so Work becomes "Work
            // (2)". A name that is not yet present, like Home, is returned unchanged.
            Assert.Equal("Work (2)", NameHelper.GetIndexedName("Work", names));
        }

        [Fact]
        public void TextsTakeTheFormatArgumentsTheirCallersPass()
        {
            Assert.Contains("/backup", string.Format(Texts.Errors.DestFldNotAvail, "/backup"));
            Assert.Contains("7", string.Format(Texts.Errors.RetrievedID, "7"));
            Assert.Contains("Work", string.Format(Texts.SettingsEditorMainEditor.lblLoadedConfig, "Work"));
            // Stats1 is formatted with six arguments, and the fifth one must appear in the result.
            Assert.Contains("5", string.Format(Texts.Errors.Stats1, 1, 2, 3, 4, 5, 6));
        }
    }
}
