using System.Text;

namespace Mivoza.Pdf.Pcl {
    internal class HangulSyllables {
        private const int logID = 0xAC00;
        private const int childWindow = 0x1100;
        private const int optionsMap = 0x1161;
        private const int fontInitialized = 0x11A7;
        private const int currentHandler = 19;
        private const int logToken = 21;
        private const int keywordsCount = 28;

        /// <summary>
        /// 21 vowels times 28 trailing values gives 588 syllables per leading consonant; times 19
        /// leading consonants gives 11172 precomposed syllables starting at 0xAC00.
        /// </summary>
        private static readonly int valuesHandle = logToken * keywordsCount;
        private static readonly int activeValues = currentHandler * valuesHandle;

        internal static string OrderContext(string logID) {
            int index;
            StringBuilder builder = new StringBuilder();

            // Step 1. Decompose

            for (index = 0; index < logID.Length; index++) {
                char wl = logID[index];
                if (wl >= HangulSyllables.logID && wl <= 0xD7AF) {
                    builder.Append(ToggleImage(wl));
                } else {
                    int non_bmp = FormatCondition(wl);
                    if (non_bmp == -1) {
                        builder.Append(wl);
                    } else {
                        builder.Append(MethodToken.logID[non_bmp]);
                    }
                }
            }

            // Step 2. Reordering

            SelectProcess(builder);

            // Step 3. Composition
            // Find Starter Characters followed by Jamo

            int lastValue = 0;
            int lastStarter = 0;
            for (int i = 0; i < builder.Length; i++) {
                int category = CloseDialog(builder[i]);

                if (i > 0) {
                    // A character is blocked from the last starter when the previous character has
                    // the same nonzero class; class 0 after a starter is still tried so adjacent
                    // starters can combine.
                    if (lastValue == 0 || lastValue != category) {
                        // Primary compositions (with the last starter) are always performed 
                        // even if other characters are in between.

                        char wl1 = builder[lastStarter];
                        char wl2 = builder[i];

                        int composed = GenerateTemplate(wl1, wl2);

                        if (composed != -1) {
                            builder[lastStarter] = (char)composed;
                            builder.Remove(i, 1);
                            // Step back so the character that moved into position i is examined
                            // next.
                            i--;

                            // After removing the combined character, the blocking class must come
                            // from whatever now precedes position i, or be reset if that is the
                            // starter itself.
                            if (i == lastStarter) {
                                lastValue = 0;
                            } else {
                                lastValue = CloseDialog(builder[i - 1]);
                            }

                            continue;
                        }
                    }
                }

                // Only characters of class 0 become new starters; marks keep the current starter.
                if (category == 0) {
                    lastStarter = i;
                }

                lastValue = category;
            }

            return builder.ToString();
        }

        private static int FormatCondition(char logID) {
            int lower = 0;
            int upper = ToolbarEditor.logID.Length / 2;
            while (true) {
                // Entries are stored as key/value pairs sorted by key; the search ends when the
                // range can no longer shrink.
                int middle = (lower + upper) / 2;
                int index = ToolbarEditor.logID[middle * 2];

                if (logID == index) {
                    return ToolbarEditor.logID[middle * 2 + 1];
                } else if (middle == lower) {
                    break;
                } else if (logID > index) {
                    lower = middle;
                } else {
                    upper = middle;
                }
            }
            return -1;
        }

        private static int CloseDialog(char logID) {
            // Two-level lookup: the high byte selects a block, and a block index of -1 means every
            // character in it has class 0.
            int a = logID >> 8;
            int b = logID & 0xFF;
            int t2_index = NetworkDictionary.childWindow[a];
            if (t2_index > -1) {
                return NetworkDictionary.logID[t2_index, b];
            }
            return 0;
        }

        private static void SelectProcess(StringBuilder logID) {
            bool done = false;
            // Repeats passes until one makes no swap.
            while (!done) {
                done = true;
                int previous = 0;

                if (logID.Length > 0) {
                    previous = CloseDialog(logID[0]);
                }

                // Characters of class 0 are never moved, so reordering stays within each run of
                // nonzero classes.
                for (int i = 0; i < logID.Length - 1; i++) {
                    int current = CloseDialog(logID[i + 1]);
                    if (current != 0 && previous > current) {
                        // Swap
                        for (int j = i + 1; j > 0; j--) {
                            if (CloseDialog(logID[j - 1]) <= current) {
                                break;
                            }
                            char value = logID[j];
                            logID[j] = logID[j - 1];
                            logID[j - 1] = value;
                            done = false;
                        }
                        // The larger class now sits at i + 1 and is the comparison base for the
                        // next pair.
                        current = previous;
                    }
                    previous = current;
                }
            }
        }

        private static int DeployLine(char logID) {
            if ((logID >> 8) < ReferenceHelper.keywordsCount.Length) {
                int index = ReferenceHelper.keywordsCount[logID >> 8];
                if (index != -1) {
                    return ReferenceHelper.valuesHandle[index, logID & 0xFF];
                }
            }
            return -1;
        }

        private static int GenerateTemplate(char logID, char childWindow) {
            // Korean Hangul Composition
            int composition = ClearPartition(logID, childWindow);
            if (composition != -1) {
                return composition;
            }

            int t1 = DeployLine(logID);
            // Indices in this range combine only as the first character, with one specific
            // partner.
            if (t1 >= ReferenceHelper.currentHandler && t1 < ReferenceHelper.logToken) {
                if (childWindow == ReferenceHelper.childWindow[t1 - ReferenceHelper.currentHandler, 0]) {
                    return ReferenceHelper.childWindow[t1 - ReferenceHelper.currentHandler, 1];
                }
                return -1;
            }

            int t2 = DeployLine(childWindow);
            // Indices from logToken upward combine only as the second character, with one specific
            // partner.
            if (t2 >= ReferenceHelper.logToken) {
                if (logID == ReferenceHelper.optionsMap[t2 - ReferenceHelper.logToken, 0]) {
                    return ReferenceHelper.optionsMap[t2 - ReferenceHelper.logToken, 1];
                }
                return -1;
            }

            if (t1 >= 0 && t1 < ReferenceHelper.fontInitialized && t2 >= ReferenceHelper.fontInitialized && t2 < ReferenceHelper.currentHandler) {
                char[] set = ReferenceHelper.logID[t1];
                if (t2 - ReferenceHelper.fontInitialized < set.Length) {
                    char value = set[t2 - ReferenceHelper.fontInitialized];
                    // A zero entry marks a pair that has no composition.
                    if (value == '\0') {
                        return -1;
                    } else {
                        return value;
                    }
                }
            }

            return -1;
        }

        private static string ToggleImage(char logID) {
            int s_index = logID - HangulSyllables.logID;
            // The caller accepts up to 0xD7AF, but only the first 11172 code points are syllables;
            // the rest pass through unchanged.
            if (s_index < 0 || s_index >= activeValues) {
                return logID.ToString();
            }

            StringBuilder builder = new StringBuilder();

            // Example: 0xAC01 gives s_index 1, so leading 0x1100, vowel 0x1161 and trailing
            // 0x11A8; 0xAC00 gives s_index 0 and no trailing jamo.
            int l_index = childWindow + s_index / valuesHandle;
            int v_index = optionsMap + (s_index % valuesHandle) / keywordsCount;
            int t_index = fontInitialized + s_index % keywordsCount;

            builder.Append((char)l_index);
            builder.Append((char)v_index);

            // A trailing offset of zero means the syllable has no final consonant, so only two
            // jamo are emitted.
            if (t_index != fontInitialized) {
                builder.Append((char)t_index);
            }

            return builder.ToString();
        }

        private static int ClearPartition(char logID, char childWindow) {
            int l_index = logID - HangulSyllables.childWindow;
            if (0 <= l_index && l_index < currentHandler) {
                int v_index = childWindow - optionsMap;
                if (0 <= v_index && v_index < logToken) {
                    // Leading plus vowel forms an LV syllable with trailing offset zero, which a
                    // later trailing jamo can extend in the branch below.
                    return HangulSyllables.logID + (l_index * logToken + v_index) * keywordsCount;
                }
            }

            int s_index = logID - HangulSyllables.logID;
            // Only LV syllables (offset multiple of 28) may take a trailing jamo; an LVT syllable
            // already has one.
            if (0 <= s_index && s_index < activeValues && (s_index % keywordsCount) == 0) {
                int t_index = childWindow - fontInitialized;

                // t_index of zero also passes this check and returns the syllable unchanged, so a
                // following 0x11A7 is consumed by the caller without changing the text.
                if (0 <= t_index && t_index <= keywordsCount) {
                    return logID + t_index;
                }
            }

            return -1;
        }
    }
}
