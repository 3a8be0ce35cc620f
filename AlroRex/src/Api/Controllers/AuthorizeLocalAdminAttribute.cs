/*
 * Restricts Web API actions to callers who pass the standard authorization check and whose
 * principal is a WindowsPrincipal in the local built-in Administrators role. Every other caller is
 * refused, and only an authenticated Windows user outside that role is logged as a warning.
 */
using VellaRix;
using System.Security.Principal;
using System.Web.Http;
using System.Web.Http.Controllers;

namespace AlroRex.Api.Controllers
{
    public class AuthorizeLocalAdminAttribute : AuthorizeAttribute
    {
        protected override bool IsAuthorized(HttpActionContext actionContext)
        {
            if (base.IsAuthorized(actionContext))
            {
                if (actionContext.RequestContext.Principal is WindowsPrincipal windowsPrincipal)
                {
                    var isAdmin = windowsPrincipal.IsInRole(WindowsBuiltInRole.Administrator);
                    if (isAdmin)
                    {
                        return isAdmin;
                    }
                    else
                    {
                        Logger.Write($"Unauthorized access attempt to API. User is not a member of the local administrators group. [User: {windowsPrincipal.Identity.Name}]", Logger.Severity.Warning);
                    }
                }
            }
            return false;
        }

    }
}
