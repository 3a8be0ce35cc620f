/*
 * Declares an HTTP post that returns the response, plus sending a text message to a webhook in
 * blocking and async forms.
 */
using System.Net.Http;
using System.Threading.Tasks;

namespace AlroRex.Net
{
    public interface IUploader
    {
        Task<HttpResponseMessage> Post(string requestUri, HttpContent content);
        void SendMessage(string webHook, string message);
        Task SendMessageAsync(string webhookUrl, string message);
    }
}
