/*
 * Sets or clears the 0x4 bit in a value that is read and written by late-bound COM dispatch ID
 * 0x6B, either on every user property of a mail item or on one user property. Each call reads the
 * value as an object, parses its text as a long, changes only that bit and writes the long back
 * through the same dispatch name.
 */
using System;
using Microsoft.Office.Interop.Outlook;
using System.Reflection;
using System.Linq;

namespace Zenbetra.MAPI
{
    public static class ExtensionMethods
    {
        /// <summary>Indicates which parts of the item can be printed.</summary>
        /// <param name="message">A not nullable <see cref="MailItem"/>.</param>
        /// <param name="toPrint">A <see cref="bool"/>.</param>
        public static void Printable(this MailItem message, bool toPrint)
        {
            // Any exception, whether from COM or from parsing, is swallowed, so a failure partway
            // leaves earlier properties changed and later ones untouched.
            try
            {
                Type type;

                long DISPID = 0x6B;
                long PR_PRINTABLE_FLAG_NO_PRINT = 0x4;
                string DISPIDS = string.Format("[DispID={0}]", DISPID);
                // A message with no user properties returns at once without touching anything.
                if (message.UserProperties.Count == 0)
                {
                    return;
                }

                foreach (UserProperty userProperty in message.UserProperties.Cast<UserProperty>())
                {
                    if (userProperty != null)
                    {
                        type = userProperty.GetType();
                        // A value whose text is not a whole number throws here and ends the loop
                        // for every remaining property.
                        long access = Int64.Parse(type.InvokeMember(DISPIDS,
                                          BindingFlags.GetProperty,
                                          null, userProperty, null).ToString()
                                      );
                        // Only the no-print bit is changed and every other flag bit is kept. For
                        // example, 0x5 becomes 0x1 when made printable.
                        access = toPrint ? access & ~PR_PRINTABLE_FLAG_NO_PRINT : access | PR_PRINTABLE_FLAG_NO_PRINT;
                        object[] args = new object[1];
                        args[0] = access;
                        type.InvokeMember(DISPIDS, BindingFlags.SetProperty, null, userProperty, args);
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Single-property form of the same bit change; a null property returns silently and any
        /// error is swallowed.
        /// </summary>
        public static void Printable(this UserProperty userProperty, bool toPrint)
        {
            try
            {
                Type type;

                long DISPID = 0x6B;
                long PR_PRINTABLE_FLAG_NO_PRINT = 0x4;
                string DISPIDS = string.Format("[DispID={0}]", DISPID);
                if (userProperty == null)
                {
                    return;
                }

                type = userProperty.GetType();
                long access = Int64.Parse(type.InvokeMember(DISPIDS,
                                  BindingFlags.GetProperty,
                                  null, userProperty, null).ToString()
                              );
                // Clearing printability sets the bit, so for example 0x1 becomes 0x5, and a value
                // already holding the bit is left as it was.
                access = toPrint ? access & ~PR_PRINTABLE_FLAG_NO_PRINT : access | PR_PRINTABLE_FLAG_NO_PRINT;
                object[] args = new object[1];
                args[0] = access;
                type.InvokeMember(DISPIDS, BindingFlags.SetProperty, null, userProperty, args);
            }
            catch { }
        }
    }
}
