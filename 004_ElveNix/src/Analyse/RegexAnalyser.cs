/*
 * Runs a chain of regex steps over a string and counts the distinct results. GetRegexMatches
 * checks its arguments, hashes or generates an id for logging, and times the run. It then groups
 * the strings yielded by PerformSearch into RegexMatch counts tagged with the location.
 * PerformSearch applies the first step and feeds each match into the remaining steps recursively,
 * so each step narrows the previous step's matches. A step marked Remove instead strips its
 * matches and yields what is left of its input.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics;
using System.Text.RegularExpressions;
using ElveNix.IO;
using NLog;
using ElveNix.Crypto;

namespace ElveNix.Analyse
{
    public interface IRegexAnalyser
    {
        List<RegexMatch> GetRegexMatches(IEnumerable<RegexStep> steps, string searchString, string location, bool lowercase, string id, int outputCharacterLimit);
    }

    public class RegexAnalyser : IRegexAnalyser
    {
        /// <summary>
        /// Restarted by each GetRegexMatches call; its elapsed time is used only in the performance
        /// log.
        /// </summary>
        private Stopwatch watch;
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Virtual so a subclass can change it. It is the timeout for the first step, and later
        /// steps get what remains after earlier Matches calls.
        /// </summary>
        public virtual TimeSpan MaximumProcessingTimeForRegexMatches => TimeSpan.FromSeconds(30);

        public RegexAnalyser()
        {
            watch = new Stopwatch();
        }

        public List<RegexMatch> GetRegexMatches(IEnumerable<RegexStep> steps, string searchString, string location, bool lowercase, string id, int outputCharacterLimit)
        {
            if (searchString == null)
            {
                throw new ArgumentNullException(nameof(searchString));
            }
            if (steps == null)
            {
                throw new ArgumentNullException(nameof(steps));
            }
            // A blank id is replaced by a random GUID, and a given id is logged only as its SHA1
            // hash.
            if (string.IsNullOrWhiteSpace(id))
            {
                id = Guid.NewGuid().ToString();
            }
            else
            {
                var hasher = new SHA1Hash();
                id = hasher.ComputeHash(id);
            }

            if (watch == null)
            {
                watch = new Stopwatch();
            }

            watch.Restart();
            // Identical strings collapse into one RegexMatch with a count, so results "a", "b",
            // "a" give a:2 and b:1. With no steps, or a blank first regex, the result is a single
            // empty-string match with count 1.
            var regexMatches = PerformSearch(steps, searchString, lowercase, MaximumProcessingTimeForRegexMatches, outputCharacterLimit)
                .GroupBy(match => match)
                .Select(matchGroup => new RegexMatch
                {
                    Match = matchGroup.Key,
                    Count = matchGroup.Count(),
                    Location = location
                })
                .ToList();

            // Logged at Warn level with id, input length, step count and elapsed milliseconds,
            // after ToList has fully run the search.
            logger.Warn(
                "Foundation Regex Performance::{foundation_regex_id};{foundation_regex_input_chars};{foundation_regex_steps};{foundation_regex_elapsed}",
                id,
                searchString.Length,
                steps.Count(),
                watch.ElapsedMilliseconds);

            return regexMatches;

        }

        private IEnumerable<string> PerformSearch(IEnumerable<RegexStep> steps, string searchString, bool lowercase, TimeSpan regexTimeout, int outputCharacterLimit)
        {
            // A blank regex in a later step likewise turns each incoming match into one empty
            // string.
            if (!steps.Any() || string.IsNullOrWhiteSpace(steps.First().Regex))
            {
                yield return string.Empty;
                yield break;
            }
            var processingTime = new Stopwatch();
            var step = steps.First();
            var otherSteps = steps.Skip(1);

            Regex regex = null;
            try
            {
                // An invalid pattern is logged and ends this branch with no output.
                regex = new Regex(step.Regex, RegexOptions.None, regexTimeout);
            }
            catch (ArgumentException)
            {
                logger.Error("An invalid regex has been supplied");
                yield break;
            }

            // A Remove step yields one string, the input with all matches deleted and then trimmed
            // and limited, and it never runs later steps.
            if (step.Remove)
            {
                yield return Clean(regex.Replace(searchString, ""), lowercase, outputCharacterLimit);
            }
            else
            {
                // Only the Matches call is timed. The budget passed to the next step is the
                // current timeout minus that time, e.g. 30 s minus 2 ms.
                processingTime.Start();
                var matches = regex.Matches(searchString);
                processingTime.Stop();
                foreach (Match match in matches)
                {
                    if (otherSteps.Any())
                    {
                        foreach (var newMatch in PerformSearch(otherSteps, match.Value, lowercase, regexTimeout.Subtract(processingTime.Elapsed), outputCharacterLimit))
                        {
                            // Results from later steps are only length-limited here, because the
                            // deepest step has already trimmed and optionally lowercased them.
                            yield return LimitOutput(newMatch, outputCharacterLimit);
                        }
                    }
                    else
                    {
                        yield return Clean(match.Value, lowercase, outputCharacterLimit);
                    }
                }

            }
        }

        /// <summary>
        /// Trims, lowercases with the current culture when asked, then truncates.
        /// </summary>
        private static string Clean(string s, bool lowercase, int outputCharacterLimit)
        {
            var cleaned = (lowercase) ? s.Trim().ToLower() : s.Trim();

            return LimitOutput(cleaned, outputCharacterLimit);
        }

        private static string LimitOutput(string s, int outputCharacterLimit)
        {
            // A limit of 0 means no limit. Otherwise the string is cut to at most that many
            // characters, so limit 3 turns "abcdef" into "abc".
            if (outputCharacterLimit == 0)
            {
                return s;
            } else
            {
                return s.Substring(0, Math.Min(s.Length, outputCharacterLimit));
            }
        }
    }
}
