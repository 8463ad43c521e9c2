using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using OneOf;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Compilation;
using RenreNo.WPF.Enums;
using RenreNo.WPF.Models;
using RenreNo.WPF.ReturnValues;

namespace RenreNo.WPF.Business
{
    /// <summary>
    /// Provides helper methods for combining and compiling macro code from the application cache.
    /// </summary>
    internal class MacroCodeCompileHelper
    {
        /// <summary>
        /// All cache reads happen per call, so each test or assembly reflects the cache as it is at
        /// that moment rather than when the helper was built.
        /// </summary>
        private readonly clsCacheBase _Cache;

        internal MacroCodeCompileHelper(clsCacheBase cache)
        {
            _Cache = cache ?? throw new System.ArgumentNullException(nameof(cache));
        }

        /// <summary>
        /// Combines the common macro code, all macro templates, and all macros into
        /// the complete code string that the VB.NET compiler will compile.
        /// </summary>
        /// <remarks>
        /// Wraps <c>modSimonCompiler.GetFullMacroCode</c> with caller-friendly List conversions
        /// and returns a <see cref="MacroCodeResult"/> that pairs the assembled string with its
        /// compile-flag provenance.
        /// </remarks>
        /// <returns>
        /// A <see cref="MacroCodeResult"/> with <see cref="MacroCodeResult.Code"/> set to the complete,
        /// compilable VB.NET source string, and <see cref="MacroCodeResult.CompilerFlagsSource"/>
        /// indicating the provenance of the compile flags.
        /// </returns>
        internal MacroCodeResult GetAllMacroCode()
        {
            // Starts empty because GetFullMacroCode fills it through the ref parameter; if it
            // writes nothing, an empty string is returned.
            var macrocode = "";
            // A missing system entry or a null text both become an empty common section, so
            // assembly still runs with templates and macros only.
            var commonMacroCode = _Cache.GetXNSystemEntry("macrocode")?.WERTTEXT ?? "";
            var templates = _Cache.CachedMacroVorlagen.ToList();
            var macros = _Cache.CachedMacros.ToList();
            // Flags are resolved before assembly because GetFullMacroCode takes them as input,
            // unlike the test paths, which read their own flags in TryCompileMacrocode.
            var compilerFlagsResult = GetCompilerFlags();
            var compilerFlags = compilerFlagsResult.CompilerFlags;

            modSimonCompiler.GetFullMacroCode(_Cache, commonMacroCode, templates, macros, compilerFlags, ref macrocode);

            return new MacroCodeResult(macrocode, compilerFlagsResult.CompilerFlagsSource);
        }

        /// <summary>
        /// Resolves the compile flags to pass to the Roslyn/VB.NET compiler,
        /// reading from the database key when available.
        /// </summary>
        /// <remarks>
        /// If the DB key is absent or empty, the RenreNo host compile flags are used.
        /// The result is marked with <see cref="CompilerFlagsSource.DevOps"/>.
        /// </remarks>
        /// <returns>
        /// A <see cref="CompilerFlagsResult"/> containing the compile flags and provenance indicator.
        /// </returns>
        private CompilerFlagsResult GetCompilerFlags()
        {
            var compilerFlags = new List<string>();

            var dkCompilerFlags = _Cache.xNetDKCompilerFlags;
            var lastValue = dkCompilerFlags?.LastValue;

            // Null key, null value, empty and whitespace all fall back to the host flags of this
            // executing assembly.
            if (string.IsNullOrWhiteSpace(lastValue))
            {
                modSimonCompiler.GetGarroDorCompilerFlags(Assembly.GetExecutingAssembly(), true, ref compilerFlags);
                return new CompilerFlagsResult(compilerFlags, CompilerFlagsSource.DevOps);
            }

            // Empty segments are dropped, so "A||B|" yields two flags, A and B; a value made only
            // of separators yields an empty flag list.
            var dkValues = lastValue.Split('|', System.StringSplitOptions.RemoveEmptyEntries);
            if (dkValues.Length > 0) compilerFlags.AddRange(dkValues);
            // Both branches report DevOps as the source, so the provenance does not tell key-based
            // flags apart from host flags.
            return new CompilerFlagsResult(compilerFlags, CompilerFlagsSource.DevOps);
        }

        /// <summary>
        /// Assembles and compiles the C# (Roslyn trial-compile) for the macro code produced by GetAllMacroCode
        /// </summary>
        /// <returns>OneOf: True if the macro code was builded succesfully - OR - OneOf: clsCodeCompileError with error details - OR - ReturnValues.ConfigurationIssue on assembly issue</returns>
        internal async Task<OneOf<True, clsCodeCompileError, ReturnValues.ConfigurationIssue>> TestAllCode()
        {
            var commonMacroCode = _Cache.GetXNSystemEntry("macrocode")?.WERTTEXT ?? "";
            var templates = _Cache.CachedMacroVorlagen.ToList();
            var macros = _Cache.CachedMacros.ToList();
            var macrocode = "";

            // Only the common code is read from the cache here; templates and macros are full
            // cached copies, in the order the cache yields them.
            if (!modSimonCompiler.GetMacroCode(commonMacroCode, templates, macros, ref macrocode))
            {
                //something went wrong
                return new ReturnValues.ConfigurationIssue("Could not create macro code");
            }
            // The compile runs on a thread-pool thread so the calling UI thread is not blocked
            // while Roslyn works.
            return await Task.Run(() => TryCompileMacrocode(macrocode));
        }

        /// <summary>
        /// Assembles and compiles the C# (Roslyn trial-compile) for the Common Macro code section only (no templates or macros)
        /// Primarily used in MacroEditor 
        /// </summary>
        /// <returns>OneOf: True if the macro code was builded succesfully - OR - OneOf: clsCodeCompileError with error details - OR - ReturnValues.ConfigurationIssue on assembly issue</returns>
        internal async Task<OneOf<True, clsCodeCompileError, ReturnValues.ConfigurationIssue>> TestCommonMacroCode()
        {
            var commonMacroCode = _Cache.GetXNSystemEntry("macrocode")?.WERTTEXT ?? "";
            // Empty template and macro lists limit the compile to the common section.
            var templates = new List<clsMacroVorlage>();
            var macros = new List<clsMacro>();
            var macrocode = "";

            if (!modSimonCompiler.GetMacroCode(commonMacroCode, templates, macros, ref macrocode))
            {
                //something went wrong
                return new ReturnValues.ConfigurationIssue("Could not create macro code");
            }
            return await Task.Run(() => TryCompileMacrocode(macrocode));
        }


        /// <summary>
        /// Assembles and compiles the C# (Roslyn trial-compile) for the macro code.
        /// Combines the common Macro code section and a macro code section
        /// Primarily used in MacroEditor 
        /// </summary>
        /// <param name="item">Macro that should be tested</param>
        /// <returns>OneOf: True if the macro code was builded succesfully - OR - OneOf: clsCodeCompileError with error details - OR - ReturnValues.ConfigurationIssue on assembly issue</returns>
        internal async Task<OneOf<True, clsCodeCompileError, ReturnValues.ConfigurationIssue>> TestMacroCode(clsMacro item)
        {
            // A null macro is reported as a configuration issue rather than thrown, matching the
            // other failure results.
            if (item == null) return new ReturnValues.ConfigurationIssue("Item was null");

            var commonMacroCode = _Cache.GetXNSystemEntry("macrocode")?.WERTTEXT ?? "";
            var templates = new List<clsMacroVorlage>();
            var macros = new List<clsMacro> { item };
            var macrocode = "";

            // A macro whose template name is blank or unknown is compiled without a template
            // instead of failing here; any resulting error surfaces from the compiler.
            if (TryFindingTemplate(item, out clsMacroVorlage currentTemplate) && currentTemplate != null)
            {
                templates.Add(currentTemplate);
            }

            if (!modSimonCompiler.GetMacroCode(commonMacroCode, templates, macros, ref macrocode))
            {
                //something went wrong
                return new ReturnValues.ConfigurationIssue("Could not create macro code");
            }
            return await Task.Run(() => TryCompileMacrocode(macrocode));
        }

        /// <summary>
        /// Assembles and compiles the C# (Roslyn trial-compile) for the macro code.
        /// Combines the common Macro code section and all macro code section + the associated templates
        /// Primarily used in MacroEditor 
        /// </summary>
        /// <returns>OneOf: True if the macro code was builded succesfully - OR - OneOf: clsCodeCompileError with error details - OR - ReturnValues.ConfigurationIssue on assembly issue</returns>
        internal async Task<OneOf<True, clsCodeCompileError, ReturnValues.ConfigurationIssue>> TestAllMacroCode()
        {
            var commonMacroCode = _Cache.GetXNSystemEntry("macrocode")?.WERTTEXT ?? "";
            var macros = _Cache.CachedMacros.ToList();
            var templates = new List<clsMacroVorlage>();
            foreach (var macro in macros)
            {
                // Macros sharing a template would otherwise add it once per macro; Contains keeps
                // each template instance only once.
                if (TryFindingTemplate(macro, out var template) && template != null && !templates.Contains(template))
                {
                    templates.Add(template);
                }
            }
            var macrocode = "";

            if (!modSimonCompiler.GetMacroCode(commonMacroCode, templates, macros, ref macrocode))
            {
                //something went wrong
                return new ReturnValues.ConfigurationIssue("Could not create macro code");
            }

            return await Task.Run(() => TryCompileMacrocode(macrocode));
        }

        /// <summary>
        /// Assembles and compiles the C# (Roslyn trial-compile) for the macro code.
        /// Combines the common Macro code section and only the template sections.
        /// Primarily used in MacroEditor 
        /// </summary>
        /// <returns>OneOf: True if the macro code was builded succesfully - OR - OneOf: clsCodeCompileError with error details - OR - ReturnValues.ConfigurationIssue on assembly issue</returns>
        internal async Task<OneOf<True, clsCodeCompileError, ReturnValues.ConfigurationIssue>> TestAllMacroTemplatesCode()
        {
            var commonMacroCode = _Cache.GetXNSystemEntry("macrocode")?.WERTTEXT ?? "";
            var macros = new List<clsMacro>();
            var templates = _Cache.CachedMacroVorlagen.ToList();
            var macrocode = "";

            if (!modSimonCompiler.GetMacroCode(commonMacroCode, templates, macros, ref macrocode))
            {
                //something went wrong
                return new ReturnValues.ConfigurationIssue("Could not create macro code");
            }
            return await Task.Run(() => TryCompileMacrocode(macrocode));
        }

        /// <summary>
        /// Assembles and compiles the C# (Roslyn trial-compile) for the macro template code.
        /// Combines the common Macro code section and only the template sections.
        /// Primarily used in MacroEditor 
        /// </summary>
        /// <returns>OneOf: True if the macro code was builded succesfully - OR - OneOf: clsCodeCompileError with error details - OR - ReturnValues.ConfigurationIssue on assembly issue</returns>
        internal async Task<OneOf<True, clsCodeCompileError, ReturnValues.ConfigurationIssue>> TestMacroTemplateCode(clsMacroVorlage item)
        {
            if (item == null) return new ReturnValues.ConfigurationIssue("Item was null");

            var commonMacroCode = _Cache.GetXNSystemEntry("macrocode")?.WERTTEXT ?? "";
            var templates = new List<clsMacroVorlage> { item };
            var macros = new List<clsMacro>();
            var macrocode = "";
            if (!modSimonCompiler.GetMacroCode(commonMacroCode, templates, macros, ref macrocode))
            {
                //something went wrong
                return new ReturnValues.ConfigurationIssue("Could not create macro code");
            }
            return await Task.Run(() => TryCompileMacrocode(macrocode));
        }

        /// <summary>
        /// Tries to find the template based on the macro's refMacroVorlage value
        /// </summary>
        /// <returns>The template if the string matches one, null otherwise</returns>
        private bool TryFindingTemplate(clsMacro item, out clsMacroVorlage template)
        {
            // A null item throws here; callers check for null first.
            var templateName = item.refMacroVorlage;
            return TryFindingTemplate(templateName, out template);
        }
        /// <summary>
        /// Tries to find a template with name matching templateName
        /// </summary>
        /// <param name="templateName">Name of the template</param>
        /// <param name="template">Reference to store the template</param>
        /// <returns>The template if the string matches one, null otherwise</returns>
        private bool TryFindingTemplate(string templateName, out clsMacroVorlage template)
        {
            if (string.IsNullOrWhiteSpace(templateName))
            {
                template = null;
                return false;
            }
            // The name comparison is exact and case-sensitive, and the first match wins if several
            // templates share a name.
            template = _Cache.CachedMacroVorlagen.FirstOrDefault(x => x.sName == templateName);
            return template != null;
        }

        /// <summary>
        /// Tries compiling the provided macrocode with Roslyn, and has no side-effects
        /// </summary>
        /// <param name="macrocode">macrocode to compile</param>
        /// <returns>OneOf: True if the macro code was builded succesfully - OR - OneOf: clsCodeCompileError with error details - OR - ReturnValues.ConfigurationIssue on assembly issue</returns>
        private OneOf<True, clsCodeCompileError, ReturnValues.ConfigurationIssue> TryCompileMacrocode(string macrocode)
        {
            System.Type macroCompileType = null;
            object macroCompileObject = null;
            var cache = _Cache;
            // The file-time suffix gives each trial compile its own assembly name, so repeated
            // tests do not collide.
            var exeName = $"MacroCompile_{System.DateTime.Now.ToFileTime()}";
            clsCodeCompileError codeCompileError = null;
            var compilerFlags = new List<string>();

            // Flags here come from the "@xNetCompilerFlags" entry only; without it the list stays
            // empty, with no host-flag fallback as in GetCompilerFlags.
            var dkCustomCompilerFlagsFound = _Cache.NewDKCacheDictionary.TryGetValue("@xNetCompilerFlags", out var dkCustomCompilerflags);
            if (dkCustomCompilerFlagsFound && dkCustomCompilerflags != null)
            {
                // Unlike GetCompilerFlags, None keeps empty segments, so "A||B" passes an empty
                // flag between A and B.
                var dkValues = dkCustomCompilerflags.get_lastvaluetext(false, 1)?.Split('|', System.StringSplitOptions.None);
                if (dkValues?.Length > 0) compilerFlags.AddRange(dkValues);
            }
            var ignoreBC3500CompilerError = AppSettings.IgnoreBC3500CompilerError;
            var xNetDKMacroImports = cache.xNetDKMacroImports.LastValue;
            // Do not log any messages, we're testing macro code in DevOps, not testing logging/compilation
            List<string> messages = new();
            // The executing assembly is passed as a reference so macro code can use types defined
            // in this tool.
            if (modSimonCompiler.CompileCode(macrocode, exeName, ref macroCompileType, ref macroCompileObject, ref cache, ref codeCompileError, s => messages.Add(s), compilerFlags, ignoreBC3500CompilerError, new() { System.Reflection.Assembly.GetExecutingAssembly() }, xNetDKMacroImports))
            {
                //success
                return new True();
            }
            else if (codeCompileError != null)
            {
                //spot an exception where all errors are BC3500, 
                //which almost always would mean that everything is correct
                //but the error is falsely thrown
                if (ignoreBC3500CompilerError && codeCompileError.Errors.Count == 0)
                {
                    return new True();
                }
                //regular compile error
                return codeCompileError;
            }
            else
            {
                // A failed compile that leaves no error object is reported as a configuration
                // issue, since there is nothing to show the user.
                return new ReturnValues.ConfigurationIssue("Could not compile, but also did not receive debug information");
            }
        }
    }
}
