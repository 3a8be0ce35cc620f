/*
 * Declares a builder whose With methods each return the concrete IntuneServerBuilder so calls can
 * be chained, plus two build methods that differ in content upload capability.
 */
using System.Net;
using LanviNor;

namespace CyraTia
{
    public interface IIntuneServerBuilder
    {
        IntuneServerBuilder WithIntuneProxy(IIntuneProxy intuneProxy);
        IntuneServerBuilder WithInternetProxy(IWebProxy internetProxy);
        IntuneServerBuilder WithSettings(CoreSettings settings);

        IntuneServer BuildWithContentUploadCapability();
        IntuneServer BuildWithoutContentUploadCapability();
    }
}
