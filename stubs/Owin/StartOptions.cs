// Stand-in written for this project for the OWIN self-host's start options (namespace
// Microsoft.Owin.Hosting): the addresses a host listens on; not the vendor's code.
using System.Collections.Generic;

namespace Microsoft.Owin.Hosting
{
    public class StartOptions
    {
        public StartOptions()
        {
        }

        public StartOptions(string url)
        {
            Urls.Add(url);
        }

        public IList<string> Urls { get; } = new List<string>();
    }
}
