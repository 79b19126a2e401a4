/*
 * Wraps part of the GitLab v4 REST API for one configured project and branch. Init reads the base
 * URL, token, namespace, repository, project and branch from a settings dictionary. Each request
 * method builds an APIClientRequest and binds its own placeholders and query values.
 * ReplacePathParameters then fills {version} and {id}, and AddAuthToRequest attaches the token.
 * The branch field supplies the ref for file, tree and commit calls, while Namespace caches the
 * numeric namespace id that later lookups and CreateProject reuse. The paged package listing first
 * reads a total-count header and then fetches each page in turn.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Extensions.Logging;

using mimevel.apiclient.gitlab.branch;
using mimevel.apiclient.gitlab.commit;
using mimevel.apiclient.gitlab.error;
using mimevel.apiclient.gitlab.package;
using mimevel.apiclient.gitlab.package.model;
using mimevel.apiclient.gitlab.project;
using mimevel.apiclient.gitlab.project.member;
using mimevel.apiclient.gitlab.repository.files.get;
using mimevel.apiclient.gitlab.repository.tree;
using mimevel.apiclient.gitlab.user;
using mimevel.apiclient.gitlab.user.impersonationTokens.post;
using mimevel.common;

namespace mimevel.apiclient.gitlab
{
public class GitLabClient : APIClient, IAPIClient
{
    public const string INTERFACE_NAME = "GitLab";

    /// <summary>
    /// Keys looked up in the settings dictionary by Init; when the project key is absent, the
    /// project falls back to space/repo.
    /// </summary>
    public const string SETTING_URL = "url";
    public const string SETTING_KEY = "key";
    public const string SETTING_SPACE = "space";
    public const string SETTING_REPO = "repo";
    public const string SETTING_BRANCH = "banch";
    public const string SETTING_PROJECT = "project";

    /// <summary>
    /// Response header that RepositoryTree reads to report how many pages the tree listing has.
    /// </summary>
    protected const string HEADER_TOTAL_PAGES = "X-Total-Pages";
    /// <summary>
    /// Substituted for {version} in every route template by ReplacePathParameters.
    /// </summary>
    protected const string API_VERSION = "v4";

    /// <summary>
    /// Access token sent as the Private-Token header; an empty value makes AddAuthToRequest throw.
    /// </summary>
    protected string key;

    /// <summary>
    /// Project path or id, URL-encoded into {id} of every project route.
    /// </summary>
    protected string project;

    /// <summary>
    /// Namespace name, lowercased in Init.
    /// </summary>
    protected string space;
    /// <summary>
    /// Null until Namespace succeeds; once it is set, Namespace looks up by this id instead of the
    /// name.
    /// </summary>
    protected int? spaceId;

    protected string repo;

    /// <summary>
    /// Ref used by the file, tree, commit-list and head requests; the public setter lets callers
    /// switch branches between calls.
    /// </summary>
    protected string branch;

    public GitLabClient(Dictionary<string, Object> settings, string partnerName)
     : base(settings, partnerName)
    {
    }

    public string Project
    {
        get { return this.project; }
    }
    public string Space
    {
        get { return this.space; }
    }
    public int? SpaceId
    {
        get { return this.spaceId; }
    }
    public string Repository
    {
        get { return this.repo; }
    }

    public string Branch
    {
        get { return this.branch; }
        set { this.branch = value; }
    }

    public override string InterfaceName
    {
        get { return GitLabClient.INTERFACE_NAME; }
    }

//===> generator generated HEAD - please do not change
	[APIClientRequest("GET", "/api/{version}/namespaces/{spaceIdOrName}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
	public gitlab.namespaces.Response Namespace()
	{
		APIClientRequest request = APIClientRequest.Get(this);
		// Prefers the cached numeric id over the name, so after the first successful call the
		// lookup goes by id.
		request.AddPathParam("spaceIdOrName", this.SpaceId.HasValue ? this.spaceId.Value.ToString() : this.Space);
		gitlab.namespaces.Response retValue = request.FetchJsonObject<gitlab.namespaces.Response>();
		// Caches the id for later calls; CreateProject reads it as namespace_id.
		spaceId = retValue.id;
		return retValue;
	}

	[APIClientRequest("GET", "/api/{version}/projects/{id}/repository/branches/{branch}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
	public gitlab.branch.get.Response GetBranch(string branch)
	{
		APIClientRequest request = APIClientRequest.Get(this);
		request.AddPathParam("branch", branch);
		return request.FetchJsonObject<gitlab.branch.get.Response>();
	}

	[APIClientRequest("POST", "/api/{version}/projects/{id}/repository/branches", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
	public gitlab.branch.get.Response CreateBranch(string branch, string @ref = "master")
	{
		// An existing branch counts as success: the error body is parsed and, for the "Branch
		// already exists" message, the existing branch is fetched instead.
		try
		{
			APIClientRequest request = APIClientRequest.Get(this);
			gitlab.branch.post.Request payload = new branch.post.Request();
			payload.branch = branch;
			payload.@ref = @ref;
			// The payload is serialized twice, once as JSON and once as a string, and both forms
			// go to FetchJsonObject.
			return request.FetchJsonObject<gitlab.branch.get.Response>(this.SerializeObjectToJson(payload), this.SerializeObjectToJsonString(payload));
		}
		catch (APIClientException exception)
		{
			try
			{
				// Expects the exception message to hold the JSON error body; if it does not parse,
				// the catch below rethrows the original exception.
				gitlab.error.Error error = APIClientRequest.DeserializeJsonObject<gitlab.error.Error>(exception.Message);
		
				if (error.message.Equals("Branch already exists"))
				{
					return GetBranch(branch);
				}
				else
				{
					throw new APIClientException(exception.Message);
				}
			}
			catch (Exception)
			{
				// Any failure in this recovery path lands here, including the exception thrown for
				// a different message or a failing GetBranch, so the caller receives the original
				// exception.
				throw exception;
			}
	
		}

	}

	[APIClientRequest("GET", "/api/{version}/projects/{id}/protected_branches", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
	public List<gitlab.branch.model.protectedBranch> GetProtectBranches()
	{
		APIClientRequest request = APIClientRequest.Get(this);
		return request.FetchJsonObject<List<gitlab.branch.model.protectedBranch>>();
	}

	[APIClientRequest("DELETE", "/api/{version}/projects/{id}/protected_branches/{branch}?", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
	public gitlab.branch.get.Response UnprotectBranch(string branch)
	{
		APIClientRequest request = APIClientRequest.Get(this);
		request.AddPathParam("branch", branch);
		return request.FetchJsonObject<gitlab.branch.get.Response>();
	}


	[APIClientRequest("POST", "api/{version}/projects/{id}/repository/commits", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
	public commit.post.Response CommitChanges(commit.post.Request payload)
	{
		APIClientRequest request = APIClientRequest.Get(this);
		request.AddPathParam("id", this.project);
		return request.FetchJsonObject<commit.post.Response>(this.SerializeObjectToJson(payload), this.SerializeObjectToJsonString(payload));
	}

	[APIClientRequest("GET", "api/{version}/projects/{id}/repository/commits", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
	public commit.post.Response[] Commits(int perPage=100, int? page=null, string filePath=null, bool all=false)
	{
		APIClientRequest request = APIClientRequest.Get(this);
		// Page is sent only when given, while per_page is always sent and defaults to 100.
		if (page.HasValue)
		{
			request.AddQueryParam("page", page, false);
		}
		request.AddQueryParam("per_page", perPage, false);
		// The path filter and all=true are added only when requested; ref_name is always the
		// current branch.
		if(mdCommonTools.IsNotEmpty(filePath))
		{
			request.AddQueryParam("path", filePath, false);
		}
		if(all)
		{
			request.AddQueryParam("all", "true", false);
		}
		request.AddQueryParam("ref_name", this.branch, false);
		return request.FetchJsonObject<commit.post.Response[]>();
	}

	[APIClientRequest("GET", "api/{version}/projects/{id}/repository/commits/{sha}/diff", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
	public commit.diff.Response[] DiffCommit(string sha, int? page, int perPage=100)
	{
		APIClientRequest request = APIClientRequest.Get(this);
		// Same paging rule as Commits: page is sent only when given, per_page always.
		if (page.HasValue)
		{
			request.AddQueryParam("page", page, false);
		}
		request.AddQueryParam("per_page", perPage, false);
		request.AddPathParam("sha", sha);
		return request.FetchJsonObject<commit.diff.Response[]>();
	}

	[APIClientRequest("GET", "/api/{version}/projects/{id}/repository/blobs/{sha}/raw", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
	public byte[] GetFileBySha(string sha)
	{
		APIClientRequest request = APIClientRequest.Get(this);
		request.AddPathParam("sha", sha);
		return request.FetchBinary();
	}

	[APIClientRequest("GET", "/api/{version}/projects/{id}/repository/files/{fileName}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
	public byte[] GetFileByFileName(string fileName)
	{
		gitlab.repository.files.get.Response fileInfo = GetFileInfoByFileName(fileName);
		// Decodes by the reported encoding: base64 content becomes raw bytes, and any other
		// encoding is treated as text and returned as UTF-8 bytes.
		if( fileInfo.encoding.Equals("base64") )
		{
			return Convert.FromBase64String(fileInfo.content);
		}
		return Encoding.UTF8.GetBytes(fileInfo.content);
	}

	[APIClientRequest("GET", "/api/{version}/projects/{id}/repository/files/{fileName}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
	public gitlab.repository.files.get.Response GetFileInfoByFileName(string fileName)
	{
		APIClientRequest request = APIClientRequest.Get(this);
		request.AddPathParam("fileName", fileName);
		// Reads the file as it is on the current branch.
		request.AddQueryParam("ref", this.branch, false);
		return request.FetchJsonObject<gitlab.repository.files.get.Response>();
	}

	[APIClientRequest("HEAD", "/api/{version}/projects/{id}/repository/files/{fileName}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
	public Dictionary<string, string> GetFileMetaInfoByFileName(string fileName)
	{
		APIClientRequest request = APIClientRequest.Get(this);
		request.AddPathParam("fileName", fileName);
		request.AddQueryParam("ref", this.branch, false);

		// HEAD request: the body is discarded and the caller receives the response headers.
		request.FetchBinary();
		Dictionary<string, string> retValue = new Dictionary<string, string>();
		retValue = request.GetResponseHeader();
		return retValue;
	}

	[APIClientRequest("GET", "api/{version}/projects", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
	public gitlab.project.get.Response[] GetProjects()
	{
		gitlab.project.get.Response[] retValue = APIClientRequest.Get(this).FetchJsonObject<gitlab.project.post.Response[]>();
		return retValue;
	}

	[APIClientRequest("GET", "api/{version}/projects/{id}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
	public gitlab.project.get.Response GetProject()
	{
		return APIClientRequest.Get(this).FetchJsonObject<gitlab.project.post.Response>();
	}

	[APIClientRequest("POST", "api/{version}/projects", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
	public gitlab.project.post.Response CreateProject()
	{
		APIClientRequest request = APIClientRequest.Get(this);
		gitlab.project.post.Request payload = new project.post.Request();
		// Project name is the repo setting, already lowercased by Init.
		payload.name = this.repo;
		// Namespace always issues a request here, which also refreshes the cached spaceId.
		payload.namespace_id = this.Namespace().id;
		return request.FetchJsonObject<gitlab.project.post.Response>(this.SerializeObjectToJson(payload), this.SerializeObjectToJsonString(payload));
	}

	[APIClientRequest("POST", "api/{version}/users", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
	public gitlab.user.get.Response CreateUser(user.post.Request payload)
	{
		// The reply is typed as user.post.Response, which derives from user.get.Response, so it is
		// returned as the base type.
		return APIClientRequest.Get(this).FetchJsonObject<gitlab.user.post.Response>(this.SerializeObjectToJson(payload), this.SerializeObjectToJsonString(payload));
	}

	[APIClientRequest("GET", "api/{version}/users", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
	public gitlab.user.get.Response[] UserInfo(string userName = null)
	{
		APIClientRequest request = APIClientRequest.Get(this);
		// Without a username the user listing is sent unfiltered.
		if( mdCommonTools.IsNotEmpty(userName) )
		{
			request.AddQueryParam("username", userName, false);
		}
		return request.FetchJsonObject<gitlab.user.get.Response[]>();
	}
	
	[APIClientRequest("POST", "api/{version}/users/{user_id}/impersonation_tokens", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
	public gitlab.user.impersonationTokens.post.Response AddImpersonationToken(string userId, gitlab.user.impersonationTokens.post.Request payload)
	{
		APIClientRequest request = APIClientRequest.Get(this);
		request.AddPathParam("user_id", userId);
		return request.FetchJsonObject<gitlab.user.impersonationTokens.post.Response>(this.SerializeObjectToJson(payload), this.SerializeObjectToJsonString(payload));
	}

	[APIClientRequest("GET", "api/{version}/projects/{id}/members", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
	public gitlab.project.member.get.Response GetMembers()
	{
		return APIClientRequest.Get(this).FetchJsonObject<gitlab.project.member.get.Response>();
	}

	[APIClientRequest("POST", "api/{version}/projects/{id}/members", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
	public gitlab.project.member.post.Response AddMember(gitlab.project.member.post.Request payload)
	{
		return APIClientRequest.Get(this).FetchJsonObject<gitlab.project.member.post.Response>(this.SerializeObjectToJson(payload), this.SerializeObjectToJsonString(payload));
	}

	[APIClientRequest("GET", "api/{version}/projects/{id}/repository/commits/{branch}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
	public gitlab.commit.get.Response RepositoryHead()
	{
		APIClientRequest request = APIClientRequest.Get(this);
		// Fetches the head commit of the current branch; {branch} comes from the field, not from a
		// parameter.
		request.AddPathParam("branch", this.branch);
		return request.FetchJsonObject<gitlab.commit.get.Response>();
	}

	[APIClientRequest("GET", "api/{version}/projects/{id}/repository/tree", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
	public TreeItem[] RepositoryTree(bool recursive, out int totalPages, int? page, int perPage=100, string path=null, string pagination=null, string page_token=null)
	{
		List<TreeItem> retValue = new List<TreeItem>();

		APIClientRequest request = APIClientRequest.Get(this);

		// bool.ToString yields True or False, so the value is lowercased to true or false.
		request.AddQueryParam("recursive", recursive.ToString().ToLower(), false);
		request.AddQueryParam("ref", this.branch, false);

		if(page.HasValue)
		{
			request.AddQueryParam("page", page.Value, false);
		}
		request.AddQueryParam("per_page", perPage, false);

		// The Total-Pages header is read from this same request, so it is only available after the
		// fetch.
		retValue.AddRange(request.FetchJsonObject<TreeItem[]>());

		// Exact-case header lookup; when the header is absent, totalPages is -1 so callers can
		// tell an unknown count from a real one.
		if( request.GetResponseHeader().ContainsKey(GitLabClient.HEADER_TOTAL_PAGES) )
		{
			totalPages = mdCommonTypes.MakeInt(request.GetResponseHeader()[GitLabClient.HEADER_TOTAL_PAGES]);
		}
		else
		{
			totalPages = -1;
		}

		return retValue.ToArray();
	}
//<=== generator generated TAIL - please do not change

    public override bool IsAvailable()
    {
        // All six settings must be non-empty; spaceId is not required, since Namespace can resolve
        // it from the name.
        bool retValue = mdCommonTools.IsNotEmpty(baseUrl) &&
                        mdCommonTools.IsNotEmpty(this.key) &&
                        mdCommonTools.IsNotEmpty(this.project) &&
                        mdCommonTools.IsNotEmpty(this.space) &&
                        mdCommonTools.IsNotEmpty(this.repo) &&
                        mdCommonTools.IsNotEmpty(this.branch);
        return retValue;
    }

    public override void AddAuthToRequest(WebRequest oRequest)
    {
        // Base handling runs before the token check and before the Private-Token header is added.
        base.AddAuthToRequest(oRequest);

        if( mdCommonTools.IsEmpty(this.key) )
        {
            throw new APIClientException("GitLabClient key not set.");
        }

        oRequest.Headers.Add("Private-Token", this.key);
    }

    public override string ReplacePathParameters(string basePath)
    {
        // UrlEncode turns the slash of a namespace/repo path into %2F so it stays one path
        // segment; for example, team/tools becomes team%2Ftools.
        basePath = basePath.Replace("{id}", WebUtility.UrlEncode(this.project));
        basePath = basePath.Replace("{version}", API_VERSION);
        return basePath;
    }

    protected override void Init(Dictionary<string, Object> settings, string partnerName)
    {
        // Each setting is optional, and a missing key leaves its field null.
        base.Init(settings, partnerName);

        Object value = null;

        if( settings.TryGetValue(SETTING_URL, out value) )
        {
            this.baseUrl = mdCommonTypes.MakeText(value);
        }

        if( settings.TryGetValue(SETTING_KEY, out value) )
        {
            this.key = mdCommonTypes.MakeText(value);
        }

        if( settings.TryGetValue(SETTING_SPACE, out value) )
        {
            // Namespace and repository names are lowercased, so the default project path and
            // CreateProject both use lowercase names.
            this.space = mdCommonTypes.MakeText(value).ToLower();
        }

        if( settings.TryGetValue(SETTING_REPO, out value) )
        {
            this.repo = mdCommonTypes.MakeText(value).ToLower();
        }

        if( settings.TryGetValue(SETTING_PROJECT, out value) )
        {
            this.project = mdCommonTypes.MakeText(value);
        }
        else
        {
            // Must follow the space and repo reads; for example, space Team and repo Tools give
            // team/tools, and a missing part becomes empty text in the concatenation.
            this.project = this.space + "/" + this.repo;
        }

        if( settings.TryGetValue(SETTING_BRANCH, out value) )
        {
            this.branch = mdCommonTypes.MakeText(value);
        }
    }

    [APIClientRequest("GET", "api/{version}/projects/{id}/packages/", "application/json", true, RequestLogLevel.OnlyErrors, TraceLevel = LogLevel.Trace)]
    public PackageSchema[] GetAllPackagesMetaData()
    {
        APIClientRequest request = APIClientRequest.Get(this);
        List<PackageSchema> retValue = new List<PackageSchema>();

        // This first fetch serves only to read the total-count header; its items are discarded and
        // page 1 is fetched again below.
        request.FetchJsonObject<PackageSchema[]>();
        Dictionary<string, string> headers = request.GetResponseHeader();

        int totalCount = 0;
        // Header names are compared case-insensitively and the value must be all digits; otherwise
        // totalCount stays 0.
        foreach( KeyValuePair<string, string> header in headers )
        {
            if( header.Key.ToLower().Equals("x-total") &&
                !string.IsNullOrWhiteSpace(header.Value) &&
                Regex.IsMatch(header.Value, "^\\d+$") )
            {
                totalCount = int.Parse(header.Value);
                break;
            }
        }

        int perPage = 100;
        // Ceiling division: 250 packages give 2 full pages plus 1 for the remainder, so 3
        // requests; a total of 0 or a missing header yields no pages and an empty array.
        int pageCount = totalCount / perPage;
        if( totalCount % perPage > 0 )
        {
            pageCount++;
        }

        for( int page = 1; page <= pageCount; page++ )
        {
            retValue.AddRange(GetPackagesMetaDataPerPage(perPage, page));
        }

        return retValue.ToArray();
    }

    [APIClientRequest("GET", "api/{version}/projects/{id}/packages?per_page={perPage}&page={page}", "application/json", true, RequestLogLevel.OnlyErrors, TraceLevel = LogLevel.Trace)]
    private PackageSchema[] GetPackagesMetaDataPerPage(int perPage, int page)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        // perPage and page are placeholders inside the route's query string, so they are bound as
        // path parameters.
        request.AddPathParam("perPage", perPage);
        request.AddPathParam("page", page);
        return request.FetchJsonObject<PackageSchema[]>();
    }

    [APIClientRequest("GET", "api/{version}/projects/{id}/packages/npm/{packageName}", "application/json", true, RequestLogLevel.OnlyErrors, TraceLevel = LogLevel.Trace)]
    public gitlab.package.npm.get.Response GetGeneralPackageMetaData(string packageName)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddPathParam("packageName", packageName);
        return request.FetchJsonObject<gitlab.package.npm.get.Response>();
    }

    [APIClientRequest("GET", "api/{version}/projects/{id}/packages/{packageID}", "application/json", true, RequestLogLevel.OnlyErrors, TraceLevel = LogLevel.Trace)]
    public gitlab.package.get.Response GetPackageMetaData(int packageID)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddPathParam("packageID", packageID);
        return request.FetchJsonObject<gitlab.package.get.Response>();
    }

    [APIClientRequest("GET", "api/{version}/projects/{id}/packages/npm/-/package/{packageName}/dist-tags", "application/json", true, RequestLogLevel.OnlyErrors, TraceLevel = LogLevel.Trace)]
    public Dictionary<string, string> GetPackageDistTags(string packageName)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        request.AddPathParam("packageName", packageName);
        return request.FetchJsonObject<Dictionary<string, string>>();
    }

    [APIClientRequest("GET", "api/{version}/projects/{id}/packages/npm/{packageName}/-/{packageName}-{packageVersion}.tgz", "application/json", true, RequestLogLevel.OnlyErrors, TraceLevel = LogLevel.Trace)]
    public byte[] GetPackageArchive(string packageName, string packageVersion)
    {
        APIClientRequest request = APIClientRequest.Get(this);
        // packageName appears twice in the template, once in the package path and once in the
        // archive file name.
        request.AddPathParam("packageName", packageName);
        request.AddPathParam("packageVersion", packageVersion);
        return request.FetchBinary();
    }

}
}
