/*
 * Plain data holders for builder code. CTag carries the fields of one tag entry: names, kind,
 * line, file, type reference, prototype text and a skip flag. Prototype groups a function's name,
 * file, declaration, modifiers and a found-by-tags flag.
 */
namespace Visual.Micro.Utils
{
    public class BuilderTypes
    {
        public struct CTag
        {
            public string FunctionName;
            public string Kind;
            public int Line;
            public string Code;
            public string Class;
            public string Struct;
            public string Namespace;
            public string Filename;
            public string Typeref;
            public bool SkipMe;
            public string Prototype;
            public string Function;
            public string PrototypeModifiers;
        }

        public struct Prototype
        {
            private string FunctionName;
            private string FileName;
            private string PrototypeDecl;
            private string PrototypeModifiersDecl;
            private bool foundByCTags;

        }
    }
}
