// Stand-in for SmartAssembly.Attributes (outside assembly SmartAssembly.Attributes): the marker
// attributes the callers in this tree put on their types and methods. They only tell an obfuscator
// what to leave alone, so they do nothing here.
using System;

namespace SmartAssembly.Attributes
{
    [AttributeUsage(AttributeTargets.All, AllowMultiple = false, Inherited = false)]
    public sealed class DoNotObfuscateAttribute : Attribute
    {
    }

    [AttributeUsage(AttributeTargets.All, AllowMultiple = false, Inherited = false)]
    public sealed class DoNotObfuscateTypeAttribute : Attribute
    {
    }

    [AttributeUsage(AttributeTargets.All, AllowMultiple = false, Inherited = false)]
    public sealed class ObfuscateControlFlowAttribute : Attribute
    {
    }
}
