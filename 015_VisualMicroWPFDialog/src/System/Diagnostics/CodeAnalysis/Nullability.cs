// Polyfill for .NET Framework so the C# compiler can understand
// nullability annotations like [NotNull] without requiring the runtime attributes.

namespace System.Diagnostics.CodeAnalysis
{
    /// <summary>
    /// Internal copies let the compiler recognise nullability annotations on .NET Framework 4.8.
    /// </summary>
    [AttributeUsage(AttributeTargets.Field | AttributeTargets.Parameter | AttributeTargets.Property | AttributeTargets.ReturnValue, Inherited = false)]
    internal sealed class NotNullAttribute : Attribute
    {
        public NotNullAttribute() { }
    }

    /// <summary>
    /// AllowMultiple lets one member name several parameters whose non-null value makes it
    /// non-null.
    /// </summary>
    [AttributeUsage(AttributeTargets.Parameter | AttributeTargets.Property | AttributeTargets.ReturnValue, AllowMultiple = true, Inherited = false)]
    internal sealed class NotNullIfNotNullAttribute : Attribute
    {
        public NotNullIfNotNullAttribute(string parameterName)
        {
            ParameterName = parameterName;
        }

        public string ParameterName { get; }
    }
}
