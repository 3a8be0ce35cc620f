/*
 * Fixes VelverenRegistry to one subkey path under the SOFTWARE key, paired with the LocalMachine
 * base key.
 */
using TallaLin.Interfaces;
using static PelbeFen.Enums;

namespace TallaLin.Implementations
{
    public class VelverenServiceRegistry : VelverenRegistry
    {
        public VelverenServiceRegistry() 
            : base(new Registry(@"SOFTWARE\RallaTix Publishing Service"), RegistryBaseKey.LocalMachine)
        {
        }
    }
}
