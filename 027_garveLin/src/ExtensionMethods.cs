using System.ComponentModel;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Microsoft.Win32.SafeHandles;
using mimevel;
using System.Linq;
using System.Data;
using System.Xml;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Runtime.InteropServices;


namespace garveLin
{
    /// <summary>
    /// Class to add extension Methods for .NET Library objects
    /// </summary>
    public static class ExtensionMethods
    {

        #region Methods for ISynchronizationInvoke Invoke

        /// <summary>
        /// Imported from ole32 so the wait can keep dispatching COM calls and window messages while
        /// the calling thread is blocked.
        /// </summary>
        [DllImport("ole32.dll")]
        private static extern uint CoWaitForMultipleHandles(uint dwFlags, uint dwTimeout, int cHandles, IntPtr[] pHandles, out int lpdwindex);

        /// <summary>
        /// Variante von WaitOne, bei der aber noch die Windows-Eventverarbeitungspumpe 
        /// durchlaufen wird. Wird innerhalb von Events verwendet, die trotz Multithreading
        /// aus Performance-Gründen im Hauptthread laufen sollen.
        /// </summary>
        /// <param name="millisecondsTimeout"></param>
        /// <returns></returns>
        public static bool WaitWithEvents(this ManualResetEvent This, int millisecondsTimeout)
        {
            if (!IsWindows)
                return WaitPumpingMessages(This, millisecondsTimeout);
            int index = -1;
            // 0x08 and 0x10 are the COWAIT flags for dispatching COM calls and window messages, so
            // the message loop keeps running during the wait. Only one handle is passed, so a
            // signal always reports index 0.
            uint result = CoWaitForMultipleHandles(0x00000008 | 0x00000010, (uint)millisecondsTimeout, 1, new IntPtr[] { This.SafeWaitHandle.DangerousGetHandle() }, out index);
            // Only a zero result with index 0 counts as signaled. A timeout or any failure returns
            // false.
            if (result == 0x00000000 && index == 0)
                return true;
            return false;
        }

        private static bool IsWindows => Environment.OSVersion.Platform == PlatformID.Win32NT;

        /// <summary>
        /// Where ole32 is missing (Mono on Linux), waits in short steps and lets a thread that runs
        /// a message loop handle its window messages in between.
        /// </summary>
        private static bool WaitPumpingMessages(ManualResetEvent waitHandle, int millisecondsTimeout)
        {
            var watch = System.Diagnostics.Stopwatch.StartNew();
            while (!waitHandle.WaitOne(10))
            {
                if (millisecondsTimeout >= 0 && watch.ElapsedMilliseconds >= millisecondsTimeout)
                    return false;
                if (Application.MessageLoop)
                    Application.DoEvents();
            }
            return true;
        }

        /// <summary>
        /// Plain kernel wait. It pumps no messages, so no UI events or COM calls run during the
        /// wait.
        /// </summary>
        [DllImport("kernel32", SetLastError = true, ExactSpelling = true)]
        public static extern Int32 WaitForSingleObject(SafeWaitHandle handle, Int32 milliseconds);

        /// <summary>
        /// Variante von WaitOne, bei der keine Windows-Eventpumpe 
        /// durchlaufen wird. Das verhindert Deadlocks.
        /// </summary>
        /// <param name="millisecondsTimeout">TimeOut in Msec</param>
        /// <returns>True, Wenn die Funktion innerhalb des vorgegebenen Timouts auf den(z. B.) Endpunkt einer gesendeten Nachricht wartet.
        /// False, wenn die Funktion vor Ablauf des vorgegebenen Timeouts nicht auf den Endpunkt einer gesendeten nachricht gewartet hat
        /// Die Funktion gibt möglicherweise vor Ablauf des vorgegebenen Timeout False zurück, wenn die Abarbeitung vom zugrundeliegenden OS unterbrochen wird.
        /// </returns>
        public static bool WaitBlocking(this ManualResetEvent This, int millisecondsTimeout)
        {
            if (!IsWindows)
                return This.WaitOne(millisecondsTimeout);
            // A zero return means the event was signaled. Timeout and failure codes both map to
            // false.
            if (WaitForSingleObject(This.SafeWaitHandle, millisecondsTimeout) == 0x00000000)
                return true;
            return false;
        }

        /// <summary>
        /// Warten bis eine Task fertig ist. Achtung: Während der Abarbeitung können Events vom Hauptthread verarbeitet werden!
        /// </summary>
        /// <param name="This"></param>
        /// <param name="millisecondsTimeout">-1 (default): without a time limit</param>
        /// <returns></returns>
        public static bool WaitWithEvents(this System.Threading.Tasks.Task This, int millisecondsTimeout = -1)
        {
            Exception oCatchedException = null;
            ManualResetEvent oSendAsyncCompleted = new ManualResetEvent(false);
            // The await runs inside Task.Run, so its continuation goes to the thread pool. It
            // never needs the calling thread, which is blocked in the pumping wait below.
            System.Threading.Tasks.Task.Run(async () =>
            {
                try
                {
                    await This;
                }
                catch (Exception ex)
                {
                    // The exception is captured so it surfaces on the calling thread and does not
                    // stay on the pool thread.
                    oCatchedException = ex; // Keep the response as a variable.
                }
                // The event is set on both success and failure, so the wait below ends as soon as
                // the task ends.
                oSendAsyncCompleted.Set();
            });

            // Messages and COM calls are dispatched during this wait, so event handlers can
            // re-enter the caller.
            bool bResult = oSendAsyncCompleted.WaitWithEvents(millisecondsTimeout);
            if (oCatchedException != null)
            {
                // A faulted task is rethrown here, even when the wait returned true.
                throw oCatchedException;
            }
            oSendAsyncCompleted.Dispose();
            return bResult;
        }

        /// <summary>
        /// Returns the same task instance after the pumping wait. If the timeout expired, the
        /// returned task may still be running. The default -1 is passed on as the timeout value.
        /// </summary>
        public static System.Threading.Tasks.Task<T> WaitWithEventsAsTask<T>(this System.Threading.Tasks.Task<T> This, int millisecondsTimeout = -1)
        {
            // The boolean wait result is discarded. Callers cannot tell from the return value
            // whether the task finished in time.
            var __ = ((System.Threading.Tasks.Task)This).WaitWithEvents(millisecondsTimeout);
            return This;
        }

        #endregion

        #region Methods for ControlCollection

        /// <summary>
        /// Method to convert ControlCollection to list of controls
        /// </summary>
        /// <param name="This">Control Collection to convert</param>
        /// <returns>List of all controls in Collection</returns>
        public static List<Control> ToList(this Control.ControlCollection This)
        {
            var oControlList = new List<Control>();
            // Copies the collection as it is at this moment. Later changes to the collection do
            // not change the list.
            foreach (Control oCtrl in This)
                oControlList.Add(oCtrl);
            return oControlList;
        }

        /// <summary>
        /// Method to convert ControlCollection to array of controls
        /// </summary>
        /// <param name="This">Control Collection to convert</param>
        /// <returns>Array of all controls in Collection</returns>
        public static Control[] ToArray(this Control.ControlCollection This)
        {
            return This.ToList().ToArray();
        }

        /// <summary>
        /// Method to access controls with desired type info
        /// </summary>
        /// <typeparam name="T">Desired type of controls</typeparam>
        /// <param name="This">ControlCollection to extend</param>
        /// <returns>List of controls with desired type in ControlCollection</returns>

        public static List<T> OfType<T>(this Control.ControlCollection This) where T : class
        {
            // Keeps the collection order. Only direct children are checked, with no recursion.
            return This.ToList().Where(ctl => ctl is T).Select(ctl => ctl as T).ToList();
        }

        /// <summary>
        /// Method to get descendants of controls recursively with desired type info
        /// </summary>
        /// <typeparam name="T">Desired type of controls</typeparam>
        /// <param name="This">ControlCollection to extend</param>
        /// <returns>List of controls with desired type in ControlCollection</returns>
        public static List<T> Descendants<T>(this Control.ControlCollection This) where T : class
        {
            var oResultCtrls = new List<T>();
            // Recursiv die Controls (und SubControls) prüfen
            AddRecursive<T>(This, oResultCtrls);
            return oResultCtrls;
        }

        /// <summary>
        /// Depth-first walk in collection order. A control that matches T is added, but its own
        /// children are not searched, so a match nested inside another match is never returned.
        /// </summary>
        private static void AddRecursive<T>(Control.ControlCollection @this, List<T> result)
            where T : class
        {
            foreach (Control ctl in @this)
            {
                if (ctl is T)
                {
                    result.Add(ctl as T);
                }
                else if (ctl.Controls.Count > 0)
                {
                    // Only non-matching controls with children are descended into.
                    AddRecursive(ctl.Controls, result);
                }
            }
        }

        #endregion
        #region InvokeIfRequired

        /// <summary>
        /// Methode zum Ausführen eines Methodenaufrufs immer im GUI-Thread
        /// </summary>
        /// <param name="This"></param>
        /// <param name="method">Gewünschte auszufühernde Aktion(Delegat)</param>
        /// <returns>Rückgabewert von method</returns>
        public static object InvokeIfRequired(this ISynchronizeInvoke This, Delegate method)
        {
            // On the owning thread the delegate runs directly. Otherwise Invoke blocks until the
            // UI thread has run it.
            if (!This.InvokeRequired)
            {
                // DynamicInvoke wraps an exception thrown by the delegate in a
                // TargetInvocationException.
                return method.DynamicInvoke(new object[] { });
            }
            else
            {
                return This.Invoke(method, (object[])null);
            }
        }

        /// <summary>
        /// Methode zum Ausführen eines Methodenaufrufs immer im GUI-Thread
        /// </summary>
        /// <param name="This"></param>
        /// <param name="method">Gewünschte auszufühernde Aktion(Delegat)</param>
        /// <param name="parameters">Weitere Parameter des Delegaten</param>
        /// <returns>Rückgabewert von method</returns>
        public static object InvokeIfRequired(this ISynchronizeInvoke This, Delegate method, params object[] parameters)
        {
            if (!This.InvokeRequired)
            {
                // parameters must match the delegate signature in count and type, or DynamicInvoke
                // throws.
                return method.DynamicInvoke(parameters);
            }
            else
            {
                return This.Invoke(method, parameters);
            }
        }

        public static object InvokeIfRequired(this ISynchronizeInvoke This, Func<object> method)
        {
            if (!This.InvokeRequired)
            {
                return method.Invoke();
            }
            else
            {
                return This.Invoke(method, (object[])null);
            }
        }

        public static object InvokeIfRequired(this ISynchronizeInvoke This, Func<object> method, params object[] parameters)
        {
            if (!This.InvokeRequired)
            {
                return method.DynamicInvoke(parameters);
            }
            else
            {
                return This.Invoke(method, parameters);
            }
        }

        /// <summary>
        /// On the owning thread this returns the result of method. Off that thread it returns the
        /// IAsyncResult from BeginInvoke without waiting, so the return value means different
        /// things on the two paths.
        /// </summary>
        public static object BeginInvokeIfRequired(this ISynchronizeInvoke This, Func<object> method)
        {
            if (!This.InvokeRequired)
            {
                return method.Invoke();
            }
            else
            {
                return This.BeginInvoke(method, (object[])null);
            }
        }

        /// <summary>
        /// Same split as above. The direct path runs synchronously and returns the result; the
        /// marshalled path queues the call and returns an IAsyncResult.
        /// </summary>
        public static object BeginInvokeIfRequired(this ISynchronizeInvoke This, Delegate method, params object[] parameters)
        {
            if (!This.InvokeRequired)
            {
                return method.DynamicInvoke(parameters);
            }
            else
            {
                return This.BeginInvoke(method, parameters);
            }
        }

        #endregion


        #region Extension Methods for string Type

        /// <summary>
        /// Liefert die Position zurück, an der das Muster beginnt/endet
        /// </summary>
        /// <param name="This"></param>
        /// <param name="strPattern"></param>
        /// <param name="caseSensitive">Groß/Kleinschreibung beachten?</param>
        /// <param name="returnStartIndex">Soll der Startindex des Musters geliefert werden (true) oder der Startindex des Textes nach dem Muster (false)</param>
        /// <returns></returns>
        public static int IndexOfPattern(this string This, string strPattern, bool caseSensitive, bool returnStartIndex)
        {
            // A null source means no match. The pattern is not validated in that case.
            if (This == null)
                return -1;
            System.Text.RegularExpressions.Match m;
            if (caseSensitive)
            {
                // A new Regex is built on every call. An invalid pattern throws ArgumentException.
                Regex r = new Regex(strPattern);
                m = r.Match(This);
            }
            else
            {
                Regex r = new Regex(strPattern, RegexOptions.IgnoreCase);
                m = r.Match(This);
            }
            // With returnStartIndex false, the result is the first index after the match. For
            // example, "abc123" with pattern "\d+" gives 3 as the start and 6 as the end.
            if (m == null || !m.Success)
                return -1;
            else if (returnStartIndex)
                return m.Index;
            else
                return (m.Index + m.Length);
        }

        /// <summary>
        /// Liefert die Position des Vorkommens des strPatterns,
        /// wenn es vorkommt, sonst -1
        /// </summary>
        /// <param name="This">String in dem das Muster gesucht wird</param>
        /// <param name="strPattern">RegEx-Muster, das gesucht wird</param>
        /// <param name="caseSensitive">Case sensitiv suchenj?</param>
        /// <returns>Position des Sting, wenn gefunden, sonst -1</returns>
        public static int IndexOfPattern(this string This, string strPattern, bool caseSensitive)
        {
            if (This == null)
                return -1;
            return This.IndexOfPattern(strPattern, caseSensitive, true);
        }

        /// <summary>
        /// Liefert die Position des Vorkommens des strPatterns,
        /// wenn es vorkommt, sonst -1
        /// </summary>
        /// <param name="This">String in dem das Muster gesucht wird</param>
        /// <param name="strPattern">RegEx-Muster, das gesucht wird</param>
        /// <returns>Position des Sting, wenn gefunden, sonst -1</returns>
        public static int IndexOfPattern(this string This, string strPattern)
        {
            if (This == null)
                return -1;
            // This overload searches case-insensitively, unlike Match and RegexReplace, which are
            // case-sensitive.
            return This.IndexOfPattern(strPattern, false, true);
        }

        /// <summary>
        /// Führt Regex.Match aus; bei null wird ein leerer Text durchsucht
        /// </summary>
        /// <param name="This">String in dem das Muster gesucht wird</param>
        /// <param name="strPattern">RegEx-Muster, das gesucht wird</param>
        /// <returns>Das Match-Objeckt</returns>
        public static System.Text.RegularExpressions.Match Match(this string This, string strPattern)
        {
            Regex r = new Regex(strPattern);
            // A null source is searched as "", so the returned Match is never null.
            return r.Match(This ?? "");
        }

        /// <summary>
        /// String.RegExReplace(strPattern, replacement)
        /// </summary>
        /// <param name="This">String in dem ersetzt werden soll</param>
        /// <param name="strPattern">RegEx-Muster, das ersetzt werden soll</param>
        /// <param name="replacement">Ersatztext</param>
        /// <returns>Ersetzter Text</returns>
        public static string RegexReplace(this string This, string strPattern, string replacement)
        {
            // A null source is returned as null without applying the pattern.
            if (This == null)
                return This;

            Regex r = new Regex(strPattern);
            return r.Replace(This, replacement);
        }

        /// <summary>
        /// String.RegExReplace(strPattern, matchEvaluator)
        /// </summary>
        /// <param name="This">String in dem ersetzt werden soll</param>
        /// <param name="strPattern">RegEx-Muster, das ersetzt werden soll</param>
        /// <param name="matchEvaluator">Funktion zur Ermittlung des des Ersatztextes</param>
        /// <returns>Text mit ersetzten RegExMustern</returns>
        public static string RegexReplace(this string This, string strPattern, MatchEvaluator matchEvaluator)
        {
            if (This == null)
                return This;
            System.Text.RegularExpressions.Regex r = new Regex(strPattern);
            return r.Replace(This, matchEvaluator);
        }

        /// <summary>
        /// String.RegExReplace(strPattern, matchEvaluator, ReExOptions)
        /// </summary>
        /// <param name="This">String in dem ersetzt werden soll</param>
        /// <param name="strPattern">RegEx-Muster, das ersetzt werden soll</param>
        /// <param name="matchEvaluator">Funktion zur Ermittlung des des Ersatztextes</param>
        /// <param name="regexOptions">Optionen</param>
        /// <returns>Text mit ersetzten RegExMustern</returns>
        public static string RegexReplace(this string This, string strPattern, MatchEvaluator matchEvaluator, RegexOptions regexOptions)
        {
            if (This == null)
                return This;
            System.Text.RegularExpressions.Regex r = new Regex(strPattern, regexOptions);
            return r.Replace(This, matchEvaluator);
        }

        /// <summary>
        /// Liefert alles nach einem Zeichen
        /// </summary>
        /// <param name="This"></param>
        /// <param name="separator">Trennzeichen</param>
        /// <returns>Teil-String</returns>
        public static string SubstringAfter(this string This, char separator)
        {
            if (This == null)
                return This;
            int n;
            // Splits at the first occurrence. For example, "a=b=c" with '=' gives "b=c".
            if ((n = This.IndexOf(separator)) != -1)
                return This.Substring(n + 1);
            // A missing separator gives "", not the original string.
            return "";
        }

        /// <summary>
        /// Gets the value of the nth line of this string or
        /// null at index out of range.
        /// </summary>
        /// <param name="This"></param>
        /// <param name="lineNumber">0-based line number.</param>
        /// <param name="throwException">ob eine Execption geworfen werden soll, wenn die Zeile nicht existiert. Ansonsten wird null zurück geliefert</param>
        /// <returns></returns>
        public static string GetLine(this string This, int lineNumber, bool throwException = false)
        {
            if (This == null)
                throw new ArgumentOutOfRangeException(nameof(This), "Source text must not be null");
            // A negative lineNumber only throws when throwException is set. Otherwise the counter
            // never reaches zero and the method returns null.
            if (lineNumber < 0 && throwException)
                throw new ArgumentOutOfRangeException(nameof(lineNumber), lineNumber, "lineNumber must not be negative");

            var l = lineNumber;
            var i = 0;

            // Lines are split on '\n' only, so CRLF text keeps a trailing '\r' on every line
            // except the last.
            for (var p = 0; p < This.Length; p++)
            {
                if (This[p] == '\n')
                {
                    // The post-decrement counts down one line per newline. For example, for
                    // "a\nb\nc" and line 1, the second '\n' at index 3 returns Substring(2, 1) =
                    // "b".
                    if (l-- == 0)
                        return This.Substring(i, p - i);
                    i = p + 1;
                }
            }
            // The text after the last newline is the final line. For example, "a\n" has line 1 =
            // "".
            if (l == 0)
                return This.Substring(i);
            // Out of Range-Exception
            if(throwException)
                throw new ArgumentOutOfRangeException(nameof(lineNumber), lineNumber, "Line number " + lineNumber + " is out of bounds. String contains only " + This.Split('\n').Length + " lines.");
            return null;
        }


        /// <summary>
        /// A null source matches a null entry in values. Non-null strings are compared with
        /// current-culture case-insensitive equality.
        /// </summary>
        public static bool IsAnyOfCI(this string This, params string[] values)
        {
            foreach (string value in values)
            {
                if (value == null && This == null)
                    return true;
                if ((value != null) && (This != null) && This.EqualsCI(value))
                    return true;
            }
            return false;
        }

        public static bool IsAnyOf<T>(this T This, params T[] values)
            where T : IComparable
        {
            foreach (var value in values)
            {
                // null equals null here. A non-null value is only compared through CompareTo, not
                // Equals.
                if (value == null && This == null)
                    return true;
                if ((value != null) && (This != null) && This.CompareTo(value) == 0)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Ermittelt, ob value nur gültige Flags enthält
        /// </summary>
        /// <typeparam name="TEnum"></typeparam>
        /// <param name="value"></param>
        /// <returns></returns>
        public static bool IsValidFlagsValue<TEnum>(this int value) where TEnum : struct, Enum
        {
            // A negative value returns false before the Flags check, so for such input a non-Flags
            // enum does not throw.
            if (value < 0) return false; // [Flags] enums are non-negative

            Type t = typeof(TEnum);
            if (!Attribute.IsDefined(t, typeof(FlagsAttribute)))
                throw new ArgumentException("Enum must be marked with [Flags].", nameof(TEnum));

            ulong valid = 0;
            foreach (var v in Enum.GetValues(t))
                valid |= Convert.ToUInt64((Enum)v);

            return (value & ~(int)valid) == 0;
        }

        /// <summary>
        /// Text des DescriptionAttribute eines Enum-Werts; ohne Attribut sein Name.
        /// </summary>
        public static string Description(this Enum This)
        {
            var field = This.GetType().GetField(This.ToString());
            var attr = field == null ? null : (DescriptionAttribute)Attribute.GetCustomAttribute(field, typeof(DescriptionAttribute));
            return attr == null ? This.ToString() : attr.Description;
        }

        /// <summary>
        /// Versteckt das new System.Uri, um automatisch eine Uri zurückzugeben
        /// </summary>
        /// <param name="This"></param>
        /// <param name="relativeUri"></param>
        /// <returns></returns>
        public static System.Uri Combine(this Uri This, string relativeUri)
        {
            return new Uri(This, relativeUri);
        }

        /// <summary>
        /// Case-insensitive Variante von StartsWith()
        /// </summary>
        /// <param name="This"></param>
        /// <param name="searchValue"></param>
        /// <returns></returns>
        public static bool StartsWithCI(this string This, string searchValue)
        {
            // A null source is treated as "". An empty searchValue always returns true, and a null
            // searchValue throws.
            return (This ?? "").StartsWith(searchValue, StringComparison.CurrentCultureIgnoreCase);
        }
        public static bool StartsWithAnyOf(this string This, params string[] searchValues)
        {
            return (This ?? "").StartsWithAnyOf(StringComparison.CurrentCulture, searchValues);
        }
        public static bool StartsWithAnyOfCI(this string This, params string[] searchValues)
        {
            return (This ?? "").StartsWithAnyOf(StringComparison.CurrentCultureIgnoreCase, searchValues);
        }
        /// <summary>
        /// Returns true at the first match in array order. An empty list returns false.
        /// </summary>
        private static bool StartsWithAnyOf(this string This, StringComparison comparisationType, params string[] searchValues)
        {
            foreach (string searchValue in searchValues)
            {
                if (This.StartsWith(searchValue, comparisationType))
                    return true;
            }
            return false;
        }
        public static bool StartsWithAnyOf(this string This, params char[] searchValues)
        {
            return (This ?? "").StartsWithAnyOf(StringComparison.CurrentCulture, searchValues);
        }
        public static bool StartsWithAnyOfCI(this string This, params char[] searchValues)
        {
            return (This ?? "").StartsWithAnyOf(StringComparison.CurrentCultureIgnoreCase, searchValues);
        }
        private static bool StartsWithAnyOf(this string This, StringComparison comparisationType, params char[] searchValues)
        {
            foreach (var searchValue in searchValues)
            {
                // Each char is compared as a one-character string so the culture comparison
                // applies.
                if (This.StartsWith(searchValue.ToString(), comparisationType))
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Case-insensitive Variante von EndsWith()
        /// </summary>
        /// <param name="This"></param>
        /// <param name="searchValue"></param>
        /// <returns></returns>
        public static bool EndsWithCI(this string This, string searchValue)
        {
            return (This ?? "").EndsWith(searchValue, StringComparison.CurrentCultureIgnoreCase);
        }
        public static bool EndsWithAnyOf(this string This, params string[] searchValues)
        {
            return (This ?? "").EndsWithAnyOf(StringComparison.CurrentCulture, searchValues);
        }
        public static bool EndsWithAnyOfCI(this string This, params string[] searchValues)
        {
            return (This ?? "").EndsWithAnyOf(StringComparison.CurrentCultureIgnoreCase, searchValues);
        }
        /// <summary>
        /// Same rules as the StartsWith variants: first match wins, and an empty list gives false.
        /// </summary>
        private static bool EndsWithAnyOf(this string This, StringComparison comparisationType, params string[] searchValues)
        {
            foreach (string searchValue in searchValues)
            {
                if (This.EndsWith(searchValue, comparisationType))
                    return true;
            }
            return false;
        }
        public static bool EndsWithAnyOf(this string This, params char[] searchValues)
        {
            return (This ?? "").EndsWithAnyOf(StringComparison.CurrentCulture, searchValues);
        }
        public static bool EndsWithAnyOfCI(this string This, params char[] searchValues)
        {
            return (This ?? "").EndsWithAnyOf(StringComparison.CurrentCultureIgnoreCase, searchValues);
        }
        private static bool EndsWithAnyOf(this string This, StringComparison comparisationType, params char[] searchValues)
        {
            foreach (var searchValue in searchValues)
            {
                if (This.EndsWith(searchValue.ToString(), comparisationType))
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Ersetzt x.IndexOf(y) >= 0
        /// </summary>
        /// <param name="This"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        public static bool ContainsCI(this string This, string value)
        {
            // A null value gives false rather than an exception. A null source is searched as "".
            if (value == null)
                return false;
            return (This ?? "").IndexOf(value, StringComparison.CurrentCultureIgnoreCase) > -1;
        }

        /// <summary>
        /// Ersetzt x.IndexOf(y) > -1
        /// </summary>
        /// <param name="This"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        [Obsolete("Case-insensitive Variante: ContainsCI()")]
        public static bool Contains(this string This, string value, bool ignoreCase)
        {
            // A null source throws here, unlike ContainsCI.
            return (This.IndexOf(value, ((ignoreCase) ? StringComparison.CurrentCultureIgnoreCase : StringComparison.CurrentCulture)) > -1);
        }

        /// <summary>
        /// ContainsOneOf
        /// </summary>
        /// <param name="This"></param>
        /// <param name="searchValues"></param>
        /// <returns></returns>
        [Obsolete("ContainsAnyOf() verwenden")]
        public static bool ContainsOneOf(this string This, params string[] searchValues)
        {
            foreach (var searchValue in searchValues)
            {
                if ((This ?? "").Contains(searchValue))
                    return true;
            }
            return false;
        }
        public static bool ContainsAnyOf(this string This, params string[] searchValues)
        {
            foreach (var searchValue in searchValues)
            {
                // Ordinal, case-sensitive search. An empty entry in searchValues always matches.
                if ((This ?? "").Contains(searchValue))
                    return true;
            }
            return false;
        }
        public static bool ContainsAnyOfCI(this string This, params string[] searchValues)
        {
            foreach (var searchValue in searchValues)
            {
                // An empty searchValue matches at index 0, so it counts as contained.
                if ((This ?? "").IndexOf(searchValue, StringComparison.CurrentCultureIgnoreCase) > -1)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Ersetzt x.IndexOf(y) > -1
        /// </summary>
        /// <param name="This"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        [Obsolete("Case-insensitive Variante: ContainsCI()")]
        public static bool Contains(this string This, string value, StringComparison comparisationType)
        {
            return (This.IndexOf(value, comparisationType) > -1);
        }

        /// <summary>
        /// CaseInsenite-Variante von IndexOf()
        /// </summary>
        /// <param name="This"></param>
        /// <param name="searchValue"></param>
        /// <returns></returns>
        public static int IndexOfCI(this string This, string searchValue)
        {
            return (This ?? "").IndexOf(searchValue, StringComparison.CurrentCultureIgnoreCase);
        }


        /// <summary>
        /// Case-insensitive Variante von Equals()
        /// </summary>
        /// <param name="This"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        public static bool EqualsCI(this string This, string value)
        {
            // null is treated as "", so null.EqualsCI("") is true, while a null value never
            // matches.
            return (This ?? "").Equals(value, StringComparison.CurrentCultureIgnoreCase);
        }

        /// <summary>
        /// Liefert die nächsten length Zeichen von links
        /// </summary>
        /// <param name="This">Quellstring</param>
        /// <param name="length">Anzahl der Zeichen</param>
        /// <returns>Die nächsten length Zeichen von links</returns>
        public static string Left(this string This, int length)
        {
            // A length at or above the string length returns the whole string. A negative length
            // lets Substring throw.
            if (length >= This.Length)
                return This;
            return This.Substring(0, length);
        }

        /// <summary>
        /// Liefert die nächsten length Zeichen von rechts
        /// </summary>
        /// <param name="This">Quellstring</param>
        /// <param name="length">Anzahl der Zeichen</param>
        /// <returns>Die nächsten length Zeichen von rechts</returns>
        public static string Right(this string This, int length)
        {
            if (length >= This.Length)
                return This;
            // For example, "abcdef" with length 2 gives Substring(4, 2) = "ef".
            return This.Substring(This.Length - length, length);
        }

        public static string TwistAtChar(this string This, char twister)
        {
            if (!This.Contains(twister))
                return This;
            // Swaps the parts around the first occurrence. For example, "ab:cd:ef" with ':' gives
            // "cd:ef:ab".
            return This.SubstringAfter(twister) + $"{twister}" + This.Substring(0, This.IndexOf(twister));

        }
        #endregion

        #region Methods of Dictionary
        /// <summary>
        /// Adds the key or overwrites its value, so no duplicate-key exception is thrown.
        /// </summary>
        public static void AddOrSet<TKey, TValue>(this Dictionary<TKey, TValue> This, TKey key, TValue value)
        {
            if(!This.ContainsKey(key))
            {
                This.Add(key, value);
            } else
            {
                This[key] = value;
            }
        }

        /// <summary>
        /// Gibt den ersten Schlüssel zurück, der einem Wert entspricht
        /// </summary>
        /// <typeparam name="TKey"></typeparam>
        /// <typeparam name="TValue"></typeparam>
        /// <param name="This"></param>
        /// <param name="value">Wert, der gesucht wird</param>
        /// <returns></returns>
        public static TKey GetKeyByValue<TKey, TValue>(this Dictionary<TKey, TValue> This, TValue value)
                where TValue : IComparable
        {
            // ContainsValue uses default equality, but the selection below uses CompareTo. The
            // first key in dictionary enumeration order is returned.
            if (This.ContainsValue(value))
                return This.Where(x => 
                { 
                    var item = x;
                    return item.Value.CompareTo(value) == 0; 
                })
                     .Select(x => 
                     { 
                         var item = x; 
                         return item.Key; 
                     })
                     .First();
            // A missing value throws instead of returning default(TKey).
            throw new KeyNotFoundException(string.Format("Value '{0}' not found", (object)value));
        }
        #endregion

        #region Methods of System.Xml.XmlAttribute
        public static string GetValueOrDefault(this System.Xml.XmlAttribute This, string DefaultValue = null)
        {
            if (This != null)
                return This.Value;
            return DefaultValue;
        }

        #endregion

        #region Methods of System.Data.DataTable

        /// <summary>
        /// Deferred evaluation. The predicate runs while the caller enumerates, over Rows in their
        /// current order.
        /// </summary>
        public static IEnumerable<System.Data.DataRow> FindAll(this System.Data.DataTable dt,
                               Predicate<System.Data.DataRow> condition)
        {
            foreach (System.Data.DataRow row in dt.Rows)
            {
                if (condition.Invoke(row))
                    yield return row;
            }
        }

        public static DataRow Find(this System.Data.DataTable dt,
                       Predicate<System.Data.DataRow> condition)
        {
            foreach (System.Data.DataRow row in dt.Rows)
            {
                if (condition.Invoke(row))
                    return row;
            }
            return null;
        }

        /// <summary>
        /// The index is the row's position in Rows, counted from 0.
        /// </summary>
        public static int FindIndex(this System.Data.DataTable dt,
                       Predicate<System.Data.DataRow> condition)
        {
            int index = -1;
            foreach (System.Data.DataRow row in dt.Rows)
            {
                index++;
                if (condition.Invoke(row))
                    return index;
            }
            return -1;
        }

        #endregion

        #region Extension Methods for Windows.Forms Controls

        public static string[] Split(this string This, string separator)
        {
            // A null source gives a one-element array holding null, not an empty array.
            if (This == null)
                return new string[1];
            // StringSplitOptions.None keeps empty entries. For example, "a,,b" split on "," gives
            // three parts.
            return This.Split(new string[] { separator }, StringSplitOptions.None);
        }

        #endregion

        #region Extensions for DataGridViewColumnCollection
        
        public static List<DataGridViewColumn> ToList(this DataGridViewColumnCollection This)
        {
            // The column count is only a capacity hint. The list holds every column in collection
            // order.
            var oControlList = new List<DataGridViewColumn>(This.GetColumnCount(DataGridViewElementStates.None));
            foreach (DataGridViewColumn oCtrl in This)
                oControlList.Add(oCtrl);
            return oControlList;
        }
        #endregion

        #region Extensions for ComboBox
        public static int Add<T>(this ComboBox.ObjectCollection This, T value, string displayText)
        {
            // The item is wrapped so the combo box shows displayText while Value keeps the typed
            // value.
            return This.Add(new ValueWithText<T>(displayText, value));
        }

        public static T SelectedItemValue<T>(this ComboBox This, T defaultValue = default(T))
        {

            // Items that are not ValueWithText<T> give defaultValue, as does no selection.
            ValueWithText<T> selValue = This.SelectedItem as ValueWithText<T>;
            if (selValue != null)
                return selValue.Value;
            return defaultValue;
        }

        public static void SelectedItemByValue<T>(this ComboBox This, T value)
            where T : IComparable
        {
            // The foreach cast throws InvalidCastException if any item is not a ValueWithText<T>.
            // The first item that compares equal is selected.
            foreach (ValueWithText<T> item in This.Items)
            {
                if (item.Value.CompareTo(value) == 0)
                {
                    This.SelectedItem = item;
                    return;
                }
            }
            // Wenn nicht gefunden: Selection löschen
            This.SelectedIndex = -1;
        }
        #endregion


        #region Extensions for Windows.Forms.Control

        /// <summary>
        /// Reads the non-public IsLayoutSuspended property of Control through reflection, looked up
        /// once per type load.
        /// </summary>
        private static System.Reflection.PropertyInfo layoutSuspendCountProperty =
            typeof(System.Windows.Forms.Control).GetProperty("IsLayoutSuspended", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);

        public static bool IsLayoutSuspended(this System.Windows.Forms.Control control)
        {
            return (bool)layoutSuspendCountProperty.GetValue(control);
        }
        #endregion


        /// <summary>
        /// Case-insensitive Variante von Replace()
        /// </summary>
        /// <param name="This"></param>
        /// <param name="oldValue"></param>
        /// <param name="newValue"></param>
        /// <returns></returns>
        public static string ReplaceCI(this string This, string oldValue, string newValue)
        {

            return Regex.Replace(
                This,
                Regex.Escape(oldValue),
                newValue.Replace("$", "$$"),
                RegexOptions.IgnoreCase);
        }

        #region Extensions for IDatareader
        public static IEnumerable<object[]> AsEnumerableOfObject(this System.Data.IDataReader rdr)
        {
            // One array is reused for every row. Each yielded array is overwritten by the next
            // Read, so callers must copy values they keep.
            var obtVals = new object[rdr.FieldCount];
            try
            {
                while (rdr.Read())
                {
                    rdr.GetValues(obtVals);
                    yield return obtVals;
                }
            }
            finally
            {
                // The reader is disposed when enumeration finishes or when the enumerator is
                // disposed early, so it can be enumerated only once.
                rdr.Dispose();
            }
        }

        public static IEnumerable<System.Data.IDataReader> AsEnumerable(this System.Data.IDataReader rdr)
        {
            var obtVals = new object[rdr.FieldCount];
            try
            {
                while (rdr.Read())
                {
                    // The same reader instance is yielded on every row, positioned on the current
                    // record.
                    yield return rdr;
                }
            }
            finally
            {
                rdr.Dispose();
            }
        }
        #endregion



        #region IDictionary<T>
        /// <summary>
        /// Versucht, den Wert des IDictionary<TKey,TValue> zurückzugeben.
        /// Wenn nicht vorhanden, wird default(TValue) zurückgeliefert
        /// (Gegenstück zu TryParse)
        /// </summary>
        /// <typeparam name="TKey"></typeparam>
        /// <typeparam name="TValue"></typeparam>
        /// <param name="This"></param>
        /// <param name="key"></param>
        /// <returns></returns>
        public static TValue TryGet<TKey, TValue>(this IDictionary<TKey, TValue> This, TKey key)
        {
            TValue val;
            // A missing key gives default(TValue), which cannot be told apart from a stored
            // default value.
            if (!This.TryGetValue(key, out val))
                return default(TValue);
            return val;
        }
        #endregion

    }

    /// <summary>
    /// Helfer-Klasse für im GUI von der Klasse erbende Klasse, deren Value von einem anderen Type ist
    /// </summary>
    public class ValueWithText<T>
    {
        string text;
        T value;

        /// <summary>
        /// Ctor
        /// </summary>
        public ValueWithText(string text, T value)
        {
            this.text = text;
            this.value = value;
        }
        public override string ToString()
        {
            // The combo box shows this text, while the item itself carries Value.
            return text;
        }
        public T Value { get { return value; } }
    }

}
