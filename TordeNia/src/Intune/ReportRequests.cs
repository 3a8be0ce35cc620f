/*
 * Request and response bodies for a Graph report export. The request names the report, filter,
 * localization type, format and selected columns. The response repeats these with an id, status,
 * snapshot id, url, request time and expiration time.
 */
using System;

namespace TordeNia.Intune
{
    	public class GraphReportRequest
    	{
    	    public string reportName { get; set; }
    	    public string filter { get; set; }
    	    public string localizationType { get; set; }
    	    public string format { get; set; }
    	    public string[] select { get; set; }
    	}

    	public class GraphReportResponse
    	{
    	    public string id { get; set; }
    	    public string reportName { get; set; }
    	    public string filter { get; set; }
    	    public string localizationType { get; set; }
    	    public string[] select { get; set; }
    	    public string format { get; set; }
    	    public object snapshotId { get; set; }
    	    public string status { get; set; }
    	    public string url { get; set; }
    	    public DateTime requestDateTime { get; set; }
    	    public DateTime expirationDateTime { get; set; }
    	}
}
