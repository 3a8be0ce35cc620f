/*
 * Shapes a single request inside a Graph batch, along with the body and header objects it may
 * carry. The three-argument constructor leaves body and headers null; the four-argument one wraps
 * the body string as a "filter" property and sets a JSON content type.
 */
using Newtonsoft.Json;

namespace TordeNia.Intune;
public class GraphBatchRequest
{
    public GraphBatchRequest()
    {
    }

    public GraphBatchRequest(int id, string method, string url)
    {
        this.id = id;
        this.method = method;
        this.url = url;
    }

    public GraphBatchRequest(int id, string method, string url, string body)
    {
        this.id = id;
        this.method = method;
        this.url = url;
        this.body = new GraphBatchBody(body);
        this.headers = new GraphBatchHeaders("application/json");
    }

    /// <summary>
    /// Defaults to 1 when the request is built without an id.
    /// </summary>
    public int id { get; set; } = 1;
    public string method { get; set; } = string.Empty;
    public string url { get; set; } = string.Empty;
    public GraphBatchBody? body { get; set; }
    public GraphBatchHeaders? headers { get; set; }
}

public class GraphBatchBody
{
    public GraphBatchBody(string body)
    {
        Filter = body;
    }

    [JsonProperty(PropertyName = "filter")]
    public string? Filter { get; set; }
}

public class GraphBatchHeaders
{
    public GraphBatchHeaders(string headers)
    {
        ContentType = headers;
    }

    [JsonProperty(PropertyName = "Content-Type")]
    public string ContentType { get; set; } = string.Empty;
}
