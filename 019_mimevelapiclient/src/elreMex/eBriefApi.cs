/*
 * Wraps a generated REST client for a document and job service in blocking methods. Each call
 * waits on the async client with .Result or .Wait() and then returns the payload in the response's
 * Result. Login puts a bearer token on the HttpClient that eBriefRestApi uses, so calls made
 * before it carry no Authorization header. The token sits in a static field and is shared by every
 * instance. Other methods create jobs, add documents, confirm, commit, roll back, distribute or
 * delete, and read events. The static Parse helpers map status strings to enums and fall back to
 * UNKNOWN on bad input.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using elreMex.eBrief.Api;
using System.Net.Http.Headers;
using System.Runtime.CompilerServices;

namespace mimevel.apiclient.elreMex;

public class eBriefApi
{
    /// <summary>
    /// Owned by this instance and handed to eBriefRestApi, so headers set here, such as the bearer
    /// token from Login, go on every API call.
    /// </summary>
    private readonly HttpClient httpClient;

    private readonly eBriefRestApi api;

    public const string StagingBaseUrl = "https://api.staging.ebrief.de";

    public const string ProductionBaseUrl = "https://api.staging.ebrief.de";

    private readonly string baseUri;

    /// <summary>
    /// One lock object for all instances; it guards the token fetch only.
    /// </summary>
    private static object loginLockObj = new object();

    /// <summary>
    /// Static: a token fetched by one instance is reused by every other instance in the process.
    /// </summary>
    private static string bearerToken = null;

    public eBriefApi(IWebProxy webProxy, bool staging)
    {
        if (staging)
        {
            this.baseUri = eBriefApi.StagingBaseUrl;
        }
        else
        {
            this.baseUri = eBriefApi.StagingBaseUrl;
        }

        // disposeHandler is true, so the handler is disposed along with the client; the proxy is
        // used only when one is passed.
        this.httpClient = new HttpClient(new HttpClientHandler
        {
            Proxy = webProxy,
            UseProxy = (webProxy != null),
            PreAuthenticate = true,
        }, true);

        this.api = new eBriefRestApi(baseUri, this.httpClient);
    }

    /// <summary>
    /// Requests a token only while the static token is null, and otherwise reuses the cached one.
    /// Either way it ends by setting the Bearer header on this instance's client, so each instance
    /// needs its own Login call.
    /// </summary>
    public void Login(string username, string password)
    {
        if (bearerToken == null)
        {
            lock (loginLockObj)
            {
                using (var client = new HttpClient())
                {
                    // Basic credentials are the base64 of the UTF-8 bytes of "username:password";
                    // for example, user a with password b encodes "a:b".
                    String authInfo = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(username + ":" + password));
                    client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", authInfo);
                    // Blocks on the request; a non-success status becomes an APIClientException
                    // carrying the status code and reason phrase.
                    var loginResult = client.GetAsync(baseUri + "/oath2/token/generateBearerToken").Result;
                    if (!loginResult.IsSuccessStatusCode)
                        throw new APIClientException("ElreMex eBrief Login failed", null, (int)loginResult.StatusCode, null, loginResult.ReasonPhrase);

                    var resultString = loginResult.Content.ReadAsStringAsync().Result;
                    // The token is the string under GenerateBearerTokenResult in the JSON reply.
                    bearerToken = Newtonsoft.Json.Linq.JObject.Parse(resultString).Value<string>("GenerateBearerTokenResult");
                }
            }
        }
        httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", bearerToken);
    }

    /// <summary>
    /// This Enum.Parse overload is case-sensitive and also accepts numeric strings, so "3" yields
    /// value 3 even if no member has it. Null, empty or unknown names throw and give UNKNOWN.
    /// </summary>
    public static DocumentEventCode ParseEventCode(string value)
    {
        try
        {
            return (DocumentEventCode)Enum.Parse(typeof(DocumentEventCode), value);
        }
        catch
        {
            return DocumentEventCode.UNKNOWN;
        }
    }

    /// <summary>
    /// Same fallback as ParseEventCode: any parse failure, null included, gives UNKNOWN.
    /// </summary>
    public static DocumentStatusCode ParseDocumentStatus(string value)
    {
        try
        {
            return (DocumentStatusCode)Enum.Parse(typeof(DocumentStatusCode), value);
        }
        catch
        {
            return DocumentStatusCode.UNKNOWN;
        }
    }


    /// <summary>
    /// Unlike the other parsers, null or empty gives UNPROCESSED; only a non-empty string that
    /// fails to parse gives UNKNOWN.
    /// </summary>
    public static JobStatusCode ParseJobStatus(string value)
    {
        if (String.IsNullOrEmpty(value))
        {
            return JobStatusCode.UNPROCESSED;
        }
        try
        {
            return (JobStatusCode)Enum.Parse(typeof(JobStatusCode), value);
        }
        catch
        {
            return JobStatusCode.UNKNOWN;
        }
    }

    public int getNumberOfDocumentsInJob(long jobID)
    {
        var job = this.api.JobsGETAsync(jobID).Result.Result.Jobs.FirstOrDefault();
        return (job.Documents.Count);
    }

    /// <summary>
    /// Returns null when the reply lists no job, because FirstOrDefault is used.
    /// </summary>
    public JobDetailsInfo getJobInfo(long jobID)
    {
        return this.api.JobsGETAsync(jobID).Result.Result.Jobs.FirstOrDefault();
    }

    public FileResponseInfo getDocumentFileWithMarksByDocId(long documentID)
    {
        var docFile = this.api.FileWithMarkAsync(documentID).Result;

        return docFile.Result;

    }

    public ICollection<DocumentDetailsInfo> getDocumentsByJobId(long jobID)
    {
        ICollection<DocumentDetailsInfo> lstEBriefDocuments = this.api.DocsGETAsync(jobID).Result.Result.Documents;

        return lstEBriefDocuments;
    }

    /// <summary>
    /// Queries DocsGET with the document id and returns the first entry; First throws
    /// InvalidOperationException when the list is empty.
    /// </summary>
    public DocumentDetailsInfo getPortalDocumentByIdAsync(long documentID)
    {
        return this.api.DocsGETAsync(documentID).Result.Result.Documents.First();
    }

    /// <summary>
    /// The job's attributes carry the notification addresses, SilentConfirm false and AdressCheck
    /// true. Returns the id of the first job in the reply.
    /// </summary>
    public long CreateJob(string strNotificationMailAddresses)
    {
        var job = this.api.JobsPOSTAsync(new RequestProcessInfo
        {
            Attributes = new Dictionary<string, object>
                                                    {
                                                        {"NotificationMail",strNotificationMailAddresses},
                                                        {"SilentConfirm",false},
                                                        {"AdressCheck",true}
                                                    }
        }).Result.Result.Jobs.First();

        return job.Id;
    }

    /// <summary>
    /// The PDF travels base64-encoded, named by documentIdentifier, with documentKey and
    /// quellobjectId as attributes. Returns the id of the first file of the first job in the reply.
    /// </summary>
    public long AddDocumentToJob(long jobID, string documentIdentifier, string documentKey, string quellobjectId,
                                    byte[] pdf, bool color, bool duplex, AddressInfo address)
    {
        long docID = this.api.SingleFilesAsync(jobID, new RequestProcessSimpleFileInfo
        {
            Document = new FileRequestInfo
            {
                FileContent = Convert.ToBase64String(pdf),
                FileName = documentIdentifier
            },
            AddressInformation = address,
            Attributes = new Dictionary<string, object>
                                                        {
                                                            {"IsDuplex",false},
                                                            {"AdressCheck",true},
                                                            {"mimevel_documentkey",documentKey},
                                                            {"mimevel_QuellobjektID",quellobjectId}
                                                        }
        }).Result.Result.Jobs.First().JobFiles.First().Id;

        return docID;
    }

    public void AcceptDocuments(long[] ids)
    {
        this.api.ConfirmationAsync(new RequestDocsIds
        {
            Ids = ids
        }).Wait();
    }

    /// <summary>
    /// Returns the Events collection of the reply for the given id.
    /// </summary>
    public IEnumerable<DocEvent> GetDocEvents(long id)
    {
        var result = this.api.EventsAsync(id).Result.Result.Events;

        return result;
    }

    public String GetJobStatus(long jobID)
    {
        var jobStatus =
                this.api.JobsGETAsync(jobID).Result.Result.Jobs.First().JobStatus;

        return jobStatus;
    }

    /// <summary>
    /// Sends the same confirmation request as AcceptDocuments.
    /// </summary>
    public void ConfirmDocumentWarnings(long[] documentIDs)
    {
        this.api.ConfirmationAsync(new RequestDocsIds
        {
            Ids = documentIDs
        }).Wait();

    }

    public void DeleteDocuments(long[] documentIDs)
    {
        this.api.DocsDELETEAsync(new RequestDocsIds
        {
            Ids = documentIDs
        }).Wait();
    }

    /// <summary>
    /// Same PUT as CommitJob but with IsRollback true; the reply is discarded.
    /// </summary>
    public void RollbackJob(long jobID)
    {

        this.api.JobsPUTAsync(jobID, new StartProcessInfo
        {
            IsRollback = true
        }).Wait();
    }

    /// <summary>
    /// Returns the id reported back in the reply rather than echoing jobID.
    /// </summary>
    public long CommitJob(long jobID)
    {
        var new_jobID = this.api.JobsPUTAsync(jobID, new StartProcessInfo
        {
            IsRollback = false
        }).Result.Result.Jobs.First().Id;

        return new_jobID;
    }

    /// <summary>
    /// All job ids go out in one distribution request.
    /// </summary>
    public void JobDistribute(long[] jobIDs)
    {
        this.api.DistributionAsync(new RequestJobIds
        {
            Ids = jobIDs
        }).Wait();
    }

    public void DeleteProcess(long jobID)
    {
        this.api.JobsDELETE2Async(jobID).Wait();
    }
}
