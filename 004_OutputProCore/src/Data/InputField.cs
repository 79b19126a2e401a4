/*
 * Describes one input field by identifier, query key, label and size, with its kind of control
 * chosen from InputFieldType.
 */
using System;

namespace OutputPro.Core.Data
{
    public class InputField
    {
        public string Identifier { get; set; }
        public string QueryKey { get; set; }
        public string Label { get; set; }
        public int Size { get; set; }
        public InputFieldType Type { get; set; }
    }

    public enum InputFieldType
    {
        Checkbox,
        ComboBox,
        Date,
        DateTime,
        Time,
        Text,
        Integer
    }
}
