#if (AP_CMDNET || LOT_APP) && !COMMON
using System;

namespace System.Runtime.CompilerServices
{
    /// <summary>
    /// Ref safety rules payload
    /// </summary>
    [AttributeUsage(AttributeTargets.Module, AllowMultiple = false, Inherited = false)]
    [Embedded]
    internal sealed class RefSafetyRulesAttribute(int version) : Attribute
    {
        /// <summary>
        /// Ref safety version
        /// </summary>
        public readonly int Version = version;
    }
}
#endif
