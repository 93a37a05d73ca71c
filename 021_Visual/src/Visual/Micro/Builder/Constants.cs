/*
 * Holds compile-time string constants shared by the builder: keys for build properties and recipe
 * patterns, keys for context values, board file and folder names, and one message format. Since
 * they are const, each use is compiled in as a literal value.
 */
namespace Visual.Micro.Builder {
	internal static class Constants {
		/// <summary>
		/// These values are property names: dotted ones such as compiler.cpp.flags form
		/// hierarchical keys, while underscored ones such as object_file are flat names.
		/// </summary>
		internal const string BUILD_PROPERTIES_ARCHIVE_FILE = "archive_file";
		internal const string BUILD_PROPERTIES_ARCHIVE_FILE_PATH = "archive_file_path";
		internal const string BUILD_PROPERTIES_BOOTLOADER_FILE = "bootloader.file";
		internal const string BUILD_PROPERTIES_BOOTLOADER_NOBLINK = "bootloader.noblink";
		internal const string BUILD_PROPERTIES_COMPILER_C_ELF_FLAGS = "compiler.c.elf.flags";
		internal const string BUILD_PROPERTIES_COMPILER_CPP_FLAGS = "compiler.cpp.flags";
		internal const string BUILD_PROPERTIES_COMPILER_CPP_EXTRA_FLAGS = "compiler.cpp.extra_flags";
		internal const string BUILD_PROPERTIES_COMPILER_PATH = "compiler.path";
		internal const string BUILD_PROPERTIES_COMPILER_WARNING_FLAGS = "compiler.warning_flags";
		internal const string BUILD_PROPERTIES_OBJECT_FILE = "object_file";
		internal const string BUILD_PROPERTIES_OBJECT_FILES = "object_files";
		internal const string BUILD_PROPERTIES_RUNTIME_PLATFORM_PATH = "runtime.platform.path";
		internal const string BUILD_PROPERTIES_SOURCE_FILE = "source_file";
		/// <summary>
		/// Context keys use camelCase values, so none of them has the same text as any dotted or
		/// underscored property key.
		/// </summary>
		internal const string CTX_GCC_MINUS_E_SOURCE = "gccMinusESource";
		internal const string CTX_GCC_MINUS_E_SOURCE_INTELLISENSE = "gccMinusESourceIntellisense";
		internal const string CTX_INCLUDES_JUST_FOUND = "includesJustFound";
		internal const string CTX_PREPROC_PATH = "preprocPath";
		internal const string FILE_BOARDS_LOCAL_TXT = "boards.local.txt";
		internal const string FILE_BOARDS_TXT = "boards.txt";
		internal const string FOLDER_BOOTLOADERS = "bootloaders";
		internal const string FOLDER_SKETCH = "sketch";
		/// <summary>
		/// Composite format string with one placeholder: formatting it with "x.o" gives "  Using
		/// previously compiled file: x.o", keeping the two leading spaces.
		/// </summary>
		internal const string MSG_USING_PREVIOUS_COMPILED_FILE = "  Using previously compiled file: {0}";
		internal const string RECIPE_AR_PATTERN = "recipe.ar.pattern";
		internal const string RECIPE_C_COMBINE_PATTERN = "recipe.c.combine.pattern";
		/// <summary>
		/// The key text differs from the constant name (recipe.c.o.pattern), so search by value.
		/// </summary>
		internal const string RECIPE_C_PATTERN = "recipe.c.o.pattern";
		internal const string RECIPE_CPP_PATTERN = "recipe.cpp.o.pattern";
		internal const string RECIPE_PREPROC_INCLUDES = "recipe.preproc.includes";
		internal const string RECIPE_PREPROC_MACROS = "recipe.preproc.macros";
		/// <summary>
		/// The value has no "raw" segment, unlike the constant name.
		/// </summary>
		internal const string RECIPE_PREPROC_RAW_INTELLISENSE = "recipe.preproc.intellisense";
		internal const string RECIPE_PREPROC_DEFINES = "recipe.preproc.defines";
		/// <summary>
		/// The capital S is part of the key text.
		/// </summary>
		internal const string RECIPE_S_PATTERN = "recipe.S.o.pattern";
		internal const string PROPERTY_UPLOAD_MAX_SIZE = "upload.maximum_size";
	}
}
