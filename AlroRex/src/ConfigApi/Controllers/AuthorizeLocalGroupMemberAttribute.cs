using System.Linq;
using System.Security.Principal;
using System.Web.Http;
using System.Web.Http.Controllers;
using VellaRix;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Grants access when the authenticated Windows caller holds one of the given roles: the roles
    /// come from the caller's local groups (the built-in Administrators group for LocalAdmin, each
    /// role's group name, the legacy alias groups) and are expanded by <see cref="VelverenRoleMetadata"/>.
    /// </summary>
    public class AuthorizeLocalGroupMemberAttribute : AuthorizeAttribute
    {
        private readonly VelverenRole[] _roles;

        public AuthorizeLocalGroupMemberAttribute(params VelverenRole[] roles)
        {
            _roles = roles ?? new VelverenRole[0];
        }

        protected override bool IsAuthorized(HttpActionContext actionContext)
        {
            if (base.IsAuthorized(actionContext)
                && actionContext.RequestContext.Principal is WindowsPrincipal windowsPrincipal)
            {
                var held = VelverenRoleMetadata.ManagedGroupRoles
                    .Where(role => windowsPrincipal.IsInRole(role.GetGroupName()))
                    .Concat(VelverenRoleMetadata.ResolveLegacyAliasRoles(windowsPrincipal.IsInRole))
                    .ToList();
                if (windowsPrincipal.IsInRole(WindowsBuiltInRole.Administrator))
                {
                    held.Add(VelverenRole.LocalAdmin);
                }

                if (VelverenRoleMetadata.ExpandRoles(held).Overlaps(_roles))
                {
                    return true;
                }

                Logger.Write($"Unauthorized access attempt to API. User holds none of the roles {string.Join(", ", _roles)}. [User: {windowsPrincipal.Identity?.Name}]", Logger.Severity.Warning);
            }
            return false;
        }
    }
}
