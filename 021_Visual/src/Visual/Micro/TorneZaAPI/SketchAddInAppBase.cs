/*
 * Defines a class holding one public, assignable SketchEditor field.
 */
namespace Visual.Micro.TorneZaAPI
{
	public class SketchAddInAppBase
	{
		public SketchEditor SketchEditor;
	}
}
