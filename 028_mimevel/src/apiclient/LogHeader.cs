/*
 * Describes one header entry for request logs: a key, a value and an action that ToString uses to
 * print the pair in full, print the key with a fixed mask in place of the value, or print nothing.
 */
namespace mimevel.interfaces.enums
{
    public enum InterfaceLogHeaderAction
    {
        NoLog = 0,
        Log = 1,
        Anonymise = 2,
        // Further names of the three actions, as the partner clients use them.
        Hide = NoLog,
        Replace = Log,
        OnlyIDIncludeValue = Log,
        Mask = Anonymise,
        ObscureValue = Anonymise,
        SuppressValue = Anonymise
    }
}

namespace mimevel.apiclient
{
    using mimevel.interfaces.enums;

    public class LogHeader
    {
        private string _Key;
        private string _Value;
        private InterfaceLogHeaderAction _LogLevel;


        /// <summary>
        /// An action left unset stays Log, so the value is printed in full.
        /// </summary>
        public LogHeader()
        {
            LogLevel = InterfaceLogHeaderAction.Log;
        }

        public LogHeader(string strKey, string strValue)
        {
            LogLevel = InterfaceLogHeaderAction.Log;
            Key = strKey;
            Value = strValue;
        }

        public LogHeader(string strKey, string strValue, InterfaceLogHeaderAction oLogLevel)
        {
            LogLevel = InterfaceLogHeaderAction.Log;
            Key = strKey;
            Value = strValue;
            LogLevel = oLogLevel;
        }

        public string Key
        {
            get { return _Key; }
            set
            {
                _Key = value;

            }
        }


        public string Value
        {
            get { return _Value; }
            set
            {
                _Value = value;

            }
        }

        public InterfaceLogHeaderAction LogLevel
        {
            get { return _LogLevel; }
            set
            {
                _LogLevel = value;
            }
        }

        public override string ToString()
        {
            // Example: Key "Token" and Value "abc" give "Token abc" under Log, "Token xxxxxxxxxx"
            // under Mask, and "" under Hide, which drops the key too.
            switch (LogLevel)
            {
                case InterfaceLogHeaderAction.NoLog:
                    return "";
                case InterfaceLogHeaderAction.Anonymise:
                    return Key + " " + "xxxxxxxxxx";
                case InterfaceLogHeaderAction.Log:
                    return Key + " " + Value;
            }
            return Key + " " + Value;

        }
    }
}
