/*
 * Declares a resolver class that has only an empty constructor.
 */
using Visual.Micro.TorneZaAPI;

namespace Visual.Micro.Processing.Sketch
{
	class SketchIncludesResolver 
	{
		public SketchIncludesResolver()
		{

		}
	}
}
