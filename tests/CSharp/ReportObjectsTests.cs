/*
 * Tests how the row parsers split report expression text into parts: link text into range,
 * account-set, account-type and code terms with signs, calculation text into tokens, and total
 * text into tokens. Each link term can then test an account code with IsMatch.
 */
using System.Linq;
using Sage.ReportObjects;
using Xunit;

namespace Tests
{
    public class ReportObjectsTests
    {
        [Fact]
        public void LinkTextSplitsIntoTermsThatMatchAccounts()
        {
            // Three terms: a range, a set with a minus sign in front, and a plain code after a
            // plus sign.
            var parts = new RowLINK("(100?0 TO 19999)-SET(CASH)+(4000)").Parts;

            Assert.Equal(3, parts.Count);
            var range = Assert.IsType<RangeLink>(parts[0]);
            Assert.Equal("100?0", range.RangeFrom);
            Assert.Equal("19999", range.RangeTo);
            Assert.False(range.NegSign);
            // The test expects codes with a hyphen part, such as "15000-01" and "1-5000", to fall
            // inside the range, while "20000" and "1000" fall outside it.
            Assert.True(range.IsMatch("15000-01"));
            Assert.True(range.IsMatch("1-5000"));
            Assert.False(range.IsMatch("20000"));
            Assert.False(range.IsMatch("1000"));

            var set = Assert.IsType<AccountSetLink>(parts[1]);
            Assert.Equal("CASH", set.AccountSetName);
            Assert.True(set.NegSign);

            var code = Assert.IsType<FullOrPartLink>(parts[2]);
            Assert.Equal("4000", code.PartOrFullLinkText);
            Assert.False(code.NegSign);
            // A code term matches a longer code that begins with it, so "4000-100" matches; the
            // shorter "400" does not.
            Assert.True(code.IsMatch("4000-100"));
            Assert.False(code.IsMatch("400"));

            // Every letter counts as two digits, so codes keep their order across letters.
            Assert.True(new RowLINK("(J000 TO K999)").Parts.Single().IsMatch("J500"));
            Assert.True(new RowLINK("(A000 TO Z999)").Parts.Single().IsMatch("B100"));
            // Ranges work with mixed letters and digits: "STOCK3" lies between STOCK1 and STOCK5,
            // while "STOCK7" is past the upper bound.
            var stock = Assert.IsType<RangeLink>(new RowLINK("(STOCK1 TO STOCK5)").Parts.Single());
            Assert.True(stock.IsMatch("STOCK3"));
            Assert.False(stock.IsMatch("STOCK7"));
        }

        [Fact]
        public void LinkTermsKeepWildcardsCaseAndAccountTypes()
        {
            // "?" stands for any one character and matching ignores case, so "ab?d" matches
            // "ABXD-1" but not "ACXD".
            var wildcard = Assert.IsType<FullOrPartLink>(new LinkParser().GetLinks("ab?d").Single());
            Assert.True(wildcard.IsMatch("ABXD-1"));
            Assert.False(wildcard.IsMatch("ACXD"));
            // A hyphen in link text is compared as written, so "4-00" does not match "4000".
            Assert.False(new FullOrPartLink { PartOrFullLinkText = "4-00" }.IsMatch("4000"));

            // Text after the space, such as "/A", becomes the attribute; the term does not match
            // the bare code "REV".
            var type = Assert.IsType<AccountTypeLink>(new LinkParser().GetLinks("REV /A").Single());
            Assert.Equal("/A", type.Attribute);
            Assert.False(type.IsMatch("REV"));

            // A comma parts terms too, and a sign in front of a list applies to each of its links.
            var links = new LinkParser().GetLinks("(100)-(200),(300)");
            Assert.Equal(new[] { "100", "200", "300" }, links.Cast<FullOrPartLink>().Select(l => l.PartOrFullLinkText));
            Assert.Equal(new[] { false, true, true }, links.Select(l => l.NegSign));

            // A leading sign is the first term's sign; only " TO " with its spaces makes a range.
            links = new LinkParser().GetLinks("-(MOTOR)+(STOCK)");
            // "MOTOR" holds "TO" with no spaces around it, so it stays one code term.
            Assert.Equal(new[] { "MOTOR", "STOCK" }, links.Cast<FullOrPartLink>().Select(l => l.PartOrFullLinkText));
            Assert.Equal(new[] { true, false }, links.Select(l => l.NegSign));
        }

        [Fact]
        public void CalculationSplitsIntoKeywordsRowCodesTextNumbersAndOperators()
        {
            // A number takes at most one decimal point, so "1.5.2" becomes "1.5" and ".2";
            // keywords are uppercased, each space is its own part, and a quoted string stays
            // whole.
            var calc = new RowCALC("if @100>1.5.2 then @SALES*\"A B\" else (@200-3)");
            // A trailing " " part is added after the last token.
            Assert.Equal(new[] { "IF", " ", "@100", ">", "1.5", ".2", " ", "THEN", " ", "@SALES", "*", "\"A B\"", " ", "ELSE", " ", "(", "@200", "-", "3", ")", " " }, calc.Parts);
            Assert.Equal(true, calc.IsIFTHENELSE);
            Assert.Equal(false, new RowCALC("@100+@200").IsIFTHENELSE);
        }

        [Fact]
        public void TotalSplitsIntoWholeNumbersSignsSpacesAndText()
        {
            // The leading "+" is dropped, so the parts start with "10"; a trailing " " part is
            // added here too.
            Assert.Equal(new[] { "10", "+", "20", "-", "30", " " }, new RowTOT("+10+20-30").Parts);
            // A quoted string followed directly by a number splits into two parts, "\"X\"" and
            // "25".
            Assert.Equal(new[] { "10", " ", "\"X\"", "25", " " }, new RowTOT("10 \"X\"25").Parts);
        }
    }
}
