// Plain stand-in for the Entra ID (Azure AD) sign-in of a portal user, written for this project: the vendor's sign-in
// service can't be had from this machine, so no user is ever signed in and the token stays empty.
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Providers
{
    public class VelverenAadTokenProvider : VelverenTokenProvider
    {
        public override Task<string> GetTokenAsync(CancellationToken cancellationToken) => Task.FromResult(_token);
    }
}
