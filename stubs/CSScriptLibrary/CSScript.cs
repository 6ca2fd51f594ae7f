// Stand-in for CS-Script's CSScriptLibrary (CSScript.Evaluator: LoadCode, ReferenceAssembly), compiling with Microsoft.CSharp.CSharpCodeProvider.
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using Microsoft.CSharp;

namespace CSScriptLibrary
{
    public static class CSScript
    {
        private static readonly IEvaluator _evaluator = new CodeDomEvaluator();

        // One evaluator shared by all callers, so references added once stay for later scripts.
        public static IEvaluator Evaluator { get { return _evaluator; } }
    }

    public interface IEvaluator
    {
        object LoadCode(string scriptText, params object[] args);
        IEvaluator ReferenceAssembly(string assembly);
    }

    public class CompilerException : ApplicationException
    {
        public CompilerErrorCollection Errors { get; private set; }
        public CompilerException(CompilerErrorCollection errors)
            : base(string.Join(Environment.NewLine, errors.Cast<CompilerError>().Where(e => !e.IsWarning).Select(e => e.ToString())))
        {
            Errors = errors;
        }
    }

    public class CodeDomEvaluator : IEvaluator
    {
        private readonly List<string> _references = new List<string>();
        private readonly object _lock = new object();
        private static readonly Regex RefDirective = new Regex(@"^\s*//css_(?:ref|reference)\s+(.+?);?\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase);

        // Compiles the code and returns an instance of its first top-level class.
        public object LoadCode(string scriptText, params object[] args)
        {
            var asm = CompileCode(scriptText);
            var type = asm.GetTypes().FirstOrDefault(t => t.IsClass && !t.IsNested && !t.IsAbstract && !t.Name.StartsWith("<"));
            if (type == null) throw new InvalidOperationException("The script defines no class to create.");
            return Activator.CreateInstance(type, args);
        }

        public Assembly CompileCode(string scriptText)
        {
            var parameters = new CompilerParameters { GenerateInMemory = true, GenerateExecutable = false, IncludeDebugInformation = false };
            lock (_lock)
            {
                foreach (var r in DomainReferences().Concat(_references))
                    if (!parameters.ReferencedAssemblies.Contains(r)) parameters.ReferencedAssemblies.Add(r);
            }
            foreach (Match m in RefDirective.Matches(scriptText))
            {
                var r = Resolve(m.Groups[1].Value.Trim());
                if (!parameters.ReferencedAssemblies.Contains(r)) parameters.ReferencedAssemblies.Add(r);
            }
            CompilerResults results;
            using (var provider = new CSharpCodeProvider())
                results = provider.CompileAssemblyFromSource(parameters, scriptText);
            if (results.Errors.HasErrors) throw new CompilerException(results.Errors);
            return results.CompiledAssembly;
        }

        public IEvaluator ReferenceAssembly(string assembly)
        {
            var r = Resolve(assembly);
            lock (_lock)
            {
                if (!_references.Contains(r)) _references.Add(r);
            }
            return this;
        }

        // Every assembly loaded from a file in this domain is visible to scripts, as with CS-Script's default.
        private static IEnumerable<string> DomainReferences()
        {
            var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (var a in AppDomain.CurrentDomain.GetAssemblies())
            {
                string location;
                try
                {
                    if (a.IsDynamic) continue;
                    location = a.Location;
                }
                catch (NotSupportedException) { continue; }
                if (string.IsNullOrEmpty(location)) continue;
                // A file moved since it loaded (the program moves PluginSdk and Newtonsoft under bin/ at start) is taken from where it lies now.
                if (!File.Exists(location)) location = Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, Path.GetFileName(location), SearchOption.AllDirectories).FirstOrDefault();
                if (location == null) continue;
                if (seen.Add(Path.GetFileName(location))) yield return location;
            }
        }

        // A file path, a name found beside the program, or a name the framework can load.
        private static string Resolve(string assembly)
        {
            if (File.Exists(assembly)) return Path.GetFullPath(assembly);
            string file = assembly.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) || assembly.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) ? assembly : assembly + ".dll";
            string local = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file);
            if (File.Exists(local)) return local;
            try
            {
#pragma warning disable 618
                var a = Assembly.LoadWithPartialName(Path.GetFileNameWithoutExtension(file));
#pragma warning restore 618
                if (a != null && !string.IsNullOrEmpty(a.Location)) return a.Location;
            }
            catch (Exception) { }
            throw new FileNotFoundException("Cannot find referenced assembly '" + assembly + "'.", assembly);
        }
    }
}
