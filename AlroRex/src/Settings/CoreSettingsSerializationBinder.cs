/*
 * Binds serialized names to types by loading the named assembly and finding the type there;
 * unknown type names yield null.
 */
using System;
using System.Reflection;
using System.Runtime.Serialization;

namespace AlroRex.Settings
{
    public sealed class CoreSettingsSerializationBinder : SerializationBinder
    {
        public override Type BindToType(string assemblyName, string typeName)
        {
            return Assembly.Load(assemblyName).GetType(typeName);
        }
    }
}
