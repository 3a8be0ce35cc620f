/*
 * Sends a caller-supplied stream as the body of a 200 response under the given media type, without
 * any formatter running; the stream is read only when the response body is written.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;

namespace AlroRex.ConfigApi
{
    /// <summary>
    /// IHttpActionResult that returns a stream as-is without any conversion.
    /// </summary>
    public class StreamResult : IHttpActionResult
    {
        private readonly System.IO.Stream _stream;
        private readonly string _mediaType;

        public StreamResult(System.IO.Stream stream, string mediaType)
        {
            _stream = stream;
            _mediaType = mediaType;
        }

        public async Task<HttpResponseMessage> ExecuteAsync(CancellationToken cancellationToken)
        {
            // StreamContent disposes the stream when the response is disposed, so the caller must
            // not reuse or dispose it.
            var response = new HttpResponseMessage(HttpStatusCode.OK)
            {
                Content = new StreamContent(_stream)
            };
            // A null, empty or malformed media type throws here, during ExecuteAsync, not in the
            // constructor.
            response.Content.Headers.ContentType = new MediaTypeHeaderValue(_mediaType);

            return await Task.FromResult(response);
        }
    }
}
