using System;
using System.Collections.Generic;
using System.Text;
using System.Threading;
using NLog;
using Redemption;

namespace Zenbetra.MAPI
{
    public static class Helpers
    {
        /// <summary>
        /// Splits a scope string into the folder paths enclosed in single quotes. Input must not be null, because Split is called
        /// on it directly.
        /// </summary>
        public static List<string> GetFolderPaths(string scope)
        {
            List<string> foldersArray = new List<string>();
            var scopes = scope.Split(' ');
            for (int i = 0; i < scopes.Length; i++)
            {
                var temp = scopes[i];
                if (temp.StartsWith("'") && temp.EndsWith("'"))
                {
                    foldersArray.Add(temp.Trim('\''));
                }
                else if (temp.StartsWith("'"))
                {
                    var builder = new StringBuilder();
                    builder.Append(temp);
                    for (int j = i + 1; j < scopes.Length; j++)
                    {
                        var temp2 = scopes[j];
                        builder.Append(' ').Append(temp2);
                        i = j;
                        if (temp2.EndsWith("'"))
                        {
                            break;
                        }
                    }
                    foldersArray.Add(builder.ToString().Trim('\''));
                }
            }

            return foldersArray;
        }

        public static void PrintIDsToConsole(List<string> items)
        {
            if (items == null)
            {
                throw new ArgumentNullException("items", "");
            }

            for (int i = 0; i < items.Count; i++)
            {
            }
        }

        /// <summary>
        /// Sleeps for the given number of milliseconds only when the mode names the Redemption
        /// online Exchange connection mode.
        /// </summary>
        public static void ThrottleOnlineMode(int time, string mode)
        {
            // pick apart the mode! to see if its not the same as exchange mode 
            rdoExchangeConnectionMode parsed_mode;
            // When parsing fails, parsed_mode is left at the enum's default value. The null check
            // below keeps a null mode from throwing.
            Enum.TryParse(mode, out parsed_mode); // use try parse to avoid exception catching

            if (mode != null && parsed_mode.Equals(rdoExchangeConnectionMode.olOnline))
                Thread.Sleep(time);
        }
    }
}
