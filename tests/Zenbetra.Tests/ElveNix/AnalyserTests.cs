/*
 * Checks the ElveNix analysers on small strings. These cover keyword, text and regex matching, and
 * the subject and body parsers that pick extractors by scope. They also cover the tokenizer that
 * splits run-together words and the JSON mapping from an extractor's method to its class. The
 * parser tests build their settings with Make.Sync and Make.At, and the HTML tag test points
 * SashimiHost at StandInService.Url.
 */
using System.Collections.Generic;
using System.Linq;
using ElveNix;
using ElveNix.Analyse;
using ElveNix.IO;
using ElveNix.ML;
using Newtonsoft.Json;
using Xunit;

namespace Zenbetra.Tests.ElveNixParts
{
    public class AnalyserTests
    {
        /// <summary>
        /// Whole-word search finds "cat" next to punctuation but not inside "concatenate". A
        /// trailing * matches only words that start with the stem, SearchSubstring matches
        /// anywhere, and case is ignored.
        /// </summary>
        [Theory]
        [InlineData("cat", false, "a cat. sat", true)]
        [InlineData("cat", false, "concatenate", false)]
        [InlineData("CAT", false, "a cat sat", true)]
        [InlineData("cat*", false, "the catalog", true)]
        [InlineData("cat*", false, "concatenate", false)]
        [InlineData("cat", true, "concatenate", true)]
        [InlineData("regex_cat", true, "regex_cat", false)]
        public void Keyword_matches_whole_words_wildcards_or_substrings(string keyword, bool substring, string text, bool found)
        {
            var extractor = new ExtractorKeyword { Keywords = new List<string> { keyword }, SearchSubstring = substring };

            var hits = new KeywordAnalyser().GetKeywords(extractor, text, "body");

            Assert.Equal(found, hits.Any(h => h.Keyword == keyword && h.Location == "body"));
        }

        [Fact]
        public void Text_gives_word_positions_whatever_the_keyword_case()
        {
            var extractor = new ExtractorText { Keywords = new List<string> { "Secret", "none" } };

            var hit = Assert.Single(new TextAnalyser().GetKeywords(extractor, "The secret is SECRET", "subject"));

            // Positions are zero-based word indices: The=0, secret=1, is=2, SECRET=3. "none" does
            // not occur, so it gives no hit and the result stays single.
            Assert.Equal(new[] { 1, 3 }, hit.Positions);
        }

        [Fact]
        public void Regex_steps_chain_on_each_match_and_group_equal_results()
        {
            var steps = new[] { new RegexStep { Regex = @"id=\w+" }, new RegexStep { Regex = @"\d+" } };

            // The first step finds id=A12, id=B12 and id=C7, while x=99 has no "id=". The second
            // step takes the digits of each, giving 12, 12 and 7, which are then grouped with
            // their counts.
            var matches = new RegexAnalyser().GetRegexMatches(steps, "id=A12 id=B12 id=C7 x=99", "body", true, "r", 0);

            Assert.Equal(new[] { "12:2", "7:1" }, matches.Select(m => m.Match + ":" + m.Count));
        }

        [Fact]
        public void Regex_remove_step_deletes_matches_and_ends_the_chain()
        {
            var steps = new[] { new RegexStep { Regex = @"\d", Remove = true }, new RegexStep { Regex = "never" } };

            // Removing every digit leaves " Call  Now ". The expected "call  n" is that text
            // trimmed, lowercased and cut to seven characters, the value passed last. Had the
            // "never" step run, it would have found nothing and the result would not be single.
            var match = Assert.Single(new RegexAnalyser().GetRegexMatches(steps, " Call 555 Now ", "body", true, "r", 7));

            Assert.Equal("call  n", match.Match);
        }

        [Fact]
        public void Invalid_regex_gives_no_match()
        {
            // An unbalanced "(" must not throw out of the analyser; it yields an empty result
            // instead.
            Assert.Empty(new RegexAnalyser().GetRegexMatches(new[] { new RegexStep { Regex = "(" } }, "abc", "body", true, "r", 0));
        }

        [Fact]
        public void Subject_parser_runs_only_subject_scoped_extractors()
        {
            var sync = Make.Sync(
                new ExtractorKeyword { Id = "k", Method = MethodType.keyword, Scopes = Make.At(LocationType.body, LocationType.subject), Keywords = new List<string> { "urgent" } },
                new ExtractorKeyword { Id = "b", Method = MethodType.keyword, Scopes = Make.At(LocationType.body), Keywords = new List<string> { "urgent" } });

            // Both extractors look for "urgent", but only "k" has the subject scope. One data item
            // is expected, matching "Urgent:" regardless of case.
            var parsed = new SubjectParser(sync).Parse(new Subject { Id = "s1", SubjectText = "Urgent: pay now" });

            var data = (ExtractedDataKeywords)Assert.Single(parsed.ExtractedData);
            Assert.Equal("k", data.ExtractorId);
            Assert.Equal("subject", data.Keywords.Single().Location);
        }

        [Fact]
        public void Html_tags_of_an_html_body_come_from_the_service()
        {
            var sync = Make.Sync(new ExtractorHtmlTag { Id = "h", Method = MethodType.html_tag, Scopes = Make.At(LocationType.html_body) });
            sync.SashimiHost = StandInService.Url;
            var html = "<p>Read <a href=\"http://docs.example/a\">the <b>docs</b></a></p>";

            var parsed = new BodyParser(sync).Parse(new Body { Id = "b1", BodyText = html, BodyType = BodyType.html });

            // Only the anchor is expected back. Its visible text has the inner <b> tag stripped,
            // while InnerHtml keeps it.
            var tag = ((ExtractedDataHtmlTag)Assert.Single(parsed.ExtractedData)).Tags.Single();
            Assert.Equal(("a", "the docs", "the <b>docs</b>"), (tag.Identifier, tag.VisibleText, tag.InnerHtml));
            Assert.Equal("http://docs.example/a", tag.Attributes.Single(a => a.Identifier == "href").Value);
        }

        [Fact]
        public void Ninja_tokenizer_splits_run_together_words_by_the_cheapest_known_words()
        {
            var tokenizer = new NinjaTokenizer(new[] { "the", "cat", "sat", "on", "'s" });

            // The expected tokens keep the input's case, split the digits off as their own token,
            // drop the comma and keep "cat's" whole.
            Assert.Equal(new[] { "The", "cat", "sat", "42", "on", "the", "cat's" }, tokenizer.Split("Thecatsat42, on the cat's"));
        }

        /// <summary>
        /// Method names map to classes case-sensitively, so "Regex" falls back to ExtractorUnknown.
        /// The location "Attachment_Filename" still parses to attachment_filename, so location
        /// names are read without regard to case.
        /// </summary>
        [Theory]
        [InlineData("keyword", typeof(ExtractorKeyword))]
        [InlineData("text", typeof(ExtractorText))]
        [InlineData("regex", typeof(ExtractorRegex))]
        [InlineData("metadata", typeof(ExtractorMetaData))]
        [InlineData("mapi_property", typeof(ExtractorMapiProperty))]
        [InlineData("html_tag", typeof(ExtractorHtmlTag))]
        [InlineData("sashimi", typeof(ExtractorSashimi))]
        [InlineData("Regex", typeof(ExtractorUnknown))]
        public void Extractor_json_picks_the_class_by_method(string method, System.Type type)
        {
            var sync = JsonConvert.DeserializeObject<SyncData>(
                "{\"extractors\":[{\"id\":\"e\",\"method\":\"" + method + "\",\"scopes\":[{\"location\":\"Attachment_Filename\",\"char_limit\":5}]}]}");

            var extractor = Assert.Single(sync.Extractors);
            Assert.IsType(type, extractor);
            Assert.Equal(LocationType.attachment_filename, extractor.Scopes.Single().Location);
        }
    }
}
