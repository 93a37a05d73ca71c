namespace System.Diagnostics.CodeAnalysis
{
    /// <summary>Specifies that an output will not be null even if the corresponding type allows it.</summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field | AttributeTargets.Parameter | AttributeTargets.ReturnValue, Inherited = false)]
    internal sealed class NotNullAttribute : Attribute { }

    /// <summary>Specifies that the method/property will not return null even if the containing type allows it.</summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Parameter | AttributeTargets.ReturnValue, AllowMultiple = true, Inherited = false)]
    internal sealed class NotNullIfNotNullAttribute : Attribute
    {
        /// <summary>Initializes a new instance of the <see cref="System.Diagnostics.CodeAnalysis.NotNullIfNotNullAttribute" /> class.</summary>
        /// <param name="parameterName">The parameter name that is used as a condition.</param>
        public NotNullIfNotNullAttribute(string parameterName)
        {
            // The name must match a parameter of the annotated member, since nullability analysis
            // looks it up by name and ignores attributes whose name matches nothing.
            ParameterName = parameterName;
        }

        /// <summary>Gets the parameter name that is used as a condition.</summary>
        /// <returns>The parameter name that is used as a condition.</returns>
        public string ParameterName { get; }
    }
}
