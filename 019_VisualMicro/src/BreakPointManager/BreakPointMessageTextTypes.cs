namespace Visual.Micro.BreakPointManager
{
    /// <summary>
    /// Sets what a breakpoint message shows: text, variables, or both.
    /// </summary>
    public enum BreakPointMessageTextTypes
    {
        TextAndVariables,
        TextOnly,
        VariablesOnly,
        // The add-in engine (028) classifies breakpoint messages by these names.
        None,
        ConstantText,
        HasReferenceToVars,
        ExecOnly
    }
}
