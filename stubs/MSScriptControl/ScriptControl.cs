// Stand-in for the MSScriptControl COM control (msscript.ocx): keeps code and objects, but has no VBScript/JScript engine to run them.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace MSScriptControl
{
    public class Error
    {
        public int Number { get; internal set; }
        public string Description { get; internal set; }
        public int Line { get; internal set; }
        public int Column { get; internal set; }
        public string Source { get; internal set; }
        public string Text { get; internal set; }

        public void Clear()
        {
            Number = 0; Description = ""; Line = 0; Column = 0; Source = ""; Text = "";
        }
    }

    [Guid("0E59F1D5-1FBE-11D0-8FF2-00A0D10038BC")]
    public class ScriptControl
    {
        private readonly Dictionary<string, object> _objects = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        private readonly List<string> _code = new List<string>();
        private readonly Error _error = new Error();

        public ScriptControl() { _error.Clear(); }

        public string Language { get; set; }
        public bool AllowUI { get; set; }
        public int Timeout { get; set; } = 10000;
        public Error Error { get { return _error; } }

        public void AddObject(string name, object obj, bool addMembers = false)
        {
            _objects[name] = obj;
        }

        public void AddCode(string code)
        {
            _code.Add(code);
        }

        public void Reset()
        {
            _objects.Clear();
            _code.Clear();
            _error.Clear();
        }

        public object Eval(string expression) { throw NoEngine(expression); }

        public void ExecuteStatement(string statement) { throw NoEngine(statement); }

        public object Run(string procedureName, params object[] parameters) { throw NoEngine(procedureName); }

        // Fills Error as the control does, then fails: nothing here can run the script.
        private Exception NoEngine(string text)
        {
            _error.Number = 429;
            _error.Description = "No " + (Language ?? "script") + " engine is available on this system";
            _error.Source = "MSScriptControl";
            _error.Text = text;
            return new COMException(_error.Description, unchecked((int)0x800A01AD));
        }
    }
}
