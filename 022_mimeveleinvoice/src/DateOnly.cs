using System;

namespace mimevel.einvoice
{
    /// <summary>
    /// The date without a time of day, for net48, which lacks .NET 6's System.DateOnly.
    /// </summary>
    public readonly struct DateOnly
    {
        private readonly DateTime date;

        private DateOnly(DateTime dateTime)
        {
            date = dateTime.Date;
        }

        public static DateOnly FromDateTime(DateTime dateTime) => new DateOnly(dateTime);

        public static DateOnly ParseExact(string s, string format) => new DateOnly(DateTime.ParseExact(s, format, null));

        public override string ToString() => date.ToShortDateString();
    }
}
