/*
 * Formats a single variable value, identified by a Key attribute, and adds a suffix.
 * VariableFormatDefinitions is the XML root that holds a list of such formats.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace OutputPro.Core.Template
{
    public class VariableFormat
    {
        [XmlAttribute("key")]
        public string Key { get; set; }

        public string Format { get; set; }

        public string Description { get; set; }

        public string Suffix { get; set; }

        public string Fallback { get; set; }

        public VariableFormat() { }

        public VariableFormat(string format, string description, string suffix, string fallback)
        {
            Format = format;
            Description = description;
            Suffix = suffix;
            Fallback = fallback;
        }

        /// <summary>
        /// IFormattable values such as numbers and dates always use Format, with the current
        /// culture because the provider is null. For example, 3.5 with "0.00" and suffix " kg"
        /// gives "3.50 kg". Other values use their text, and Fallback applies only when that text
        /// is null or empty.
        /// </summary>
        public string Apply(object value)
        {
            if (value is IFormattable formattable)
            {
                return formattable.ToString(Format, null) + Suffix;
            }

            if (!string.IsNullOrEmpty(value?.ToString()))
            {
                return value?.ToString() + Suffix;
            }

            if (!string.IsNullOrEmpty(Fallback))
            {
                return Fallback + Suffix;
            }

            return "";
        }
    }

    [XmlRoot("VariableFormatDefinitions")]
    public class VariableFormatDefinitions
    {
        /// <summary>
        /// Each item is written as a VariableFormat element directly under the root, with no
        /// wrapping list element.
        /// </summary>
        [XmlElement("VariableFormat")]
        public List<VariableFormat> Items { get; set; } = new List<VariableFormat>();
    }
}
