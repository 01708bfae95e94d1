/*
 * Checks SPItemNameValidator's name test on a plain name and one with a colon, and its URL length
 * test on an encoded and a lengthened URL.
 */
using Core.Utilities;
using Xunit;

namespace Tests.Core
{
    // The name rules every archive and restore path rests on.
    public class ItemNameRulesTests
    {
        [Fact]
        public void InvalidCharactersAreRefusedAndUrlLengthIsCountedDecoded()
        {
            Assert.True(SPItemNameValidator.IsValidName("Budget 2024.xlsx"));
            Assert.False(SPItemNameValidator.IsValidName("a:b"));

            var url = "http://localhost/sites/demo/" + new string('x', 360);
            // The 360 x's become 120 "%20" runs: the raw length is unchanged, but each run decodes
            // to one space, so the counted URL is 240 characters shorter.
            Assert.False(SPItemNameValidator.IsUrlLengthExceeded(url.Replace("xxx", "%20")));
            Assert.True(SPItemNameValidator.IsUrlLengthExceeded(url + new string('y', 20)));
        }
    }
}
