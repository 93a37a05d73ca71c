/*
 * Holds private string constants for ctags field names, such as kind, line, signature and return
 * type, plus the prototype kind and the template and static markers. The class has no other state
 * or logic.
 */
using System;
using Visual.Micro.TorneZaAPI;
using Visual.Micro.MicroUtils;

namespace Visual.Micro.Builder
{
	class SketchBuilderCTags
	{
		private const String FIELD_KIND = "kind";
		private const String FIELD_LINE = "line";
		private const String FIELD_SIGNATURE = "signature";
		private const String FIELD_RETURNTYPE = "returntype";
		private const String FIELD_CODE = "code";
		private const String FIELD_FUNCTION_NAME = "functionName";
		private const String FIELD_CLASS = "class";
		private const String FIELD_STRUCT = "struct";
		private const String FIELD_NAMESPACE = "namespace";
		private const String FIELD_SKIP = "skipMe";
		private const String KIND_PROTOTYPE = "prototype";
		private const String TEMPLATE = "template";
		private const String STATIC = "static";

		public SketchBuilderCTags()
		{
		}
	}
}
