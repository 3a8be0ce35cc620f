/*
 * Sends HTTP POST requests through the configured proxy. Post returns the response;
 * SendMessageAsync and SendMessage post a JSON string to a webhook and accept a reply body that is
 * empty, "1" or "ok". Each call builds its own HttpClientHandler and HttpClient. The async variant
 * waits 250 ms after each message, while the blocking one turns status 429 into
 * TooManyRequestsException carrying the Retry-After delta.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;

namespace AlroRex.Net
{
  public class Uploader : IUploader
  {
    public Uploader(IWebProxy proxy)
    {
      Proxy = proxy;
    }

    private IWebProxy Proxy { get; }

    public async Task<HttpResponseMessage> Post(string requestUri, HttpContent content)
    {
      if (requestUri == null)
      {
        throw new ArgumentNullException(nameof(requestUri));
      }

      if (content == null)
      {
        throw new ArgumentNullException(nameof(content));
      }

      using (HttpClientHandler httpClientHandler = new HttpClientHandler {Proxy = Proxy})
      {
        // PostAsync buffers the response body by default, so the returned response can still be
        // read after the handler is disposed.
        HttpClient client = new HttpClient(httpClientHandler);
        HttpResponseMessage response = await client.PostAsync(requestUri, content);

        // A non-success status throws HttpRequestException, so a response is returned only on
        // success.
        response.EnsureSuccessStatusCode();

        return response;
      }
    }

    /// <summary>
    /// Sets a text message to a given webhook url.
    /// </summary>
    /// <param name="webhookUrl">The webhook url.</param>
    /// <param name="message">The message to send.</param>
    /// <exception cref="ArgumentNullException">Is thrown when <c>postUrl</c>
    /// or <c>message</c> were null.</exception>
    /// <exception cref="ArgumentOutOfRangeException">Is thrown when
    /// <c>postUrl</c> or  <c>message</c> were empty.</exception>
    public async Task SendMessageAsync(string webhookUrl, string message)
    {
      // The null checks run before the length checks, so null gives ArgumentNullException and ""
      // gives ArgumentOutOfRangeException.
      if (webhookUrl == null)
      {
        throw new ArgumentNullException(nameof(webhookUrl));
      }

      if (message == null)
      {
        throw new ArgumentNullException(nameof(message));
      }

      if (webhookUrl.Length == 0)
      {
        throw new ArgumentOutOfRangeException(nameof(webhookUrl), "The URL cannot be empty.");
      }

      if (message.Length == 0)
      {
        throw new ArgumentOutOfRangeException(nameof(message), "The message cannot be empty.");
      }

      // HttpClient disposes this handler when the client itself is disposed.
      HttpClientHandler httpClientHandler = new HttpClientHandler {Proxy = Proxy};

      using (HttpClient httpClt = new HttpClient(httpClientHandler))
      {
        // The message is posted exactly as given, so the caller must supply the JSON.
        StringContent jsonContent = new StringContent(message, Encoding.UTF8, "application/json");

        HttpResponseMessage response = await httpClt.PostAsync(webhookUrl, jsonContent);
        // Every failure status, 429 included, becomes an HttpRequestException whose message is
        // only the status name.
        if (!response.IsSuccessStatusCode)
        {
          throw new HttpRequestException(response.StatusCode.ToString());
        }

        string result = await response.Content.ReadAsStringAsync();

        // The comparison is case-sensitive: a body such as "invalid_payload" is thrown as
        // InvalidOperationException with the body as its message.
        if (!string.IsNullOrEmpty(result) && string.Compare("1", result) != 0 && string.Compare("ok", result) != 0)
        {
          throw new InvalidOperationException(result);
        }
      }

      //Avoids hitting Slack's rate limit (Eg.: 429 TooManyRequests)
      //https://api.slack.com/docs/rate-limits
      //This cannot not be used as a multithread solution against the slack api
      //This only stops the application from hitting the message limit

      await Task.Run(() => System.Threading.Thread.Sleep(250));
    }

    /// <summary>
    /// Unlike SendMessageAsync, an empty webhook is not rejected here, and an empty message raises
    /// ArgumentException rather than ArgumentOutOfRangeException.
    /// </summary>
    public void SendMessage(string webHook, string message)
    {
      if (webHook == null)
      {
        throw new ArgumentNullException(nameof(webHook));
      }

      if (message == null)
      {
        throw new ArgumentNullException(nameof(message));
      }

      if (message.Length == 0)
      {
        throw new ArgumentException("The message cannot be empty", nameof(message));
      }

      HttpClientHandler httpClientHandler = new HttpClientHandler {Proxy = Proxy};

      using (HttpClient httpClt = new HttpClient(httpClientHandler))
      {
        StringContent jsonContent = new StringContent(message, Encoding.UTF8, "application/json");

        // Blocks the calling thread until the POST completes.
        HttpResponseMessage response = httpClt.PostAsync(webHook, jsonContent).GetAwaiter().GetResult();
        if (!response.IsSuccessStatusCode)
        {
          if ((int)response.StatusCode == 429)
          {
            // Delta is null when Retry-After is missing or is given as a date.
            throw new TooManyRequestsException(response.Headers.RetryAfter?.Delta);
          }

          throw new HttpRequestException(response.StatusCode.ToString());
        }

        // The reply body is checked as in SendMessageAsync, but no delay follows.
        string result = response.Content.ReadAsStringAsync().GetAwaiter().GetResult();

        if (!string.IsNullOrEmpty(result) && string.Compare("1", result) != 0 && string.Compare("ok", result) != 0)
        {
          throw new InvalidOperationException(result);
        }
      }
    }
  }
}
