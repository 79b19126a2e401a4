namespace bafin {

    /// <summary>
    /// The binding of the BaFin MVP portal's services: SOAP 1.1 over HTTPS with the largest quotas.
    /// </summary>
    internal static class MvpPortal {

        public static System.ServiceModel.BasicHttpBinding GetBinding() {
            System.ServiceModel.BasicHttpBinding result = new System.ServiceModel.BasicHttpBinding();
            result.MaxBufferSize = int.MaxValue;
            result.ReaderQuotas = System.Xml.XmlDictionaryReaderQuotas.Max;
            result.MaxReceivedMessageSize = 2147483647;
            result.AllowCookies = true;
            result.Security.Mode = System.ServiceModel.BasicHttpSecurityMode.Transport;
            return result;
        }
    }
}
