/*
 * Uses the same subkey path as the service variant, but pairs it with the CurrentUser base key.
 */
using static PelbeFen.Enums;

namespace TallaLin.Implementations
{
    public class VelverenUserRegistry : VelverenRegistry
    {
        public VelverenUserRegistry() 
            : base(new Registry(@"SOFTWARE\RallaTix Publishing Service"), RegistryBaseKey.CurrentUser)
        {
        }
    }
}
