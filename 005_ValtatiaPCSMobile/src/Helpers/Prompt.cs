/*
 * Asks the user for a line of text by publishing a prompt request for a page through Xamarin.Forms
 * MessagingCenter, then waiting for the answer. PromptInputAsync packs the dialog settings into a
 * PromptArguments and sends them under PromptSignalName. It then awaits the arguments' Result task
 * and wraps the answer in a PromptResult, whose number properties parse Text each time they are
 * read.
 */
using System;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Internals;

namespace Valtatia.PCS.Mobile.Helpers
{
    public class Prompt
    {
        /// <summary>
        /// Message name the request is sent under; a MessagingCenter subscriber must use this same
        /// string and accept a Page sender to receive it.
        /// </summary>
        public const string PromptSignalName = "Xamarin.SendPrompt";

        /// <summary>
        /// Returns null when no page is given, so callers must check for null before reading Ok or
        /// Text. Otherwise the call does not finish until the arguments' Result task completes.
        /// </summary>
        public async Task<PromptResult> PromptInputAsync(Page pPage, string title, string message, string accept = "OK",  string cancel = "Cancel", string placeholder = null,  int maxLength = -1, Keyboard keyboard = null, string initialValue = "")
        {
            if(pPage != null)
            {
                var arguments = new PromptArguments(title, message, accept, cancel, placeholder, maxLength, keyboard, initialValue);
                MessagingCenter.Send(pPage, PromptSignalName, arguments);
                var result = await arguments.Result.Task;
                // A null answer is treated as cancel, giving Text "" and Ok false. Any non-null
                // text, even an empty one, counts as accepted.
                if (result != null)
                {
                    return new PromptResult(result, true);
                }
                return new PromptResult("", false);
            }
            else
            {
                return null;
            }
        }

        public class PromptResult
        {
            public string Text { get; set; } = "";
            public bool Ok { get; set; } = false;

            /// <summary>
            /// Parses Text with the current culture and returns -1 when it is not a whole int. So
            /// "12" gives 12, "3.5" or "" gives -1, and a typed "-1" cannot be told apart from a
            /// failed parse.
            /// </summary>
            public int Number
            {
                get
                {
                    Int32 intNumber;
                    bool isNumber = Int32.TryParse(Text, out intNumber);

                    if (isNumber)
                    {
                        return intNumber;
                    }
                    else
                    {
                        return -1;
                    }
                }
            }

            public double NumberDouble
            {
                get
                {
                    double dblNumber;
                    bool isNumber = double.TryParse(Text, out dblNumber);

                    if (isNumber)
                    {
                        return dblNumber;
                    }
                    else
                    {
                        return -1;
                    }
                }
            }

            public long NumberLong
            {
                get
                {
                    long lngNumber;
                    bool isNumber = long.TryParse(Text, out lngNumber);

                    if (isNumber)
                    {
                        return lngNumber;
                    }
                    else
                    {
                        return -1;
                    }
                }
            }

            public decimal NumberDecimal
            {
                get
                {
                    decimal decNumber;
                    bool isNumber = decimal.TryParse(Text, out decNumber);

                    if (isNumber)
                    {
                        return decNumber;
                    }
                    else
                    {
                        return -1;
                    }
                }
            }

            public PromptResult(string text, bool ok)
            {
                Text = text;
                Ok = ok;
            }
        }



    }
}
