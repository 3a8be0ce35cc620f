/*
 * Works like the local administrator check, but tests membership of a group named when the
 * attribute is applied: the base authorization check must pass, the principal must be a
 * WindowsPrincipal, and IsInRole must accept the stored group name.
 */
using VellaRix;
using System.Security.Principal;
using System.Web.Http;
using System.Web.Http.Controllers;

namespace AlroRex.Api.Controllers
{
    public class AuthorizeLocalGroupMemberAttribute : AuthorizeAttribute
    {
        private string _localGroupName;

        public AuthorizeLocalGroupMemberAttribute(string localGroupName)
        {
            _localGroupName = localGroupName;
        }

        protected override bool IsAuthorized(HttpActionContext actionContext)
        {
            if (base.IsAuthorized(actionContext))
            {
                if (actionContext.RequestContext.Principal is WindowsPrincipal windowsPrincipal)
                {
                    var isMember = windowsPrincipal.IsInRole(_localGroupName);
                    if (isMember)
                    {
                        return isMember;
                    }
                    else
                    {
                        // Only an authenticated Windows caller outside the group reaches this
                        // warning; a principal that is not a WindowsPrincipal is refused without a
                        // log entry.
                        Logger.Write($"Unauthorized access attempt to API. User is not a member of the {_localGroupName} group. [User: {windowsPrincipal.Identity?.Name}]", Logger.Severity.Warning);
                    }
                }
            }
            return false;
        }
    }
}
