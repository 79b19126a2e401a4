namespace mimevel.apiclient.secupay
{
    /// <summary>
    /// Defines the PaymentMethod.
    /// </summary>
    public enum PaymentMethod
    {
        /// <summary>
        /// PaymentMethod "Secupay debits" values is "secupaydebits".
        /// </summary>
        Secupaydebits,

        /// <summary>
        /// PaymentMethod "Secupay prepays" values is "secupayprepays".
        /// </summary>
        Secupayprepays,

        /// <summary>
        /// PaymentMethod "Secupay payout" values is "secupaypayout".
        /// </summary>
        Secupaypayout
    }
}
