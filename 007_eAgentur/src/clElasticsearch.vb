' Wraps the REST interface of an Elasticsearch server: creating, checking and deleting indices,
' writing and removing documents singly or in bulk, and running three kinds of search. Every call
' goes through mdEService.FetchDataString, with the path appended to the base address in
' SearchEngine, which is the only state the instance keeps. The mapping set by CreateIndex defines
' the text fields used by the weighted text search and the 1024-dimension "embedding" vector. The
' similarity search and the lookup for documents that still lack a vector both depend on that
' vector. SearchSimilar first reads a stored document through GetData, then sends its vector back
' as the query.
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class clElasticsearch
    ''' <summary>
    ''' Base address; each request adds "/" and a path to it, for example "/ping" or
    ''' "/{index}/_bulk".
    ''' </summary>
    Public SearchEngine As String

    Sub New(strEngineUrl As String)
        SearchEngine = strEngineUrl
    End Sub

    ''' <summary>
    ''' Round-trip time in milliseconds, measured with Now around the request, or Nothing when the
    ''' reply is null or empty.
    ''' </summary>
    Friend Function Ping() As Double?
        Dim dtStart = Now
        Dim strAnswer = mdEService.FetchDataString($"{SearchEngine}/ping", "GET", Nothing, Nothing, "application/json")
        Return If(String.IsNullOrEmpty(strAnswer), CType(Nothing, Double?), (Now - dtStart).TotalMilliseconds)
    End Function

    Friend Function GetIndex(strIndex As String) As Boolean
        Dim strAnswer = mdEService.FetchDataString($"{SearchEngine}/{strIndex}", "GET", Nothing, Nothing, "application/json")
        ' A GET on an existing index returns its definition, which contains a "mappings" key, so
        ' finding that substring counts as proof that the index exists.
        Return strAnswer.Contains("mappings")
    End Function

    ''' <summary>
    ''' Sends a PUT with the field mapping. Each text field also gets a keyword subfield, and
    ''' ignore_above 256 leaves values longer than 256 characters out of that subfield.
    ''' </summary>
    Function CreateIndex(strIndex As String) As Boolean
        Dim strUrl = $"{SearchEngine}/{strIndex}"
        Dim strVerb = WebRequestMethods.Http.Put
        Dim strData = <json>
		{
		  "mappings": {
			"properties": {
			  "@timestamp": {
				"type": "date"
			  },
			  "LastUpdate": {
				"type": "date"
			  },
			  "title": {
				"type": "text",
				"fields": {
				  "keyword": {
					"type": "keyword",
					"ignore_above": 256
				  }
				}
			  },
			  "data1": {
				"type": "text",
				"fields": {
				  "keyword": {
					"type": "keyword",
					"ignore_above": 256
				  }
				}
			  },
			  "data2": {
				"type": "text",
				"fields": {
				  "keyword": {
					"type": "keyword",
					"ignore_above": 256
				  }
				}
			  },
			  "data3": {
				"type": "text",
				"fields": {
				  "keyword": {
					"type": "keyword",
					"ignore_above": 256
				  }
				}
			  },
			  "data4": {
				"type": "text",
				"fields": {
				  "keyword": {
					"type": "keyword",
					"ignore_above": 256
				  }
				}
			  },
			  "data5": {
				"type": "text",
				"fields": {
				  "keyword": {
					"type": "keyword",
					"ignore_above": 256
				  }
				}
			  },
			  "embedding": {
				"type": "dense_vector",
				"dims": 1024
			  }
			}
		  }
		} </json>.Value
        ' Success is judged by the substring "true" in the reply, as in an acknowledged response.
        Return mdEService.FetchDataString(strUrl, strVerb, Nothing, strData, "application/json").Contains("true")
    End Function

    Public Function DeleteIndex(strIndex As String) As Boolean
        Dim strUrl = $"{SearchEngine}/{strIndex}"
        Return mdEService.FetchDataString(strUrl, "DELETE", Nothing, Nothing, "application/json").Contains("true")
    End Function

    Function GetData(strIndex As String, strKey As String) As JObject
        ' Reads only the stored source through the _source endpoint. The key is URL-encoded so
        ' spaces or slashes stay inside one path segment, and the reply must be JSON or
        ' JObject.Parse throws.
        Return JObject.Parse(mdEService.FetchDataString($"{SearchEngine}/{strIndex}/_source/{mdEService.UrlEncode(strKey)}", "GET", Nothing, Nothing, "application/json"))
    End Function

    Sub UpsertData(strIndex As String, strKey As String, oObject As JObject)
        ' A missing object is skipped without a request.
        If oObject Is Nothing Then Return
        ' A PUT to _doc with the key replaces the whole document, sent as compact single-line
        ' JSON.
        mdEService.FetchDataString($"{SearchEngine}/{strIndex}/_doc/{mdEService.UrlEncode(strKey)}", "PUT", Nothing, oObject.ToString(Newtonsoft.Json.Formatting.None), "application/json")
    End Sub

    Sub DeleteData(strIndex As String, strKey As String)
        mdEService.FetchDataString($"{SearchEngine}/{strIndex}/_doc/{mdEService.UrlEncode(strKey)}", "DELETE", Nothing, Nothing, "application/json")
    End Sub

    Sub InsertDataBulk(strIndex As String, dictData As List(Of clSearchEngine.clSearchIndexElement))
        Dim arrBulk = New StringBuilder()
        For Each oDoc In dictData
            ' The bulk body is newline-delimited, with an action line followed by a source line
            ' for each document. JProperty.ToString produces "_id": "value" with JSON escaping,
            ' and "create" fails per item for ids already in the index.
            arrBulk.AppendLine($"{{ ""create"" : {{{New JProperty("_id", oDoc.id).ToString()} }} }}")
            arrBulk.AppendLine(oDoc.GetJson())
            mdTracer.Trace("UpdateSearchindex", oDoc.id, "")
        Next
        Dim jsonreply = mdEService.FetchDataString($"{SearchEngine}/{strIndex}/_bulk", "POST", Nothing, arrBulk.ToString(), "application/json")
    End Sub

    Sub DeleteDataBulk(strIndex As String, arrKeys As IEnumerable(Of String))
        Dim arrBulk = New StringBuilder()
        For Each strKey In arrKeys
            ' Delete actions take no source line, only the action line.
            arrBulk.AppendLine($"{{ ""delete"" : {{ {New JProperty("_id", strKey).ToString()} }} }}")
        Next
        Dim jsonreply = mdEService.FetchDataString($"{SearchEngine}/{strIndex}/_bulk", "POST", Nothing, arrBulk.ToString(), "application/json")
    End Sub

    ''' <summary>
    ''' Posted to /_search without an index, so all indices are searched. With cross_fields and
    ''' "and", every term must appear in some field, weighted from title and data1 (9) down to data5
    ''' (1). Up to 200 hits are returned, with the total counted exactly up to 2000.
    ''' </summary>
    Friend Function Search(strQuery As String) As String
        ' Multimatch Elasticsearch Query
        '   Additional information: https://www.elastic.co/guide/en/elasticsearch/reference/8.2/query-dsl-multi-match-query.html
        Dim strData = <json><![CDATA[	{
					"track_total_hits": 2000,
					"size": 200,
					"fields": ["title", "owner", "data1", "data2", "data3", "data4", "data5"],
					"_source": false,
					"query" : {
						"multi_match": {
							"type": "cross_fields",
							"operator": "and",
							"query": QUERY,
							"fields": ["title^9","data1^9","data2^7","data3^5","data4^3","data5^1"]
						}
					},
					"highlight": {
						"fields": {
							"data1": {
								"fragment_size": 600,
								"number_of_fragments": 2,
								"pre_tags": [""],
								"post_tags": [""]
							},
							"data2": {
								"fragment_size": 600,
								"number_of_fragments": 2,
								"pre_tags": [""],
								"post_tags": [""]
							},
							"data3": {
								"fragment_size": 600,
								"number_of_fragments": 2,
								"pre_tags": [""],
								"post_tags": [""]
							},
							"data4": {
								"fragment_size": 600,
								"number_of_fragments": 2,
								"pre_tags": [""],
								"post_tags": [""]
							},
							"data5": {
								"fragment_size": 600,
								"number_of_fragments": 2,
								"pre_tags": [""],
								"post_tags": [""]
							}
						}
					}
				}	]]></json>.Value
        ' JsonConvert.ToString quotes and escapes the input, so He said "hi" becomes "He said
        ' \"hi\"". Replace is case-sensitive, so only the uppercase QUERY placeholder changes.
        strData = strData.Replace("QUERY", Newtonsoft.Json.JsonConvert.ToString(strQuery))
        Dim strUrl = $"{SearchEngine}/_search"
        Return mdEService.FetchDataString(strUrl, "POST", Nothing, strData, "application/json")
    End Function

    ''' <summary>
    ''' Returns "{}" when the target document has no vector. Size 11 leaves room for the target
    ''' itself, which the query does not exclude and which scores the maximum cosine similarity of 1
    ''' against itself.
    ''' </summary>
    Friend Function SearchSimilar(strIndex As String, strTargetKey As String) As String
        Dim oTarget = GetData(strIndex, strTargetKey)
        If oTarget Is Nothing Then Return "{}"
        Dim arrEmbedding = oTarget.Value(Of JArray)("embedding")
        If arrEmbedding Is Nothing OrElse arrEmbedding.Count = 0 Then Return "{}"

        Dim strData = <json><![CDATA[	{
					  "size": 11,
					  "fields": [
						"title",
						"owner"
					  ],
					  "_source": "false",
					  "query": {
						"script_score": {
						  "query": {
							"exists": {
								"field": "embedding"
							}
						  },
						  "script": {
							"source": "cosineSimilarity(params.query_vector, doc['embedding'])",
							"params": {
							  "query_vector": QUERY
							}
						  }
						}
					  }
					}	]]></json>.Value
        ' The vector is written into the script parameters as a JSON array literal.
        strData = strData.Replace("QUERY", arrEmbedding.ToString())
        Dim strUrl = $"{SearchEngine}/{strIndex}/_search"
        Return mdEService.FetchDataString(strUrl, "POST", Nothing, strData, "application/json")
    End Function

    ''' <summary>
    ''' Returns up to 100 documents that have no "embedding" field, with their full source because
    ''' _source is not turned off.
    ''' </summary>
    Friend Function SearchEmptyEmbeddings(strIndex As String) As String
        Dim strData = <json><![CDATA[	{
						"size": 100,
						"query": {
							"bool": {
								"must_not": {
									"exists": {
										"field": "embedding"
									}
								}
							}
						}
				}	]]></json>.Value
        Dim strUrl = $"{SearchEngine}/{strIndex}/_search"
        Return mdEService.FetchDataString(strUrl, "POST", Nothing, strData, "application/json")
    End Function

End Class
