namespace Mivoza.Pdf.Pcl {
    using System;
    using System.Text;

    internal class SaslPrep {
        #region Class: SaslPrep

        public SaslPrep() {}

        #endregion

        #region Functions: Internal

        /// <summary>
        /// Prepares a password in a fixed order: reject one table, delete another, map a third to
        /// spaces, pass the text through HangulSyllables.OrderContext, then reject prohibited
        /// characters and mixed direction. It returns the prepared text, and every rejection is an
        /// ArgumentException.
        /// </summary>
        internal static string ShowTemplate(string password) {
            // A null password throws NullReferenceException, not ArgumentNullException.
            if(password == null) throw new NullReferenceException();

            StringBuilder s = new StringBuilder(password);

            // This check runs on the caller's text before any removal or mapping, so nothing can
            // be deleted out of its way.
            if(ContainsAny(s, StringprepTables.logID)) throw new ArgumentException("Password contains unassigned codepoints.");
            
            // Removal comes before mapping, so a removed character is never turned into a space.
            RemoveAll(s, StringprepTables.childWindow);

            int i = 0;
            while(i < s.Length) {
                // Characters are mapped to a plain space before OrderContext. The same table is
                // checked again afterwards, so any that OrderContext brings back cause a
                // rejection.
                if(Array.IndexOf(StringprepTables.valuesHandle, s[i]) != -1) s[i] = ' ';
                i++;
            }

            s = new StringBuilder(s.ToString().Normalize(NormalizationForm.FormKC));

            if( ContainsAny(s, StringprepTables.valuesHandle) ||
                ContainsAny(s, StringprepTables.activeValues) ||
                ContainsAny(s, StringprepTables.activeQuery) ||
                ContainsAny(s, StringprepTables.handlerLength) ||
                ContainsAny(s, StringprepTables.versionInstance) ||
                ContainsAny(s, StringprepTables.firstLine) ||
                ContainsAny(s, StringprepTables.childTimer) ||
                ContainsAny(s, StringprepTables.valuesList) ||
                ContainsAny(s, StringprepTables.valuesPosition)
            ) throw new ArgumentException("Password contains prohibited characters.");
            
            // The two direction checks must come after OrderContext, because they judge the final
            // text.
            bool hasRight = ContainsAny(s, StringprepTables.nextOutput);
            bool hasLeft = ContainsAny(s, StringprepTables.userDataEnabled);

            // Text holding characters from both direction tables is rejected outright.
            if(hasRight && hasLeft) throw new ArgumentException("Password contains an invalid combination or LTR and RTL characters.");

            // If any nextOutput character is present, the first and last characters must also be
            // nextOutput ones. For empty text hasRight is false, so s[0] is never read.
            if(hasRight && (!ContainsAny(s[0], StringprepTables.nextOutput) || !ContainsAny(s[s.Length - 1], StringprepTables.nextOutput)))  throw new ArgumentException("Password contains an invalid combination or LTR and RTL characters.");

            return s.ToString();
        }

        /// <summary>
        /// Returns true if any single character from chars occurs in text. The cost is chars.Length
        /// × text.Length.
        /// </summary>
        private static bool ContainsAny(StringBuilder text, char[] chars) {
            int i = 0;
            while(i < chars.Length) {
                char c = chars[i];

                int j = 0;
                while(j < text.Length) {
                    if(c == text[j]) return true;
                    j++;
                }

                i++;
            }

            return false;
        }

        /// <summary>
        /// Each entry is either one character or an inclusive [low, high] pair. Entries of any
        /// other length are skipped.
        /// </summary>
        private static bool ContainsAny(StringBuilder text, char[][] ranges) {
            int i = 0;
            while(i < ranges.Length) {
                char[] c = ranges[i];

                if(1 == c.Length) {
                    char v = c[0];

                    int j = 0;
                    while(j < text.Length) {
                        if(v == text[j]) return true;
                        j++;
                    }
                }
                else if(2 == c.Length) {
                    char v0 = c[0];
                    char v1 = c[1];

                    int j = 0;
                    while(j < text.Length) {
                        if(v0 <= text[j] && v1 >= text[j]) return true;
                        j++;
                    }
                }

                i++;
            }

            return false;
        }

        /// <summary>
        /// Uses the same entry rules as the StringBuilder overload, applied to one character.
        /// </summary>
        private static bool ContainsAny(char value, char[][] ranges) {
            int i = 0;
            while(i < ranges.Length) {
                char[] c = ranges[i];

                if(1 == c.Length) {
                    if(value == c[0]) return true;
                }
                else if(2 == c.Length) {
                    char v0 = c[0];
                    char v1 = c[1];

                    if(v0 <= value && v1 >= value) return true;
                }

                i++;
            }

            return false;
        }

        /// <summary>
        /// j is not advanced after a removal, because the next character shifts into position j.
        /// </summary>
        private static void RemoveAll(StringBuilder text, char[] chars) {
            int i = 0;
            while(i < chars.Length) {
                char c = chars[i];

                int j = 0;
                while(j < text.Length) {
                    if(c == text[j]) text.Remove(j, 1);
                    else j++;
                }

                i++;
            }
        }

        /// <summary>
        /// Uses the same entry rules as ContainsAny. A pair removes every character in low..high
        /// inclusive.
        /// </summary>
        private static void RemoveAll(StringBuilder text, char[][] ranges) {
            int i = 0;
            while(i < ranges.Length) {
                char[] c = ranges[i];

                if(1 == c.Length) {
                    char v = c[0];

                    int j = 0;
                    while(j < text.Length) {
                        if(v == text[j]) text.Remove(j, 1);
                        else j++;
                    }
                }
                else if(2 == c.Length) {
                    char v0 = c[0];
                    char v1 = c[1];

                    int j = 0;
                    while(j < text.Length) {
                        if(v0 <= text[j] && v1 >= text[j]) text.Remove(j, 1);
                        else j++;
                    }
                }

                i++;
            }
        }

        /// <summary>
        /// replacements[i] belongs to chars[i]. A null replacement simply deletes the character.
        /// </summary>
        private static void ReplaceAll(StringBuilder text, char[] chars, string[] replacements) {
            int i = 0;
            while(i < chars.Length) {
                char c = chars[i];

                int j = 0;
                while(j < text.Length) {
                    if(c == text[j]) {
                        text.Remove(j, 1);

                        if(replacements[i] != null) {
                            text.Insert(j, replacements[i]);
                            j += replacements[i].Length - 1;
                        }
                    }
                    else j++;
                }

                i++;
            }
        }

        #endregion
    }
}
