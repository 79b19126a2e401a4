/*
 * Designer control for a timed connection action, plus a converter and a validation rule that turn
 * a second count into German duration text and back. FormatDurationHumanReadable splits seconds
 * across the shared units table from largest to smallest unit. TryParseValue reads text such as "2
 * Tage 3 Stunden" back into seconds and returns -1 on any failure. TimeoutConverter uses both
 * directions for binding, and TimeoutValidationRule rejects any input that TryParseValue maps to a
 * negative value. The script buttons forward to base-class helpers with DesignedConnection.
 */
using garveLin.ProcessDesigner.Misc;

using System;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace garveLin.ProcessDesigner.Controls.StateMachineItemsDesigners
{
    public partial class ConnectionAction_timeout : StateMachineActionItemsDesignerBase
    {

        public ConnectionAction_timeout()
        {
            this.DataContext = this;
            InitializeComponent();
        }

        protected override void UpdateUI()
        {
            base.UpdateUI();
        }

        /// <summary>
        /// Ordered from largest to smallest, which the greedy split in FormatDurationHumanReadable
        /// relies on. Each entry gives the display name, the plural suffix, the seconds per unit
        /// and the short forms accepted when parsing.
        /// </summary>
        static Unit[] units = {
            new Unit("Woche", "n", 604800, "week"),
            new Unit("Tag", "e", 86400, "day", "d"),
            new Unit("Stunde", "n", 3600, "hour", "h"),
            new Unit("Minute", "n", 60, "min", "m"),
            new Unit("Sekunde", "n", 1, "sek", "s") };

        /// <summary>
        /// Immutable description of one duration unit: the plural is unitName +
        /// unitNamePluralization, and the alternatives are only used for exact, case-insensitive
        /// matches during parsing.
        /// </summary>
        private class Unit
        {
            public readonly string unitName;
            public readonly string unitNamePluralization;
            public readonly int secondsPerUnit;
            public readonly string[] alternatives;

            public Unit(string unitName, string unitNamePluralization, int secondsPerUnit, params string[] alternatives)
            {
                this.unitName = unitName;
                this.unitNamePluralization = unitNamePluralization;
                this.secondsPerUnit = secondsPerUnit;
                this.alternatives = alternatives;
            }
        }

        /// <summary>
        /// Greedy split: e.g. 3661 gives "1 Stunde 1 Minute 1 Sekunde", and 7200 gives "2 Stunden".
        /// Units with a zero count are skipped, so 0 or a negative value gives an empty string.
        /// </summary>
        public static string FormatDurationHumanReadable(int value)
        {
            var sb = new StringBuilder();
            foreach (var unit in units)
            {
                long remainder;
                int quotient = (int)Math.DivRem(value, unit.secondsPerUnit, out remainder);
                if (quotient >= 1)
                {
                    if (sb.Length > 0)
                        sb.Append(" ");
                    if (quotient == 1)
                        sb.AppendFormat("{0} {1}", quotient, unit.unitName);
                    else
                        sb.AppendFormat("{0} {1}{2}", quotient, unit.unitName, unit.unitNamePluralization);
                    // Only the leftover seconds are carried on to the next, smaller unit.
                    value = (int)remainder;
                }

            }

            return sb.ToString();
        }

        string Pluralize(int num, string Name, string pluralSuffix)
        {
            if (num == 1) return num + Name;
            else return num + Name + pluralSuffix;
        }
        /// <summary>
        /// Adds up every "number unit" pair found in the input. For example, "2 Tage 3 Stunden"
        /// gives 2*86400 + 3*3600 = 183600. The result is -1 when nothing matches or any pair
        /// fails.
        /// </summary>
        internal static double TryParseValue(string input)
        {
            // -1 is the failure sentinel, so an empty input or one without any match returns -1.
            double seconds = -1;
            try
            {
                // Group 1 captures the digits and group 2 the unit word, taken from the unit names
                // with an optional plural suffix and from the alternatives.
                string pattern = @"([0-9]+) (" + string.Join("|", units.Cast<Unit>().Select(u => u.unitName + u.unitNamePluralization + "?").ToArray()) + string.Join("|", units.Cast<Unit>().Select(u => string.Join("|", u.alternatives)).ToArray()) + ")";
                var matches = Regex.Matches(input, pattern, RegexOptions.IgnoreCase);

                foreach (Match match in matches)
                {
                    // First looks for a unit whose name starts the matched word, ignoring case, so
                    // "Tage" maps to Tag. Only if none fits does it look for an exact match among
                    // the alternatives.
                    Unit unit = units.Where(u => match.Groups[2].Captures[0].Value.StartsWith(u.unitName, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault();
                    if (unit == null)
                        unit = units.Where(u => u.alternatives.Contains(match.Groups[2].Captures[0].Value, StringComparer.CurrentCultureIgnoreCase)).FirstOrDefault();
                    if (unit != null)
                    {
                        double val = 0.0;
                        if (double.TryParse(match.Groups[1].Value.TrimStart().Split(' ')[0], out val))
                        {
                            // The first good pair replaces the -1 sentinel with 0 before adding.
                            if (seconds < 0)
                                seconds = 0;
                            seconds += val * unit.secondsPerUnit;
                            continue;
                        }
                        else
                        {
                            // One bad pair discards everything summed so far.
                            seconds = -1;
                            break;
                        }
                    }
                    else
                    {
                        seconds = -1;
                        break;
                    }
                }

            }
            catch
            {
                seconds = -1;
            }

            return seconds;
        }

        private void buttonSelectScript_Click(object sender, RoutedEventArgs e)
        {
            base.ShowSelectScript(sender, base.DesignedConnection);
        }

        private void buttonEditScript_Click(object sender, RoutedEventArgs e)
        {
            base.EditScript(sender, base.DesignedConnection);
        }
    }



    public class TimeoutConverter : IValueConverter
    {
        /// <summary>
        /// A null value is passed back unchanged. A double, int or numeric string is truncated to
        /// whole seconds. Any other type leaves seconds at 0 and so gives an empty string.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value == null) return value;

            int seconds = 0;

            if (value.GetType() == typeof(double))
                seconds = (int)((double)value);
            else if (value.GetType() == typeof(int))
                seconds = (int)value;
            else if (value is string)
            {
                try
                {
                    double i = 0;
                    if (double.TryParse((value as string), out i)) seconds = (int)i;
                }
                catch (Exception) { return value; }
            }

            return ConnectionAction_timeout.FormatDurationHumanReadable(seconds);
        }

        /// <summary>
        /// Yields the parsed seconds as a double, or -1 when the text can't be parsed.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return ConnectionAction_timeout.TryParseValue((string)value);
        }
    }

    public class TimeoutValidationRule : ValidationRule
    {
        public TimeoutValidationRule() : base() { }
        /// <summary>
        /// Valid only when TryParseValue gives 0 or more. A -1 result gives the "could not be
        /// processed" message, and an exception such as a failed cast gives an error text with its
        /// message.
        /// </summary>
        public override System.Windows.Controls.ValidationResult Validate(object value, System.Globalization.CultureInfo cultureInfo)
        {
            double output = -1;
            try
            {
                output = ConnectionAction_timeout.TryParseValue((string)value);
            }
            catch (Exception ex)
            {
                return new System.Windows.Controls.ValidationResult(false, "Fehler beim vearbeiten der Eingabe " + ex.Message);
            }

            if (output < 0.0)
            {
                return new System.Windows.Controls.ValidationResult(false, "Die Zeitangabe konnte nicht verarbeitet werden");
            }
            else
            {
                return new System.Windows.Controls.ValidationResult(true, null);
            }
        }
    }
}
