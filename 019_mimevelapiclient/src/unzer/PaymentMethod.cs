namespace mimevel.apiclient.unzer
{
    /// <summary>
    /// Defines the PaymentMethod.
    /// </summary>
    public enum PaymentMethod
    {
        /// <summary>
        /// PaymentMethod "Sofort" values is "sofort".
        /// </summary>
        Sofort,

        /// <summary>
        /// PaymentMethod "Credit Card" values is "card".
        /// </summary>
        CreditCard,

        /// <summary>
        /// PaymentMethod "PayPal" values is "paypal".
        /// </summary>
        PayPal
    }
}
