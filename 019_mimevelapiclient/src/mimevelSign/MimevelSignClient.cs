/*
 * Client for a PDF signing service. SignFile and SignFileAsync get a request from the attribute on
 * GetSignRequest and serialise the Request config to XML for the log. They build a multipart body
 * of the PDF, the signature image and the config XML using the request's own Boundary, which
 * FetchBinary_int also puts into Content-Type, and return the reply bytes. Init chooses the base
 * URL from the environment setting, and AddAuthToRequest adds the owner header on top of the base
 * authentication.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading.Tasks;
using mimevel.apiclient.mimevelSign.sign.post;
using mimevel.interfaces;
using static mimevel.common.mdCommonTypes;

namespace mimevel.apiclient.mimevelSign
{
    public class MimevelSignClient : APIClient, IAPIClient
    {
        #region URLs

        private const string URL_PRODUCTION = "https://sign.prod.docsigner.example/signer";
        private const string URL_PRODUCTION2 = "https://sign2.prod.docsigner.example/signer";
        private const string URL_STAGING = "https://staging-sign.docsigner.example/signer";
        private const string URL_DEV = "https://dev-sign.docsigner.example/signer";

        #endregion

        #region Settings Names

        public const string SETTING_ENVIRONMENT = "environment";
        public const string SETTING_USE_BACKUP_SIGNER = "useBackupSigner";

        #endregion

        public const string INTERFACE_NAME = "MimevelSign";

        public const string HEADER_OWNER = "X-Owner";

        public MimevelSignClient(
            Dictionary<string, object> settings,
            string partnerName) : base(settings, partnerName) { }

        public override string InterfaceName
        {
            get { return INTERFACE_NAME; }
        }

        /// <summary>
        /// Reports the client as available without any check.
        /// </summary>
        public override bool IsAvailable()
        {
            return true;
        }

        public byte[] SignFile(byte[] pdf, byte[] signatureImage, Request payload)            
        {                        
            APIClientRequest request = GetSignRequest();            
            string payloadToLog = "";
            try
            {
                // The XML is only the log text here; the same serialisation is repeated inside
                // GetSigningRequestPayload for the config part. A serialisation failure is wrapped
                // in APIClientException.
                payloadToLog = SerializeObjectToXMLString(payload);
            }
            catch (Exception ex)
            {
                throw new APIClientException(ex.Message, ex);
            }
            // Uses request.Boundary so the body separators match the Content-Type header set at
            // send time.
            byte[] data = GetSigningRequestPayload(request.Boundary, pdf, signatureImage, payload);
            return request.FetchBinary(data, payloadToLog);
        }
       
        /// <summary>
        /// POST to /sign as multipart, with auth and every request logged. NoInlining keeps this
        /// frame visible to APIClientRequest.Get, which reads this attribute from its caller.
        /// </summary>
        [APIClientRequest("POST", "/sign", "multipart/form-data", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        [MethodImpl(MethodImplOptions.NoInlining)]
        private APIClientRequest GetSignRequest()
        {
            return APIClientRequest.Get(this);
        }

        public async Task<byte[]> SignFileAsync(byte[] pdf, byte[] signatureImage, Request payload)
        {
            APIClientRequest request = GetSignRequest();            
            string payloadToLog = "";
            try
            {
                payloadToLog = SerializeObjectToXMLString(payload);
            }
            catch (Exception ex)
            {
                throw new APIClientException(ex.Message, ex);
            }
            byte[] data = GetSigningRequestPayload(request.Boundary, pdf, signatureImage, payload);
            // Same payload building as SignFile, but the fetch is awaited without blocking.
            return await request.FetchBinaryAsync(data, payloadToLog);
        }

        /// <summary>
        /// Parts are added in the order pdf, signature, config, with file names pdf.pdf,
        /// signature.png and config; the config part holds the XML as UTF-8.
        /// </summary>
        public byte[] GetSigningRequestPayload(string boundary, byte[] pdf, byte[] signatureImage, Request payload)
        {
            List<MultiPartItem> multiPartItems = new List<MultiPartItem>();
            multiPartItems.Add(new MultiPartItem("pdf", pdf, "pdf.pdf"));
            multiPartItems.Add(new MultiPartItem("signature", signatureImage, "signature.png"));
            string payloadToLog = "";
            try
            {
                payloadToLog = SerializeObjectToXMLString(payload);
                multiPartItems.Add(new MultiPartItem("config", Encoding.UTF8.GetBytes(payloadToLog), "config"));
            }
            catch (Exception ex)
            {
                throw new APIClientException(ex.Message, ex);
            }
            return FormatItemsAsMultipartData(boundary, multiPartItems);
        }

        public override void AddAuthToRequest(WebRequest oRequest)
        {
            base.AddAuthToRequest(oRequest);
            // The owner header carries the partner name passed to the constructor.
            oRequest.Headers.Add(HEADER_OWNER, PartnerName);
        }

        protected override void Init(Dictionary<string, object> settings, string subType)
        {
            base.Init(settings, subType);

            object oTemp;
            // Production, Staging or Development picks the URL. Any other value leaves baseUrl as
            // base.Init set it, and a missing setting falls back to the development URL.
            if (settings.TryGetValue(SETTING_ENVIRONMENT, out oTemp))
            {
                switch (mimevel.common.mdCommonTypes.MakeText(oTemp))
                {
                    case "Production":                        
                        // Only the presence of the backup key is checked, not its value, so any
                        // entry selects the second production URL.
                        if (settings.TryGetValue(SETTING_USE_BACKUP_SIGNER, out oTemp)) 
                        {                        
                            baseUrl = URL_PRODUCTION2;
                        }
                        else
                        {
                            baseUrl = URL_PRODUCTION;
                        }
                        break;
                    case "Staging":
                        baseUrl = URL_STAGING;
                        break;
                    case "Development":
                        baseUrl = URL_DEV;
                        break;
                }                
            }
            else
            {
                baseUrl = URL_DEV;
            }
        }
    }
}
