namespace Visual.Micro.VSInterfaces
{
	/// <summary>
	/// Evaluates build properties ($(Name) macros) of a project the way the hosting IDE does.
	/// Implemented by the IDE package and, without an IDE, by the command-line builder.
	/// </summary>
	public interface IVMPropertyEvaluationVS
	{
		string VSBuildPropertyEvaluate(object oProjectForEvaluation, string sValue);
	}
}
